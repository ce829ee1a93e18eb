' Loads a sales report from a CSV or Excel file into a DataTable, shows a trimmed view of it in a
' grid, and writes the rows in a chosen date range as a JPK_VAT (3) XML file. Button_Wczytaj_Click
' picks the reader from the stored file-type option, cleans the buyer and seller NIP columns and
' builds the grid copy. Button_Zapisz_Click then calls Zapisz_PLIK, which reads the full
' _DataTable, not the grid copy. The two date pickers bound the export, and in demo mode they are
' pinned to days one to ten of a month. The _load flag keeps the picker handlers idle until
' Form1_Load has run.
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.module_jk_progres
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.Module_Komunikat
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.JK_Module1
Imports JK_Bibliotekax_4.Module_Dzienniki_VAT
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.JK_NIP
Imports JK_Bibliotekax_4.Module_Eksport_XML
Imports JK_Bibliotekax_4.JK_Pesel
Imports JK_Bibliotekax_4.Module_Gus
Imports JK_Bibliotekax_4.Module_KONTRAHENT_OPIS
Imports System.IO

Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta
    Dim JK_Progres As New JK_Bibliotekax_4.JK_Progress
    Public GenerujDokumenty_BLAD As Boolean = False
    ''' <summary>
    ''' Stays True until the end of Form1_Load, so the DateTimePicker handlers skip their
    ''' adjustments while the form is being built.
    ''' </summary>
    Public _load As Boolean = True
    Dim _Dokumenty As New DataTable

    ''' <summary>
    ''' Holds every column of the last loaded file. The grid only gets a copy reduced to nine
    ''' columns, and Zapisz_PLIK reads columns such as vendor, address and vat_rate straight from
    ''' this table.
    ''' </summary>
    Public _DataTable As New DataTable

    ''' <summary>
    ''' Taken from the dialog's SafeFileName after loading and embedded in the name of the XML file
    ''' that Zapisz_PLIK writes.
    ''' </summary>
    Private pierwotna_nazwa_Pliku As String
    Public pom_TYP_PLIKU As String = ""
    ''' <summary>
    ''' Cached once in Form1_Load from the stored option. Wczytaj_PLIK uses it both to trim each
    ''' line and as the FORMAT delimiter of the text driver.
    ''' </summary>
    Public CSV_rozdzielane_znakiem As String = ""
    Public Sub New()
        ' Wywołanie jest wymagane przez projektanta.
        InitializeComponent()
        ' Opcje Dodatkowe
        MyApp_Par_Dodatkowe.AddNew("Obsługa plików <CSV/XLS>", "XLS", "", New String() {"CSV", "XLS"})
        ' The option names registered here are the same keys that Rejestr_Odczytaj reads back in
        ' Form1_Load, Button_Wczytaj_Click and Wczytaj_PLIK, so renaming one side alone breaks the
        ' lookup.
        MyApp_Par_Dodatkowe.AddNew("CSV rozdzielane znakiem", ",", "")
        MyApp_Par_Dodatkowe.AddNew("Czy wiersz jest otaczany cudzysłowiem <Tak/Nie>", "Nie", "", New String() {"Tak", "Nie"})
        JK_Dodaj_Handler_MouseEnter_Leave(Me)
        '
        ' Inicjuj System
        '
        _Wspolpraca_Z_Optima = False
        _Wspolpraca_Z_Subiekt = False
        _Czy_Jest_SQL = False
        _Sprawdzac_Wersje = False
        _Bledy_Do_Komunikatu = False
        _Bledy_Do_Logu = True
        _Bledy_Do_Statusu = True
        Ustal_Connection(Me, "KB;KP", True)
        ' Ustal_Connection is given the form and leaves its result in Me.Tag. When Tag is False,
        ' End stops the whole process before the form is shown.
        If Me.Tag = False Then
            End
        End If
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim Wer As Object = _Czy_Wersja_Demo
        ' Ustaw kod do formowania SN
        SS_Dolny.Visible = True
        SS_Gorny.Visible = True
        Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString & 12345, True), True), False)
        Me.Text = "UBER 2 JPK VAT" + " [" + _Licencja_Wersja + " ver." + My.Application.Info.Version.ToString + "]"

        If _Czy_Wersja_Demo = True Then
            JK_Komunikat(_Tlo.Czerwone, _Ikona.i, , "||Wersja DEMO eksportuje dokumenty od pierwszego dnia miesiąca do dziesiątego (01 do 10)!")
        End If
        ' The separator is read only here, so a changed option takes effect the next time the form
        ' loads.
        CSV_rozdzielane_znakiem = Rejestr_Odczytaj("CSV rozdzielane znakiem", False).ToString.Trim
        _load = False
        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub

    Sub Konfiguracja_Call()
        Dim F As New Form2()
        F.ShowDialog(Me)
    End Sub

    Private Sub Button_Wczytaj_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj.Click


        ' The stored option decides the reader; anything other than "CSV", including an empty
        ' value, takes the Excel path.
        If Rejestr_Odczytaj("Obsługa plików <CSV/XLS>", False).ToString.Trim.ToUpper = "CSV" Then
            pom_TYP_PLIKU = "CSV"
            Wczytaj_PLIK()
            For Each r As DataRow In _DataTable.Rows
                ' In VB "\N" is the literal two characters backslash and N, not an escape, so this
                ' removes that marker text from business names.
                If Not IsDBNull(r("biz_name")) Then r("biz_name") = r("biz_name").ToString.Replace("\N", "")
                r("c_nip") = JK_NIP_usun_znaki(r("c_nip") & "")
                r("v_nip") = JK_NIP_usun_znaki(r("v_nip") & "")
                ' Commits each cleaned row so the table carries no pending edits. DoEvents keeps
                ' the window responsive during long files.
                r.AcceptChanges()
                Application.DoEvents()
            Next
        Else
            pom_TYP_PLIKU = "XLS"
            Wczytaj_PLIK_UBER_xls()
            For Each r As DataRow In _DataTable.Rows
                If Not IsDBNull(r("biz_name")) Then r("biz_name") = r("biz_name").ToString.Replace("\N", "")
                ' In the Excel path c_nip is replaced only when cleaning leaves something
                ' non-blank, so a value that cleans to nothing keeps its raw text. The next check
                ' then blanks a literal "\N".
                If JK_NIP_usun_znaki(r("c_nip") & "").Trim <> "" Then
                    r("c_nip") = JK_NIP_usun_znaki(r("c_nip") & "")
                End If
                If (r("c_nip") & "").ToString.Trim = "\N" Then
                    r("c_nip") = ""
                End If

                ' v_nip is always replaced by its cleaned form, then blanked if it still reads
                ' "\N".
                r("v_nip") = JK_NIP_usun_znaki(r("v_nip") & "")

                If (r("v_nip") & "").ToString.Trim = "\N" Then
                    r("v_nip") = ""
                End If

                r.AcceptChanges()
                Application.DoEvents()
            Next
        End If
        pierwotna_nazwa_Pliku = OpenFileDialog1.SafeFileName


        'DataTable
        Dim aDT As DataTable = _DataTable.Copy()
        ' The loop runs backwards so that removing a column does not shift the index of columns
        ' still to be visited. Any column not among the nine names below is dropped from the grid
        ' copy.
        For i = aDT.Columns.Count - 1 To 0 Step -1
            Dim nazwa_kolumny As String = aDT.Columns(i).ColumnName.ToUpper
            ' Column names are matched in upper case, so the header casing in the source file does
            ' not matter.
            Select Case nazwa_kolumny
                Case "invoice_number".ToUpper
                Case "issue_date".ToUpper
                Case "c_nip".ToUpper
                Case "biz_name".ToUpper
                Case "firstname".ToUpper
                Case "lastname".ToUpper
                Case "net_value".ToUpper
                Case "vat_value".ToUpper
                Case "gross_value".ToUpper
                Case Else
                    aDT.Columns.Remove(aDT.Columns(i).ColumnName)
            End Select
        Next
        aDT.AcceptChanges()
        DGV_Dok.Visible = False
        DGV_Dok.AutoGenerateColumns = False
        JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

        DGV_Dok.Visible = False
        DGV_Dok.DataSource = Nothing
        Application.DoEvents()
        DGV_Dok.DataSource = aDT
        Application.DoEvents()
        ' DGV_Dok_Kontrahent is a designer column. AutoGenerateColumns is off, so only designer
        ' columns bound to the kept fields are shown.
        DGV_Dok.Columns("DGV_Dok_Kontrahent").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Application.DoEvents()
        DGV_Dok.Visible = True
        DGV_Dok.Refresh()
        JK_Progres_Ukryj(JK_Progres)
    End Sub
    Private Sub Wczytaj_PLIK_UBER_xls()
        Button_Zapisz.Text = "Rozpocznij import"
        _DataTable = New DataTable()
        Button_Zapisz.Enabled = False

        OpenFileDialog1.Filter = "Excel 2007|*.xlsx|Excel 97-2003|*.xls"

        OpenFileDialog1.FileName = "*.xlsx"
        OpenFileDialog1.ShowDialog()
        Me.Refresh()
        ' An unchanged "*.xls" or "*.xlsx" FileName means the dialog was closed without picking a
        ' file. Nothing is loaded then, and the button stays disabled from the lines above.
        If OpenFileDialog1.FileName = "*.xls" Or OpenFileDialog1.FileName = "*.xlsx" Then
        Else
            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
            Try
                Dim connectionString As String
                ' Plik Excell XLS
                connectionString = "Provider=Microsoft.ACE.OLEDB.12.0;" &
                "Data Source=" & OpenFileDialog1.FileName & ";" &
                      "Extended Properties='Excel 12.0;HDR=YES;IMEX=1;';"
                ' Only the sheet named Sheet1 is read. A workbook without it raises an error that
                ' the Catch below reports.
                Dim query As String = "SELECT * FROM [Sheet1$]"

                ' Draw data                
                Dim connection As OleDb.OleDbConnection = New OleDb.OleDbConnection(connectionString)
                connection.Open()
                Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(query, connection)
                Dim da As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(cmd)
                da.Fill(_DataTable)
                da.Dispose()
                cmd.Dispose()
                connection.Close()
                connection.Dispose()
                ' The button is enabled only after a successful fill and shows the row count. On
                ' failure it keeps its plain text and stays disabled.
                Button_Zapisz.Text = "Rozpocznij import, liczba faktur + paragonów: " & _DataTable.Rows.Count
                Button_Zapisz.Refresh()
                Button_Zapisz.Enabled = True
                My.Application.DoEvents()
            Catch ex As Exception
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo.Czerwone, _Ikona.x, "Błąd", ex.Message)
                Button_Zapisz.Text = "Rozpocznij import"
            End Try
            JK_Progres_Ukryj(JK_Progres)
        End If
    End Sub

    Private Sub Wczytaj_PLIK()
        Button_Zapisz.Text = "Rozpocznij import"
        _DataTable = New DataTable()
        Button_Zapisz.Enabled = False

        OpenFileDialog1.Filter = "Plik CSV|*.csv"
        OpenFileDialog1.FileName = "*.csv"
        OpenFileDialog1.ShowDialog()
        Me.Refresh()

        ' An unchanged "*.csv" FileName means the dialog was cancelled, so nothing is loaded.
        If OpenFileDialog1.FileName <> "*.csv" Then
            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
            Try
                Dim f_name As String = OpenFileDialog1.FileName
                Dim f_csv As New StreamReader(f_name)
                ' The cleaned copy is written next to the source as "New_" plus the file name. The
                ' query below selects that file by name, and it is deleted afterwards.
                f_name = Replace(OpenFileDialog1.FileName, OpenFileDialog1.SafeFileName, "New_" & OpenFileDialog1.SafeFileName)
                Dim b_csv As New StreamWriter(f_name)
                Dim wiersz As String = ""
                Dim czy_cudzyslow As Boolean = Rejestr_Odczytaj("Czy wiersz jest otaczany cudzysłowiem <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK"
                Try
                    ' Each source line is cleaned and written to the copy, ending when ReadLine
                    ' returns Nothing. Any read or write error also ends the loop silently, and
                    ' the partly written copy is still queried.
                    Do
                        wiersz = f_csv.ReadLine
                        If IsNothing(wiersz) Then
                            Exit Do
                        End If
                        ' Up to two trailing separators are removed.
                        If Strings.Right(wiersz, 1) = CSV_rozdzielane_znakiem Then wiersz = Mid(wiersz, 1, wiersz.Length - 1)
                        If Strings.Right(wiersz, 1) = CSV_rozdzielane_znakiem Then wiersz = Mid(wiersz, 1, wiersz.Length - 1)
                        ' With the quote option on and a leading quote, the quote is dropped, a
                        ' quote directly before two separators is removed, and doubled quotes
                        ' become single. Example with ",": "a,b""c" -> a,b""c" -> a,b"c" -> a,b"c
                        ' after the trailing-quote check below.
                        If czy_cudzyslow = True Then
                            If Mid(wiersz, 1, 1) = """" Then
                                wiersz = Mid(wiersz, 2)
                                wiersz = wiersz.Replace("""" & CSV_rozdzielane_znakiem & CSV_rozdzielane_znakiem, CSV_rozdzielane_znakiem & CSV_rozdzielane_znakiem)
                                wiersz = wiersz.Replace("""""", """")
                            End If
                        End If
                        ' A trailing quote is removed whether or not the quote option is on.
                        If Strings.Right(wiersz, 1) = """" Then wiersz = Mid(wiersz, 1, wiersz.Length - 1)
                        b_csv.WriteLine(wiersz)
                        b_csv.Flush()
                        My.Application.DoEvents()
                    Loop While True
                Catch ex As Exception

                End Try
                ' Both streams are closed before the driver opens the folder, so the copy is
                ' complete on disk and not locked.
                f_csv.Close()
                f_csv = Nothing

                b_csv.Close()
                b_csv = Nothing

                ' The Text driver takes the folder as Data Source and the file as the table.
                ' HDR=Yes uses the first line as column names, FORMAT gives the separator set in the
                ' options, and CharacterSet=65001 reads UTF-8.
                Dim ConnText As String = "Provider=Microsoft.ACE.OLEDB.12.0;" & _
                "Data Source=" & f_name.Replace("New_" & OpenFileDialog1.SafeFileName, "") & ";Extended Properties=""Text;HDR=Yes;IMEX=1;FORMAT=Delimited(" & CSV_rozdzielane_znakiem & ");CharacterSet=65001"""
                'Wczytuje plik po słowie 
                Dim SqlText As String = "SELECT " & CStr(IIf(_Czy_Wersja_Demo = True, " TOP  10 ", "")) & " * FROM ["
                ' In demo mode the query adds TOP 10, so only the first ten data rows of the CSV
                ' are loaded.
                SqlText = SqlText & "New_" & OpenFileDialog1.SafeFileName & "] "
                Dim conn As OleDb.OleDbConnection = New OleDb.OleDbConnection(ConnText)
                conn.Open()
                Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(SqlText, conn)
                Dim da As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(cmd)
                da.Fill(_DataTable)
                da.Dispose()
                cmd.Dispose()
                conn.Close()
                conn.Dispose()

                Try
                    ' A failed delete of the copy is caught here and does not stop the load.
                    File.Delete(f_name)
                Catch ex As Exception
                    oo()
                End Try

                Button_Zapisz.Text = "Rozpocznij import, liczba faktur + paragonów: " & _DataTable.Rows.Count
                Button_Zapisz.Refresh()
                Button_Zapisz.Enabled = True
                My.Application.DoEvents()
            Catch ex As Exception
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo.Czerwone, _Ikona.x, "Błąd", ex.Message)
                Button_Zapisz.Text = "Rozpocznij import"
            End Try
            JK_Progres_Ukryj(JK_Progres)
        End If
    End Sub

    Private Sub DGV_Dok_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DGV_Dok.CellClick
    End Sub

    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click
        Zapisz_PLIK()
    End Sub


    Private Sub Wczytaj_Dane()

    End Sub

    Private Sub DateTimePicker1_ValueChanged(sender As Object, e As EventArgs) Handles DateTimePicker1.ValueChanged
        If _load Then

        Else
            If _Czy_Wersja_Demo = True Then
                ' In demo mode any change moves the start to the first of its month and the end to
                ' the tenth of that same month. Format yields a string that is converted back to
                ' Date in the current culture.
                DateTimePicker1.Value = Format(DateTimePicker1.Value, "yyyy-MM-01")
                DateTimePicker2.Value = Format(DateTimePicker1.Value, "yyyy-MM-10")
            End If

            ' Keeps the range ordered: an end earlier than the start is raised to the start.
            ' Setting DateTimePicker2 here fires its own handler, which re-checks the same values
            ' and changes nothing more.
            If DateTimePicker1.Value > DateTimePicker2.Value Then
                DateTimePicker2.Value = DateTimePicker1.Value
            End If
        End If
    End Sub

    Private Sub DateTimePicker2_ValueChanged(sender As Object, e As EventArgs) Handles DateTimePicker2.ValueChanged
        If _load Then
        Else
            If _Czy_Wersja_Demo = True Then
                DateTimePicker1.Value = Format(DateTimePicker1.Value, "yyyy-MM-01")
                DateTimePicker2.Value = Format(DateTimePicker1.Value, "yyyy-MM-10")
            End If
            ' Same rule as the start-date handler, so the range is corrected whichever picker the
            ' user moves.
            If DateTimePicker1.Value > DateTimePicker2.Value Then
                DateTimePicker2.Value = DateTimePicker1.Value
            End If
        End If
    End Sub
    Private Sub Zapisz_PLIK()

        ' Of these seller fields only v_nip and v_firstname reach the XML. The others are read
        ' from the first row but not written.
        Dim v_nip As String = "", v_name As String = "", v_firstname As String = "", v_lastname As String = "", v_address As String = "", v_city As String = ""

        ' Seller data is read from the first row.
        ' The NIP keeps only what follows the first "PL", where there is one.
        v_nip = Mid(_DataTable.Rows(0)("v_nip").ToString, If(InStr(_DataTable.Rows(0)("v_nip").ToString, "PL") > 0, InStr(_DataTable.Rows(0)("v_nip").ToString, "PL") + 2, 1))
        v_name = _DataTable.Rows(0)("vendor")
        v_firstname = _DataTable.Rows(0)("vendor")
        v_lastname = ""
        ' City is read by column position 11, not by name, so it depends on the column order of
        ' the loaded file.
        v_city = _DataTable.Rows(0)(11)
        v_address = _DataTable.Rows(0)("address")
        Dim warehouse_id As String = "All"
        Dim warehouse_name As String = "Wszystkie magazyny"
        Dim GenTime As String = ""

        Dim sDate As String = Format(DateTimePicker1.Value, "yyyy-MM-dd")
        Dim eDate As String = Format(DateTimePicker2.Value, "yyyy-MM-dd")

        Dim NazwaSystemu As String = My.Application.Info.AssemblyName & "_v" & My.Application.Info.Version.ToString


        ' Select with no filter returns every row as an array. The export loop walks this snapshot
        ' in table order.
        Dim wiersze As DataRow() = _DataTable.Select
        ' FBD - Wybierz miejsce zapisu
        Dim FD As New FolderBrowserDialog

        If FD.ShowDialog = DialogResult.OK Then
            Dim kodowanie_XML As System.Text.Encoding
            ' The form is disabled for the export and re-enabled on both the success and the error
            ' path below.
            Me.Enabled = False
            JK_Progres.Label.Text = "Eksport dokumentów..."
            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
            kodowanie_XML = System.Text.Encoding.GetEncoding("UTF-8")
            ' The file goes to the chosen folder with a name built from the source file name and
            ' the current time to the second, so repeated exports do not overwrite each other.
            ' False means a new file is created rather than appended.
            Dim p_ As New IO.StreamWriter(JK_LastChar(FD.SelectedPath, "\") + "Plik " + pierwotna_nazwa_Pliku + " eksport dnia " + Format(Now(), "yyyy-MM-dd HH-mm-ss") + ".xml", False, kodowanie_XML)
            Try
                p_.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
                p_.WriteLine("<tns:JPK xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:tns=""http://jpk.mf.gov.pl/wzor/2017/11/13/1113/"" xmlns:etd=""http://crd.gov.pl/xml/schematy/dziedzinowe/mf/2016/01/25/eD/DefinicjeTypy/"">")
                p_.WriteLine("<tns:Naglowek>")
                p_.WriteLine("<tns:KodFormularza wersjaSchemy=""1-1"" kodSystemowy=""JPK_VAT (3)"">JPK_VAT</tns:KodFormularza>")
                p_.WriteLine("<tns:WariantFormularza>3</tns:WariantFormularza>")
                p_.WriteLine("<tns:CelZlozenia>0</tns:CelZlozenia>")
                ' In the .NET custom format the "T" is copied as a literal, giving the date-time
                ' separator that the JPK header uses.
                p_.WriteLine("<tns:DataWytworzeniaJPK>" + Format(Now(), "yyyy-MM-ddTHH:mm:ss") & "</tns:DataWytworzeniaJPK>")
                p_.WriteLine("<tns:DataOd>" + sDate + "</tns:DataOd>")
                p_.WriteLine("<tns:DataDo>" + eDate + "</tns:DataDo>")
                ' The system name combines a fixed label with the assembly name and version built
                ' above.
                p_.WriteLine("<tns:NazwaSystemu>Comarch ERP Optima (" + NazwaSystemu + ")</tns:NazwaSystemu>")
                p_.WriteLine("</tns:Naglowek>")
                p_.WriteLine("<tns:Podmiot1>")
                ' Spaces and dashes are removed first. If the first two characters are not
                ' numeric, such as a country prefix, they are dropped. Example: "DE-12 3" ->
                ' "DE123" -> "123".
                p_.WriteLine("<tns:NIP>" + CStr(IIf(Not IsNumeric(Mid(v_nip.Replace(" ", "").Replace("-", ""), 1, 2)), Mid(v_nip.Replace(" ", "").Replace("-", ""), 3, 50), v_nip.Replace(" ", "").Replace("-", ""))) + "</tns:NIP>")
                p_.WriteLine("<tns:PelnaNazwa>" + Security.SecurityElement.Escape(v_firstname.Trim) + "</tns:PelnaNazwa>")
                p_.WriteLine("</tns:Podmiot1>")
                Dim LiczbaWierszySprzedazy As Integer = 0
                Dim PodatekNalezny As Double = 0
                Dim LiczbaWierszyZakupu As Integer = 0
                Dim PodatekNaliczony As Double = 0

                For Each r In wiersze
                    Dim r_issue_date As Date
                    Try
                        ' Parses the first 10 characters of issue_date using the current culture. The
                        ' fallback handles a value that is already a Date, e.g. from Excel. If both
                        ' fail, the export stops with an error.
                        r_issue_date = Mid(r("issue_date").ToString, 1, 10)
                    Catch ex As Exception
                        oo()
                        Try
                            r_issue_date = r("issue_date")
                        Catch ex2 As Exception
                            Throw New Exception("Błędny format daty!||Data: " & r("issue_date") & "||Przerywam pracę!")
                        End Try
                    End Try

                    Dim PomijajPozycje As Boolean = False
                    ' With the checkbox ticked, a row whose c_nip is blank after removing spaces
                    ' and dashes is left out. The button text counts such rows as receipts.
                    If CheckBox_PomijajParagony.Checked = True And r("c_nip").ToString.Replace(" ", "").Replace("-", "").Trim = "" Then
                        PomijajPozycje = True
                    End If

                    ' Wg Daty Sprzedazy
                    If PomijajPozycje = False Then
                        ' A row is skipped only when both net_value and vat_value are null. If
                        ' just one is null, it goes on to the checks below.
                        If Not (IsDBNull(r("net_value")) And IsDBNull(r("vat_value"))) Then
                            ' Both tests act on text: net_value must sort after "0" as a string,
                            ' and vat_value must not be blank.
                            If r("net_value").ToString.Trim > "0" And r("vat_value").ToString.Trim <> "" Then
                                ' Dates are compared as "yyyy-MM-dd" strings, which sort like the
                                ' dates themselves. The end bound gets the suffix " 99:99:99", so
                                ' a row dated on the end day is a prefix of the bound and sorts
                                ' before it, which makes the end day inclusive.
                                If Format(r_issue_date, "yyyy-MM-dd") >= sDate And Format(r_issue_date, "yyyy-MM-dd") <= Format(CDate(eDate), "yyyy-MM-dd 99:99:99") Then
                                    JK_Progres.Label.Text = "Eksport dokumentu: " & r("invoice_number")
                                    Application.DoEvents()
                                    LiczbaWierszySprzedazy += 1
                                    p_.WriteLine("<tns:SprzedazWiersz>")
                                    p_.WriteLine("<tns:LpSprzedazy>" + LiczbaWierszySprzedazy.ToString + "</tns:LpSprzedazy>")
                                    ' The buyer number is c_nip without spaces, dashes and a fixed
                                    ' prefix. If nothing remains, the element holds "brak".
                                    p_.WriteLine("<tns:NrKontrahenta>" + CStr(IIf(r("c_nip").ToString.Replace(" ", "").Replace("-", "").Replace("pol-nip" + ChrW(3) + "NIP" + ChrW(3) + "PL", "").Trim = "", "brak", r("c_nip").ToString.Replace(" ", "").Replace("-", "").Replace("pol-nip" + ChrW(3) + "NIP" + ChrW(3) + "PL", "").Trim)) + "</tns:NrKontrahenta>")
                                    ' "&" is replaced by a space, and the text is escaped to keep the
                                    ' file well-formed.
                                    p_.WriteLine("<tns:NazwaKontrahenta>" + Security.SecurityElement.Escape((r("biz_name").ToString.Replace("\N", "") + " " & r("firstname") & " " & r("lastname")).ToString.Trim.Replace("&", " ")) + "</tns:NazwaKontrahenta>")
                                    If r.Table.Columns.Contains("city") And r.Table.Columns.Contains("address1") Then
                                        ' When the file has city and address1 columns, the address
                                        ' is built from column 20 by position, city, address1 and
                                        ' address2. Otherwise address and address2 are used.
                                        p_.WriteLine("<tns:AdresKontrahenta>" & Security.SecurityElement.Escape((r(20).ToString.Trim + " " + r("city").ToString.Trim + "," & r("address1") & " " & r("address2")).Trim.Replace("&", " ")) & "</tns:AdresKontrahenta>")
                                    Else
                                        p_.WriteLine("<tns:AdresKontrahenta>" & Security.SecurityElement.Escape((r("address").ToString.Trim + "," & r("address2")).Trim.Replace("&", " ")) & "</tns:AdresKontrahenta>")
                                    End If
                                    ' Appending "" turns a DBNull invoice number into an empty
                                    ' string before escaping.
                                    p_.WriteLine("<tns:DowodSprzedazy>" & Security.SecurityElement.Escape(r("invoice_number") & "") & "</tns:DowodSprzedazy>")
                                    p_.WriteLine("<tns:DataWystawienia>" + Format(r_issue_date, "yyyy-MM-dd") + "</tns:DataWystawienia>")
                                    p_.WriteLine("<tns:DataSprzedazy>" & Format(r_issue_date, "yyyy-MM-dd") & "</tns:DataSprzedazy>")
                                    ' vat_rate is a fraction with "." turned into "," before CDbl, so
                                    ' parsing relies on a comma decimal culture. Example: "0.23" ->
                                    ' 0,23 -> 23 -> K_19/K_20. A rate matching no Case stops the export
                                    ' with an error.
                                    Select Case CInt(CDbl(IIf((r("vat_rate") & "").ToString.Replace(".", ",").Trim = "", 0, (r("vat_rate") & "").ToString.Replace(".", ","))) * 100)
                                        Case 0
                                            ' Zero-rate rows write only the net amount in K_13,
                                            ' with no tax element. Each amount is rounded to two
                                            ' places away from zero, then written with "." as the
                                            ' decimal mark.
                                            p_.WriteLine("<tns:K_13>" + Math.Round(CDbl(JK_Null(r("net_value"), 0).ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") + "</tns:K_13>")

                                        Case 5
                                            p_.WriteLine("<tns:K_15>" + Math.Round(CDbl(JK_Null(r("net_value"), 0).ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") + "</tns:K_15>")
                                            p_.WriteLine("<tns:K_16>" + Math.Round(CDbl(JK_Null(r("vat_value"), 0).ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") + "</tns:K_16>")
                                        Case 7, 8
                                            p_.WriteLine("<tns:K_17>" + Math.Round(CDbl(JK_Null(r("net_value"), 0).ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") + "</tns:K_17>")
                                            p_.WriteLine("<tns:K_18>" + Math.Round(CDbl(JK_Null(r("vat_value"), 0).ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") + "</tns:K_18>")

                                        Case 22, 23
                                            p_.WriteLine("<tns:K_19>" + Math.Round(CDbl(JK_Null(r("net_value"), 0).ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") + "</tns:K_19>")
                                            p_.WriteLine("<tns:K_20>" + Math.Round(CDbl(JK_Null(r("vat_value"), 0).ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") + "</tns:K_20>")
                                        Case Else
                                            Throw New Exception("Nieobsługiwana stawka VAT: " & r("vat_rate"))
                                    End Select
                                    ' Added for every exported row. The control total is a sum of values
                                    ' already rounded to 2 places.
                                    PodatekNalezny = PodatekNalezny + Math.Round(CDbl(JK_Null(r("vat_value"), 0).ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero)
                                    p_.WriteLine("</tns:SprzedazWiersz>")
                                    p_.Flush()
                                End If
                            End If
                        End If
                    End If
                Next
                ' The control block is written only when at least one row was exported. An empty
                ' range gives a file with the header and seller data only.
                If LiczbaWierszySprzedazy > 0 Then
                    p_.WriteLine("<tns:SprzedazCtrl>")
                    p_.WriteLine("<tns:LiczbaWierszySprzedazy>" + LiczbaWierszySprzedazy.ToString + "</tns:LiczbaWierszySprzedazy>")
                    p_.WriteLine("<tns:PodatekNalezny>" + Math.Round(PodatekNalezny, 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") + "</tns:PodatekNalezny>")
                    p_.WriteLine("</tns:SprzedazCtrl>")
                End If
                p_.WriteLine("</tns:JPK>")
                p_.Flush()
                p_.Close()
                JK_Progres_Ukryj(JK_Progres)
                ' After a successful export the button is disabled, so exporting again requires
                ' loading a file again.
                Button_Zapisz.Enabled = False
                Me.Enabled = True
                JK_Komunikat(_Tlo.Zielone, _Ikona.i, , "||Zakończono eksport dokumentów.||Dokumenty zapisano w " + JK_LastChar(FD.SelectedPath, "\"))
            Catch ex As Exception
                ' A failed export closes the file, gives the form back and reports the error.
                p_.Close()
                JK_Progres_Ukryj(JK_Progres)
                Me.Enabled = True
                JK_Komunikat(_Tlo.Czerwone, _Ikona.x, "Błąd", ex.Message)
            End Try
        End If

    End Sub

    Private Sub DGV_Dok_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DGV_Dok.CellContentClick

    End Sub
End Class
