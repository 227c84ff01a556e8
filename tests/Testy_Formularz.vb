Imports Xunit
Imports JK_Optima_Cron

''' <summary>Start, views, removal, cell text, Automat, tray, settings and the end after the queue, and the dispatch of queued tasks, through Form1's own handlers.</summary>
<Collection("JK")>
Public Class Testy_Formularz

    <Fact>
    Public Sub Start_rejestruje_ustawienia_tworzy_tabele_i_okno()
        ' Przygotuj starts the services and writes the short settings only once per run. The
        ' registry key was emptied by Rejestr_Programu, so the retry setting read here must be a
        ' default the program wrote itself at start.
        Dim _Forma As Form1 = Przygotuj()
        Assert.Equal("Tak", Odczytaj("Czy po błędzie próbować ponownie <Tak/Nie>"))
        ' Timer intervals are in milliseconds. With the 3600 seconds Przygotuj writes, Timer1 is
        ' expected at 3 600 000 and Timer2 at twice that, 7 200 000.
        Assert.Equal(CInt(Odczytaj("Co ile sekund sprawdzać zadania")) * 1000, _Forma.Timer1.Interval)
        Assert.Equal(_Forma.Timer1.Interval * 2, _Forma.Timer2.Interval)
        Assert.True(_Forma.SS_Gorny.Visible And _Forma.SS_Dolny.Visible And _Forma.DGV_Elem.Visible)
        Assert.NotNull(_Forma.NotifyIcon1.Icon)
        ' sprawdz_tabele on a database without the table creates it from sql.txt, and leaves it when present.
        Dim _Sprawdz_Tabele As Reflection.MethodInfo = GetType(Form1).GetMethod("sprawdz_tabele", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' Dropping the table gives sprawdz_tabele the case of a missing table. The second call
        ' runs with a queued row present, and that row must survive it.
        Sql("drop table if exists JK_Optima_Cron")
        _Sprawdz_Tabele.Invoke(_Forma, Nothing)
        ' A task queued into the recreated table proves it accepts inserts and fills Zakonczony
        ' and Start itself.
        Dim _ID As Integer = Dodaj_Zadanie("Wydruk", "{}")
        _Sprawdz_Tabele.Invoke(_Forma, Nothing)
        Dim _Wiersz As DataRow = Zadanie(_ID)
        Assert.False(CBool(_Wiersz("JK_Optima_Cron_Zakonczony")))
        ' Start only has to lie near the current time; the five-minute bound does not require an
        ' exact match.
        Assert.True(Now.Subtract(CDate(_Wiersz("JK_Optima_Cron_Start"))).TotalMinutes < 5)
    End Sub

    <Fact>
    Public Sub Widoki_niezakonczone_ostatnie_100_i_wszystkie()
        Dim _Forma As Form1 = Przygotuj()
        Dim _Otwarte As Integer = Dodaj_Zadanie("Wydruk", "{}")
        ' The 101 finished rows, on top of the one open task, make sure there are more finished
        ' tasks than the "last 100" view can hold, so its cap is really exercised.
        For i As Integer = 1 To 101
            Sql("insert into JK_Optima_Cron (JK_Optima_Cron_Dzialanie, JK_Optima_Cron_Zakonczony) values ('Wydruk', 1)")
        Next
        ' The table is counted before the views are switched, so the "all" view can be compared
        ' with the whole table.
        Dim _Wszystkie As Integer = CInt(Wiersze("select count(*) as n from JK_Optima_Cron").Rows(0)("n"))

        _Forma.RadioButton1.Checked = True
        ' The open view must hold unfinished rows only, and the task queued just above must be its
        ' first row.
        _Forma.Button_Odswiez.PerformClick()
        Dim _Widok As DataTable = CType(_Forma.DGV_Elem.DataSource, DataTable)
        Assert.All(_Widok.Rows.Cast(Of DataRow), Sub(r) Assert.False(CBool(r("JK_Optima_Cron_Zakonczony"))))
        Assert.Equal(_Otwarte, CInt(_Widok.Rows(0)("JK_Optima_Cron_ID")))

        ' Checking RadioButton2 alone is expected to reload the grid, because DataSource is read
        ' with no click on Button_Odswiez.
        _Forma.RadioButton2.Checked = True
        _Widok = CType(_Forma.DGV_Elem.DataSource, DataTable)
        Assert.Equal(100, _Widok.Rows.Count)
        Assert.All(_Widok.Rows.Cast(Of DataRow), Sub(r) Assert.True(CBool(r("JK_Optima_Cron_Zakonczony"))))
        ' A first ID greater than the hundredth means the view lists the newest finished tasks
        ' first.
        Assert.True(CInt(_Widok.Rows(0)("JK_Optima_Cron_ID")) > CInt(_Widok.Rows(99)("JK_Optima_Cron_ID")))

        _Forma.RadioButton3.Checked = True
        Assert.Equal(_Wszystkie, CType(_Forma.DGV_Elem.DataSource, DataTable).Rows.Count)

        ' Timer2 refreshes a visible window only.
        Dodaj_Zadanie("Wydruk", "{}")
        ' Pumping after minimising lets the window manager act, so Timer2_Tick sees a window that
        ' is not shown.
        _Forma.WindowState = FormWindowState.Minimized
        Pompuj()
        Zdarzenie("Timer2_Tick")
        ' The unchanged count shows the task queued above was not loaded while the window was
        ' minimised.
        Assert.Equal(_Wszystkie, CType(_Forma.DGV_Elem.DataSource, DataTable).Rows.Count)
        ' Restoring the window from the tray lets the next Timer2 tick reload, and it picks up the
        ' one extra row.
        Zdarzenie("NotifyIcon1_MouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))
        Zdarzenie("Timer2_Tick")
        Assert.Equal(_Wszystkie + 1, CType(_Forma.DGV_Elem.DataSource, DataTable).Rows.Count)
    End Sub

    <Fact>
    Public Sub Usun_konczy_tylko_niezakonczone_zadanie()
        Dim _Forma As Form1 = Przygotuj()
        Dim _Otwarte As Integer = Dodaj_Zadanie("Wydruk", "{}")
        ' A finished, successful row with the result "ok" lets the test see that a delete click on
        ' it changes nothing.
        Dim _Zakonczone As Integer = CInt(Sql("insert into JK_Optima_Cron (JK_Optima_Cron_Dzialanie, JK_Optima_Cron_Zakonczony, JK_Optima_Cron_Poprawnie, JK_Optima_Cron_Rezultat) values ('Wydruk', 1, 1, 'ok')"))
        _Forma.RadioButton3.Checked = True
        _Forma.Button_Odswiez.PerformClick()
        For Each _ID As Integer In {_Otwarte, _Zakonczone}
            ' The grid row is looked up by task ID, since the order of rows in the view is not
            ' assumed.
            Dim _Wiersz As Integer = Wiersz_Siatki(_Forma, _ID)
            ' The click is sent to the delete column, in both the open row and the finished row.
            Zdarzenie("DGV_Elem_CellClick", New DataGridViewCellEventArgs(_Forma.DGV_Usun_Zadanie.Index, _Wiersz))
        Next
        ' The open task is not removed from the table: it is ended as unsuccessful and carries a
        ' fixed result text.
        Dim _Usuniete As DataRow = Zadanie(_Otwarte)
        Assert.True(CBool(_Usuniete("JK_Optima_Cron_Zakonczony")))
        Assert.False(CBool(_Usuniete("JK_Optima_Cron_Poprawnie")))
        Assert.Equal("zadanie usunięte", _Usuniete("JK_Optima_Cron_Rezultat"))
        Assert.Equal("ok", Zadanie(_Zakonczone)("JK_Optima_Cron_Rezultat"))
    End Sub

    <Fact>
    Public Sub Dwuklik_pokazuje_tekst_komorki()
        Dim _Forma As Form1 = Przygotuj()
        Dim _ID As Integer = Dodaj_Zadanie("Wydruk", "{""a"":""tekst komórki""}")
        _Forma.RadioButton3.Checked = True
        _Forma.Button_Odswiez.PerformClick()
        Dim _Wiersz As Integer = Wiersz_Siatki(_Forma, _ID)
        Dim _Teksty As New List(Of String)
        ' The double-click handler opens a modal window, and Zdarzenie does not return until it
        ' closes. A WinForms Timer still ticks inside the modal's message loop, so every 300 ms it
        ' gathers the texts of each modal form other than Form1 and closes it.
        Dim _Zamykacz As New Timer With {.Interval = 300}
        AddHandler _Zamykacz.Tick, Sub()
                                       ' OpenForms is copied first, because closing a form changes
                                       ' that collection while it is being walked.
                                       For Each _Okno As Form In Application.OpenForms.Cast(Of Form).ToList()
                                           If _Okno IsNot _Forma AndAlso _Okno.Modal Then
                                               Zbierz_Teksty(_Okno, _Teksty)
                                               _Okno.Close()
                                           End If
                                       Next
                                   End Sub
        _Zamykacz.Start()
        Zdarzenie("DGV_Elem_CellDoubleClick", New DataGridViewCellEventArgs(_Forma.DGV_JK_Optima_Cron_JSON.Index, _Wiersz))
        ' Some control of the modal must show the whole JSON text of the cell.
        Assert.Contains(_Teksty, Function(t) t.Contains("{""a"":""tekst komórki""}"))
        ' An empty cell (no end time yet) shows an empty text.
        _Teksty.Clear()
        ' The Koniec cell of a task that has not finished is the empty case; the timer is still
        ' running to close its window.
        Zdarzenie("DGV_Elem_CellDoubleClick", New DataGridViewCellEventArgs(_Forma.DGV_JK_Optima_Cron_Koniec.Index, _Wiersz))
        _Zamykacz.Stop()
        ' Among the collected texts, one must be exactly "Rezultat".
        Assert.Contains("Rezultat", _Teksty)
    End Sub

    ''' <summary>Index of the grid row that shows task _ID.</summary>
    Private Shared Function Wiersz_Siatki(ByVal _Forma As Form1, ByVal _ID As Integer) As Integer
        ' First throws when no grid row shows the ID, so a task missing from the view fails the
        ' test at this point.
        Return _Forma.DGV_Elem.Rows.Cast(Of DataGridViewRow).First(Function(r) CInt(r.Cells("DGV_JK_Optima_Cron_ID").Value) = _ID).Index
    End Function

    ''' <summary>
    ''' The walk is recursive and depth-first, adding a parent's text before its children's, so text
    ''' in nested controls is gathered too.
    ''' </summary>
    Private Shared Sub Zbierz_Teksty(ByVal _Kontrolka As Control, ByVal _Teksty As List(Of String))
        _Teksty.Add(_Kontrolka.Text)
        For Each _Dziecko As Control In _Kontrolka.Controls
            Zbierz_Teksty(_Dziecko, _Teksty)
        Next
    End Sub

    <Fact>
    Public Sub Automat_zapisywany_timery_pasek_i_zasobnik()
        Dim _Forma As Form1 = Przygotuj()
        ' Unchecking and then checking makes the change handler run even if an earlier test left
        ' the box checked.
        _Forma.CheckBox_Automat.Checked = False
        _Forma.CheckBox_Automat.Checked = True
        Assert.Equal("1", Odczytaj("Czy automat"))
        Assert.True(_Forma.Timer1.Enabled And _Forma.Timer2.Enabled And _Forma.Timer3.Enabled And _Forma.TS_ProgressBar.Visible)
        ' The bar's maximum is the Timer1 interval in seconds; for 3 600 000 ms that is 3600.
        Assert.Equal(_Forma.Timer1.Interval \ 1000, _Forma.TS_ProgressBar.Maximum)
        ' The bar cycles: at its maximum the next step starts again from the beginning.
        _Forma.TS_ProgressBar.Value = _Forma.TS_ProgressBar.Maximum
        ' From its maximum, one Timer3 tick must put the bar at 1, neither at 0 nor past the
        ' maximum.
        Zdarzenie("Timer3_Tick")
        Assert.Equal(1, _Forma.TS_ProgressBar.Value)
        _Forma.CheckBox_Automat.Checked = False
        Assert.Equal("0", Odczytaj("Czy automat"))
        Assert.False(_Forma.Timer1.Enabled Or _Forma.Timer2.Enabled Or _Forma.Timer3.Enabled)
        ' The saved state comes back at the next load.
        Ustaw("Czy automat", "1")
        ' Calling Form1_Load again makes the form re-read "Czy automat" from the registry and set
        ' the box from it.
        Zdarzenie("Form1_Load")
        Assert.True(_Forma.CheckBox_Automat.Checked)

        ' Minimising is expected to hide the form altogether, leaving only the tray icon; pumping
        ' gives that time to happen.
        _Forma.WindowState = FormWindowState.Minimized
        Pompuj()
        Assert.False(_Forma.Visible)
        Zdarzenie("NotifyIcon1_MouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))
        Assert.True(_Forma.Visible)
        Assert.Equal(FormWindowState.Normal, _Forma.WindowState)
        ' A close by the user is cancelled and the window hidden instead. The form is then shown
        ' again so that later tests find Form1 visible.
        Dim _Zamkniecie As New FormClosingEventArgs(CloseReason.UserClosing, False)
        Zdarzenie("Form1_FormClosing", _Zamkniecie)
        Assert.True(_Zamkniecie.Cancel)
        Assert.False(_Forma.Visible)
        _Forma.Show()
    End Sub

    <Fact>
    Public Sub Bez_licencji_kolejka_nie_jest_wykonywana()
        Dim _ID As Integer = Dodaj_Zadanie("Dodaj_Atrybuty_Towaru", "{""Filtr_Towaru"":""Twr_TwrID = 1""}")
        ' Tik runs outside Z_Licencja, so the licence flag keeps its current value. The task must
        ' come out untouched: not ended and with no result.
        Tik()
        Dim _Wiersz As DataRow = Zadanie(_ID)
        Assert.False(CBool(_Wiersz("JK_Optima_Cron_Zakonczony")))
        Assert.True(IsDBNull(_Wiersz("JK_Optima_Cron_Rezultat")))
        ' The task is ended here so that later Timer1 passes in other tests do not pick it up.
        Sql("update JK_Optima_Cron set JK_Optima_Cron_Zakonczony = 1 where JK_Optima_Cron_ID = @p0", _ID)
    End Sub

    <Fact>
    Public Sub Nieudane_zadanie_zostaje_do_ponowienia_albo_konczy_sie_wg_ustawienia()
        ' Every task left by earlier tests is ended, so the pass below handles only the two tasks
        ' queued in this round.
        Sql("update JK_Optima_Cron set JK_Optima_Cron_Zakonczony = 1")
        Dim _Forma As Form1 = Przygotuj()
        For Each _Ponawiac As String In {"Tak", "Nie"}
            Ustaw("Czy po błędzie próbować ponownie <Tak/Nie>", _Ponawiac)
            ' Reloading the form makes it take up the retry setting just written.
            Zdarzenie("Form1_Load")
            ' An action whose Case is empty gives no result; a HA task without its three '#' parts throws.
            Dim _Puste As Integer = Dodaj_Zadanie("Wydruk", "{}")
            Dim _Zle As Integer = Dodaj_Zadanie("Dodaj_dokumentHA", "{""TrN_Bufor"":1}")
            Z_Licencja(AddressOf Tik)
            For Each _ID As Integer In {_Puste, _Zle}
                Dim _Wiersz As DataRow = Zadanie(_ID)
                Assert.False(CBool(_Wiersz("JK_Optima_Cron_Poprawnie")))
                ' Both tasks fail. With "Tak" they stay open for another try, with "Nie" they are
                ' ended, and in either case Koniec is set.
                Assert.Equal(_Ponawiac = "Nie", CBool(_Wiersz("JK_Optima_Cron_Zakonczony")))
                Assert.False(IsDBNull(_Wiersz("JK_Optima_Cron_Koniec")))
            Next
            ' The HA task's failure is stored as a JSON error whose text starts with a fixed
            ' prefix.
            Assert.StartsWith("{""success"":false,""results"":{""error"":""BŁĄD! ", Zadanie(_Zle)("JK_Optima_Cron_Rezultat").ToString)
            ' Both tasks are ended so the "Nie" round starts from an empty queue.
            Sql("update JK_Optima_Cron set JK_Optima_Cron_Zakonczony = 1")
        Next
        ' The default "Tak" is restored and reloaded, so later tests see the retry behaviour a
        ' first start gives.
        Ustaw("Czy po błędzie próbować ponownie <Tak/Nie>", "Tak")
        Zdarzenie("Form1_Load")
    End Sub
    <Fact>
    Public Sub Menu_ustawien_pokazuje_grupy_i_zapisuje_zmiany()
        Dim _Forma As Form1 = Przygotuj()
        Dim _Grupy = _Forma.TSMI_Parametry.DropDownItems.Cast(Of ToolStripMenuItem).ToDictionary(Function(m) m.Text)
        ' The groups are expected in exactly this order, as the menu builds them.
        Assert.Equal({"Ogólne", "Obsługa inwentaryzacji", "RO=>r.wew; RO=>PWP, RO=>MM", "Asseco BS", "RW => PW (produkcja Evnelia)", "PW => RW (z cechami)"}, _Grupy.Keys.ToArray())
        ' Each setting is headed by a ToolStripLabel carrying its name, and the item right after
        ' the label is its editor; the two lookups below rely on that layout.
        Assert.Equal(46, _Grupy.Values.Sum(Function(m) m.DropDownItems.OfType(Of ToolStripLabel).Count))
        Dim _Pozycje = _Grupy("Asseco BS").DropDownItems.Cast(Of ToolStripItem).ToList()
        ' A Tak/Nie setting is edited in a combo box that offers exactly those two values.
        Dim _Lista = CType(_Pozycje(_Pozycje.FindIndex(Function(i) i.Text = "Czy generować towary do AssecoBS <Tak/Nie>") + 1), ToolStripComboBox)
        Assert.Equal({"Tak", "Nie"}, _Lista.Items.Cast(Of String).ToArray())
        _Pozycje = _Grupy("Obsługa inwentaryzacji").DropDownItems.Cast(Of ToolStripItem).ToList()
        Dim _Pole = CType(_Pozycje(_Pozycje.FindIndex(Function(i) i.Text = "Ile pozycji na 1 AIP") + 1), ToolStripTextBox)
        ' Changing an editor must write the registry at once. Finally puts back "Nie" and "3", so
        ' later tests see those values whatever happens.
        Try
            _Lista.SelectedItem = "Tak"
            _Pole.Text = "5"
            Assert.Equal("Tak", Odczytaj("Czy generować towary do AssecoBS <Tak/Nie>"))
            Assert.Equal("5", Odczytaj("Ile pozycji na 1 AIP"))
        Finally
            _Lista.SelectedItem = "Nie"
            _Pole.Text = "3"
        End Try
        ' The SMTP menu lists its settings by name, SMTP_Serwer among them.
        Assert.True(_Forma.TSMI_UstawieniaSMTP.Visible And _Forma.TSMI_AutoStart.Visible)
        Assert.Contains(_Forma.TSMI_UstawieniaSMTP.DropDownItems.Cast(Of ToolStripItem), Function(i) i.Text = "SMTP_Serwer")
    End Sub

    ''' <summary>
    ''' Program_Konczy_Sie starts the built program under Mono from the test output folder;
    ''' MONO_IOMAP=all makes Mono tolerate differences of case and path separators in file names. It
    ''' returns whether the program exited within the given seconds and kills it otherwise.
    ''' </summary>
    Private Shared Function Program_Konczy_Sie(ByVal _Sekundy As Integer) As Boolean
        Dim _Start As New ProcessStartInfo("mono", "JKOptimaCron.exe") With {.UseShellExecute = False, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}
        _Start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using _Proces As Process = Process.Start(_Start)
            If _Proces.WaitForExit(_Sekundy * 1000) Then Return True
            _Proces.Kill()
            Return False
        End Using
    End Function

    <Fact>
    Public Sub Program_konczy_sie_po_kolejce_a_bez_bazy_nie_startuje()
        ' Przygotuj makes sure the services are running before the registry key, which the child
        ' program also reads, is changed.
        Przygotuj()
        Dim _Polaczenie As String = Odczytaj("Serwer_Polaczenie")
        Try
            Ustaw("Czy automat", "1")
            ' A one-second check interval lets the child program reach its queue soon after it
            ' starts.
            Ustaw("Co ile sekund sprawdzać zadania", "1")
            Ustaw("Czy zakończyć program po wykonaniu kolejki <Tak/Nie>", "Nie")
            ' With ending after the queue off, the program must still be running after 15 seconds.
            Assert.False(Program_Konczy_Sie(15))
            Ustaw("Czy zakończyć program po wykonaniu kolejki <Tak/Nie>", "Tak")
            Assert.True(Program_Konczy_Sie(90))
            Ustaw("Czy zakończyć program po wykonaniu kolejki <Tak/Nie>", "Nie")
            ' With the connection string altered, the program must exit on its own within 60
            ' seconds, even with Automat on and ending after the queue off.
            Ustaw("Serwer_Polaczenie", _Polaczenie.Replace("3307", "1"))
            Assert.True(Program_Konczy_Sie(60))
        Finally
            ' The connection, the end setting and the quiet 3600-second interval are restored, so
            ' later tests and their Form1 timers are unaffected.
            Ustaw("Serwer_Polaczenie", _Polaczenie)
            Ustaw("Czy zakończyć program po wykonaniu kolejki <Tak/Nie>", "Nie")
            Ustaw("Co ile sekund sprawdzać zadania", "3600")
        End Try
    End Sub
End Class

''' <summary>dekoduj_dane: the JSON of a task flattened to rows {level, name, value} in source order.</summary>
<Collection("JK")>
Public Class Testy_JSON

    <Fact>
    Public Sub Kolejnosc_powtorzone_klucze_i_zagniezdzone_nazwy()
        ' The repeated key TrE_TwrID stays as two separate rows in source order. Keys of the
        ' nested object take their parent's name and an underscore as a prefix, at level 1.
        Dim _Wiersze As ArrayList = GenerujDokumenty.dekoduj_dane("{""TrE_TwrID"":5,""TrE_IloscJM"":2.5,""TrE_TwrID"":7,""Nag"":{""Kod"":""A"",""Bufor"":true}}")
        Assert.Equal({"TrE_TwrID", "TrE_IloscJM", "TrE_TwrID", "Nag_Kod", "Nag_Bufor"}, _Wiersze.Cast(Of Object()).Select(Function(r) CStr(r(1))).ToArray())
        ' The expected "2,5" means the number is turned to text with a comma decimal separator,
        ' and the boolean becomes "True".
        Assert.Equal({"5", "2,5", "7", "A", "True"}, _Wiersze.Cast(Of Object()).Select(Function(r) r(2).ToString).ToArray())
        Assert.Equal({0, 0, 0, 1, 1}, _Wiersze.Cast(Of Object()).Select(Function(r) CInt(r(0))).ToArray())
        ' The name differs in case and has a trailing space, yet it still finds the value. Because
        ' the first two rows are skipped, the first match left in the list, 7, is what comes back.
        Assert.Equal("7", GenerujDokumenty._Oddaj_z_pom_dane_z_JSON("tre_twrid ", New ArrayList(_Wiersze.Cast(Of Object()).Skip(2).ToList())))
        ' Every element of a top-level array gets its index in front of its keys.
        Dim _Tablica As ArrayList = GenerujDokumenty.dekoduj_dane("[{""a"":1},{""a"":2}]")
        ' An array element's keys are prefixed with its index, padded to six digits, and two
        ' underscores.
        Assert.Equal("000002__a", CStr(_Tablica(1)(1)))
    End Sub

    <Fact>
    Public Sub Null_zly_i_pusty_JSON()
        ' A null value makes dekoduj_dane return a message string instead of a list of rows.
        Assert.Contains("Nie obsługiwany typ danych", CStr(GenerujDokumenty.dekoduj_dane("{""a"":1,""b"":null}")))
        ' Truncated JSON returns an error JSON string rather than throwing.
        Assert.StartsWith("{""success"":false,", CStr(GenerujDokumenty.dekoduj_dane("{""a"":")))
        ' Input that is only whitespace gives Nothing.
        Assert.Null(GenerujDokumenty.dekoduj_dane("  "))
        ' A name absent from the rows gives an error JSON.
        Assert.StartsWith("{""success"":false,", GenerujDokumenty._Oddaj_z_pom_dane_z_JSON("brak", GenerujDokumenty.dekoduj_dane("{""a"":1}")))
    End Sub
End Class
