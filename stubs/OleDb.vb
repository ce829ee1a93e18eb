' STAND-IN for the OLE DB provider Microsoft.ACE.OLEDB.12.0 (Windows only), through which Form1 reads
' workbooks and CSV files. This Namespace OleDb lies in the program's root namespace, so Form1's
' OleDb.OleDbConnection finds it before System.Data.OleDb. It reads what the connection string and
' "SELECT [TOP n] * FROM [table]" name: "Excel 12.0" (Data Source = the workbook, [Sheet1$] = the sheet,
' read by ExcelDataReader) or "Text" (Data Source = the folder, [file] = the CSV file in it, read by
' TextFieldParser; FORMAT=Delimited(x) splits on x, else on commas). The first row holds the column
' names (HDR=Yes); an empty cell is DBNull; a column keeps its values' type when they all share one,
' else it is text (IMEX=1).
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports ExcelDataReader
Imports Microsoft.VisualBasic.FileIO

Namespace OleDb
    Public Class OleDbConnection
        Friend ReadOnly Ustawienia As New DbConnectionStringBuilder
        Friend ReadOnly Wlasciwosci As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(connectionString As String)
            Ustawienia.ConnectionString = connectionString
            For Each Para In Regex.Split(Ustawienia("Extended Properties").ToString, ";(?![^(]*\))")
                Dim Czesci = Para.Split("="c)
                Wlasciwosci(Czesci(0).Trim) = If(Czesci.Length > 1, Czesci(1).Trim, "")
            Next
        End Sub

        Friend ReadOnly Property Zrodlo As String
            Get
                Return Ustawienia("Data Source").ToString
            End Get
        End Property

        Public Sub Open()
            If Not (IO.File.Exists(Zrodlo) OrElse IO.Directory.Exists(Zrodlo)) Then
                Throw New IO.FileNotFoundException("Nie znaleziono pliku: " & Zrodlo)
            End If
        End Sub

        Public Sub Close()
        End Sub

        Public Sub Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Friend ReadOnly Zapytanie As String
        Friend ReadOnly Polaczenie As OleDbConnection

        Public Sub New(sql As String, connection As OleDbConnection)
            Zapytanie = sql
            Polaczenie = connection
        End Sub

        Public Sub Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly Polecenie As OleDbCommand

        Public Sub New(command As OleDbCommand)
            Polecenie = command
        End Sub

        Public Function Fill(Tabela As DataTable) As Integer
            Dim Zapytanie = Regex.Match(Polecenie.Zapytanie, "^\s*SELECT\s+(?:TOP\s+(\d+)\s+)?\*\s+FROM\s+\[(.+)\]\s*$", RegexOptions.IgnoreCase)
            Dim Polaczenie = Polecenie.Polaczenie
            Dim Wiersze = If(Polaczenie.Wlasciwosci.ContainsKey("Text"),
                             Czytaj_CSV(IO.Path.Combine(Polaczenie.Zrodlo, Zapytanie.Groups(2).Value), Polaczenie.Wlasciwosci("CharacterSet"), Regex.Match(Polaczenie.Wlasciwosci("FORMAT"), "^Delimited\((.+)\)$").Groups(1).Value),
                             Czytaj_Arkusz(Polaczenie.Zrodlo, Zapytanie.Groups(2).Value.TrimEnd("$"c)))
            Dim Naglowek = Wiersze(0)
            Dim Dane = Wiersze.Skip(1).Take(If(Zapytanie.Groups(1).Success, CInt(Zapytanie.Groups(1).Value), Integer.MaxValue)).ToList
            For k = 0 To Naglowek.Length - 1
                Dim Kolumna = k
                Dim Typy = Dane.Select(Function(w) If(Kolumna < w.Length, w(Kolumna), Nothing)).Where(Function(v) v IsNot Nothing).Select(Function(v) v.GetType).Distinct.ToList
                Tabela.Columns.Add(If(Naglowek(k) Is Nothing, "F" & (k + 1), Naglowek(k).ToString), If(Typy.Count = 1, Typy(0), GetType(String)))
            Next
            For Each w In Dane
                Dim Wiersz = Tabela.NewRow
                For k = 0 To Math.Min(w.Length, Naglowek.Length) - 1
                    If w(k) IsNot Nothing Then Wiersz(k) = If(Tabela.Columns(k).DataType Is GetType(String), w(k).ToString, w(k))
                Next
                Tabela.Rows.Add(Wiersz)
            Next
            Return Dane.Count
        End Function

        Private Shared Function Czytaj_Arkusz(Plik As String, Arkusz As String) As List(Of Object())
            Using Strumien = IO.File.Open(Plik, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite), Czytnik = ExcelReaderFactory.CreateReader(Strumien)
                Do
                    If Czytnik.Name = Arkusz Then
                        Dim Wiersze As New List(Of Object())
                        While Czytnik.Read()
                            Wiersze.Add(Enumerable.Range(0, Czytnik.FieldCount).Select(Function(k) If(IsDBNull(Czytnik.GetValue(k)), Nothing, Czytnik.GetValue(k))).ToArray)
                        End While
                        Return Wiersze
                    End If
                Loop While Czytnik.NextResult()
            End Using
            Throw New ArgumentException("Nie znaleziono arkusza '" & Arkusz & "' w pliku " & Plik)
        End Function

        Private Shared Function Czytaj_CSV(Plik As String, Kodowanie As String, Separator As String) As List(Of Object())
            Dim Wiersze As New List(Of Object())
            Using Parser As New TextFieldParser(Plik, Text.Encoding.GetEncoding(CInt(Kodowanie)))
                Parser.SetDelimiters(If(Separator = "", ",", Separator))
                Parser.HasFieldsEnclosedInQuotes = True
                While Not Parser.EndOfData
                    Wiersze.Add(Parser.ReadFields().Select(Function(p) If(p = "", Nothing, CObj(p))).ToArray)
                End While
            End Using
            Return Wiersze
        End Function

        Public Sub Dispose()
        End Sub
    End Class
End Namespace
