''' <summary>
''' Holds program-wide switches and, in oo, reports the current Err error to the targets the _Bledy_
''' flags pick: a product-named log in the temp folder, the status label of an open Form_Pusta, and
''' a red modal message, which is the only target on by default.
''' </summary>
Public Module JK_Module1
    Public _Wspolpraca_Z_Optima As Boolean
    Public _Wspolpraca_Z_Subiekt As Boolean
    Public _Czy_Jest_SQL As Boolean
    Public _Sprawdzac_Wersje As Boolean
    Public _Bledy_Do_Komunikatu As Boolean = True
    Public _Bledy_Do_Logu As Boolean
    Public _Bledy_Do_Statusu As Boolean

    ' Zgłasza przechwycony błąd (Err): w komunikacie, w pliku logu programu i na pasku stanu otwartego okna.
    Public Sub oo()
        Dim Opis As String = "Błąd " & Err.Number & ": " & Err.Description
        If _Bledy_Do_Logu Then
            IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetTempPath(), Application.ProductName & ".log"), Now.ToString & " " & Opis & vbCrLf)
        End If
        ' With no Form_Pusta open, Okno is Nothing and the status step is skipped.
        Dim Okno = Application.OpenForms.OfType(Of Form_Pusta).LastOrDefault
        If _Bledy_Do_Statusu AndAlso Okno IsNot Nothing Then Okno.TSL_Status.Text = Opis
        If _Bledy_Do_Komunikatu Then JK_Komunikat(_Tlo.Czerwone, _Ikona.x, "Błąd", Opis)
    End Sub
End Module
