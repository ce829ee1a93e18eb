Imports Microsoft.Win32

' Opcja dodatkowa programu, pokazywana w oknie konfiguracji.
Public Class JK_Parametr
    Public Nazwa As String
    Public Domyslna As String
    Public Opis As String
    Public Wartosci As String()
End Class

Public Class JK_Parametry
    Inherits List(Of JK_Parametr)

    Public Sub AddNew(Nazwa As String, Domyslna As String, Opis As String, Optional Wartosci As String() = Nothing)
        ' Any option with the same name is removed first, so names stay unique and a repeated
        ' AddNew replaces the old entry and moves it to the end, which is the order Form2 lists
        ' the rows in.
        RemoveAll(Function(p) p.Nazwa = Nazwa)
        Add(New JK_Parametr With {.Nazwa = Nazwa, .Domyslna = Domyslna, .Opis = Opis, .Wartosci = Wartosci})
    End Sub
End Class

' Ustawienia programu w rejestrze: HKCU\Software\JK\<program>.
Public Module JK_Rejestry
    Public MyApp_Par_Dodatkowe As New JK_Parametry

    Private Function Klucz() As String
        Return "Software\JK\" & Application.ProductName
    End Function

    ' Wartość z rejestru, inaczej wartość domyślna opcji, inaczej "".
    Public Function Rejestr_Odczytaj(Nazwa As String, Globalny As Boolean) As Object
        Using K = Registry.CurrentUser.OpenSubKey(Klucz())
            ' A key not created yet and a value not saved yet both fall through to the option's
            ' default; a name never registered through AddNew gives "".
            Dim Wartosc = If(K Is Nothing, Nothing, K.GetValue(Nazwa))
            If Wartosc IsNot Nothing Then Return Wartosc
        End Using
        Dim Opcja = MyApp_Par_Dodatkowe.Find(Function(p) p.Nazwa = Nazwa)
        Return If(Opcja Is Nothing, "", Opcja.Domyslna)
    End Function

    Public Sub Rejestr_Zapisz(Nazwa As String, Wartosc As Object, Globalny As Boolean)
        ' CreateSubKey opens the key or creates it, so the first save also works on a fresh
        ' profile.
        Using K = Registry.CurrentUser.CreateSubKey(Klucz())
            K.SetValue(Nazwa, Wartosc)
        End Using
    End Sub
End Module
