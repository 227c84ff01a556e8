' Turns source documents picked by a configured filter into generated warehouse documents through
' the session object JK_OPT_Sesja. For each cdn.TraNag row the code loads the document, sets its
' target warehouse from the contractor acronym, takes it out of the buffer and saves it. It then
' asks SerwisHaMag to aggregate it into a document of type 317 and afterwards one of type 312.
' Each generated document is found again through CDN.TraNagRelacje, given the source's dates and
' released from the buffer. Wylogowanie is called after the loop, when login fails and from both
' error handlers.
Imports System.Data.SqlClient
Imports System.Reflection
Imports CDNHlmn
Imports JK_Bibliotekax_4
Imports JK_Optima_Cron.Module_OPT

Module Module_Generowanie_PWP_RWS_MM
    ''' <summary>
    ''' Works through every document matched by the registry filter and writes its progress and
    ''' errors to the log instead of raising them to the caller.
    ''' </summary>
    Public Sub JK_Generowanie_RO(ByVal Licznik_Cykli As Integer)
        Form1.NotifyIcon1.ShowBalloonTip(1000, "SOLLAZO Optima Cron", vbCrLf & "Generowanie (RO=>r.wew; RO=>PWP, RO=>MM)...", ToolTipIcon.Info)
        Licznik_Cykli = 0
        Try
            ' Both prefixes are trimmed and upper-cased once, before the loop, and reused for
            ' every document to build the target warehouse symbol.
            Dim _Przedrostek_Magazynu As String = JK_Rejestry.Rejestr_Odczytaj("Przedrostek magazynu", False).ToString.Trim.ToUpper
            Dim _Przedrostek_Kontrahenta As String = JK_Rejestry.Rejestr_Odczytaj("Przedrostek kontrahenta", False).ToString.Trim.ToUpper

            LOG_Zapisz_do_LOGu("Generowanie PWP i MM z RO...", "", "Ścieżka do plików LOG")
            ' Processing runs only if the login answer equals GenerujDokumenty._Odp_OK; any other
            ' answer goes straight to logout.
            Dim Odp As String = GenerujDokumenty.Logowanie_Do_Optimy("Generowanie PWP i MM z RO...")
            If Odp = GenerujDokumenty._Odp_OK Then
                Try
                    Dim WhereRO As String = ""
                    ' The filter text from the registry is passed unchanged as the condition for
                    ' selecting cdn.TraNag rows, so it alone decides which documents are
                    ' processed.
                    WhereRO = JK_Rejestry.Rejestr_Odczytaj("Filtr dla dokumentów RO", False).ToString.Trim
                    Dim TableRODoPWP As DataTable = Tabela_Select("*", "cdn.TraNag", WhereRO, "", False, 0)
                    For Each mRow As DataRow In TableRODoPWP.Rows
                        ' Each document has its own handler, so a failure on one is logged and the
                        ' loop moves on to the next row.
                        Try
                            Dim mSerwis As CDNHlmn.SerwisHaMag = JK_OPT_Sesja.CreateObject("CDN.SerwisHaMag")
                            Dim mRS As ADODB.Recordset = JK_OPT_Sesja.CreateObject("ADODB.Recordset")
                            Dim mDok As CDNHlmn.DokumentHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag").item("Trn_TrnID = " & mRow("trn_trnid"))
                            mDok.RezerwacjaWew = 1
                            ' The symbol is the warehouse prefix plus the contractor acronym with
                            ' its first Len(contractor prefix) characters cut off, with quotes
                            ' doubled for the lookup; e.g. prefixes "MAG" and "K" with acronym
                            ' "K001" give Mid("K001", 2) = "001" and symbol "MAG001".
                            mDok.MagazynDocelowy = JK_OPT_Sesja.CreateObject("CDN.Magazyny").item("Mag_Symbol = '" & Replace(_Przedrostek_Magazynu & Mid(mDok.Podmiot.Akronim, Len(_Przedrostek_Kontrahenta) + 1), "'", "''") & "'")
                            ' The source is confirmed (Bufor = 0) and saved before anything is
                            ' generated from it.
                            mDok.Bufor = 0
                            JK_OPT_Sesja.Save()
                            LOG_Zapisz_do_LOGu("Zatrwierdzono RO: " & mDok.NumerPelny & " z datą dok. " & Format(mDok.DataDok, "yyyy-MM-dd"), "", "Ścieżka do plików LOG")

                            ' Records whether the type-317 aggregation threw; when it did, the
                            ' Else branch below still generates the type-312 document.
                            Dim isSuccess As Boolean = True
                            Try
                                ' A one-row recordset whose ID column holds the source id is what
                                ' AgregujDokumenty takes as input; 3, 3, 1 are the ADO values
                                ' adOpenStatic, adLockOptimistic and adCmdText.
                                mRS.Open("select ID= " & mDok.ID, JK_OPT_Sesja.Connection, 3, 3, 1)
                                ' The target warehouse id is passed for the type-317 document,
                                ' while the later type-312 calls pass 0.
                                mSerwis.AgregujDokumenty(mDok.TypDokumentu, mRS, mDok.MagazynDocelowy.ID, 317)
                                JK_OPT_Sesja.Save()
                                LOG_Zapisz_do_LOGu("Zapisałem PWP do bazy.", "", "Ścieżka do plików LOG")
                            Catch ex_gen_PWP As Exception
                                LOG_Zapisz_do_LOGu("Błąd! (Module_Generowanie_PWP_RWS_MM)(ex_gen_PWP) => " & ex_gen_PWP.Message, "", "Ścieżka do plików LOG")
                                isSuccess = False
                            End Try

                            If isSuccess Then
                                'Sprawdzam czy towary do PWP są złożone czy nie.
                                Dim RO_Relacje As DataTable = Tabela_Select("TrR_FaId", "CDN.TraNagRelacje", "(TrR_TrNId = " & mDok.ID & ") AND (TrR_TrNTyp = 308) and (TrR_FaTyp = 317)", "", False, 0)
                                If RO_Relacje.Rows.Count > 0 Then
                                    LOG_Zapisz_do_LOGu("Szukam PWP o ID: " & RO_Relacje.Rows(0)("TrR_FaId") & " do ustawienia daty i wyjęcia z bufora...", "", "Ścieżka do plików LOG")
                                    ' Only when the generated document has at least one item whose
                                    ' Twr_Produkt = 1 is it cleaned up, re-dated and released;
                                    ' otherwise this code leaves it as the aggregation made it.
                                    Dim Wyniki_Produkt As DataTable = Tabela_Select("CDN.TraElem.TrE_TrNId", "CDN.TraElem INNER JOIN CDN.Towary ON CDN.TraElem.TrE_TwrId = CDN.Towary.Twr_TwrId",
                                                                                     "(CDN.Towary.Twr_Produkt = 1) AND (CDN.TraElem.TrE_TrNId = " & RO_Relacje.Rows(0)("TrR_FaId") & ")", "", False, 0)
                                    'Mam TP, muszę je wyrzucić:
                                    If Wyniki_Produkt.Rows.Count > 0 Then
                                        Dim mDokMagTP As CDNHlmn.DokumentHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag").item("Trn_TrnID = " & RO_Relacje.Rows(0)("TrR_FaId"))
                                        'Przed zatwierdzeniem PWP muszę kasować towary produkcyjne (aby uniknąć komunikatu o brak ceny zakupu):
                                        Dim Wyniki_Materialy As DataTable = Tabela_Select("CDN.TraElem.TrE_TrEId", "CDN.TraElem INNER JOIN CDN.Towary ON CDN.TraElem.TrE_TwrId = CDN.Towary.Twr_TwrId",
                                                                                         "(CDN.Towary.Twr_Produkt = 0) AND (CDN.TraElem.TrE_TrNId = " & RO_Relacje.Rows(0)("TrR_FaId") & ")", "", False, 0)
                                        If Wyniki_Materialy.Rows.Count > 0 Then
                                            LOG_Zapisz_do_LOGu("Kasowanie TP z PWP...", "", "Ścieżka do plików LOG")
                                            ' Walks the items from last to first so that deleting
                                            ' one does not shift the positions of items not yet
                                            ' visited.
                                            For ix As Integer = mDokMagTP.Elementy.Count - 1 To 0 Step -1
                                                Dim mElem As ElementHaMag = mDokMagTP.Elementy.Item(ix)
                                                ' DataTable.Select with a filter expression checks
                                                ' whether this item's id is among the selected line
                                                ' ids.
                                                If Wyniki_Materialy.Select(" TrE_TrEId = " & mElem.ID).Length > 0 Then
                                                    mDokMagTP.Elementy.Delete(mElem)
                                                End If
                                            Next
                                            LOG_Zapisz_do_LOGu("Koniec kasowania TP z PWP.", "", "Ścieżka do plików LOG")
                                        End If

                                        'Teraz już mogę zdjąć bufor i zmienić datę w PWP
                                        mDokMagTP.Bufor = 0
                                        ' All three dates are copied from the source so the
                                        ' generated document carries the source's document date.
                                        mDokMagTP.DataDok = mDok.DataDok
                                        mDokMagTP.DataSprzedazy = mDok.DataDok
                                        mDokMagTP.DataWys = mDok.DataDok
                                        JK_OPT_Sesja.Save()
                                        LOG_Zapisz_do_LOGu("Przekształcono RO do PWP i zatwierdzono, PWP: " & mDokMagTP.NumerPelny & " z datą dok. " & Format(mDokMagTP.DataDok, "yyyy-MM-dd"), "", "Ścieżka do plików LOG")
                                    End If

                                    ' The MM is generated whether or not the PWP held products.
                                    Dim mSerwisR As CDNHlmn.SerwisHaMag = JK_OPT_Sesja.CreateObject("CDN.SerwisHaMag")
                                    Dim mRSR As ADODB.Recordset = JK_OPT_Sesja.CreateObject("ADODB.Recordset")
                                    ' A fresh service and recordset are built for the type-312
                                    ' aggregation instead of reusing the ones from the first call.
                                    mRSR.Open("select ID= " & mDok.ID, JK_OPT_Sesja.Connection, 3, 3, 1)
                                    mSerwisR.AgregujDokumenty(mDok.TypDokumentu, mRSR, 0, 312)
                                    JK_OPT_Sesja.Save()
                                    LOG_Zapisz_do_LOGu("Zapisałem MM do bazy.", "", "Ścieżka do plików LOG")

                                    ' Same relation lookup as for type 317, now for type 312; if
                                    ' the aggregation produced no relation, the date and buffer
                                    ' step is skipped.
                                    Dim Relacje_MM As DataTable = Tabela_Select("TrR_FaId", "CDN.TraNagRelacje", "(TrR_TrNId = " & mDok.ID & ") AND (TrR_TrNTyp = 308) and (TrR_FaTyp = 312)", "", False, 0)
                                    If Relacje_MM.Rows.Count > 0 Then
                                        LOG_Zapisz_do_LOGu("Szukam MM o ID: " & Relacje_MM.Rows(0)("TrR_FaId") & " do ustawienia daty i wyjęcia z bufora...", "", "Ścieżka do plików LOG")
                                        Dim mDokMM As CDNHlmn.DokumentHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag").item("Trn_TrnID = " & Relacje_MM.Rows(0)("TrR_FaId"))
                                        ' Released from the buffer and given the source's dates,
                                        ' then saved in one call.
                                        mDokMM.Bufor = 0
                                        mDokMM.DataDok = mDok.DataDok
                                        mDokMM.DataSprzedazy = mDok.DataDok
                                        mDokMM.DataWys = mDok.DataDok
                                        JK_OPT_Sesja.Save()
                                        LOG_Zapisz_do_LOGu("Przekształcono RO do MM i zatwierdzono, MM: " & mDokMM.NumerPelny & " z datą dok. " & Format(mDokMM.DataDok, "yyyy-MM-dd"), "", "Ścieżka do plików LOG")
                                    End If
                                Else 'Nie ma towarów złożonych, tylko zwykła relokacja MM.
                                    ' Reached when no type-317 relation was found for the source,
                                    ' so only the type-312 document is generated and released.
                                    LOG_Zapisz_do_LOGu("Brak towarów złożonych, pomijam generowanie PWP.", "", "Ścieżka do plików LOG")

                                    Dim mSerwisR As CDNHlmn.SerwisHaMag = JK_OPT_Sesja.CreateObject("CDN.SerwisHaMag")
                                    Dim mRSR As ADODB.Recordset = JK_OPT_Sesja.CreateObject("ADODB.Recordset")
                                    mRSR.Open("select ID= " & mDok.ID, JK_OPT_Sesja.Connection, 3, 3, 1)
                                    mSerwisR.AgregujDokumenty(mDok.TypDokumentu, mRSR, 0, 312)
                                    JK_OPT_Sesja.Save()
                                    LOG_Zapisz_do_LOGu("Zapisałem MM do bazy.", "", "Ścieżka do plików LOG")

                                    ' If no type-312 relation exists, nothing more is done for
                                    ' this source and the loop continues.
                                    Dim Relacje_MM As DataTable = Tabela_Select("TrR_FaId", "CDN.TraNagRelacje", "(TrR_TrNId = " & mDok.ID & ") AND (TrR_TrNTyp = 308) and (TrR_FaTyp = 312)", "", False, 0)
                                    If Relacje_MM.Rows.Count > 0 Then
                                        LOG_Zapisz_do_LOGu("Szukam MM o ID: " & Relacje_MM.Rows(0)("TrR_FaId") & " do ustawienia daty i wyjęcia z bufora...", "", "Ścieżka do plików LOG")
                                        Dim mDokMM As CDNHlmn.DokumentHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag").item("Trn_TrnID = " & Relacje_MM.Rows(0)("TrR_FaId"))
                                        mDokMM.Bufor = 0
                                        mDokMM.DataDok = mDok.DataDok
                                        mDokMM.DataSprzedazy = mDok.DataDok
                                        mDokMM.DataWys = mDok.DataDok
                                        JK_OPT_Sesja.Save()
                                        LOG_Zapisz_do_LOGu("Przekształcono RO do MM i zatwierdzono, MM: " & mDokMM.NumerPelny & " z datą dok. " & Format(mDokMM.DataDok, "yyyy-MM-dd"), "", "Ścieżka do plików LOG")
                                    End If
                                End If
                            Else
                                ' Reached when the type-317 aggregation threw; the type-312
                                ' document is still generated, released and dated from the source.
                                Dim mSerwisR As CDNHlmn.SerwisHaMag = JK_OPT_Sesja.CreateObject("CDN.SerwisHaMag")
                                Dim mRSR As ADODB.Recordset = JK_OPT_Sesja.CreateObject("ADODB.Recordset")
                                mRSR.Open("select ID= " & mDok.ID, JK_OPT_Sesja.Connection, 3, 3, 1)
                                mSerwisR.AgregujDokumenty(mDok.TypDokumentu, mRSR, 0, 312)
                                JK_OPT_Sesja.Save()
                                LOG_Zapisz_do_LOGu("Zapisałem MM do bazy.", "", "Ścieżka do plików LOG")

                                ' As in the other branches, only the first related type-312
                                ' document is re-dated and released.
                                Dim Relacje_MM As DataTable = Tabela_Select("TrR_FaId", "CDN.TraNagRelacje", "(TrR_TrNId = " & mDok.ID & ") AND (TrR_TrNTyp = 308) and (TrR_FaTyp = 312)", "", False, 0)
                                If Relacje_MM.Rows.Count > 0 Then
                                    LOG_Zapisz_do_LOGu("Szukam MM o ID: " & Relacje_MM.Rows(0)("TrR_FaId") & " do ustawienia daty i wyjęcia z bufora...", "", "Ścieżka do plików LOG")
                                    Dim mDokMM As CDNHlmn.DokumentHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag").item("Trn_TrnID = " & Relacje_MM.Rows(0)("TrR_FaId"))
                                    mDokMM.Bufor = 0
                                    mDokMM.DataDok = mDok.DataDok
                                    mDokMM.DataSprzedazy = mDok.DataDok
                                    mDokMM.DataWys = mDok.DataDok
                                    JK_OPT_Sesja.Save()
                                    LOG_Zapisz_do_LOGu("Przekształcono RO do MM i zatwierdzono, MM: " & mDokMM.NumerPelny & " z datą dok. " & Format(mDokMM.DataDok, "yyyy-MM-dd"), "", "Ścieżka do plików LOG")
                                End If
                            End If
                        Catch ex1 As Exception
                            ' The document loop continues after this; changes already saved for
                            ' this source stay saved.
                            LOG_Zapisz_do_LOGu("Błąd! (Module_Generowanie_PWP_RWS_MM)(ex1) => " & ex1.Message, "", "Ścieżka do plików LOG")
                        End Try
                    Next
                    ' Logout happens once, after every row has been handled.
                    Wylogowanie()
                Catch ex As Exception
                    ' Catches failures outside the per-document handler, such as the selection
                    ' query itself, and still logs out.
                    LOG_Zapisz_do_LOGu("Błąd! (Module_Generowanie_PWP_RWS_MM)(ex) => " & ex.Message, "", "Ścieżka do plików LOG")
                    Wylogowanie()
                End Try
            Else
                ' The login answer was not OK, so nothing is processed and the session is closed.
                Wylogowanie()
            End If
        Catch ex As Exception
            ' Catches failures in reading the registry or in login itself; logout is still
            ' attempted.
            LOG_Zapisz_do_LOGu("Błąd! (Module_Generowanie_PWP_RWS_MM)(ex) => " & ex.Message, "", "Ścieżka do plików LOG")
            Wylogowanie()
        End Try
    End Sub
End Module
