Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_UBER2JPK_VAT
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives Form1 end to end through Pomocnik: each test starts the program, queues answers for the
''' dialogs it expects, then checks the grid, the export button, the exported XML and the recorded
''' messages.
''' </summary>
Public Class Testy_Form1
    Implements IDisposable

    ''' <summary>
    ''' Fourteen columns; test rows give the first ten and take the last four from Sprzedawca.
    ''' </summary>
    Private Const Naglowek As String = "invoice_number,issue_date,c_nip,biz_name,firstname,lastname,net_value,vat_value,gross_value,vat_rate,vendor,address,address2,v_nip"
    ''' <summary>
    ''' The leading comma separates it from vat_rate, so its four fields fill vendor, address,
    ''' address2 and v_nip.
    ''' </summary>
    Private Const Sprzedawca As String = ",Uber Poland,ul. Prosta 1,00-001 Warszawa,PL 111-222-33-44"
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets its own folder and Dispose
    ''' removes it.
    ''' </summary>
    Private ReadOnly Katalog As String = IO.Path.Combine(IO.Path.GetTempPath(), "JK_test_" & Guid.NewGuid.ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer and every form are disposed before the folder is deleted.
        Zamknij()
        If IO.Directory.Exists(Katalog) Then IO.Directory.Delete(Katalog, True)
    End Sub

    Private Function Zapisz_CSV(Nazwa As String, Linie As IEnumerable(Of String)) As String
        IO.Directory.CreateDirectory(Katalog)
        ' UTF-8 without a byte order mark.
        IO.File.WriteAllLines(IO.Path.Combine(Katalog, Nazwa), Linie, New Text.UTF8Encoding(False))
        Return IO.Path.Combine(Katalog, Nazwa)
    End Function

    Private Function Wczytaj(F As Form1, Sciezka As String) As DataGridView
        ' The answer is queued before the click because the click opens the file dialog and
        ' returns only after it closes.
        Odpowiedz(Plik(Sciezka))
        F.Button_Wczytaj.PerformClick()
        Return Siatka(F)
    End Function

    <Fact>
    Public Sub Program_startuje_jako_DEMO()
        Dim F = Uruchom()
        ' A DEMO title together with Tag True means demo mode that is still allowed to work.
        Assert.Equal(True, F.Tag)
        Assert.StartsWith("UBER 2 JPK VAT [DEMO ver.", F.Text)
        ' The only message at startup is the red DEMO notice answered by Uruchom.
        Assert.Equal("Red", Komunikaty.Single.Split("|"c)(1))
        Assert.EndsWith("Wersja DEMO eksportuje dokumenty od pierwszego dnia miesiąca do dziesiątego (01 do 10)!", Komunikaty.Single)
        Assert.Equal(9, Siatka(F).Columns.Count)
    End Sub

    <Fact>
    Public Sub Opcje_otwieraja_Form2_a_zapis_wraca_z_rejestru_anulowanie_nie()
        Dim F = Uruchom()
        Dim Okno As Form = Nothing
        ' The boxes are found by their names, which are the option names, and AcceptButton must
        ' then save the values to the registry.
        Odpowiedz(Sub(f2)
                      Okno = f2
                      Znajdz(Of ComboBox)(f2, "Obsługa plików <CSV/XLS>").SelectedItem = "CSV"
                      Znajdz(Of ComboBox)(f2, "CSV rozdzielane znakiem").Text = ";"
                      CType(f2.AcceptButton, Button).PerformClick()
                  End Sub)
        F._Form_Opcje.PerformClick()
        Assert.IsType(Of Form2)(Okno)
        Assert.Equal("CSV", Rejestr_Odczytaj("Obsługa plików <CSV/XLS>", False))
        Assert.Equal(";", Rejestr_Odczytaj("CSV rozdzielane znakiem", False))

        ' Second round: a change followed by CancelButton must leave the saved value unchanged.
        Odpowiedz(Sub(f2)
                      Znajdz(Of ComboBox)(f2, "Obsługa plików <CSV/XLS>").SelectedItem = "XLS"
                      CType(f2.CancelButton, Button).PerformClick()
                  End Sub)
        F._Form_Opcje.PerformClick()
        Assert.Equal("CSV", Rejestr_Odczytaj("Obsługa plików <CSV/XLS>", False))
        ' Only the startup notice is recorded; neither round met an unexpected window.
        Assert.Single(Komunikaty)
    End Sub

    <Fact>
    Public Sub Skoroszyt_xlsx_i_xls_trafia_do_siatki()
        ' Both workbook formats must give the same grid, and each starts a fresh program.
        For Each Nazwa In {"dokumenty.xlsx", "dokumenty.xls"}
            Dim F = Uruchom()
            Dim DGV = Wczytaj(F, Dane(Nazwa))
            Assert.Equal(6, DGV.Rows.Count)
            ' The NIP keeps its leading country code and loses its separators; row 1 expects an
            ' empty NIP and an empty buyer.
            Assert.Equal("PL5252344078", DGV.Rows(0).Cells("DGV_Dok_NIP").Value)
            Assert.Equal("", DGV.Rows(1).Cells("DGV_Dok_NIP").Value)
            Assert.Equal("", DGV.Rows(1).Cells("DGV_Dok_Kontrahent").Value)
            Assert.Equal("5252344078", DGV.Rows(2).Cells("DGV_Dok_NIP").Value)
            Assert.Equal("Rozpocznij import, liczba faktur + paragonów: 6", F.Button_Zapisz.Text)
            Assert.True(F.Button_Zapisz.Enabled)
            Assert.Single(Komunikaty)
            ' This run's forms and timer are closed before the next format starts.
            Zamknij()
        Next
    End Sub

    <Fact>
    Public Sub CSV_czyszczony_i_w_DEMO_tylko_10_dokumentow()
        ' Header with a trailing empty field, then an empty line, then one row with \N NIP and
        ' name, then eleven company rows: twelve documents.
        Dim Linie As New List(Of String) From {Naglowek & ",", ""}
        ' Each line is quoted whole for the "Tak" option, and every comma later becomes ";" for
        ' the chosen separator.
        Linie.Add("""FV/0,2024-05-03 10:00:00,\N,\N,Anna,Nowak,50.00,4.00,54.00,0.08" & Sprzedawca & """")
        For i = 1 To 11
            Linie.Add("""FV/" & i & ",2024-05-03 10:00:00,PL 525-234-40-78,Firma,Jan,Kowalski,100.00,23.00,123.00,0.23" & Sprzedawca & """")
        Next
        Dim F = Uruchom("CSV", "Tak", ";")
        Dim DGV = Wczytaj(F, Zapisz_CSV("raport.csv", Linie.Select(Function(l) l.Replace(",", ";"))))
        ' Twelve documents load as ten in DEMO.
        Assert.Equal(10, DGV.Rows.Count)
        ' Row 0 is the \N line, whose NIP and buyer name come out empty.
        Assert.Equal("", DGV.Rows(0).Cells("DGV_Dok_NIP").Value)
        Assert.Equal("", DGV.Rows(0).Cells("DGV_Dok_Kontrahent").Value)
        Assert.Equal("PL5252344078", DGV.Rows(1).Cells("DGV_Dok_NIP").Value)
        Assert.Equal("Kowalski", DGV.Rows(1).Cells("DGV_Dok_LastName").Value)
        Assert.Equal("Rozpocznij import, liczba faktur + paragonów: 10", F.Button_Zapisz.Text)
        ' The load must leave no New_raport.csv next to the source file.
        Assert.False(IO.File.Exists(IO.Path.Combine(Katalog, "New_raport.csv")))
        Assert.Single(Komunikaty)
    End Sub

    <Fact>
    Public Sub Skoroszyt_bez_Sheet1_daje_blad_a_anulowanie_nic()
        Dim F = Uruchom()
        ' The file answer is followed by one for the error message this workbook raises.
        Odpowiedz(Plik(Dane("bez_arkusza.xlsx")), Komunikat)
        F.Button_Wczytaj.PerformClick()
        ' Komunikaty(0) is the startup notice, and (1) is the red error naming the missing Sheet1.
        Assert.StartsWith("Błąd|Red|Nie znaleziono arkusza 'Sheet1'", Komunikaty(1))
        Assert.Equal("Rozpocznij import", F.Button_Zapisz.Text)
        Assert.False(F.Button_Zapisz.Enabled)
        ' After the failure the progress window still exists but is hidden.
        Assert.False(Application.OpenForms.OfType(Of JK_Progress).Single.Visible)

        ' Cancelling the file dialog loads nothing and adds no message, so the count stays at two.
        Odpowiedz(Anuluj)
        F.Button_Wczytaj.PerformClick()
        Assert.Equal(0, Siatka(F).Rows.Count)
        Assert.False(F.Button_Zapisz.Enabled)
        Assert.Equal(2, Komunikaty.Count)
    End Sub

    <Fact>
    Public Sub W_DEMO_okres_to_1_do_10_dnia_miesiaca()
        Dim F = Uruchom()
        Dim Od = Znajdz(Of DateTimePicker)(F, "DateTimePicker1")
        Dim Koniec = Znajdz(Of DateTimePicker)(F, "DateTimePicker2")
        ' A mid-month start snaps the range to days 1 to 10 of its month, and a later end in
        ' another month is pulled back to the same range.
        Od.Value = #5/17/2024#
        Assert.Equal({#5/1/2024#, #5/10/2024#}, {Od.Value.Date, Koniec.Value.Date})
        Koniec.Value = #7/20/2024#
        Assert.Equal({#5/1/2024#, #5/10/2024#}, {Od.Value.Date, Koniec.Value.Date})
    End Sub

    <Fact>
    Public Sub Eksport_zapisuje_dokumenty_z_okresu()
        Dim F = Uruchom()
        Wczytaj(F, Dane("dokumenty.xlsx"))
        ' A start within the first ten days fixes the period to days 1 to 10 of that month.
        Znajdz(Of DateTimePicker)(F, "DateTimePicker1").Value = #5/3/2024#
        Dim Plik_JPK = Eksportuj(F, Komunikat)
        ' Name: "Plik", the source file name, "eksport dnia", then date and time with dashes in
        ' the time, and ".xml".
        Assert.Matches("^Plik dokumenty\.xlsx eksport dnia \d{4}-\d\d-\d\d \d\d-\d\d-\d\d\.xml$", Plik_JPK.Nazwa)
        Dim JPK = XDocument.Parse(Plik_JPK.Tekst)
        Dim tns As XNamespace = "http://jpk.mf.gov.pl/wzor/2017/11/13/1113/"
        Assert.Equal("2024-05-01", JPK.Descendants(tns + "DataOd").Single.Value)
        Assert.Equal("2024-05-10", JPK.Descendants(tns + "DataDo").Single.Value)
        ' The header NIP is the seller's v_nip as digits only.
        Assert.Equal("1112223344", JPK.Descendants(tns + "NIP").Single.Value)
        Assert.Equal("Uber Poland", JPK.Descendants(tns + "PelnaNazwa").Single.Value)
        Dim Wiersze = JPK.Descendants(tns + "SprzedazWiersz").Select(Function(w) String.Join(";", w.Elements.Select(Function(e) e.Name.LocalName & "=" & e.Value))).ToList
        ' Each row is LocalName=value pairs in element order; the K_ fields used vary per
        ' document, and a buyer without NIP gets "brak".
        Assert.Equal({
            "LpSprzedazy=1;NrKontrahenta=PL5252344078;NazwaKontrahenta=Firma A Jan Kowalski;AdresKontrahenta=ul. Prosta 1,00-001 Warszawa;DowodSprzedazy=FV/1;DataWystawienia=2024-05-03;DataSprzedazy=2024-05-03;K_19=100;K_20=23",
            "LpSprzedazy=2;NrKontrahenta=brak;NazwaKontrahenta=Anna Nowak;AdresKontrahenta=ul. Prosta 1,00-001 Warszawa;DowodSprzedazy=FV/2;DataWystawienia=2024-05-05;DataSprzedazy=2024-05-05;K_17=50;K_18=4",
            "LpSprzedazy=3;NrKontrahenta=5252344078;NazwaKontrahenta=Firma B;AdresKontrahenta=ul. Prosta 1,00-001 Warszawa;DowodSprzedazy=FV/3;DataWystawienia=2024-05-07;DataSprzedazy=2024-05-07;K_15=10.13;K_16=0.51",
            "LpSprzedazy=4;NrKontrahenta=PL5252344078;NazwaKontrahenta=Firma C Ewa Lis;AdresKontrahenta=ul. Prosta 1,00-001 Warszawa;DowodSprzedazy=FV/4;DataWystawienia=2024-05-08;DataSprzedazy=2024-05-08;K_13=20"}, Wiersze)
        Assert.Equal("4", JPK.Descendants(tns + "LiczbaWierszySprzedazy").Single.Value)
        ' Sum of the VAT fields: 23 + 4 + 0.51 = 27.51.
        Assert.Equal("27.51", JPK.Descendants(tns + "PodatekNalezny").Single.Value)
        ' Cutting at the first "|" drops the title, so only the colour and the text are checked;
        ' the text begins with two line breaks.
        Assert.StartsWith("|Green|" & vbCrLf & vbCrLf & "Zakończono eksport dokumentów.", Komunikaty.Last.Substring(Komunikaty.Last.IndexOf("|")))
        Assert.False(F.Button_Zapisz.Enabled)
    End Sub

    <Fact>
    Public Sub Eksport_pomija_dokumenty_bez_NIP_gdy_zaznaczono()
        Dim F = Uruchom()
        Wczytaj(F, Dane("dokumenty.xlsx"))
        Znajdz(Of DateTimePicker)(F, "DateTimePicker1").Value = #5/3/2024#
        ' Rows whose buyer has no NIP (FV/2 here) are left out.
        Znajdz(Of CheckBox)(F, "CheckBox_PomijajParagony").Checked = True
        Dim JPK = XDocument.Parse(Eksportuj(F, Komunikat).Tekst)
        Dim Dowody = JPK.Descendants.Where(Function(e) e.Name.LocalName = "DowodSprzedazy").Select(Function(e) e.Value)
        Assert.Equal({"FV/1", "FV/3", "FV/4"}, Dowody)
        ' Without FV/2's VAT: 27.51 - 4 = 23.51.
        Assert.Equal("23.51", JPK.Descendants.Single(Function(e) e.Name.LocalName = "PodatekNalezny").Value)
    End Sub

    <Fact>
    Public Sub Eksport_jednego_dokumentu_bierze_sprzedawce_z_niego()
        Dim F = Uruchom("CSV")
        ' The seller NIP loses only its "PL " prefix and keeps its dashes; the header NIP must
        ' still come out as digits.
        Wczytaj(F, Zapisz_CSV("jeden.csv", {Naglowek, "FV/1,2024-05-03 10:00:00,PL5252344078,Firma A,Jan,Kowalski,100,23,123,0.23" & Sprzedawca.Replace("PL ", "")}))
        Znajdz(Of DateTimePicker)(F, "DateTimePicker1").Value = #5/3/2024#
        Dim JPK = XDocument.Parse(Eksportuj(F, Komunikat).Tekst)
        Assert.Equal("1112223344", JPK.Descendants.Single(Function(e) e.Name.LocalName = "NIP").Value)
        Assert.Equal({"FV/1"}, JPK.Descendants.Where(Function(e) e.Name.LocalName = "DowodSprzedazy").Select(Function(e) e.Value))
        ' Komunikaty(1) is the green success message that follows the startup notice.
        Assert.Contains("|Green|", Komunikaty(1))
    End Sub

    <Fact>
    Public Sub Bledna_kwota_lub_data_przerywa_eksport_z_bledem()
        ' A word where net_value belongs and an impossible date; each one must stop the export.
        For Each Zly In {"FV/2,2024-05-04 10:00:00,PL5252344078,Firma B,Jan,Kowalski,sto,23,123,0.23", "FV/2,2024-13-45,PL5252344078,Firma B,Jan,Kowalski,100,23,123,0.23"}
            Dim F = Uruchom("CSV")
            Wczytaj(F, Zapisz_CSV("zle.csv", {Naglowek, "FV/1,2024-05-03 10:00:00,PL5252344078,Firma A,Jan,Kowalski,100,23,123,0.23" & Sprzedawca, Zly & Sprzedawca}))
            Znajdz(Of DateTimePicker)(F, "DateTimePicker1").Value = #5/3/2024#
            Dim Tekst = Eksportuj(F, Komunikat).Tekst
            ' The file is begun but stops before the closing root tag.
            Assert.StartsWith("<?xml", Tekst)
            Assert.DoesNotContain("</tns:JPK>", Tekst)
            Assert.Equal(2, Komunikaty.Count)
            Assert.Contains("|Red|", Komunikaty(1))
            ' After the failure the main form is enabled again and the progress window is hidden.
            Assert.True(F.Enabled)
            Assert.False(Application.OpenForms.OfType(Of JK_Progress).Single.Visible)
            Zamknij()
        Next
        ' Uruchom clears Komunikaty on each run, so only the last run's messages remain, with the
        ' bad date error at index 1.
        Assert.EndsWith("|Red|Błędny format daty!" & vbCrLf & vbCrLf & "Data: 2024-13-45" & vbCrLf & vbCrLf & "Przerywam pracę!", Komunikaty(1))
    End Sub
End Class
