Public Module JK_Funkcje_Graficzne
    ' Przycisk pod myszą pokazuje ramkę FlatAppearance.BorderColor; po zjechaniu myszy wraca do wyglądu standardowego.
    Public Sub JK_Dodaj_Handler_MouseEnter_Leave(Kontrolka As Control)
        For Each c As Control In Kontrolka.Controls
            If TypeOf c Is Button Then
                AddHandler c.MouseEnter, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Flat
                AddHandler c.MouseLeave, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Standard
            End If
            JK_Dodaj_Handler_MouseEnter_Leave(c)
        Next
    End Sub
End Module
