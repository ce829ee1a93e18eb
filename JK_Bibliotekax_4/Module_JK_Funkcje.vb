Imports System.Security.Cryptography

Public Module Module_JK_Funkcje
    ' Tekst zakończony znakiem Znak (dopisywanym, gdy go brak).
    Public Function JK_LastChar(Tekst As String, Znak As String) As String
        Return If(Tekst.EndsWith(Znak), Tekst, Tekst & Znak)
    End Function

    ' Wartość domyślna w miejsce DBNull albo Nothing.
    Public Function JK_Null(Wartosc As Object, Domyslna As Object) As Object
        Return If(Wartosc Is Nothing OrElse IsDBNull(Wartosc), Domyslna, Wartosc)
    End Function

    ' Szyfruje tekst (AES, wynik w Base64).
    Public Function JK_Kr(Tekst As String, Szyfruj As Boolean) As String
        Using Szyfr = Aes.Create(), Skrot = SHA256.Create()
            Szyfr.Key = Skrot.ComputeHash(Text.Encoding.UTF8.GetBytes("JK_Bibliotekax_4"))
            Szyfr.IV = New Byte(15) {}
            Dim Bajty = Text.Encoding.UTF8.GetBytes(Tekst)
            Return Convert.ToBase64String(Szyfr.CreateEncryptor().TransformFinalBlock(Bajty, 0, Bajty.Length))
        End Using
    End Function
End Module
