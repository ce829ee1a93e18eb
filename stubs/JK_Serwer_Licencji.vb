' STAND-IN for the maker's licence server, which cannot be had here. It refuses every request:
' no program, module, key, setting or date gets a licence, so the program always runs as DEMO.
Public Class JK_Serwer_Licencji
    ' The licensed version for the program's modules, or Nothing when the licence is refused.
    Public Shared Function Sprawdz_Licencje(Program As String, Moduly As String) As String
        Return Nothing
    End Function
End Class
