Imports JK_Bibliotekax_4.JK_Rejestry

' Konfiguracja opcji dodatkowych programu (MyApp_Par_Dodatkowe): wiersz na opcję, zapis w rejestrze.
Public Class Form2
    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        For Each Opcja In MyApp_Par_Dodatkowe
            ' The box is named after the option, so Button_OK_Click can save each value under that
            ' name.
            Dim Wartosc As New ComboBox With {.Name = Opcja.Nazwa, .Dock = DockStyle.Fill}
            If Opcja.Wartosci Is Nothing Then
                Wartosc.Text = Rejestr_Odczytaj(Opcja.Nazwa, False).ToString
            Else
                Wartosc.DropDownStyle = ComboBoxStyle.DropDownList
                Wartosc.Items.AddRange(Opcja.Wartosci)
                ' If the stored string is not in the list, no item is selected.
                Wartosc.SelectedItem = Rejestr_Odczytaj(Opcja.Nazwa, False).ToString
            End If
            TLP_Opcje.Controls.Add(New Label With {.Text = Opcja.Nazwa, .AutoSize = True, .Margin = New Padding(3, 6, 3, 0)})
            TLP_Opcje.Controls.Add(Wartosc)
        Next
    End Sub

    Private Sub Button_OK_Click(sender As Object, e As EventArgs) Handles Button_OK.Click
        For Each Wartosc In TLP_Opcje.Controls.OfType(Of ComboBox)()
            ' Text is saved for every box, list boxes included, so typed values and listed values
            ' are stored in the same way.
            Rejestr_Zapisz(Wartosc.Name, Wartosc.Text, False)
        Next
    End Sub
End Class
