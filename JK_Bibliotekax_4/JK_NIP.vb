Imports System.Text.RegularExpressions

Public Module JK_NIP
    ' Zostawia cyfry NIP-u i kod kraju z dwóch wielkich liter na początku: "PL 525-234-40-78" -> "PL5252344078", "\N" -> "".
    Public Function JK_NIP_usun_znaki(NIP As String) As String
        Dim Tekst As String = NIP.Trim
        Dim Kod As String = If(Tekst Like "[A-Z][A-Z]*", Tekst.Substring(0, 2), "")
        Return Kod & Regex.Replace(Tekst.Substring(Kod.Length), "[^0-9]", "")
    End Function
End Module
