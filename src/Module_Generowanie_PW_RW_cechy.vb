''' <summary>
''' Turns each collector file in a configured folder into a pair of Optima warehouse documents: an
''' RW document that takes each scanned quantity from an existing lot matched by attribute values,
''' and a PW document that adds a new lot of the item found by EAN, with the same quantity, unit
''' price and attribute values. All settings are read from the registry and a login is made first.
''' Then, for each file, the procedure inserts a tracking row in JK_Optima_Cron, opens a fresh
''' session, builds both documents line by line, saves them twice, moves the file to the archive
''' folder and closes the row as succeeded or failed. Each line is '^'-separated: field 0 is the
''' EAN, field 1 the quantity, and fields from 2 on hold the attribute values in the order of the
''' configured codes. An error in one file is logged and recorded against that file's row, and the
''' loop goes on with the next file; logout is called on every exit path.
''' </summary>
Module Module_Generowanie_PW_RW_cechy
    Sub JK_Generowanie_PW_RW_cechy()

        ' Logs the start before the login, so a run that fails to log in still leaves a trace.
        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Generowanie PW => RW (z cechami)...", "", "Ścieżka do plików LOG")

        'Logowanie
        Dim Logowanie As String = GenerujDokumenty.Logowanie_Do_Optimy("Logowanie_Do_Optimy " & "Generowanie PW => RW (z cechami)...")
        ' Only an exact match with GenerujDokumenty._Odp_OK counts as a successful login; any
        ' other answer skips all work and goes straight to Wylogowanie.
        If Logowanie = GenerujDokumenty._Odp_OK Then
            ' Errors raised while reading settings or listing files land in the outer Catch at the
            ' bottom, which logs them as a parameter error and logs out before any file has been
            ' touched.
            Try

                ' Both code lists are '#'-separated and positional: the n-th code, counting from
                ' 0, pairs with field 2+n of each line, both for the lot lookup (RW list) and for
                ' the new lot (PW list).
                Dim Cechy_Dla_PW As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kody cech dla PW rozdzielone # (PW => RW (z cechami))", False).ToString.Trim
                Dim Cechy_Dla_RW As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kody cech dla RW rozdzielone # (PW => RW (z cechami))", False).ToString.Trim

                ' The flag is trimmed and upper-cased before the test, so "tak " or "Tak" give 1,
                ' and any other value, empty included, gives 0; it is applied only at the second
                ' save of each file.
                Dim Bufor As Integer = IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Dokumenty PW / RW do bufora (PW => RW (z cechami)) <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK", 1, 0)
                ' Folder and Sciezka_pliku read the same setting; file paths below are built by
                ' plain concatenation with the file name, so the value returned by JK_LastChar
                ' must end with a separator.
                Dim Folder As New System.IO.DirectoryInfo(JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Scieżka do plików z kolektorów (PW => RW (z cechami))", False).ToString.Trim, "\"))
                Dim Sciezka_pliku As String = JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Scieżka do plików z kolektorów (PW => RW (z cechami))", False).ToString.Trim, "\")
                Dim Sciezka_zapisanego_pliku As String = JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Scieżka zapisu plików po imporcie z kolektorów (PW => RW (z cechami))", False).ToString.Trim, "\")
                ' Only the top level of the folder is listed, filtered by the configured
                ' extension, so "txt" gives the pattern "*.txt"; an empty list makes the loop
                ' below do nothing, and the run just logs out.
                Dim Pliki_FileInfo() As System.IO.FileInfo = Folder.GetFiles("*." & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Rozszerzenie pliku do importu (PW => RW (z cechami)", False).ToString.Trim, System.IO.SearchOption.TopDirectoryOnly)
                Dim Kod_magazynu_PW As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kod magazynu dla PW (PW => RW (z cechami))", False).ToString.Trim
                Dim Kod_magazynu_RW As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kod magazynu dla RW (PW => RW (z cechami))", False).ToString.Trim
                Dim Kod_kontrahenta_dla_RW As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kod kontrahenta dla dokumentu RW (z cechami)", False).ToString.Trim
                Dim Kod_kontrahenta_dla_PW As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kod kontrahenta dla dokumentu PW (z cechami)", False).ToString.Trim

                ' The count is logged even when it is 0.
                JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Pobrano listę plików: " & Pliki_FileInfo.Length, "", "Ścieżka do plików LOG")

                ' Only the names are kept; each file is reopened by joining Sciezka_pliku with its
                ' name.
                For Each Plik_Z_Kolektor As String In Pliki_FileInfo.Select(Function(f) f.Name)

                    ' The balloon is shown once per file, not once per run.
                    Form1.NotifyIcon1.ShowBalloonTip(1000, "SOLLAZO Optima Cron", vbCrLf & "Generowanie (PW => RW (z cechami))...", ToolTipIcon.Info)
                    ' One tracking row per file is inserted before any processing, with quotes in
                    ' the path doubled for the SQL literal; the returned ID is what both the
                    ' success update and the failure update target.
                    Dim ID_JK_Optima_Cron As Integer = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Insert("JK_Optima_Cron", "JK_Optima_Cron_Dzialanie, JK_Optima_Cron_JSON", "'Generowanie_PW_RW_cechy','" & "Plik: " & (Sciezka_pliku & Plik_Z_Kolektor).Replace("'", "''") & "'", "JK_Optima_Cron_ID", "JK_Optima_Cron_ID", False, 0)
                    'Okienka
                    Form1.Button_Odswiez.PerformClick()
                    ' Button_Odswiez is clicked and pending messages are pumped so the form shows
                    ' the new row while this synchronous loop holds the UI thread.
                    My.Application.DoEvents()

                    Try

                        ' A new session is created for each file and stored in the shared
                        ' JK_OPT_Sesja, so the Save calls below store both documents of this file
                        ' together.
                        JK_OPT_Sesja = JK_OPT_Login.CreateSession
                        ' Only active definitions (DDf_Nieaktywna = 0) with the configured symbol
                        ' are taken; each one is later bound to its document's numerator.
                        Dim JK_OPT_Definicja_RW As Object = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Nieaktywna = 0 and DDf_Symbol='" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Symbol dokumentu RW (z cechami)", False).ToString.Trim & "'")
                        Dim JK_OPT_Definicja_PW As Object = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Nieaktywna = 0 and DDf_Symbol='" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Symbol dokumentu PW (z cechami)", False).ToString.Trim & "'")

                        Dim Plik As New System.IO.StreamReader(Sciezka_pliku & Plik_Z_Kolektor)
                        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Przetwarzam: " & Plik_Z_Kolektor, "", "Ścieżka do plików LOG")
                        ' The whole file is read at once and closed before any Optima work, so it
                        ' is no longer open when it is moved at the end.
                        Dim JK_Zawartosc_pliku() As String = Plik.ReadToEnd.Split(vbCrLf)
                        Plik.Close()

                        ' String.Split returns at least one element, so even an empty file enters
                        ' this block; its blank first entry ends the line loop at once, and the
                        ' two documents are saved with no elements.
                        If JK_Zawartosc_pliku.Length > 0 Then

                            ' Both documents are created up front in the buffer (Bufor = 1) and
                            ' filled line by line; each one gets today's date as text for its
                            ' three dates, its contractor by code, its definition on the numerator
                            ' and its warehouse by symbol.
                            Dim JK_OPT_Nowy_dokument_PW As CDNHlmn.DokumentHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag").AddNew
                            ' Rodzaj and TypDokumentu are set as a pair that differs from the pair
                            ' given to the RW document below.
                            JK_OPT_Nowy_dokument_PW.Rodzaj = 303000
                            JK_OPT_Nowy_dokument_PW.TypDokumentu = 303
                            JK_OPT_Nowy_dokument_PW.Bufor = 1
                            JK_OPT_Nowy_dokument_PW.DataDok = Format(Now, "yyyy-MM-dd")
                            JK_OPT_Nowy_dokument_PW.DataSprzedazy = Format(Now, "yyyy-MM-dd")
                            JK_OPT_Nowy_dokument_PW.DataWys = Format(Now, "yyyy-MM-dd")
                            JK_OPT_Nowy_dokument_PW.Podmiot = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").item("Knt_Kod = '" & Kod_kontrahenta_dla_PW & "'")
                            CType(JK_OPT_Nowy_dokument_PW.Numerator, OP_KASBOLib.Numerator).DefinicjaDokumentu = JK_OPT_Definicja_PW
                            ' The warehouse object is used only for its ID, which becomes
                            ' MagazynZrodlowyID.
                            Dim Magazyn_PW As CDNHlmn.Magazyn = JK_OPT_Sesja.CreateObject("CDN.Magazyny").item("Mag_Symbol = '" & Kod_magazynu_PW & "'")
                            JK_OPT_Nowy_dokument_PW.MagazynZrodlowyID = Magazyn_PW.ID

                            Dim JK_OPT_Nowy_dokument_RW As CDNHlmn.DokumentHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag").AddNew
                            JK_OPT_Nowy_dokument_RW.Rodzaj = 304000
                            JK_OPT_Nowy_dokument_RW.TypDokumentu = 304
                            JK_OPT_Nowy_dokument_RW.Bufor = 1
                            JK_OPT_Nowy_dokument_RW.DataDok = Format(Now, "yyyy-MM-dd")
                            JK_OPT_Nowy_dokument_RW.DataSprzedazy = Format(Now, "yyyy-MM-dd")
                            JK_OPT_Nowy_dokument_RW.DataWys = Format(Now, "yyyy-MM-dd")
                            JK_OPT_Nowy_dokument_RW.Podmiot = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").item("Knt_Kod = '" & Kod_kontrahenta_dla_RW & "'")
                            CType(JK_OPT_Nowy_dokument_RW.Numerator, OP_KASBOLib.Numerator).DefinicjaDokumentu = JK_OPT_Definicja_RW
                            Dim Magazyn_RW As CDNHlmn.Magazyn = JK_OPT_Sesja.CreateObject("CDN.Magazyny").item("Mag_Symbol = '" & Kod_magazynu_RW & "'")
                            JK_OPT_Nowy_dokument_RW.MagazynZrodlowyID = Magazyn_RW.ID

                            ' Each entry is one scanned line; processing stops at the first blank
                            ' line, so anything after a blank line is ignored.
                            For Each Dzialanie In JK_Zawartosc_pliku
                                If Dzialanie.Trim = "" Then Exit For
                                ' Fields are positional: "ABC^3^P01^RED" with RW codes
                                ' "PARTIA#KOLOR" gives EAN "ABC", quantity 3, "P01" for PARTIA and
                                ' "RED" for KOLOR. A line with fewer than 2 plus the code count
                                ' fields raises an index error that fails the whole file.
                                Dim JK_Zawartosc_dzialania() As String = Dzialanie.Split("^")
                                Dim JK_Cena_z_RW_dla_PW As Double = 0

                                'Generuj element RW 
                                Dim JK_OPT_Elem_RW As CDNHlmn.ElementHaMag = JK_OPT_Nowy_dokument_RW.Elementy.AddNew
                                'Szukanie towaru  

                                Dim ID_Towaru As Integer = -1
                                ' Nr_cechy starts at -1 and is incremented at the top of each
                                ' pass, so the first code reads field 2.
                                Dim Nr_cechy As Integer = -1


                                ' The filter starts as "1=1 " so each code can append its clause
                                ' with a leading AND, whatever the number of codes.
                                Dim WhereDlaPoszukaniaDostawy As String = "1=1 "
                                For Each Element In Cechy_Dla_RW.Split("#")
                                    Nr_cechy += 1
                                    Dim Wartosc_cechy As String = JK_Zawartosc_dzialania((2 + Nr_cechy))

                                    Dim Tablica_ID_cech As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("DeA_DeAId", "CDN.DefAtrybuty", "(DeA_Kod = '" & Element.Trim.Replace("'", "''") & "')", "", False, 0)
                                    ' For a known code, the clause accepts a lot if any of its ten
                                    ' attribute slots holds that attribute ID with the value from
                                    ' the line. Clauses for different codes are ANDed, so a lot
                                    ' must match all of them, in any slots, e.g. "1=1 AND (some
                                    ' slot is PARTIA=P01) AND (some slot is KOLOR=RED)".
                                    If Tablica_ID_cech.Rows.Count > 0 Then
                                        ' Quotes in the scanned value are doubled so it stays a
                                        ' single N'...' literal.
                                        Dim Wartosc_cechy_SQL As String = Wartosc_cechy.Replace("'", "''")
                                        WhereDlaPoszukaniaDostawy &= " AND "
                                        WhereDlaPoszukaniaDostawy &= " ("
                                        WhereDlaPoszukaniaDostawy &= " ((CDN.TraSElemDost.TsD_Cecha1_DeAId = " & Tablica_ID_cech.Rows(0).Item("DeA_DeAId") & ") AND (CDN.TraSElemDost.TsD_Cecha1_Wartosc = N'" & Wartosc_cechy_SQL & "')) OR"
                                        WhereDlaPoszukaniaDostawy &= " ((CDN.TraSElemDost.TsD_Cecha2_DeAId = " & Tablica_ID_cech.Rows(0).Item("DeA_DeAId") & ") AND (CDN.TraSElemDost.TsD_Cecha2_Wartosc = N'" & Wartosc_cechy_SQL & "')) OR"
                                        WhereDlaPoszukaniaDostawy &= " ((CDN.TraSElemDost.TsD_Cecha3_DeAId = " & Tablica_ID_cech.Rows(0).Item("DeA_DeAId") & ") AND (CDN.TraSElemDost.TsD_Cecha3_Wartosc = N'" & Wartosc_cechy_SQL & "')) OR"
                                        WhereDlaPoszukaniaDostawy &= " ((CDN.TraSElemDost.TsD_Cecha4_DeAId = " & Tablica_ID_cech.Rows(0).Item("DeA_DeAId") & ") AND (CDN.TraSElemDost.TsD_Cecha4_Wartosc = N'" & Wartosc_cechy_SQL & "')) OR"
                                        WhereDlaPoszukaniaDostawy &= " ((CDN.TraSElemDost.TsD_Cecha5_DeAId = " & Tablica_ID_cech.Rows(0).Item("DeA_DeAId") & ") AND (CDN.TraSElemDost.TsD_Cecha5_Wartosc = N'" & Wartosc_cechy_SQL & "')) OR"
                                        WhereDlaPoszukaniaDostawy &= " ((CDN.TraSElemDost.TsD_Cecha6_DeAId = " & Tablica_ID_cech.Rows(0).Item("DeA_DeAId") & ") AND (CDN.TraSElemDost.TsD_Cecha6_Wartosc = N'" & Wartosc_cechy_SQL & "')) OR"
                                        WhereDlaPoszukaniaDostawy &= " ((CDN.TraSElemDost.TsD_Cecha7_DeAId = " & Tablica_ID_cech.Rows(0).Item("DeA_DeAId") & ") AND (CDN.TraSElemDost.TsD_Cecha7_Wartosc = N'" & Wartosc_cechy_SQL & "')) OR"
                                        WhereDlaPoszukaniaDostawy &= " ((CDN.TraSElemDost.TsD_Cecha8_DeAId = " & Tablica_ID_cech.Rows(0).Item("DeA_DeAId") & ") AND (CDN.TraSElemDost.TsD_Cecha8_Wartosc = N'" & Wartosc_cechy_SQL & "')) OR"
                                        WhereDlaPoszukaniaDostawy &= " ((CDN.TraSElemDost.TsD_Cecha9_DeAId = " & Tablica_ID_cech.Rows(0).Item("DeA_DeAId") & ") AND (CDN.TraSElemDost.TsD_Cecha9_Wartosc = N'" & Wartosc_cechy_SQL & "')) OR"
                                        WhereDlaPoszukaniaDostawy &= " ((CDN.TraSElemDost.TsD_Cecha10_DeAId = " & Tablica_ID_cech.Rows(0).Item("DeA_DeAId") & ") AND (CDN.TraSElemDost.TsD_Cecha10_Wartosc = N'" & Wartosc_cechy_SQL & "')) "
                                        WhereDlaPoszukaniaDostawy &= " )"
                                    Else
                                        ' An unknown attribute code adds "1 = 0", so no lot
                                        ' matches and ID_Towaru stays -1.
                                        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("BŁĄD! Nie znalazłem cechy: " & Element & " z wartością: " & Wartosc_cechy, "", "Ścieżka do plików LOG")
                                        WhereDlaPoszukaniaDostawy &= " AND "
                                        WhereDlaPoszukaniaDostawy &= " 1 = 0 "
                                    End If
                                Next
                                ' Only the item ID of the first matching row is taken; with no
                                ' match, ID_Towaru stays -1 and the item lookup below uses that
                                ' value.
                                Dim TablicaTowarow As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("top(1) TrE_TwrId", "CDN.TraSElemDost INNER JOIN CDN.TraElem ON CDN.TraSElemDost.TsD_TrEId = CDN.TraElem.TrE_TrEID", WhereDlaPoszukaniaDostawy, "", False, 0)
                                If TablicaTowarow.Rows.Count > 0 Then
                                    ID_Towaru = TablicaTowarow.Rows(0).Item("TrE_TwrId")
                                End If

                                ' The RW item comes from the lot match, not from the EAN in field
                                ' 0, which is used only for the PW element.
                                JK_OPT_Elem_RW.Towar = JK_OPT_Sesja.CreateObject("CDN.Towary").Item("Twr_TwrID = " & ID_Towaru & " ")
                                'Przywrócenie dostawy

                                Dim atrybuty_temp() As String = Cechy_Dla_RW.Split("#")
                                ' The codes are trimmed and upper-cased, while
                                ' atrybuty_temp_do_porownania receives the line's values from
                                ' field 2 on, one per code, so index n in both arrays describes
                                ' the same attribute.
                                For licznik_temp = 0 To atrybuty_temp.Length - 1
                                    atrybuty_temp(licznik_temp) = atrybuty_temp(licznik_temp).Trim.ToUpper
                                Next
                                ' The array is sized to the code count, and Array.Copy fills it
                                ' starting from field 2, so the line must hold at least 2 plus
                                ' that many fields.
                                Dim atrybuty_temp_do_porownania(atrybuty_temp.Count() - 1) As String

                                Array.Copy(JK_Zawartosc_dzialania, 2, atrybuty_temp_do_porownania, 0, atrybuty_temp.Count())

                                ' UstawDostawy fills the element's lot collection first.
                                ' JK_OPT_Cechy_Oddaj_ID_Dostawy then gets that collection, the
                                ' codes, their values and the quantity text, and returns the ID
                                ' that picks one lot by TsD_TrSIdDost.
                                JK_OPT_Elem_RW.UstawDostawy()
                                Dim JK_OPT_Ilosc_Dostawy_Kolekcja1 As CDNBase.ClientCollectionClass = JK_OPT_Elem_RW.Dostawy
                                Dim JK_ID_Dostawy1 As Integer = JK_OPT_Cechy.JK_OPT_Cechy_Oddaj_ID_Dostawy(JK_OPT_Ilosc_Dostawy_Kolekcja1, atrybuty_temp, atrybuty_temp_do_porownania, JK_Zawartosc_dzialania(1))
                                Dim JK_OPT_Dostawa_konkretna_RW As CDNHlmn.DostawaElem = JK_OPT_Ilosc_Dostawy_Kolekcja1.item(" TsD_TrSIdDost = " & JK_ID_Dostawy1)
                                ' The chosen lot takes the full scanned quantity from field 1,
                                ' parsed by CDbl under the current culture.
                                JK_OPT_Dostawa_konkretna_RW.Ilosc = CDbl(JK_Zawartosc_dzialania(1))

                                ' Any lot left at zero quantity is soft-deleted, so the element
                                ' keeps only lots that carry quantity before its net value is read
                                ' below.
                                For Each Dostawa As CDNHlmn.DostawaElem In JK_OPT_Ilosc_Dostawy_Kolekcja1
                                    If Dostawa.Ilosc = 0 Then
                                        JK_OPT_Ilosc_Dostawy_Kolekcja1.DeleteSoft(Dostawa)
                                    End If
                                Next

                                'Pobranie ceny wyciągniętej p przez kolektor z dokumentu RW. Potem ta cena zostanie przypisana do Ceny (WartoscNetto)
                                JK_Cena_z_RW_dla_PW = CType(JK_OPT_Elem_RW.WartoscNetto, Double) / CDbl(JK_Zawartosc_dzialania(1))

                                'Generuj element PW

                                Dim JK_OPT_Elem_PW As CDNHlmn.ElementHaMag = JK_OPT_Nowy_dokument_PW.Elementy.AddNew

                                ' The PW item is found by exact EAN from field 0, trimmed and with
                                ' quotes doubled.
                                JK_OPT_Elem_PW.Towar = JK_OPT_Sesja.CreateObject("CDN.Towary").Item("Twr_EAN = '" & JK_Zawartosc_dzialania(0).Trim.Replace("'", "''") & "'")
                                ' This element and its new lot take the scanned quantity from field 1.
                                JK_OPT_Elem_PW.Ilosc = CDbl(JK_Zawartosc_dzialania(1))
                                ' Both prices take the unit price: the net value read from the other
                                ' element after its lot was set, over the scanned quantity.
                                JK_OPT_Elem_PW.Cena0 = CType(JK_Cena_z_RW_dla_PW, Decimal)
                                ' With a net value of 30.00 and a quantity of 3, Cena0 and CenaT
                                ' both become 10.00; a zero quantity makes the Double division
                                ' infinite, and the Decimal conversion then throws, failing the
                                ' whole file.
                                JK_OPT_Elem_PW.CenaT = CType(JK_Cena_z_RW_dla_PW, Decimal)

                                ' One new lot is added per PW element and receives the PW codes,
                                ' each with its definition's ID, format and code and the value
                                ' from field 2 plus its position.
                                Dim JK_OPT_Dostawa_konkretna_PW As CDNHlmn.DostawaElem = JK_OPT_Elem_PW.Dostawy.AddNew
                                Dim Nr_atrybutu As Integer = -1


                                For Each Element In Cechy_Dla_PW.Split("#")
                                    Nr_atrybutu += 1
                                    ' Each code is looked up by its exact trimmed value on every
                                    ' line; nothing is cached across lines.
                                    Dim JK_OPT_Atrybut As CDNTwrb1.DefAtrybut = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_Kod = '" & Element.Trim & "' ")

                                    ' Position n, counting from 0, fills slot Cecha(n+1), so the
                                    ' second PW code goes to Cecha2 and takes field 3; there is no
                                    ' Case Else, so codes past the tenth set nothing.
                                    Select Case Nr_atrybutu
                                        Case 0
                                            JK_OPT_Dostawa_konkretna_PW.Cecha1_DeAId = JK_OPT_Atrybut.ID
                                            JK_OPT_Dostawa_konkretna_PW.Cecha1_Format = JK_OPT_Atrybut.Format
                                            JK_OPT_Dostawa_konkretna_PW.Cecha1_Kod = JK_OPT_Atrybut.Kod
                                            JK_OPT_Dostawa_konkretna_PW.Cecha1_Wartosc = JK_Zawartosc_dzialania(2 + Nr_atrybutu).ToString
                                        Case 1
                                            JK_OPT_Dostawa_konkretna_PW.Cecha2_DeAId = JK_OPT_Atrybut.ID
                                            JK_OPT_Dostawa_konkretna_PW.Cecha2_Format = JK_OPT_Atrybut.Format
                                            JK_OPT_Dostawa_konkretna_PW.Cecha2_Kod = JK_OPT_Atrybut.Kod
                                            JK_OPT_Dostawa_konkretna_PW.Cecha2_Wartosc = JK_Zawartosc_dzialania(2 + Nr_atrybutu).ToString
                                        Case 2
                                            JK_OPT_Dostawa_konkretna_PW.Cecha3_DeAId = JK_OPT_Atrybut.ID
                                            JK_OPT_Dostawa_konkretna_PW.Cecha3_Format = JK_OPT_Atrybut.Format
                                            JK_OPT_Dostawa_konkretna_PW.Cecha3_Kod = JK_OPT_Atrybut.Kod
                                            JK_OPT_Dostawa_konkretna_PW.Cecha3_Wartosc = JK_Zawartosc_dzialania(2 + Nr_atrybutu).ToString
                                        Case 3
                                            JK_OPT_Dostawa_konkretna_PW.Cecha4_DeAId = JK_OPT_Atrybut.ID
                                            JK_OPT_Dostawa_konkretna_PW.Cecha4_Format = JK_OPT_Atrybut.Format
                                            JK_OPT_Dostawa_konkretna_PW.Cecha4_Kod = JK_OPT_Atrybut.Kod
                                            JK_OPT_Dostawa_konkretna_PW.Cecha4_Wartosc = JK_Zawartosc_dzialania(2 + Nr_atrybutu).ToString
                                        Case 4
                                            JK_OPT_Dostawa_konkretna_PW.Cecha5_DeAId = JK_OPT_Atrybut.ID
                                            JK_OPT_Dostawa_konkretna_PW.Cecha5_Format = JK_OPT_Atrybut.Format
                                            JK_OPT_Dostawa_konkretna_PW.Cecha5_Kod = JK_OPT_Atrybut.Kod
                                            JK_OPT_Dostawa_konkretna_PW.Cecha5_Wartosc = JK_Zawartosc_dzialania(2 + Nr_atrybutu).ToString
                                        Case 5
                                            JK_OPT_Dostawa_konkretna_PW.Cecha6_DeAId = JK_OPT_Atrybut.ID
                                            JK_OPT_Dostawa_konkretna_PW.Cecha6_Format = JK_OPT_Atrybut.Format
                                            JK_OPT_Dostawa_konkretna_PW.Cecha6_Kod = JK_OPT_Atrybut.Kod
                                            JK_OPT_Dostawa_konkretna_PW.Cecha6_Wartosc = JK_Zawartosc_dzialania(2 + Nr_atrybutu).ToString
                                        Case 6
                                            JK_OPT_Dostawa_konkretna_PW.Cecha7_DeAId = JK_OPT_Atrybut.ID
                                            JK_OPT_Dostawa_konkretna_PW.Cecha7_Format = JK_OPT_Atrybut.Format
                                            JK_OPT_Dostawa_konkretna_PW.Cecha7_Kod = JK_OPT_Atrybut.Kod
                                            JK_OPT_Dostawa_konkretna_PW.Cecha7_Wartosc = JK_Zawartosc_dzialania(2 + Nr_atrybutu).ToString
                                        Case 7
                                            JK_OPT_Dostawa_konkretna_PW.Cecha8_DeAId = JK_OPT_Atrybut.ID
                                            JK_OPT_Dostawa_konkretna_PW.Cecha8_Format = JK_OPT_Atrybut.Format
                                            JK_OPT_Dostawa_konkretna_PW.Cecha8_Kod = JK_OPT_Atrybut.Kod
                                            JK_OPT_Dostawa_konkretna_PW.Cecha8_Wartosc = JK_Zawartosc_dzialania(2 + Nr_atrybutu).ToString
                                        Case 8
                                            JK_OPT_Dostawa_konkretna_PW.Cecha9_DeAId = JK_OPT_Atrybut.ID
                                            JK_OPT_Dostawa_konkretna_PW.Cecha9_Format = JK_OPT_Atrybut.Format
                                            JK_OPT_Dostawa_konkretna_PW.Cecha9_Kod = JK_OPT_Atrybut.Kod
                                            JK_OPT_Dostawa_konkretna_PW.Cecha9_Wartosc = JK_Zawartosc_dzialania(2 + Nr_atrybutu).ToString
                                        Case 9
                                            JK_OPT_Dostawa_konkretna_PW.Cecha10_DeAId = JK_OPT_Atrybut.ID
                                            JK_OPT_Dostawa_konkretna_PW.Cecha10_Format = JK_OPT_Atrybut.Format
                                            JK_OPT_Dostawa_konkretna_PW.Cecha10_Kod = JK_OPT_Atrybut.Kod
                                            JK_OPT_Dostawa_konkretna_PW.Cecha10_Wartosc = JK_Zawartosc_dzialania(2 + Nr_atrybutu).ToString
                                    End Select

                                Next

                            Next
                            ' Saving first, with both documents still in the buffer, lets the
                            ' lines below read each document's full number for the other's
                            ' remarks.
                            JK_OPT_Sesja.Save()
                            JK_OPT_Nowy_dokument_PW.Uwagi = "Do: " & JK_OPT_Nowy_dokument_RW.NumerPelny
                            JK_OPT_Nowy_dokument_RW.Uwagi = "Do: " & JK_OPT_Nowy_dokument_PW.NumerPelny
                            ' The configured buffer flag replaces 1 only after the
                            ' cross-references are written, and the second save stores both the
                            ' remarks and the flag.
                            JK_OPT_Nowy_dokument_PW.Bufor = Bufor
                            JK_OPT_Nowy_dokument_RW.Bufor = Bufor
                            JK_OPT_Sesja.Save()
                            JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Zapisanoo PW: " & JK_OPT_Nowy_dokument_PW.NumerPelny & " z datą dok. " & Format(JK_OPT_Nowy_dokument_PW.DataDok, "yyyy-MM-dd"), "", "Ścieżka do plików LOG")
                            JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Zapisanoo RW: " & JK_OPT_Nowy_dokument_RW.NumerPelny & " z datą dok. " & Format(JK_OPT_Nowy_dokument_RW.DataDok, "yyyy-MM-dd"), "", "Ścieżka do plików LOG")
                            JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Przenoszenie pliku: " & Sciezka_pliku & Plik_Z_Kolektor, "", "Ścieżka do plików LOG")
                            ' File.Move throws when the target exists, so an archived file with
                            ' the same name is deleted first and replaced.
                            If (System.IO.File.Exists(Sciezka_zapisanego_pliku & Plik_Z_Kolektor)) Then System.IO.File.Delete(Sciezka_zapisanego_pliku & Plik_Z_Kolektor)
                            ' Moving the file out of the input folder keeps the next run from
                            ' importing it again.
                            System.IO.File.Move(Sciezka_pliku & Plik_Z_Kolektor, Sciezka_zapisanego_pliku & Plik_Z_Kolektor)
                            JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Przeniesiono plik: " & Sciezka_pliku & Plik_Z_Kolektor, "", "Ścieżka do plików LOG")
                            ' The tracking row for this file is closed as succeeded, with the end
                            ' time and both full document numbers in its result.
                            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie("Update JK_Optima_Cron set JK_Optima_Cron_Poprawnie = 1, JK_Optima_Cron_Zakonczony = 1 , JK_Optima_Cron_Koniec = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "', JK_Optima_Cron_Rezultat = N'Plik przetworzony, powstały dokumenty: " & JK_OPT_Nowy_dokument_RW.NumerPelny & " oraz " & JK_OPT_Nowy_dokument_PW.NumerPelny & "' where JK_Optima_Cron_ID = " & ID_JK_Optima_Cron, False, 0)

                        End If
                    Catch ex As Exception
                        ' Any error in this file, from creating the session to the final update,
                        ' lands here. It is logged with the file name, and the row is closed as
                        ' failed with the message, quotes doubled; if the error comes before the
                        ' move, the file stays in the input folder and is listed again on the next
                        ' run.
                        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Błąd! Generowanie PW => RW (z cechami)(plik: " & Plik_Z_Kolektor & ")... " & ex.Message, "", "Ścieżka do plików LOG")
                        JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie("Update JK_Optima_Cron set JK_Optima_Cron_Poprawnie = 0, JK_Optima_Cron_Zakonczony = 1 , JK_Optima_Cron_Koniec = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "', JK_Optima_Cron_Rezultat = N'Plik NIE przetworzony, blad: " & ex.Message.Replace("'", "''") & "' where JK_Optima_Cron_ID = " & ID_JK_Optima_Cron, False, 0)
                    End Try

                Next



                ' Logout runs once after all files have been handled.
                Wylogowanie()

            Catch ex As Exception
                ' Reached only for errors outside the per-file Try, such as a missing input folder
                ' when the files are listed.
                JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Błąd! Generowanie PW => RW (z cechami)(parametry początkowe)... " & ex.Message, "", "Ścieżka do plików LOG")
                Wylogowanie()
            End Try
        Else
            ' A failed login still calls Wylogowanie.
            Wylogowanie()
        End If
    End Sub
End Module
