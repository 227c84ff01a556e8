' Runs a background job processor for the JK_Optima_Cron table. On each Timer1 tick where
' CheckBox_Automat is checked, it first runs the generators switched on in the settings, then
' executes every unfinished JK_Optima_Cron row by its action name and writes the result, success
' flag and finished flag back to that row. The constructor registers the settings with their
' defaults, connects, and creates the table from sql.txt when it is missing; Form1_Load then reads
' the interval, the retry flag and the automation switch and fills the grid once. Timer2 reloads
' the grid, and Timer3 animates a progress bar over one Timer1 period. Every grid reload goes
' through Button_Odswiez_Click, which pauses and restarts Timer1 and Timer2. Shared fields link
' the handlers: _load mutes the radio handlers, Licznik_Cykli counts ticks, and _Czy_Koniec asks
' Timer1_Tick to end the process.
Imports System.IO
Imports JK_Bibliotekax_4

Partial Public Class Form1
    Inherits Form_Pusta

    ''' <summary>
    ''' Stays True until Form1_Load has done its own first refresh, so the radio handlers do not
    ''' trigger extra reloads while startup code is still changing controls.
    ''' </summary>
    Dim _load As Boolean = True
    ''' <summary>
    ''' Set in Form1_Load from the retry setting. When True, a failed task keeps
    ''' JK_Optima_Cron_Zakonczony = 0 and is read again on the next tick; when False, it is closed
    ''' with JK_Optima_Cron_Poprawnie = 0.
    ''' </summary>
    Public Probowac_Ponownie As Boolean = False
    ''' <summary>
    ''' Cancelling the close and hiding keeps the process and its timers alive; the process ends
    ''' only through the End statements in the constructor and in Timer1_Tick.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        e.Cancel = True
        Me.Hide()
    End Sub
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Both status strips are made visible because the progress bar and TSL_Status live on them
        ' and are updated by the timers.
        SS_Dolny.Visible = True
        SS_Gorny.Visible = True

        Dim str_Sc As String = Rejestr_Odczytaj("Scieżka do plików LOG")
        LOG_Ustaw_Sciezke_Do_Pliku(str_Sc)
        TS_ProgressBar.Step = 1

        Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString & 12345)))

        _Czy_Wersja_Demo = _Czy_Wersja_Demo

        Me.Refresh()

        ' The first reload runs while _load is still True and leaves Timer1 and Timer2 enabled;
        ' the ticks still do nothing until CheckBox_Automat is checked.
        Button_Odswiez_Click(sender, e)

        _load = False
        ' The setting is in seconds, so the default "10" gives 10000 ms here and 20000 ms for
        ' Timer2. A non-numeric value makes CType throw inside Load.
        Timer1.Interval = CType(Rejestr_Odczytaj("Co ile sekund sprawdzać zadania").ToString, Integer) * 1000
        Timer2.Interval = Timer1.Interval * 2
        ' The value is upper-cased before the comparison, so "Tak" and "tak" both enable retries;
        ' any other text, including an empty one, disables them.
        Probowac_Ponownie = Rejestr_Odczytaj("Czy po błędzie próbować ponownie <Tak/Nie>").ToString.ToUpper = "TAK"

        ' A default of "0" is written on first run so that the read below always finds a value.
        If JK_Rejestry.Rejestr_Czy_jest("Czy automat") = False Then
            Rejestr_Zapisz("Czy automat", "0")
        End If

        ' Only the stored text "1" turns automation on. If this changes the check state,
        ' CheckBox_Automat_CheckedChanged runs, saves the value back and enables the three timers
        ' and the progress bar.
        CheckBox_Automat.Checked = Rejestr_Odczytaj("Czy automat").ToString.ToUpper = "1"

    End Sub
    ''' <summary>
    ''' Each AddNew call passes a key, a default value and an optional group label; the yes/no
    ''' switches also pass the ToolStripComboBox type with the choices Tak and Nie. Timer1_Tick and
    ''' Form1_Load read these same keys back by their exact text, so a key renamed here must be
    ''' renamed there too.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        MyApp_Par_Dodatkowe.AddNew("Scieżka do plików LOG", "C:\JK_Optima_Cron\LOG")
        MyApp_Par_Dodatkowe.AddNew("Co ile sekund sprawdzać zadania", "10")
        MyApp_Par_Dodatkowe.AddNew("Czy po błędzie próbować ponownie <Tak/Nie>", "Tak", "", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ToolStripComboBox, {"Tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew("Czy generować (RW => PW) <Tak/Nie>", "Nie", "", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ToolStripComboBox, {"Tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew("Czy generować AIP <Tak/Nie>", "Nie", "Obsługa inwentaryzacji", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ToolStripComboBox, {"Tak", "Nie"})
        ' Read in Timer1_Tick as the maximum number of items under one CDN.PodArkuszInwenNag
        ' header.
        MyApp_Par_Dodatkowe.AddNew("Ile pozycji na 1 AIP", "3", "Obsługa inwentaryzacji")
        ' This text is matched against WMS_AIP2OPT.Status to select the rows that are waiting to
        ' be turned into sheets.
        MyApp_Par_Dodatkowe.AddNew("Status generowania AIP", "Zamknięty", "Obsługa inwentaryzacji")
        MyApp_Par_Dodatkowe.AddNew("Wysylac_Email <Tak/Nie>", "Nie", "RO=>r.wew; RO=>PWP, RO=>MM")
        MyApp_Par_Dodatkowe.AddNew("Temat_Email", "Przygotowano dokument @@TrN_NumerPelny@@ dla kontrahenta [@@Knt_Kod@@] @@Knt_Nazwa1@@.", "RO=>r.wew; RO=>PWP, RO=>MM")
        MyApp_Par_Dodatkowe.AddNew("Wiadomosc_Email", "Przygotowano dokument @@TrN_NumerPelny@@ dla kontrahenta [@@Knt_Kod@@] @@Knt_Nazwa1@@. Proszę kontynuować jego obsługę w Optimie.", "RO=>r.wew; RO=>PWP, RO=>MM")

        MyApp_Par_Dodatkowe.AddNew("Czy generować (RO=>r.wew; RO=>PWP, RO=>MM) <Tak/Nie>", "Nie", "RO=>r.wew; RO=>PWP, RO=>MM", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ToolStripComboBox, {"Tak", "Nie"})
        ' The filter is stored as a raw SQL condition fragment rather than as a structured value.
        MyApp_Par_Dodatkowe.AddNew("Filtr dla dokumentów RO", "Trn_NumerPelny like 'RO/%' and trn_bufor=1", "RO=>r.wew; RO=>PWP, RO=>MM")
        ' Compared with Licznik_Cykli on every tick where the RO switch is on; the default 20
        ' makes the conversion run on every 20th such tick.
        MyApp_Par_Dodatkowe.AddNew("Co ile cykli sprawdzania zadań przekształacać dokumenty (RO=>r.wew; RO=>PWP, RO=>MM)", "20", "RO=>r.wew; RO=>PWP, RO=>MM")
        MyApp_Par_Dodatkowe.AddNew("Przedrostek magazynu", "M", "RO=>r.wew; RO=>PWP, RO=>MM")
        MyApp_Par_Dodatkowe.AddNew("Przedrostek kontrahenta", "AAA", "RO=>r.wew; RO=>PWP, RO=>MM")
        MyApp_Par_Dodatkowe.AddNew("Czy zakończyć program po wykonaniu kolejki <Tak/Nie>", "Nie", "RO=>r.wew; RO=>PWP, RO=>MM", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ToolStripComboBox, {"Tak", "Nie"})

        MyApp_Par_Dodatkowe.AddNew("Adres do API AssecoBS dla grup magazynowych", "https://erpcloud.assecobs.pl/...", "Asseco BS")
        MyApp_Par_Dodatkowe.AddNew("Adres do API AssecoBS dla towarów", "https://erpcloud.assecobs.pl/...", "Asseco BS")
        MyApp_Par_Dodatkowe.AddNew("Adres do API AssecoBS dla dokumentów MM", "https://erpcloud.assecobs.pl/...", "Asseco BS")

        MyApp_Par_Dodatkowe.AddNew("Czy generować grupy magazynowe do AssecoBS <Tak/Nie>", "Nie", "Asseco BS", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ToolStripComboBox, {"Tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew("Kod atrybutu grupy magazynowej- wysłano do AssecoBS", "Eksport_WMS", "Asseco BS")

        MyApp_Par_Dodatkowe.AddNew("Czy generować towary do AssecoBS <Tak/Nie>", "Nie", "Asseco BS", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ToolStripComboBox, {"Tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew("Kod atrybutu towaru - wysłano do AssecoBS", "Eksport_WMS", "Asseco BS")
        ' The filter values for the export generators are SQL fragments, passed on after Trim as
        ' the Filtr argument.
        MyApp_Par_Dodatkowe.AddNew("Filtr SQL towarów do wysyłki do AssecoBS", " Twr_Typ = 1 and Twr_NieAktywny = 0 ", "Asseco BS")

        MyApp_Par_Dodatkowe.AddNew("Czy generować dokumenty MM do AssecoBS <Tak/Nie>", "Nie", "Asseco BS", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ToolStripComboBox, {"Tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew("Kod atrybutu dokumentu - wysłano do AssecoBS", "Eksport_WMS", "Asseco BS")
        MyApp_Par_Dodatkowe.AddNew("Filtr SQL dokumentów MM do wysyłki do AssecoBS", " Trn_Bufor = 0 ", "Asseco BS")

        MyApp_Par_Dodatkowe.AddNew("Czy generować RW => PW (produkcja Evnelia) <Tak/Nie>", "Nie", "RW => PW (produkcja Evnelia)", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ToolStripComboBox, {"Tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew("Symbol dokumentu RW", "RW_P", "RW => PW (produkcja Evnelia)")
        MyApp_Par_Dodatkowe.AddNew("Symbol dokumentu PW", "PW_P", "RW => PW (produkcja Evnelia)")
        MyApp_Par_Dodatkowe.AddNew("Dokumenty RW / PW do bufora <Tak/Nie>", "Tak", "RW => PW (produkcja Evnelia)", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ToolStripComboBox, {"Tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew("Scieżka do plików z kolektorów (produkcja Evnelia)", "C:\JK_Optima_Cron\Z_Kolektora", "RW => PW (produkcja Evnelia)")
        MyApp_Par_Dodatkowe.AddNew("Scieżka zapisu plików po imporcie z kolektorów (produkcja Evnelia)", "C:\JK_Optima_Cron\Zaimportowane", "RW => PW (produkcja Evnelia)")

        MyApp_Par_Dodatkowe.AddNew("Czy generować PW => RW (z cechami) <Tak/Nie>", "Nie", "PW => RW (z cechami)", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ToolStripComboBox, {"Tak", "Nie"})
        ' As the key text states, several feature codes are given in one value, separated by #.
        MyApp_Par_Dodatkowe.AddNew("Kody cech dla PW rozdzielone # (PW => RW (z cechami))", "Numer_Produktu", "PW => RW (z cechami)")
        MyApp_Par_Dodatkowe.AddNew("Kody cech dla RW rozdzielone # (PW => RW (z cechami))", "Numer_Surowca", "PW => RW (z cechami)")
        MyApp_Par_Dodatkowe.AddNew("Kod magazynu dla PW (PW => RW (z cechami))", "Magazyn", "PW => RW (z cechami)")
        MyApp_Par_Dodatkowe.AddNew("Kod magazynu dla RW (PW => RW (z cechami))", "Magazyn", "PW => RW (z cechami)")

        MyApp_Par_Dodatkowe.AddNew("Dokumenty PW / RW do bufora (PW => RW (z cechami)) <Tak/Nie>", "Tak", "PW => RW (z cechami)")


        MyApp_Par_Dodatkowe.AddNew("Symbol dokumentu RW (z cechami)", "RW_P", "PW => RW (z cechami)")
        MyApp_Par_Dodatkowe.AddNew("Symbol dokumentu PW (z cechami)", "PW_P", "PW => RW (z cechami)")

        MyApp_Par_Dodatkowe.AddNew("Kod kontrahenta dla dokumentu RW (z cechami)", "!NIEOKREŚLONY!", "PW => RW (z cechami)")
        MyApp_Par_Dodatkowe.AddNew("Kod kontrahenta dla dokumentu PW (z cechami)", "!NIEOKREŚLONY!", "PW => RW (z cechami)")

        MyApp_Par_Dodatkowe.AddNew("Scieżka do plików z kolektorów (PW => RW (z cechami))", "C:\JK_Optima_Cron\Z_Kolektora", "PW => RW (z cechami)")
        MyApp_Par_Dodatkowe.AddNew("Scieżka zapisu plików po imporcie z kolektorów (PW => RW (z cechami))", "C:\JK_Optima_Cron\Zaimportowane", "PW => RW (z cechami)")
        MyApp_Par_Dodatkowe.AddNew("Rozszerzenie pliku do importu (PW => RW (z cechami)", "PWP_RWS", "PW => RW (z cechami)")

        TSMI_UstawieniaSMTP.Visible = True
        TSMI_AutoStart.Visible = True

        _Wspolpraca_Z_Optima = True

        _Sprawdzac_Wersje = False
        _Bledy_Do_Komunikatu = False
        _Bledy_Do_Statusu = True
        ' Ustal_Connection is followed by a check of Me.Tag; when it is False the process ends
        ' immediately with End, before sprawdz_tabele touches the database.
        Ustal_Connection(Me, False, "KB;KP")
        If Me.Tag = False Then
            End
        End If
        ' Runs in the constructor, so a missing sql.txt throws before the form is ever shown.
        sprawdz_tabele()
    End Sub

    ''' <summary>
    ''' Both timers are stopped while the grid is rebound and restarted at the end. When Timer1_Tick
    ''' calls this, Timer1 is therefore re-enabled before the tick returns; because this is a
    ''' WinForms timer raised on the UI thread, no second tick can start inside the running one.
    ''' </summary>
    Private Sub Button_Odswiez_Click(sender As Object, e As EventArgs) Handles Button_Odswiez.Click

        Timer1.Enabled = False
        Timer2.Enabled = False
        ' RadioButton1 shows all unfinished tasks. RadioButton2 shows the 100 finished tasks with
        ' the highest IDs, since the order is JK_Optima_Cron_ID DESC. RadioButton3 sets neither
        ' value, so it passes an empty filter with all columns.
        Dim _Filtr As String = ""
        Dim _Top As String = " * "
        If RadioButton1.Checked = True Then
            _Filtr = " JK_Optima_Cron_Zakonczony = 0 "
        End If
        If RadioButton2.Checked = True Then
            _Filtr = " JK_Optima_Cron_Zakonczony = 1 "
            _Top = " top (100) * "
        End If

        DGV_Elem.Visible = False
        ' With AutoGenerateColumns off, only the designer columns appear. Other handlers read
        ' cells through those designer names, such as DGV_JK_Optima_Cron_ID.
        DGV_Elem.AutoGenerateColumns = False
        DGV_Elem.DataSource = Tabela_Select(_Top, " JK_Optima_Cron  ", _Filtr, "JK_Optima_Cron_ID DESC")
        DGV_Elem.Visible = True
        DGV_Elem.Refresh()
        Me.Refresh()
        Timer1.Enabled = True
        Timer2.Enabled = True
    End Sub
    ''' <summary>
    ''' A switch between radio buttons raises CheckedChanged on both the old and the new button;
    ''' reloading only for the one that became checked gives a single refresh.
    ''' </summary>
    Private Sub RadioButton1_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton1.CheckedChanged
        If _load = True Then Exit Sub
        If RadioButton1.Checked = True Then
            Button_Odswiez_Click(sender, e)
        End If
    End Sub

    Private Sub RadioButton2_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton2.CheckedChanged
        If _load = True Then Exit Sub
        If RadioButton2.Checked = True Then
            Button_Odswiez_Click(sender, e)
        End If
    End Sub
    Private Sub RadioButton3_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton3.CheckedChanged
        If _load = True Then Exit Sub
        If RadioButton3.Checked = True Then
            Button_Odswiez_Click(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' A click in the DGV_Usun_Zadanie column does not delete the row. It closes an unfinished task
    ''' with the result 'zadanie usunięte' and Poprawnie = 0, so Timer1_Tick no longer picks it up.
    ''' Tasks that are already finished are left unchanged.
    ''' </summary>
    Private Sub DGV_Elem_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DGV_Elem.CellClick
        ' Header clicks report RowIndex -1 and are ignored.
        If e.RowIndex < 0 Then Exit Sub

        If DGV_Elem.Columns(e.ColumnIndex).Name = "DGV_Usun_Zadanie" Then
            If DGV_Elem.Rows(e.RowIndex).Cells("DGV_JK_Optima_Cron_Zakonczony").Value = 0 Then
                Tabela_WykonajPolecenie("update JK_Optima_Cron set JK_Optima_Cron_Koniec = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "' , JK_Optima_Cron_Rezultat = 'zadanie usunięte', JK_Optima_Cron_Zakonczony = 1 , JK_Optima_Cron_Poprawnie = 0 where JK_Optima_Cron_ID = " & DGV_Elem.Rows(e.RowIndex).Cells("DGV_JK_Optima_Cron_ID").Value)
                Button_Odswiez_Click(sender, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' One processing pass: the enabled generators run first, then the queue of unfinished tasks,
    ''' then the exit check and the grid refresh.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        If CheckBox_Automat.Checked = False Then Exit Sub
        ' Timer1 stays off for the whole pass and is turned back on at the end, on success and
        ' after a caught error alike; only the End branch skips that.
        Timer1.Enabled = False
        TSL_Status.Visible = True
        TSL_Status.Text = "Start generowania / przetwarzania..."
        Try
            Dim JK_Optima_Cron_DT As DataTable


            ' Every generator block and the task loop are guarded by _Czy_Wersja_Demo, so in demo
            ' mode a tick only reads the queue, checks for exit and refreshes.
            If _Czy_Wersja_Demo = False Then
                If Rejestr_Odczytaj("Czy generować AIP <Tak/Nie>").ToString.Trim.ToUpper = "TAK" Then
                    NotifyIcon1.ShowBalloonTip(1000, "JK Optima Cron", vbCrLf & "Generowanie AIP...", ToolTipIcon.Info)
                    Try
                        Dim il_os As Integer = CType(Rejestr_Odczytaj("Ile pozycji na 1 AIP").ToString, Integer)
                        Dim Status_Gen_AIP As String = Replace(CType(Rejestr_Odczytaj("Status generowania AIP"), String), "'", "''")
                        Dim lp As Integer = 0

                        ' The GROUP BY is appended to the condition argument, which yields one row
                        ' per distinct AI_ID that has rows in the selected status.
                        Dim AI_ID_DT As DataTable = Tabela_Select("AI_ID", "WMS_AIP2OPT", "(Status = N'" & Status_Gen_AIP & "') GROUP BY AI_ID", "")
                        For Each dr_aip As DataRow In AI_ID_DT.Rows
                            ' The INNER JOINs keep only items whose Twr_ID exists in CDN.Towary
                            ' and that have a CDN.TraElem line on the same document (TrE_TrNId =
                            ' AI_ID); other items are skipped without a sheet line.
                            Dim WMS_AIP2OPT_ELEMENTY_DT As DataTable = Tabela_Select("WMS_AIP2OPT.AI_ID, WMS_AIP2OPT.Twr_ID, WMS_AIP2OPT.IloscJM, WMS_AIP2OPT.Status, CDN.Towary.Twr_Kod, CDN.Towary.Twr_EAN, CDN.Towary.Twr_Nazwa, CDN.Towary.Twr_JM, CDN.TraElem.TrE_TrEID", "WMS_AIP2OPT INNER JOIN CDN.Towary ON WMS_AIP2OPT.Twr_ID = CDN.Towary.Twr_TwrId INNER JOIN CDN.TraElem ON CDN.Towary.Twr_TwrId = CDN.TraElem.TrE_TwrId AND WMS_AIP2OPT.AI_ID = CDN.TraElem.TrE_TrNId", "(AI_ID = " & dr_aip("AI_ID") & ") and (Status = N'" & Status_Gen_AIP & "')")
                            Dim lp_el As Integer = 0
                            For Each dr_el_aip As DataRow In WMS_AIP2OPT_ELEMENTY_DT.Rows
                                lp_el += 1
                                ' lp_el cycles from 1 to il_os, and each 1 starts a new header.
                                ' For example, with il_os = 3 and seven items, the PAE_Lp values
                                ' are 1,2,3,1,2,3,1, giving three headers with 3, 3 and 1 items.
                                ' An il_os of 0 or less resets every item to 1, so each item gets
                                ' its own header.
                                If lp_el > il_os Then lp_el = 1
                                If lp_el = 1 Then
                                    ' PAI_TrNId is the AI_ID. PAI_NumerNr is computed inside the
                                    ' INSERT as the current maximum plus one, or 1 when
                                    ' CDN.PodArkuszInwenNag is empty.
                                    Dim Sql_Str_main As String = "" & dr_aip("AI_ID") & ",isnull((SELECT MAX(PAI_NumerNr) + 1 AS Expr1 FROM CDN.PodArkuszInwenNag),1),0,'',1,1,getdate(),1,1,getdate(),'ADMIN','Administrator','ADMIN','Administrator'"
                                    ' The value returned by Tabela_Insert is kept in lp and
                                    ' written as PAE_PAIId of this header's items until the next
                                    ' header replaces it.
                                    lp = Tabela_Insert("CDN.PodArkuszInwenNag", "PAI_TrNId, PAI_NumerNr, PAI_Status, PAI_Opis, PAI_OpeZalId, PAI_StaZalId, PAI_TS_Zal, PAI_OpeModId, PAI_StaModId, PAI_TS_Mod, PAI_OpeModKod, PAI_OpeModNazwisko, PAI_OpeZalKod, PAI_OpeZalNazwisko", Sql_Str_main, "PAI_PAIId", "PAI_PAIId", False)
                                End If
                                ' Text values have single quotes doubled, and IloscJM has its
                                ' decimal comma turned into a dot for the SQL literal, so "2,5"
                                ' becomes 2.5. Twr_JM fills both PAE_Jm and PAE_JMZ.
                                Dim Sql_Str_El As String = "" & lp & ", " & lp_el & "," & dr_el_aip("TrE_TrEID") & "," & dr_el_aip("Twr_ID") & ",N'" & dr_el_aip("Twr_Kod").ToString.Replace("'", "''") & "',N'" & dr_el_aip("Twr_Nazwa").ToString.Replace("'", "''") & "',N'" & dr_el_aip("Twr_EAN").ToString.Replace("'", "''") & "'," & dr_el_aip("IloscJM").ToString.Trim.Replace(",", ".") & ",N'" & dr_el_aip("Twr_JM").ToString.Replace("'", "''") & "',N'" & dr_el_aip("Twr_JM").ToString.Replace("'", "''") & "'"

                                Tabela_Insert("CDN.PodArkuszInwenElem", "PAE_PAIId, PAE_Lp, PAE_TrEId, PAE_TwrId, PAE_TwrKod, PAE_TwrNazwa, PAE_TwrEAN, PAE_Ilosc, PAE_Jm, PAE_JMZ", Sql_Str_El, "PAE_PAEId", "PAE_PAEId", False)
                            Next

                            ' This sets WMS_Inwent_Status only after every item of this AI_ID has
                            ' been inserted. The WMS_AIP2OPT rows read here get the same status, so
                            ' the next tick does not read them again.
                            Tabela_WykonajPolecenie("update WMS_Inwent_Status set WMS_AI_Status = 'Wczytane do AIP' where WMS_AI_TrnID = " & dr_aip("AI_ID"))
                            Tabela_WykonajPolecenie("update WMS_AIP2OPT set Status = N'Wczytane do AIP' where (AI_ID = " & dr_aip("AI_ID") & ") and (Status = N'" & Status_Gen_AIP & "')")
                        Next
                    Catch ex As Exception
                        ' An exception here ends sheet generation for the rest of this tick only;
                        ' the generators below still run.
                        oo()
                    End Try
                End If
            End If

            If _Czy_Wersja_Demo = False Then
                If Rejestr_Odczytaj("Czy generować (RW => PW) <Tak/Nie>").ToString.Trim.ToUpper = "TAK" Then
                    JK_Generowanie_RW_PW_Produkcja()
                End If
            End If

            If _Czy_Wersja_Demo = False Then
                If Rejestr_Odczytaj("Czy generować PW => RW (z cechami) <Tak/Nie>").ToString.Trim.ToUpper = "TAK" Then
                    JK_Generowanie_PW_RW_cechy()
                End If
            End If

            If _Czy_Wersja_Demo = False Then
                If Rejestr_Odczytaj("Czy generować grupy magazynowe do AssecoBS <Tak/Nie>").ToString.Trim.ToUpper = "TAK" Then
                    ' AssecoBS_Adres is a shared field that is reassigned just before each export
                    ' call, so each generator runs with the address read for it immediately above.
                    AssecoBS_Adres = Rejestr_Odczytaj("Adres do API AssecoBS dla grup magazynowych").ToString.Trim
                    Dim _Kod_Atrybutu As String = Rejestr_Odczytaj("Kod atrybutu grupy magazynowej- wysłano do AssecoBS").ToString.Trim
                    JK_Generowanie_AssecoBS_Gr_Mag(_Kod_Atrybutu)
                End If
                If Rejestr_Odczytaj("Czy generować towary do AssecoBS <Tak/Nie>").ToString.Trim.ToUpper = "TAK" Then
                    AssecoBS_Adres = Rejestr_Odczytaj("Adres do API AssecoBS dla towarów").ToString.Trim
                    Dim _Kod_Atrybutu As String = Rejestr_Odczytaj("Kod atrybutu towaru - wysłano do AssecoBS").ToString.Trim
                    Dim Filtr As String = Rejestr_Odczytaj("Filtr SQL towarów do wysyłki do AssecoBS").ToString.Trim
                    JK_Generowanie_AssecoBS_TWR(_Kod_Atrybutu, Filtr)
                End If
                If Rejestr_Odczytaj("Czy generować dokumenty MM do AssecoBS <Tak/Nie>").ToString.Trim.ToUpper = "TAK" Then
                    AssecoBS_Adres = Rejestr_Odczytaj("Adres do API AssecoBS dla dokumentów MM").ToString.Trim
                    Dim _Kod_Atrybutu As String = Rejestr_Odczytaj("Kod atrybutu dokumentu - wysłano do AssecoBS").ToString.Trim
                    Dim Filtr As String = Rejestr_Odczytaj("Filtr SQL dokumentów MM do wysyłki do AssecoBS").ToString.Trim
                    JK_Generowanie_AssecoBS_MM(_Kod_Atrybutu, Filtr)
                End If
            End If

            If _Czy_Wersja_Demo = False Then
                If Rejestr_Odczytaj("Czy generować (RO=>r.wew; RO=>PWP, RO=>MM) <Tak/Nie>").ToString.Trim.ToUpper = "TAK" Then
                    ' Licznik_Cykli counts only ticks where this switch is on. It runs the
                    ' conversion when it equals the setting and then starts again from 0, so a
                    ' setting of 20 runs it on the 20th, 40th, ... such tick.
                    Licznik_Cykli += 1
                    If Licznik_Cykli = CInt(Rejestr_Odczytaj("Co ile cykli sprawdzania zadań przekształacać dokumenty (RO=>r.wew; RO=>PWP, RO=>MM)").ToString) Then
                        NotifyIcon1.ShowBalloonTip(1000, "JK Optima Cron", vbCrLf & "Sprawdzam czy jest coś do wykonania...", ToolTipIcon.Info)
                        JK_Generowanie_RO(Licznik_Cykli)
                        Licznik_Cykli = 0
                    End If
                End If
            End If
            ' Unfinished tasks are read only after the generators above have run.
            JK_Optima_Cron_DT = Tabela_Select("*", "JK_Optima_Cron", "JK_Optima_Cron_Zakonczony = 0", "")
            If _Czy_Wersja_Demo = False Then
                ' Timer2 is stopped so the grid is not reloaded while tasks run. It is switched
                ' back on by the Button_Odswiez_Click call after the loop, which happens whenever
                ' the table had rows, which is the only case in which this body runs.
                For Each dr As DataRow In JK_Optima_Cron_DT.Rows
                    Timer2.Enabled = False
                    '_ID By ID JK_Optima_Cron
                    '_Dzialanie # nazwa metody 
                    '_JSON obiekt kolekcji kluczy i wartości
                    NotifyIcon1.ShowBalloonTip(1000, "JK Optima Cron", vbCrLf & "Przetwarzam zadanie (" & dr("JK_Optima_Cron_Dzialanie") & ") JK_Optima_Cron_ID = " & dr("JK_Optima_Cron_ID"), ToolTipIcon.Info)
                    ' The parameters are '#'-separated: "a#b#c" gives Param(0) to Param(2), and an
                    ' empty value gives a single empty element. The HA actions index three parts,
                    ' so fewer parts raise an exception that the outer Catch records as a failure.
                    Dim Param() As String = dr("JK_Optima_Cron_JSON").ToString.Split("#"c)
                    Dim rezultat As String = ""
                    Try
                        ' The product attribute and HA actions call their function. Actions with an
                        ' empty Case, and names not listed here, leave rezultat empty. An empty
                        ' result is recorded as not successful below.
                        Select Case dr("JK_Optima_Cron_Dzialanie")

                            Case "Generowanie_PW_RW_cechy"
                            Case "Dodaj_Atrybuty_Towaru"
                                rezultat = GenerujDokumenty.JK_Dodaj_Atrybuty_Towaru(Param(0), "Dodaj_Atrybuty_Towaru")
                            Case "Usun_Atrybuty_Towaru"
                                rezultat = GenerujDokumenty.JK_Usun_Atrybuty_Towaru(Param(0), "Usun_Atrybuty_Towaru")
                            Case "Dodanie_Firmy"
                            Case "BackUP_Firmy"
                            Case "Restore_Firmy"
                            Case "Wydruk"

                            Case "Ksieguj_dokument_do_VAT"
                            Case "Ksieguj_HA_do_KH"
                            Case "Generuj_AM_srodek_trwaly"
                            Case "Ksieguj_AM_srodek_trwaly_do_KPiR"

                            Case "Dodaj_dokumentHA"
                                rezultat = GenerujDokumenty.dodaj_dokumentHA(Param(0), Param(1), Param(2), "Dodaj_dokumentHA")
                                NotifyIcon1.ShowBalloonTip(1000, "JK Optima Cron", vbCrLf & "Błąd: " & rezultat & vbCrLf & vbCrLf & "zadanie (" & dr("JK_Optima_Cron_Dzialanie") & ") JK_Optima_Cron_ID = " & dr("JK_Optima_Cron_ID"), ToolTipIcon.Info)
                            Case "Zmien_dokumentHA"
                                rezultat = GenerujDokumenty.zmien_dokumentHA(Param(0), Param(1), Param(2), "Zmien_dokumentHA")
                                NotifyIcon1.ShowBalloonTip(1000, "JK Optima Cron", vbCrLf & "Błąd: " & rezultat & vbCrLf & vbCrLf & "zadanie (" & dr("JK_Optima_Cron_Dzialanie") & ") JK_Optima_Cron_ID = " & dr("JK_Optima_Cron_ID"), ToolTipIcon.Info)
                            Case "Koryguj_dokumentHAMM"
                                rezultat = GenerujDokumenty.koryguj_dokumentHAMM(Param(0), Param(1), Param(2), "Koryguj_dokumentHAMM")
                                NotifyIcon1.ShowBalloonTip(1000, "JK Optima Cron", vbCrLf & "Błąd: " & rezultat & vbCrLf & vbCrLf & "zadanie (" & dr("JK_Optima_Cron_Dzialanie") & ") JK_Optima_Cron_ID = " & dr("JK_Optima_Cron_ID"), ToolTipIcon.Info)
                            Case "Koryguj_dokumentHA"
                                rezultat = GenerujDokumenty.koryguj_dokumentHA(Param(0), Param(1), Param(2), "Koryguj_dokumentHA")
                                NotifyIcon1.ShowBalloonTip(1000, "JK Optima Cron", vbCrLf & "Błąd: " & rezultat & vbCrLf & vbCrLf & "zadanie (" & dr("JK_Optima_Cron_Dzialanie") & ") JK_Optima_Cron_ID = " & dr("JK_Optima_Cron_ID"), ToolTipIcon.Info)

                            Case "JK_ksieguj_VAT_do_KH"
                            Case "JK_generuj_deklaracje"
                            Case "JK_generuj_deklaracje_per_pracownik"
                            Case "JK_ksieguj_VAT_do_KPiR", "JK_ksieguj_liste_plac_do_KPiR"

                        End Select

                        Try
                            ' Success means rezultat starts with exactly
                            ' {"success":true,"results":. Mid returns the whole string when it is
                            ' shorter than the prefix, so an empty or short result counts as a
                            ' failure.
                            If Mid(rezultat, 1, "{""success"":true,""results"":".Length) = "{""success"":true,""results"":" Then
                                Tabela_WykonajPolecenie("Update JK_Optima_Cron set JK_Optima_Cron_Poprawnie = 1, JK_Optima_Cron_Zakonczony = 1 , JK_Optima_Cron_Koniec = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "', JK_Optima_Cron_Rezultat = N'" & Replace(rezultat, "'", "''") & "' where JK_Optima_Cron_ID = " & dr("JK_Optima_Cron_ID"))
                            Else
                                ' On failure, IIf gives 0 when retries are on, so the row stays in
                                ' the queue for the next tick, or 1 to close it; the result text
                                ' is stored either way.
                                Tabela_WykonajPolecenie("Update JK_Optima_Cron set JK_Optima_Cron_Poprawnie = 0, JK_Optima_Cron_Zakonczony = " & IIf(Probowac_Ponownie = True, 0, 1) & " , JK_Optima_Cron_Koniec = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "', JK_Optima_Cron_Rezultat = N'" & Replace(rezultat, "'", "''") & "' where JK_Optima_Cron_ID = " & dr("JK_Optima_Cron_ID"))
                            End If

                        Catch ex As Exception
                            ' This inner Catch handles only errors raised while writing the
                            ' outcome; the row is then marked with the exception text wrapped by
                            ' Return_Blad.
                            Tabela_WykonajPolecenie("Update JK_Optima_Cron set JK_Optima_Cron_Poprawnie = 0, JK_Optima_Cron_Zakonczony = " & IIf(Probowac_Ponownie = True, 0, 1) & " , JK_Optima_Cron_Koniec = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "', JK_Optima_Cron_Rezultat = N'" & Replace(GenerujDokumenty.Return_Blad("BŁĄD! " & ex.Message), "'", "''") & "' where JK_Optima_Cron_ID = " & dr("JK_Optima_Cron_ID"))
                        End Try

                    Catch ex As Exception
                        ' This Catch handles exceptions from the action calls themselves and from
                        ' Param indexing, and records them in the same way as an unsuccessful
                        ' result.
                        Tabela_WykonajPolecenie("Update JK_Optima_Cron set JK_Optima_Cron_Poprawnie = 0, JK_Optima_Cron_Zakonczony = " & IIf(Probowac_Ponownie = True, 0, 1) & " , JK_Optima_Cron_Koniec = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "', JK_Optima_Cron_Rezultat = N'" & Replace(GenerujDokumenty.Return_Blad("BŁĄD! " & ex.Message), "'", "''") & "' where JK_Optima_Cron_ID = " & dr("JK_Optima_Cron_ID"))
                    End Try

                Next
            End If

            ' The check comes after the queue, so Button_Zakoncz_Po_Kolejce takes effect at the
            ' end of the next pass, and only on a pass where CheckBox_Automat is checked. The tray
            ' icon is disposed first so it does not stay in the notification area after End.
            If (Rejestr_Odczytaj("Czy zakończyć program po wykonaniu kolejki <Tak/Nie>").ToString.Trim.ToUpper = "TAK") Or _Czy_Koniec = True Then
                NotifyIcon1.Dispose()
                End
            End If

            ' The grid is reloaded only when there were unfinished tasks; this call also
            ' re-enables Timer2.
            If JK_Optima_Cron_DT.Rows.Count > 0 Then
                Button_Odswiez_Click(sender, e)
            End If

            TSL_Status.Text = "Koniec generowania / przetwarzania."
        Catch ex As Exception
            ' Errors outside the inner handlers, such as a non-numeric cycle count passed to CInt,
            ' end the pass here; they are logged and shown in the status label, and Timer1 is
            ' still re-enabled below.
            LOG_Zapisz_do_LOGu("Błąd: " & ex.Message)
            TSL_Status.Text = "Błąd: " & ex.Message
        End Try
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Kept across ticks; reset only after the RO conversion runs.
    ''' </summary>
    Dim Licznik_Cykli As Integer = 0

    ''' <summary>
    ''' Checks whether _par holds a whole number and returns GenerujDokumenty._Odp_OK, or logs and
    ''' returns a Return_Blad message. A blank value becomes "empty", which is not numeric and so is
    ''' rejected. Spaces are removed and dots turned into commas, so "1 000" becomes "1000" and
    ''' "3.0" becomes "3,0".
    ''' </summary>
    Function _Czy_Integer(ByVal _Funkcja_Wolajaca As String, ByVal _par As String, ByVal _form As Object) As String
        If _par.Trim = "" Then _par = "empty"
        Dim mystr As String = _par.Replace(" ", "").Replace(".", ",")
        If IsNumeric(mystr) Then
            ' CInt rounds, so the difference is zero only for whole values: under a comma-decimal
            ' culture "3,0" passes, while "2,5" rounds to 2 and fails. Values outside the Integer
            ' range make CInt throw.
            If CInt(mystr) - CDbl(mystr) = 0 Then Return GenerujDokumenty._Odp_OK
            LOG_Zapisz_do_LOGu(_Funkcja_Wolajaca & " - Liczba: " & _par & " nie jest typu Integer")
            Return GenerujDokumenty.Return_Blad(_Funkcja_Wolajaca & " - Liczba: " & _par & " nie jest typu Integer")
        Else
            LOG_Zapisz_do_LOGu(_Funkcja_Wolajaca & " - Liczba: " & _par & " nie jest typu Integer")
            Return GenerujDokumenty.Return_Blad(_Funkcja_Wolajaca & " - Liczba: " & _par & " nie jest typu Integer")
        End If
    End Function
    Private Sub DGV_Elem_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DGV_Elem.CellDoubleClick
        If e.RowIndex < 0 Then Exit Sub

        ' Appending "" turns the cell value into a String for the message, so the full result text
        ' of a task can be read in the message box.
        JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Czerwone, JK_Funkcje_Graficzne._Ikona.Wykrzyknik, "Rezultat", DGV_Elem.Rows(e.RowIndex).Cells(e.ColumnIndex).Value & "", "")
    End Sub

    ''' <summary>
    ''' The reload is skipped while the window is minimized. A window hidden by closing keeps its
    ''' Normal state, so the grid is still reloaded then.
    ''' </summary>
    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        If Me.WindowState = FormWindowState.Minimized Then Exit Sub
        Button_Odswiez_Click(sender, e)
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        ' While the window is shown it is still minimized: the hide-on-minimize must not act then.
        RemoveHandler Me.SizeChanged, AddressOf Form1_SizeChanged
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        AddHandler Me.SizeChanged, AddressOf Form1_SizeChanged
    End Sub

    ''' <summary>
    ''' Minimizing hides the window from the taskbar; NotifyIcon1_MouseDoubleClick is the way back.
    ''' </summary>
    Private Sub Form1_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        If Me.WindowState = FormWindowState.Minimized Then Me.Hide()
    End Sub

    ''' <summary>
    ''' Wraps the script from sql.txt in the application directory in an IF NOT EXISTS check on
    ''' dbo.JK_Optima_Cron, so it runs only when that table is missing. The file's contents must be
    ''' valid inside a BEGIN ... END block.
    ''' </summary>
    Private Sub sprawdz_tabele()
        Dim sr As StreamReader = New StreamReader(JK_LastChar(My.Application.Info.DirectoryPath, "\") & "sql.txt")
        Dim strSql As String = ""
        strSql = sr.ReadToEnd()
        sr.Close()
        Dim _Polecenie As String = ""


        _Polecenie &= "IF not EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[JK_Optima_Cron]') AND type in (N'U'))" & vbCrLf
        _Polecenie &= "begin" & vbCrLf

        _Polecenie &= strSql & vbCrLf

        _Polecenie &= "end" & vbCrLf


        Tabela_WykonajPolecenie(_Polecenie)
    End Sub

    Private Sub CheckBox_Automat_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox_Automat.CheckedChanged
        ' The switch is saved as "1" or "0", the same form Form1_Load compares against.
        Rejestr_Zapisz("Czy automat", IIf(CheckBox_Automat.Checked = True, "1", "0"))
        Timer1.Enabled = CheckBox_Automat.Checked
        Timer2.Enabled = CheckBox_Automat.Checked
        Timer3.Enabled = CheckBox_Automat.Checked
        TS_ProgressBar.Visible = CheckBox_Automat.Checked
        If CheckBox_Automat.Checked = True Then
            TS_ProgressBar.Style = ProgressBarStyle.Continuous
            TS_ProgressBar.Value = 0
            ' The bar spans one Timer1 period in seconds, so a 10000 ms interval gives a Maximum
            ' of 10.
            TS_ProgressBar.Maximum = Timer1.Interval / 1000
            TS_ProgressBar.Step = 1
        End If
    End Sub

    ''' <summary>
    ''' Set by Button_Zakoncz_Po_Kolejce and read only at the end of Timer1_Tick.
    ''' </summary>
    Dim _Czy_Koniec As Boolean = False
    Private Sub Button_Zakoncz_Po_Kolejce_Click(sender As Object, e As EventArgs) Handles Button_Zakoncz_Po_Kolejce.Click
        _Czy_Koniec = True
    End Sub

    ''' <summary>
    ''' Steps the bar by one on each tick and wraps it to 0 once it is full; with a Maximum of 10 it
    ''' shows 1 to 10 and then starts again from 1.
    ''' </summary>
    Private Sub Timer3_Tick(sender As Object, e As EventArgs) Handles Timer3.Tick
        If TS_ProgressBar.Value >= TS_ProgressBar.Maximum Then
            TS_ProgressBar.Value = 0
        End If
        TS_ProgressBar.PerformStep()

    End Sub
End Class
