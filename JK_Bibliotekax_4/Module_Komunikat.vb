''' <summary>
''' Builds and shows a modal red or green dialog with an error or information icon, a text label and
''' an OK button. The size comes from the label's measured text, OK then goes to the bottom-right
''' corner, and as AcceptButton it also answers Enter.
''' </summary>
Public Module Module_Komunikat
    Public Enum _Tlo
        Czerwone
        Zielone
    End Enum

    Public Enum _Ikona
        i
        x
    End Enum

    ' Modalne okno komunikatu w kolorze tła Tlo, z ikoną i tytułem; znak | w tekście łamie wiersz.
    Public Sub JK_Komunikat(Tlo As _Tlo, Ikona As _Ikona, Optional Tytul As String = "", Optional Tekst As String = "")
        Using Okno As New Form With {.Text = If(Tytul = "", Application.ProductName, Tytul), .FormBorderStyle = FormBorderStyle.FixedDialog,
                                     .BackColor = If(Tlo = _Tlo.Czerwone, Color.Red, Color.Green), .ForeColor = Color.White,
                                     .MinimizeBox = False, .MaximizeBox = False, .StartPosition = FormStartPosition.CenterScreen}
            Dim Obraz As New PictureBox With {.Image = If(Ikona = _Ikona.x, SystemIcons.Error, SystemIcons.Information).ToBitmap, .Location = New Point(12, 12), .Size = New Size(32, 32)}
            Dim Opis As New Label With {.Text = Tekst.Replace("|", vbCrLf), .Location = New Point(56, 12), .AutoSize = True, .UseMnemonic = False}
            Dim OK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .ForeColor = Color.Black, .BackColor = SystemColors.Control}
            Okno.Controls.AddRange({Obraz, Opis, OK})
            ' Example: a label 200 wide and 15 high gives width Max(300, 270) = 300 and height
            ' Max(44, 27) + OK.Height + 24, so 44 + 23 + 24 = 91 with the default button height.
            Okno.ClientSize = New Size(Math.Max(300, Opis.PreferredSize.Width + 70), Math.Max(44, Opis.PreferredSize.Height + 12) + OK.Height + 24)
            OK.Location = New Point(Okno.ClientSize.Width - OK.Width - 12, Okno.ClientSize.Height - OK.Height - 12)
            Okno.AcceptButton = OK
            Okno.ShowDialog()
        End Using
    End Sub
End Module
