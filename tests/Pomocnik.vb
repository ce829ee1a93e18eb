Imports System.Reflection
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_UBER2JPK_VAT

' Starts Form1 as the program does and answers, from a Windows Forms timer, the modal windows it opens.
Module Pomocnik
    ''' <summary>
    ''' Answers for modal windows, in the order the windows are expected; each one is used once, by
    ''' the next modal window the timer finds.
    ''' </summary>
    Private ReadOnly Odpowiedzi As New Queue(Of Action(Of Form))
    Private Zegar As Timer
    ' Each message window seen: "title|background colour|text".
    Public ReadOnly Komunikaty As New List(Of String)

    Function Uruchom(Optional Typ_Pliku As String = "XLS", Optional Cudzyslow As String = "Nie", Optional Separator As String = ",") As Form1
        ' The three options are written before Form1 is created and shown.
        Rejestr_Zapisz("Obsługa plików <CSV/XLS>", Typ_Pliku, False)
        Rejestr_Zapisz("CSV rozdzielane znakiem", Separator, False)
        Rejestr_Zapisz("Czy wiersz jest otaczany cudzysłowiem <Tak/Nie>", Cudzyslow, False)
        Komunikaty.Clear()
        Odpowiedzi.Clear()
        ' A Windows Forms timer ticks through the message loop, which a modal ShowDialog keeps
        ' running, so answers reach windows opened during F.Show or a PerformClick.
        Zegar = New Timer With {.Interval = 100}
        AddHandler Zegar.Tick, AddressOf Odpowiadaj
        Zegar.Start()
        ' The first answer is for the DEMO notice shown at startup.
        Odpowiedz(Komunikat)
        Dim F As New Form1
        F.Show()
        Return F
    End Function

    Sub Zamknij()
        Zegar.Dispose()
        ' ToList copies OpenForms first, because disposing a form removes it from that collection
        ' during the loop.
        For Each Okno In Application.OpenForms.OfType(Of Form).ToList
            Okno.Dispose()
        Next
    End Sub

    Sub Odpowiedz(ParamArray Kolejne() As Action(Of Form))
        For Each Nastepna In Kolejne
            Odpowiedzi.Enqueue(Nastepna)
        Next
    End Sub

    ' A modal window nobody expects is noted and closed, so a test fails instead of hanging.
    Private Sub Odpowiadaj(sender As Object, e As EventArgs)
        ' Only a visible modal form counts; the last such form in OpenForms is the one answered.
        Dim Okno = Application.OpenForms.OfType(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
        If Okno Is Nothing Then Return
        ' The timer stays stopped while an answer runs, so a tick cannot re-enter if the answer
        ' opens a nested modal window; it starts again afterwards.
        Zegar.Stop()
        If Odpowiedzi.Count = 0 Then
            Komunikaty.Add("nieoczekiwane okno: " & Okno.Text)
            ' Setting DialogResult on a modal form closes it, and ShowDialog returns Cancel.
            Okno.DialogResult = DialogResult.Cancel
        Else
            Try
                Odpowiedzi.Dequeue()(Okno)
            Catch ex As Exception
                Komunikaty.Add("błąd odpowiedzi: " & ex.Message)
                Okno.DialogResult = DialogResult.Cancel
            End Try
        End If
        Zegar.Start()
    End Sub

    Private Function Wszystkie(Kontrolka As Control) As IEnumerable(Of Control)
        ' Every nested control, depth first, each parent before its children.
        Return Kontrolka.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Wszystkie(c)))
    End Function

    Function Znajdz(Of T As Control)(Okno As Form, Nazwa As String) As T
        ' Searches nested containers too; a missing name throws IndexOutOfRangeException on the
        ' empty array.
        Return CType(Okno.Controls.Find(Nazwa, True)(0), T)
    End Function

    Function Komunikat() As Action(Of Form)
        Return Sub(Okno)
                   ' For example, a red error is recorded as "Błąd|Red|" followed by the label
                   ' text.
                   Komunikaty.Add(Okno.Text & "|" & Okno.BackColor.Name & "|" & String.Join(" ", Okno.Controls.OfType(Of Label).Select(Function(l) l.Text)))
                   CType(Okno.AcceptButton, Button).PerformClick()
               End Sub
    End Function

    ' The file dialog: its file name box takes the path, then Open.
    Function Plik(Sciezka As String) As Action(Of Form)
        Return Sub(Okno)
                   ' The first editable (DropDown) ComboBox takes the full path, and AcceptButton
                   ' then opens that file.
                   Wszystkie(Okno).OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = Sciezka
                   CType(Okno.AcceptButton, Button).PerformClick()
               End Sub
    End Function

    Function Anuluj() As Action(Of Form)
        ' The button is matched by its text "Cancel", so this depends on the dialog's UI language.
        Return Sub(Okno) Wszystkie(Okno).OfType(Of Button).First(Function(b) b.Text = "Cancel").PerformClick()
    End Function

    ' The folder dialog: its tree selects the folder, then OK.
    Function Folder(Sciezka As String) As Action(Of Form)
        Return Sub(Okno)
                   Dim Drzewo = Wszystkie(Okno).OfType(Of TreeView).First
                   ' SelectedPath is found by reflection on the tree's runtime type, non-public
                   ' members included; if the type has no such property, GetProperty returns
                   ' Nothing, the call throws, and Odpowiadaj records an answer error.
                   Drzewo.GetType.GetProperty("SelectedPath", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).SetValue(Drzewo, Sciezka, Nothing)
                   CType(Okno.AcceptButton, Button).PerformClick()
               End Sub
    End Function

    Function Dane(Nazwa As String) As String
        ' Test files are read from a Dane folder next to the test binaries.
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dane", Nazwa)
    End Function

    ' Exports the loaded report into a new folder under the Desktop, the folder dialog's root; gives the file's name and text.
    Function Eksportuj(F As Form1, ParamArray Komunikaty_Eksportu() As Action(Of Form)) As (Nazwa As String, Tekst As String)
        ' A GUID keeps each run's folder name unique.
        Dim Katalog = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "JK_test_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Katalog)
        Try
            Odpowiedz(Folder(Katalog))
            ' Order matters: the folder answer goes to the first modal window, and the rest go to
            ' later windows in turn.
            Odpowiedz(Komunikaty_Eksportu)
            F.Button_Zapisz.PerformClick()
            ' Single fails unless the export wrote exactly one file.
            Dim Wynik = IO.Directory.GetFiles(Katalog).Single
            Return (IO.Path.GetFileName(Wynik), IO.File.ReadAllText(Wynik, Text.Encoding.UTF8))
        Finally
            ' The folder is removed even when the export or a check throws.
            IO.Directory.Delete(Katalog, True)
        End Try
    End Function

    Function Siatka(F As Form1) As DataGridView
        Return Znajdz(Of DataGridView)(F, "DGV_Dok")
    End Function
End Module
