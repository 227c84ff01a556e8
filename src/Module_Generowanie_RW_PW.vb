' Turns production collector files into warehouse documents: each line of each text file yields
' one PW document for a finished product, and one RW document for each component warehouse of that
' product's default recipe. A line's PW is saved first, then its RWs, then the PW gets its unit
' cost and a note listing the RW numbers. Every document is first saved with the buffer flag set.
' Only after all of a line's documents are linked are they reloaded and given the buffer flag from
' the registry. Processed files are moved to an archive folder; the ERP session is opened once and
' closed on every exit path.
Imports System.IO
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports OP_KASBOLib
Imports CDNHeal
Imports CDNHlmn
Imports JK_Bibliotekax_4.Module_LOG
Imports JK_Bibliotekax_4.JK_Reduktor_Pamieci
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.JK_Rejestry

Module Module_Generowanie_RW_PW

    ''' <summary>
    ''' Runs the whole import in one pass. Every failure is caught and logged at one of three
    ''' levels. Per file, the rest of that file is skipped. Per session, the remaining files are
    ''' skipped. Outside, before login completes, the session is logged out and nothing else runs.
    ''' </summary>
    Sub JK_Generowanie_RW_PW_Produkcja()

        Form1.NotifyIcon1.ShowBalloonTip(1000, "SOLLAZO Optima Cron", vbCrLf + "Generowanie (RW => PW)...", ToolTipIcon.Info)

        Try

            LOG_Zapisz_do_LOGu("Generowanie (RW => PW)...", "", "Ścieżka do plików LOG")

            Dim _Wynik_Logowania As String = Logowanie_Do_Optimy("Logowanie_Do_Optimy Generowanie (RW => PW)...")
            ' Only a login result equal to the OK constant opens a session; any other result logs
            ' out and ends the run without touching files.
            If _Wynik_Logowania = _Odp_OK Then

                Try


                    JK_OPT_Sesja = JK_OPT_Login.CreateSession

                    ' Both definitions are looked up by symbol from the registry, limited to
                    ' active ones. Single quotes are doubled so the symbol stays inside the SQL
                    ' literal. They are resolved once and reused for every document this run.
                    Dim _Definicja_RW As Object = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Nieaktywna = 0 and DDf_Symbol='" + Rejestr_Odczytaj("Symbol dokumentu RW").ToString.Trim.Replace("'", "''") + "'")

                    Dim _Definicja_PW As Object = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Nieaktywna = 0 and DDf_Symbol='" + Rejestr_Odczytaj("Symbol dokumentu PW").ToString.Trim.Replace("'", "''") + "'")

                    ' A registry value of "Tak" in any case, after trimming, gives 1; any other
                    ' value gives 0. This flag is applied only at the end of each line, never at
                    ' first save.
                    Dim _Bufor As Integer = CInt(IIf(Rejestr_Odczytaj("Dokumenty RW / PW do bufora <Tak/Nie>").ToString.Trim.ToUpper = "TAK", 1, 0))

                    'Detektor plików z kolektorów - produkcja

                    Dim _Folder As New DirectoryInfo(JK_LastChar(Rejestr_Odczytaj("Scieżka do plików z kolektorów (produkcja Evnelia)").ToString.Trim, "\"))

                    ' Only .txt files directly in the folder are taken; subfolders are ignored.
                    Dim _Lista_plików As FileInfo() = _Folder.GetFiles("*.txt", SearchOption.TopDirectoryOnly)

                    LOG_Zapisz_do_LOGu("Pobrano listę plików: " + _Lista_plików.Length.ToString)

                    For Each _Plik_Z_Kolektora In _Lista_plików.Select(Function(f) f.Name)

                        Try
                            Dim _FilePlik As New StreamReader(JK_LastChar(Rejestr_Odczytaj("Scieżka do plików z kolektorów (produkcja Evnelia)").ToString.Trim, "\") + _Plik_Z_Kolektora)
                            LOG_Zapisz_do_LOGu("Przetwarzam: " + _Plik_Z_Kolektora)
                            ' Each non-blank line is comma separated. Field 1 is the product EAN,
                            ' field 2 the quantity, field 3 the source warehouse symbol. Field 0
                            ' is not read.
                            Dim _RW = _FilePlik.ReadToEnd.Split(vbCrLf)

                            _FilePlik.Close()

                            For Each _RW_Pozycja In _RW
                                ' The first blank line ends the file; any lines after it are not
                                ' processed.
                                If _RW_Pozycja.Trim = "" Then Exit For
                                Dim _RW_Pozycja_Linia As String() = _RW_Pozycja.Split(",")

                                ' The type and kind codes are set together with the PW numbering
                                ' definition.
                                Dim _PW As DokumentHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag").AddNew
                                _PW.Rodzaj = 303000
                                _PW.TypDokumentu = 303
                                _PW.Bufor = 1
                                _PW.DataDok = Format(Now, "yyyy-MM-dd")
                                _PW.DataSprzedazy = Format(Now, "yyyy-MM-dd")
                                _PW.DataWys = Format(Now, "yyyy-MM-dd")
                                ' Every document in this run uses the contractor with ID 1.
                                _PW.Podmiot = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").item("Knt_KntID = 1")
                                CType(_PW.Numerator, OP_KASBOLib.Numerator).DefinicjaDokumentu = _Definicja_PW

                                LOG_Zapisz_do_LOGu("Z magazynu: Mag_Symbol = '" + _RW_Pozycja_Linia(3) + "'")
                                ' The warehouse is found by symbol, so a symbol that matches none
                                ' fails here. The catch below then abandons the rest of the file.
                                Dim Magazyn As Magazyn = JK_OPT_Sesja.CreateObject("CDN.Magazyny").item("Mag_Symbol = '" + _RW_Pozycja_Linia(3).Replace("'", "''") + "'")
                                _PW.MagazynZrodlowyID = Magazyn.ID
                                LOG_Zapisz_do_LOGu("Magazyn ustawiony: Mag_Symbol = '" + _RW_Pozycja_Linia(3) + "'")

                                'Nagłowek RW - PW
                                Dim _Element As ElementHaMag = _PW.Elementy.AddNew
                                LOG_Zapisz_do_LOGu("Towar: Twr_EAN = '" + _RW_Pozycja_Linia(1) + "'")
                                _Element.Towar = JK_OPT_Sesja.CreateObject("CDN.Towary").Item("Twr_EAN = '" + _RW_Pozycja_Linia(1).Replace("'", "''") + "'")
                                LOG_Zapisz_do_LOGu("Ilość = " + _RW_Pozycja_Linia(2))
                                ' The quantity string is converted with CDbl, so it follows the
                                ' current culture's decimal separator.
                                _Element.Ilosc = CDbl(_RW_Pozycja_Linia(2))

                                ' The PW is saved before the recipe is read. Its number and the
                                ' product ID are then available for the RW notes and the recipe
                                ' query. A line with no recipe still leaves this PW saved.
                                JK_OPT_Sesja.Save(True)
                                LOG_Zapisz_do_LOGu("Zapisanoo PW: " + _PW.NumerPelny + " z datą dok. " + Format(_PW.DataDok, "yyyy-MM-dd"))

                                Dim _RWList As String = ""

                                Dim _RW_ArrayList As New ArrayList


                                ' Only the default recipe is used; if several rows match, the
                                ' first one returned is taken for every later lookup.
                                Dim _SkladRecepturySQL As DataTable = Tabela_Select("*", "cdn.ProdReceptury", "PdR_TwrId = " & _Element.Towar.id & " and PdR_Domyslna = 1")
                                'Iterujemy rekordy SkladRecepturySQL
                                If _SkladRecepturySQL.Rows.Count > 0 Then

                                    'dla powycej towaru z PW iterujemy grupy magazynowe
                                    Dim _SqlMagGrupa As DataTable = Tabela_Select("DISTINCT CDN.ProdSkladniki.PdS_MagId", "CDN.ProdSkladniki INNER JOIN CDN.Towary ON CDN.ProdSkladniki.PdS_TwrId = CDN.Towary.Twr_TwrId", "(CDN.Towary.Twr_Typ = 1) AND (CDN.ProdSkladniki.PdS_PdRId = " & _SkladRecepturySQL.Rows(0).Item("PdR_PdRId") & ")", "PdS_MagId")
                                    For Each _SqlMagGrupa_Row As DataRow In _SqlMagGrupa.Rows

                                        Dim _RW_Prod As DokumentHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag").AddNew
                                        _RW_Prod.Rodzaj = 304000
                                        _RW_Prod.TypDokumentu = 304
                                        _RW_Prod.MagazynZrodlowyID = CInt(_SqlMagGrupa_Row.Item("PdS_MagId"))
                                        _RW_Prod.Bufor = 1
                                        _RW_Prod.DataDok = Format(Now, "yyyy-MM-dd")
                                        _RW_Prod.DataSprzedazy = Format(Now, "yyyy-MM-dd")
                                        _RW_Prod.DataWys = Format(Now, "yyyy-MM-dd")
                                        _RW_Prod.Podmiot = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").item("Knt_KntID = 1")
                                        CType(_RW_Prod.Numerator, OP_KASBOLib.Numerator).DefinicjaDokumentu = _Definicja_RW

                                        Dim _SkladRecepturySqlMag As DataTable = Tabela_Select("*", "CDN.ProdSkladniki INNER JOIN " +
                                                                                               "CDN.Towary ON CDN.ProdSkladniki.PdS_TwrId = CDN.Towary.Twr_TwrId", " (PdS_MagId = " &
                                                                                               _SqlMagGrupa_Row.Item("PdS_MagId") & ") and (CDN.Towary.Twr_Typ = 1) and PdS_PdRId = " & _SkladRecepturySQL.Rows(0).Item("PdR_PdRId"))

                                        ' Only components of the current warehouse and of Twr_Typ
                                        ' = 1 go on this RW. Other component types count toward
                                        ' the price below but are not issued.
                                        For Each _SkladRecepturySQL_Pozycja As DataRow In _SkladRecepturySqlMag.Rows

                                            Dim _ElementRW_Prod As ElementHaMag = _RW_Prod.Elementy.AddNew
                                            _ElementRW_Prod.Towar = JK_OPT_Sesja.CreateObject("CDN.Towary").Item("Twr_TwrID = " & _SkladRecepturySQL_Pozycja.Item("PdS_TwrId"))
                                            ' Recipe quantity per batch, scaled to the collector
                                            ' quantity. For example, 2 per batch of 10 with 30
                                            ' produced gives 2 / 10 * 30 = 6.
                                            _ElementRW_Prod.Ilosc = CDbl(_SkladRecepturySQL_Pozycja.Item("PdS_Ilosc") / (_SkladRecepturySQL.Rows(0).Item("PdR_Ilosc")) * _RW_Pozycja_Linia(2))

                                        Next
                                        JK_OPT_Sesja.Save(True)
                                        ' The IDs are kept so that each RW can be reloaded and
                                        ' released from the buffer after the PW is complete.
                                        _RW_ArrayList.Add(_RW_Prod.ID)
                                        LOG_Zapisz_do_LOGu("Zapisanoo RW: " + _RW_Prod.NumerPelny + " z datą dok. " + Format(_RW_Prod.DataDok, "yyyy-MM-dd"))
                                        ' The note is set after saving, once both the RW and PW
                                        ' numbers exist.
                                        _RW_Prod.Uwagi = "Do: " + _PW.NumerPelny
                                        ' Collects the RW numbers for the PW note written once all
                                        ' warehouses are done.
                                        _RWList = JK_Czy_Puste(_RWList, vbCrLf) + _RW_Prod.NumerPelny

                                    Next

                                    'Sumujemy cenę składowych do ceny detalicznej Priorytet 1. Składniki receptury ogólnie, nie w magazynach.

                                    Dim _SumaCeny As Double = 0
                                    ' The price query takes all components of the recipe, whatever
                                    ' their type or warehouse, unlike the RW queries above.
                                    Dim _SkladRecepturySQL_PrzeliczCene As DataTable = Tabela_Select("*", "CDN.ProdSkladniki INNER JOIN " +
                                                                                         "CDN.Towary ON CDN.ProdSkladniki.PdS_TwrId = CDN.Towary.Twr_TwrId", "  PdS_PdRId = " & _SkladRecepturySQL.Rows(0).Item("PdR_PdRId"))
                                    For Each _SkladRecepturySQL_PrzeliczCene_Pozycja As DataRow In _SkladRecepturySQL_PrzeliczCene.Rows
                                        ' Components of type 0 are costed by their service cost
                                        ' field. All other types use their price number 1 from the
                                        ' price table.
                                        If _SkladRecepturySQL_PrzeliczCene_Pozycja("Twr_Typ") = 0 Then
                                            ' The sum is the cost of one unit, the PW element's
                                            ' price. For example, 2 per batch of 10 at 5.00 gives
                                            ' 2 * 5.00 / 10 = 1.00.
                                            _SumaCeny += _SkladRecepturySQL_PrzeliczCene_Pozycja("PdS_Ilosc") * _SkladRecepturySQL_PrzeliczCene_Pozycja("Twr_KosztUslugi") / (_SkladRecepturySQL.Rows(0).Item("PdR_Ilosc"))
                                        Else
                                            Dim _ProdTwrCeny As DataTable = Tabela_Select("TwC_Wartosc", "CDN.TwrCeny", "(TwC_TwCNumer = 1) AND (TwC_TwrID = " & _SkladRecepturySQL_PrzeliczCene_Pozycja("twr_twrid") & ")")
                                            ' If the component has no price number 1 row, Rows(0)
                                            ' throws. The documents already saved for the file's
                                            ' lines stay, and the file is moved all the same.
                                            _SumaCeny += _SkladRecepturySQL_PrzeliczCene_Pozycja("PdS_Ilosc") * _ProdTwrCeny.Rows(0).Item("TwC_Wartosc") / (_SkladRecepturySQL.Rows(0).Item("PdR_Ilosc"))
                                        End If
                                    Next
                                    ' The summed unit cost becomes the PW element's price, saved
                                    ' before the note.
                                    _Element.Cena0 = _SumaCeny
                                    JK_OPT_Sesja.Save(True)

                                    _PW.Uwagi = "Do: " + _RWList
                                    JK_OPT_Sesja.Save(True)
                                    JK_Redukuj_Pamiec()

                                Else
                                    ' Without a recipe no RW is made and no price is set. The PW
                                    ' saved above still has its buffer flag changed below.
                                    LOG_Zapisz_do_LOGu("Błąd zapisu - brak receptury dla towaru: " + _Element.TowarKod)
                                End If

                                ' Each RW is looked up again by its transaction ID and given the
                                ' configured buffer flag. This only happens after the PW, its
                                ' price and its note are saved.
                                For Each _RW_ID As Integer In _RW_ArrayList
                                    Dim _RW_Dokument As DokumentHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag").item(" Trn_TrnID = " & _RW_ID & " ")
                                    _RW_Dokument.Bufor = _Bufor
                                    JK_OPT_Sesja.Save(True)
                                Next

                                ' The PW is set last, after its RWs, so it leaves the buffer only
                                ' when its linked documents have already been handled.
                                _PW.Bufor = _Bufor
                                JK_OPT_Sesja.Save(True)
                            Next

                        Catch ex As Exception
                            oo()
                            LOG_Zapisz_do_LOGu("Błąd! Generowanie (RW => PW)(1)... " + ex.Message)
                        End Try

                        ' Each line's documents are saved as it goes, so a file that failed on a line is
                        ' archived too: the next run must not make its lines again. File.Move throws if
                        ' the target exists, so an earlier archived file with the same name is deleted
                        ' first.
                        Dim _Plik_Zrodlowy As String = JK_LastChar(Rejestr_Odczytaj("Scieżka do plików z kolektorów (produkcja Evnelia)").ToString.Trim, "\") + _Plik_Z_Kolektora
                        ' The archive name keeps the original file name, so files from different
                        ' runs with equal names replace one another.
                        Dim _Plik_Archiwum As String = JK_LastChar(Rejestr_Odczytaj("Scieżka zapisu plików po imporcie z kolektorów (produkcja Evnelia)").ToString.Trim, "\") + _Plik_Z_Kolektora
                        ' The move is skipped if the source file is gone. It runs even when the
                        ' line loop above ended in an error.
                        If File.Exists(_Plik_Zrodlowy) Then
                            LOG_Zapisz_do_LOGu("Przenoszenie pliku: " + _Plik_Zrodlowy)
                            If File.Exists(_Plik_Archiwum) Then File.Delete(_Plik_Archiwum)
                            File.Move(_Plik_Zrodlowy, _Plik_Archiwum)

                            LOG_Zapisz_do_LOGu("Przeniesiono plik: " + _Plik_Zrodlowy)
                        End If

                    Next

                    ' Logout after all files; the catch below logs out too, so the session is
                    ' closed whether or not a file step escaped.
                    Wylogowanie()

                Catch ex As Exception
                    ' An error here, such as a failed folder read or a failed move, ends
                    ' processing of all remaining files.
                    LOG_Zapisz_do_LOGu("Błąd! Generowanie (RW => PW)(2)... " + ex.Message)
                    Wylogowanie()
                End Try

            Else
                Wylogowanie()
            End If

        Catch ex As Exception
            ' This level catches failures before or during login, so logout may run without an
            ' open session.
            LOG_Zapisz_do_LOGu("Błąd! Generowanie (RW => PW)(3)... " + ex.Message)
            Wylogowanie()
        End Try


    End Sub

End Module
