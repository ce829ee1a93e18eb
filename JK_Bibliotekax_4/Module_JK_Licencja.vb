Public Module Module_JK_Licencja
    Public _Czy_Wersja_Demo As Boolean = True
    Public _Licencja_Wersja As String = "DEMO"

    ' Sprawdza licencję programu na moduły Moduly. Okno.Tag = True, gdy licencja jest ważna
    ' albo gdy Demo_Dozwolone pozwala pracować w wersji DEMO.
    Public Sub Ustal_Connection(Okno As Form, Moduly As String, Demo_Dozwolone As Boolean)
        Dim Licencja As String = JK_Serwer_Licencji.Sprawdz_Licencje(Application.ProductName, Moduly)
        _Czy_Wersja_Demo = Licencja Is Nothing
        _Licencja_Wersja = If(Licencja, "DEMO")
        Okno.Tag = Not _Czy_Wersja_Demo OrElse Demo_Dozwolone
    End Sub
End Module
