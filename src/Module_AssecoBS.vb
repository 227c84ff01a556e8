' Sends product groups, products and inter-warehouse transfer documents from the local database to
' an external SOAP service. Each public routine selects the records that do not yet carry a given
' attribute code. It builds one SOAP envelope with one element per record and posts it through
' AssecoBS_Wyslij to AssecoBS_Adres. It then logs the reply. Unless the reply holds WebException
' text or "<Status>0</Status>", it logs in through GenerujDokumenty.Logowanie_Do_Optimy, gives
' each sent record the attribute with the current time, and logs out, so the next run's filter
' skips those records.
Option Strict Off
Option Explicit On

Imports System

Module Module_AssecoBS

    ''' <summary>
    ''' Endpoint for every send in AssecoBS_Wyslij; it starts empty and must hold the service
    ''' address before any of the three routines reaches the send step.
    ''' </summary>
    Public AssecoBS_Adres As String = ""

    Public Sub JK_Generowanie_AssecoBS_Gr_Mag(kod_ATR_AssecoBS_Gr_Mag As String)

        ' Single quotes are doubled so the code can sit inside an SQL string literal, e.g. O'K
        ' becomes O''K; the same escaped value serves the group filter and the later
        ' attribute-definition lookup.
        Dim kod_SQL As String = Replace(kod_ATR_AssecoBS_Gr_Mag, "'", "''")
        Dim rs As DataTable
        ' Each path has "\ " collapsed to "\" and is trimmed. ParentSciezka comes from the row
        ' whose GIDNumer equals this row's GrONumer, and the root named 'Grupa Główna' gives an
        ' empty string, so a top-level group's parent is the bare prefix. Only groups with Poziom
        ' > 0 that lack the attribute are returned, ordered by GrONumer.
        rs = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("GIDNumer, ltrim(rtrim(replace(Sciezka,'\ ','\'))) as Sciezka, Kod, Nazwa, Poziom, ltrim(rtrim(replace((SELECT  CASE WHEN Sciezka = 'Grupa Główna' THEN '' ELSE sciezka END AS Expr1 FROM CDN.TwrGrupyView AS g1 WHERE (GIDNumer = a1.GrONumer)),'\ ','\')))    AS ParentSciezka",
                                                             "CDN.TwrGrupyView AS a1",
                                                             "(Poziom > 0) AND (NOT EXISTS (SELECT CDN.DefAtrybuty.DeA_Kod, CDN.TwrGrupyAtrybuty.TwGA_WartoscTxt, CDN.TwrGrupyAtrybuty.TwGA_TwGId FROM CDN.DefAtrybuty INNER JOIN CDN.TwrGrupyAtrybuty ON CDN.DefAtrybuty.DeA_DeAId = CDN.TwrGrupyAtrybuty.TwGA_DeAId WHERE (CDN.DefAtrybuty.DeA_Kod = '" & kod_SQL & "') AND (CDN.TwrGrupyAtrybuty.TwGA_TwGId = a1.TwGId)))",
                                                             "GrONumer", False, 0)

        ' With no matching groups nothing is sent, no login happens and the status text is left
        ' unchanged.
        If rs.Rows.Count > 0 Then

            Dim strXml As String

            '---------------------------
            '--        REQUEST
            '---------------------------
            strXml = ""
            ' The envelope is built by plain concatenation; only the Description values pass
            ' through SecurityElement.Escape, the rest is inserted as read.
            strXml = strXml & "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:ass=""http://www.assecobs.pl""> " & vbCrLf
            strXml = strXml & "<soapenv:Header/> " & vbCrLf
            strXml = strXml & "<soapenv:Body> " & vbCrLf
            strXml = strXml & "<ass:ThorGroupMaterialAdd> " & vbCrLf
            strXml = strXml & "<ass:ArrayThorGroupMaterialAddData> " & vbCrLf

            For Each rowrs As DataRow In rs.Rows
                ' The status shows Nazwa, or Kod when Nazwa is blank or only spaces; the same
                ' fallback is used for the Description below.
                Form1.TSL_Status.Text = "generuję GR_MAG: " & IIf(rowrs("Nazwa").ToString.Trim = "", rowrs("Kod"), rowrs("Nazwa")) & " (kod:" & rowrs("Kod") & ")"

                strXml = strXml & "<ass:ThorGroupMaterialAddData> " & vbCrLf
                ' The cleaned Sciezka is appended straight after the fixed prefix with no
                ' separator added, so any leading backslash must already come from the database
                ' value.
                strXml = strXml & "<ass:Path>MG\GR.PRODUKTOW" & rowrs("sciezka") & "</ass:Path> " & vbCrLf
                ' The value ends with a space before the closing tag, and that space is sent as
                ' part of the description.
                strXml = strXml & "<ass:Description>" & System.Security.SecurityElement.Escape(IIf(rowrs("Nazwa").ToString.Trim = "", rowrs("Kod"), rowrs("Nazwa")).ToString) & " </ass:Description> " & vbCrLf
                ' Poziom is shifted by 2, so a first-level group (Poziom 1) is sent as Level 3,
                ' under the two segments of the fixed prefix.
                strXml = strXml & "<ass:Level>" & rowrs("Poziom") + 2 & "</ass:Level> " & vbCrLf
                strXml = strXml & "<ass:ParentPath>MG\GR.PRODUKTOW" & rowrs("ParentSciezka") & "</ass:ParentPath> " & vbCrLf
                strXml = strXml & "<ass:Separator>\</ass:Separator> " & vbCrLf
                strXml = strXml & "</ass:ThorGroupMaterialAddData> " & vbCrLf
                ' When the bar is full it is reset to 0 before stepping, so it cycles instead of
                ' stopping; the number of rows is not tied to Maximum.
                If Not (Form1.TS_ProgressBar.Value < Form1.TS_ProgressBar.Maximum) Then
                    Form1.TS_ProgressBar.Value = 0
                End If
                Form1.TS_ProgressBar.PerformStep()
            Next
            strXml = strXml & "</ass:ArrayThorGroupMaterialAddData> " & vbCrLf
            strXml = strXml & "</ass:ThorGroupMaterialAdd> " & vbCrLf
            strXml = strXml & "</soapenv:Body> " & vbCrLf
            strXml = strXml & "</soapenv:Envelope> " & vbCrLf

            '---------------------------
            '--        HTTP
            '---------------------------
            Dim wynik As String = AssecoBS_Wyslij(strXml)

            '---------------------------
            '--        ATRYBUTY       --
            '---------------------------
            If InStr(wynik, "System.Net.WebException", CompareMethod.Binary) = 0 And InStr(wynik, "<Status>0</Status>", CompareMethod.Binary) = 0 Then


                ' This is reached only when a reply came (no WebException text) and it does not
                ' contain "<Status>0</Status>". The test is a plain substring search over the whole
                ' reply.
                Dim wynik_logowania As String = GenerujDokumenty.Logowanie_Do_Optimy("JK_Generowanie_AssecoBS_GR_MAG dodanie atrybutów " & kod_ATR_AssecoBS_Gr_Mag & "...")
                ' Attributes are written only when the login answer equals _Odp_OK; otherwise the
                ' loop is skipped, and the logout below still runs.
                If wynik_logowania = GenerujDokumenty._Odp_OK Then

                    'pobranie definicji atrybutu
                    Dim atrybut_obj As CDNTwrb1.DefAtrybutClass = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_Typ = 1 and DeA_Kod = '" & kod_SQL & "' ")

                    ' The same rows that went into the request are marked, so every group sent
                    ' gets the attribute, whatever the reply says about a single group.
                    For Each rowrs As DataRow In rs.Rows

                        ' Each group has its own Try, so a failure on one is logged and the loop
                        ' goes on; that group keeps no attribute and is selected again on the next
                        ' run.
                        Try
                            Form1.TSL_Status.Text = "ustawiam atrybut GR_MAG: " & IIf(rowrs("Nazwa").ToString.Trim = "", rowrs("Kod"), rowrs("Nazwa")) & " (kod:" & rowrs("kod") & ")"

                            Dim TwrGrupy_obj As CDNTwrb1.TwrGrupaClass
                            ' The group object is fetched by its GIDNumer from the selected row.
                            TwrGrupy_obj = JK_OPT_Sesja.CreateObject("CDN.TwrGrupy").Item(" twg_gidtyp = -16 and  TwG_GIDNumer = " & rowrs("GIDNumer") & " ")

                            Dim TwrGrupy_Atr_obj As CDNTwrb1.TwrGrupyAtrybutClass
                            TwrGrupy_Atr_obj = TwrGrupy_obj.Atrybuty.AddNew()

                            TwrGrupy_Atr_obj.Kod = atrybut_obj.Kod
                            TwrGrupy_Atr_obj.DeAID = atrybut_obj.ID
                            ' The attribute value is the current local time as yyyy-MM-dd
                            ' HH:mm:ss.
                            TwrGrupy_Atr_obj.Wartosc = Format(Now(), "yyyy-MM-dd HH:mm:ss")
                            ' The session is saved once per group, so each attribute is committed
                            ' on its own before the next row.
                            JK_OPT_Sesja.Save()

                            If Not (Form1.TS_ProgressBar.Value < Form1.TS_ProgressBar.Maximum) Then
                                Form1.TS_ProgressBar.Value = 0
                            End If
                            Form1.TS_ProgressBar.PerformStep()

                            ' The memory reducer is called after every saved row.
                            Call JK_Bibliotekax_4.JK_Reduktor_Pamieci.JK_Redukuj_Pamiec()

                        Catch ex As Exception
                            JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("BŁĄD: (JK_Generowanie_AssecoBS_GR_MAG dodanie atrybutów " & kod_ATR_AssecoBS_Gr_Mag & ") " & ex.Message, "", "Ścieżka do plików LOG")
                        End Try
                        '-------------------------------
                    Next
                End If
                ' The logout runs whether or not the login succeeded.
                Call Module_OPT.Wylogowanie()
            End If
            '---------------------------

            '---------------------------
            '--        ATRYBUTY       --
            '---------------------------

            Form1.TS_ProgressBar.Value = 0

            ' The reply, or the exception text that AssecoBS_Wyslij returns in its place, is
            ' always logged, whatever the outcome.
            JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("LOG AssecoBS wynik Gr_Mag: " & wynik, "", "Ścieżka do plików LOG")

            Form1.TSL_Status.Text = "Start generowania / przetwarzania..."

        End If
    End Sub

    ''' <summary>
    ''' Wysyłka towarów do AssecoBS
    ''' </summary>
    Public Sub JK_Generowanie_AssecoBS_TWR(kod_ATR_AssecoBS_TWR As String, filtr_SQL_AssecoBS_TWR As String)
        ' Quotes are doubled as in the group routine. All groups are loaded as a lookup table for
        ' each product's GroupCode. Products are picked by the caller's filter plus a test for a
        ' missing attribute, and then sent and marked like the groups.
        Dim kod_SQL As String = Replace(kod_ATR_AssecoBS_TWR, "'", "''")
        Dim rs As DataTable
        ' No attribute filter here: the table only serves rs.Select below to find the path of a
        ' product's group.
        rs = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("GIDNumer, ltrim(rtrim(replace(Sciezka,'\ ','\'))) as Sciezka, Kod, Nazwa, Poziom, ltrim(rtrim(replace((SELECT  CASE WHEN Sciezka = 'Grupa Główna' THEN '' ELSE sciezka END AS Expr1 FROM CDN.TwrGrupyView AS g1 WHERE (GIDNumer = a1.GrONumer)),'\ ','\')))    AS ParentSciezka",
                                                             "CDN.TwrGrupyView AS a1",
                                                             "(Poziom > 0) ",
                                                             "GrONumer", False, 0)

        ' The correlated NOT EXISTS ties TwA_TwrId to the outer Twr_TwrID, so a product is dropped
        ' once it holds a type-1 attribute with this code.
        Dim filtrSQL_1 As String = " ( not EXISTS (SELECT TwA_TwAId FROM CDN.TwrAtrybuty INNER JOIN CDN.DefAtrybuty ON CDN.TwrAtrybuty.TwA_DeAId = CDN.DefAtrybuty.DeA_DeAId WHERE (TwA_TwrId = Twr_TwrID) AND (DeA_Typ = 1 and CDN.DefAtrybuty.DeA_Kod = '" & kod_SQL & "')) ) "
        ' The caller's filter is inserted as given inside parentheses and ANDed, so it must be a
        ' non-empty SQL condition over CDN.Towary columns.
        Dim rs1 As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("*",
                                                                               "CDN.Towary",
                                                                               " ( " & filtr_SQL_AssecoBS_TWR & " ) and " & filtrSQL_1, "", False, 0)

        ' With no matching products nothing is sent or logged.
        If rs1.Rows.Count > 0 Then

            Dim strXml As String

            '---------------------------
            '--        REQUEST
            '---------------------------
            strXml = ""
            strXml = strXml & "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:ass=""http://www.assecobs.pl""> " & vbCrLf
            strXml = strXml & "<soapenv:Header/> " & vbCrLf
            strXml = strXml & "<soapenv:Body> " & vbCrLf
            strXml = strXml & "<ass:WMS_MATERIAL_MODIFY> " & vbCrLf
            strXml = strXml & "<ass:ArrayWMSMaterialData> " & vbCrLf
            For Each rowrs As DataRow In rs1.Rows
                Form1.TSL_Status.Text = "generuję TWR: " & rowrs("Twr_Kod") & " (id:" & rowrs("Twr_TwrID") & ")"
                strXml = strXml & "<ass:WMSMaterialData> " & vbCrLf
                ' Now is read for each row, so products in one request can carry CommunicateDate
                ' values a few seconds apart.
                strXml = strXml & "<ass:CommunicateDate>" & Format(Now, "yyyy-MM-ddTHH:mm:ss") & "</ass:CommunicateDate> " & vbCrLf
                strXml = strXml & "<ass:MaterialCode>" & rowrs("Twr_Kod") & "</ass:MaterialCode> " & vbCrLf
                strXml = strXml & "<ass:Description>" & System.Security.SecurityElement.Escape(rowrs("Twr_Nazwa").ToString) & "</ass:Description> " & vbCrLf
                strXml = strXml & "<ass:Type>TOWAR</ass:Type> " & vbCrLf
                strXml = strXml & "<ass:Active>1</ass:Active> " & vbCrLf
                strXml = strXml & "<ass:UM>" & rowrs("Twr_JM") & "</ass:UM> " & vbCrLf
                ' Each dimension in cm is divided by 100 and the three are multiplied, giving
                ' cubic metres; a null dimension becomes 0 through JK_Null and makes the volume 0.
                ' For example, 50×40×30 cm gives 0.5×0.4×0.3 = 0.06, sent as 0.06000000, with a
                ' decimal comma turned into a dot.
                strXml = strXml & "<ass:Volume>" & Format(JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(rowrs("Twr_JMDlugCm"), 0) / 100 * JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(rowrs("Twr_JMSzerCm"), 0) / 100 * JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(rowrs("Twr_JMWysCm"), 0) / 100, "########0.00000000").Replace(",", ".") & "</ass:Volume> " & vbCrLf
                ' Dimensions are sent in cm as stored, with a decimal comma turned into a dot.
                strXml = strXml & "<ass:Length>" & JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(rowrs("Twr_JMDlugCm"), 0).ToString.Replace(",", ".") & "</ass:Length> " & vbCrLf
                strXml = strXml & "<ass:Width>" & JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(rowrs("Twr_JMSzerCm"), 0).ToString.Replace(",", ".") & "</ass:Width> " & vbCrLf
                strXml = strXml & "<ass:Height>" & JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(rowrs("Twr_JMWysCm"), 0).ToString.Replace(",", ".") & "</ass:Height> " & vbCrLf
                strXml = strXml & "<ass:Weight>" & JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(rowrs("Twr_WagaKG"), 0).ToString.Replace(",", ".") & "</ass:Weight> " & vbCrLf
                ' The product's group is looked up by Twr_TwGGIDNumer in the group table loaded
                ' above.
                Dim row As DataRow() = rs.Select(" GIDNumer = " & rowrs("Twr_TwGGIDNumer"))
                If row.Length > 0 Then
                    strXml = strXml & "<ass:GroupCode>MG\GR.PRODUKTOW" & row(0).Item("sciezka") & "</ass:GroupCode> " & vbCrLf
                Else
                    ' Without a matching group, GroupCode is left out and the product is still
                    ' sent and later marked.
                    JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Błąd: Brak grupy towarowej:  GIDNumer = " & rowrs("Twr_TwGGIDNumer"), "", "Ścieżka do plików LOG")
                End If
                strXml = strXml & "</ass:WMSMaterialData> " & vbCrLf
                ' The bar wraps as in the group routine.
                If Not (Form1.TS_ProgressBar.Value < Form1.TS_ProgressBar.Maximum) Then
                    Form1.TS_ProgressBar.Value = 0
                End If
                Form1.TS_ProgressBar.PerformStep()
            Next
            strXml = strXml & "</ass:ArrayWMSMaterialData> " & vbCrLf
            strXml = strXml & "</ass:WMS_MATERIAL_MODIFY> " & vbCrLf
            strXml = strXml & "</soapenv:Body> " & vbCrLf
            strXml = strXml & "</soapenv:Envelope> " & vbCrLf

            '---------------------------
            '--        HTTP
            '---------------------------
            Dim wynik As String = AssecoBS_Wyslij(strXml)

            '---------------------------
            '--        ATRYBUTY       --
            '---------------------------
            If InStr(wynik, "System.Net.WebException", CompareMethod.Binary) = 0 And InStr(wynik, "<Status>0</Status>", CompareMethod.Binary) = 0 Then
                'przepisanie atrybutu 
                Dim wynik_logowania As String = GenerujDokumenty.Logowanie_Do_Optimy("JK_Generowanie_AssecoBS_TWR dodanie atrybutów " & kod_ATR_AssecoBS_TWR & "...")
                If wynik_logowania = GenerujDokumenty._Odp_OK Then

                    'pobranie definicji atrybutu
                    Dim atrybut_obj As CDNTwrb1.DefAtrybutClass = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_Typ = 1 and DeA_Kod = '" & kod_SQL & "' ")

                    ' Every product in rs1 is marked, so the marked records are exactly the ones
                    ' that went into the request.
                    For Each rowrs As DataRow In rs1.Rows

                        Try
                            Form1.TSL_Status.Text = "ustawiam atrybut TWR: " & rowrs("Twr_Kod") & " (id:" & rowrs("Twr_TwrID") & ")"

                            Dim Towar_obj As CDNTwrb1.TowarClass
                            ' The product object is fetched by the Twr_TwrID of the selected row.
                            Towar_obj = JK_OPT_Sesja.CreateObject("CDN.Towary").Item(" Twr_TwrID = " & rowrs("Twr_TwrID") & " ")

                            Dim Towar_Atr_obj As CDNTwrb1.TwrAtrybutClass
                            Towar_Atr_obj = Towar_obj.Atrybuty.AddNew()

                            Towar_Atr_obj.Kod = atrybut_obj.Kod
                            Towar_Atr_obj.DeAID = atrybut_obj.ID
                            Towar_Atr_obj.Wartosc = Format(Now(), "yyyy-MM-dd HH:mm:ss")
                            JK_OPT_Sesja.Save()

                            If Not (Form1.TS_ProgressBar.Value < Form1.TS_ProgressBar.Maximum) Then
                                Form1.TS_ProgressBar.Value = 0
                            End If
                            Form1.TS_ProgressBar.PerformStep()

                            Call JK_Bibliotekax_4.JK_Reduktor_Pamieci.JK_Redukuj_Pamiec()

                        Catch ex As Exception
                            JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("BŁĄD: (JK_Generowanie_AssecoBS_TWR dodanie atrybutów " & kod_ATR_AssecoBS_TWR & ") " & ex.Message, "", "Ścieżka do plików LOG")
                        End Try
                        '-------------------------------
                    Next

                End If
                ' The logout runs whether or not the login succeeded.
                Wylogowanie()
            End If
            '---------------------------
            '--        ATRYBUTY       --
            '---------------------------

            Form1.TS_ProgressBar.Value = 0

            ' The reply or exception text is always logged.
            JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("LOG AssecoBS wynik TWR: " & wynik, "", "Ścieżka do plików LOG")

            Form1.TSL_Status.Text = "Start generowania / przetwarzania..."
        End If

    End Sub

    ''' <summary>
    ''' Wysyłka dokumentów MM do AssecoBS
    ''' </summary>
    Public Sub JK_Generowanie_AssecoBS_MM(kod_ATR_AssecoBS_Dok As String, filtr_SQL_AssecoBS_MM As String)

        ' The code is escaped for the SQL literal in the filter and in the type-4 definition
        ' lookup.
        Dim kod_SQL As String = Replace(kod_ATR_AssecoBS_Dok, "'", "''")
        ' Here the document attribute is matched by DAt_Kod directly on CDN.DokAtrybuty, with no
        ' join to the definitions.
        Dim filtrSQL_2 As String = " ( not EXISTS (SELECT DAt_DAtId FROM CDN.DokAtrybuty WHERE (DAt_TrNId = Trn_TrnID) AND (DAt_Kod = '" & kod_SQL & "')) ) "
        Dim rs As DataTable
        ' CDN.Magazyny is joined twice: the destination warehouse (TrN_MagDocId) becomes Mag_D and
        ' the source (TrN_MagZrdId) becomes Mag_Z, with a null symbol turned into an empty string.
        ' The inner joins drop documents that lack either warehouse.
        rs = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("*, isnull(Magazyny_Z.Mag_Symbol,'') AS Mag_Z, isnull(Magazyny_D.Mag_Symbol,'') AS Mag_D",
                                                             "CDN.TraNag INNER JOIN CDN.Magazyny AS Magazyny_D ON CDN.TraNag.TrN_MagDocId = Magazyny_D.Mag_MagId INNER JOIN CDN.Magazyny AS Magazyny_Z ON CDN.TraNag.TrN_MagZrdId = Magazyny_Z.Mag_MagId",
                                                            " ( " & filtr_SQL_AssecoBS_MM & " ) and " & filtrSQL_2, "", False, 0)

        ' With no matching documents nothing is sent or logged.
        If rs.Rows.Count > 0 Then
            Dim strXml As String

            '---------------------------
            '--        REQUEST
            '---------------------------
            strXml = ""
            strXml = strXml & "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:ass=""http://www.assecobs.pl""> " & vbCrLf
            strXml = strXml & "<soapenv:Header/> " & vbCrLf
            strXml = strXml & "<soapenv:Body> " & vbCrLf
            strXml = strXml & "<ass:WMS_DOC_CREATE> " & vbCrLf
            strXml = strXml & "<ass:ArrayWMSDocData> " & vbCrLf
            For Each rowrs As DataRow In rs.Rows
                Form1.TSL_Status.Text = "generuję MM: " & rowrs("TrN_NumerPelny") & " (id:" & rowrs("TrN_TrnID") & ")"
                strXml = strXml & "<ass:WMSDocData> " & vbCrLf
                strXml = strXml & "<ass:CommunicateDate>" & Format(Now, "yyyy-MM-ddTHH:mm:ss") & "</ass:CommunicateDate> " & vbCrLf
                ' Every document is sent with the fixed type WTGR.
                strXml = strXml & "<ass:DocType>WTGR</ass:DocType> " & vbCrLf
                strXml = strXml & "<ass:DocId>" & rowrs("TrN_TrnID") & "</ass:DocId> " & vbCrLf
                ' Only the date part of Trn_DataOpe is kept and the time is written as T00:00:00;
                ' DeliveryDate below uses the same value.
                strXml = strXml & "<ass:DocDate>" & Format(rowrs("Trn_DataOpe"), "yyyy-MM-ddT00:00:00") & "</ass:DocDate> " & vbCrLf
                ' Warehouse is the destination (Mag_D) and RelatedWarehouse the source (Mag_Z).
                strXml = strXml & "<ass:Warehouse>" & rowrs("Mag_D") & "</ass:Warehouse> " & vbCrLf
                ' The description joins the document number and id, a line break, and TrN_Opis.
                ' Names and descriptions are free text, so their XML characters (&, <) are escaped.
                strXml = strXml & "<ass:Description>" & System.Security.SecurityElement.Escape("generuję MM: " & rowrs("TrN_NumerPelny") & " (id:" & rowrs("TrN_TrnID") & ")" & vbCrLf & rowrs("TrN_Opis")) & "</ass:Description> " & vbCrLf
                strXml = strXml & "<ass:RelatedWarehouse>" & rowrs("Mag_Z") & "</ass:RelatedWarehouse> " & vbCrLf

                strXml = strXml & "<ass:DeliveryDate>" & Format(rowrs("Trn_DataOpe"), "yyyy-MM-ddT00:00:00") & "</ass:DeliveryDate> " & vbCrLf

                strXml = strXml & "<ass:ArrayWMSDocLines> " & vbCrLf

                ' The lines are read with a separate query for each document, keyed by its
                ' Trn_TrnID.
                Dim rsElem As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("*", "cdn.traelem", " tre_trnid = " & rowrs("Trn_TrnID"), "", False, 0)
                For Each rowElem As DataRow In rsElem.Rows
                    strXml = strXml & "<ass:WMSDocLines> " & vbCrLf
                    strXml = strXml & "<ass:No>" & rowElem("TrE_Lp") & "</ass:No> " & vbCrLf
                    strXml = strXml & "<ass:MaterialCode>" & rowElem("TrE_TwrKod") & "</ass:MaterialCode> " & vbCrLf
                    strXml = strXml & "<ass:UM>" & rowElem("TrE_Jm") & "</ass:UM> " & vbCrLf
                    ' The quantity is sent as stored, with a decimal comma turned into a dot.
                    strXml = strXml & "<ass:Quantity>" & rowElem("TrE_Ilosc").ToString.Replace(",", ".") & "</ass:Quantity> " & vbCrLf
                    strXml = strXml & "</ass:WMSDocLines> " & vbCrLf
                    ' The bar steps once per document line, not once per document.
                    If Not (Form1.TS_ProgressBar.Value < Form1.TS_ProgressBar.Maximum) Then
                        Form1.TS_ProgressBar.Value = 0
                    End If
                    Form1.TS_ProgressBar.PerformStep()
                Next
                strXml = strXml & "</ass:ArrayWMSDocLines> " & vbCrLf
                strXml = strXml & "</ass:WMSDocData> " & vbCrLf
            Next
            strXml = strXml & "</ass:ArrayWMSDocData> " & vbCrLf
            strXml = strXml & "</ass:WMS_DOC_CREATE> " & vbCrLf
            strXml = strXml & "</soapenv:Body> " & vbCrLf
            strXml = strXml & "</soapenv:Envelope> " & vbCrLf

            '---------------------------
            '--        HTTP
            '---------------------------
            Dim wynik As String = AssecoBS_Wyslij(strXml)

            '---------------------------
            '--        ATRYBUTY       --
            '---------------------------
            If InStr(wynik, "System.Net.WebException", CompareMethod.Binary) = 0 And InStr(wynik, "<Status>0</Status>", CompareMethod.Binary) = 0 Then
                'przepisanie atrybutu 
                Dim wynik_logowania As String = GenerujDokumenty.Logowanie_Do_Optimy("JK_Generowanie_AssecoBS_MM dodanie atrybutów " & kod_ATR_AssecoBS_Dok & "...")
                ' Attributes are written only after a login that answers _Odp_OK.
                If wynik_logowania = GenerujDokumenty._Odp_OK Then

                    'pobranie definicji atrybutu
                    Dim atrybut_obj As Object = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_Typ = 4 and DeA_Kod = '" & kod_SQL & "' ")

                    ' Each document selected is marked, using the type-4 attribute definition
                    ' instead of the type-1 one used for groups and products.
                    For Each rowrs As DataRow In rs.Rows

                        Try
                            Form1.TSL_Status.Text = "ustawiam atrybut MM: " & rowrs("TrN_NumerPelny") & " (id:" & rowrs("TrN_TrnID") & ")"

                            ' The document object is fetched by Trn_TrnID; its attribute
                            ' collection is reached late-bound through Object.
                            Dim obj_MM As CDNHlmn.DokumentHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag").Item(" Trn_TrnID = " & rowrs("Trn_TrnID") & " ")
                            Dim obj_MM_Atr As Object = obj_MM.Atrybuty.AddNew()

                            obj_MM_Atr.Kod = atrybut_obj.Kod
                            obj_MM_Atr.DeAID = atrybut_obj.ID
                            obj_MM_Atr.Wartosc = Format(Now(), "yyyy-MM-dd HH:mm:ss")
                            JK_OPT_Sesja.Save()

                            If Not (Form1.TS_ProgressBar.Value < Form1.TS_ProgressBar.Maximum) Then
                                Form1.TS_ProgressBar.Value = 0
                            End If
                            Form1.TS_ProgressBar.PerformStep()

                            Call JK_Bibliotekax_4.JK_Reduktor_Pamieci.JK_Redukuj_Pamiec()

                        Catch ex As Exception
                            JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("BŁĄD: (JK_Generowanie_AssecoBS_MM dodanie atrybutów " & kod_ATR_AssecoBS_Dok & ") " & ex.Message, "", "Ścieżka do plików LOG")
                        End Try
                        '-------------------------------
                    Next

                End If
                ' The logout runs whether or not the login succeeded.
                Wylogowanie()
            End If
            '---------------------------
            '--        ATRYBUTY       --
            '---------------------------

            Form1.TS_ProgressBar.Value = 0

            ' The reply or exception text is always logged.
            JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("LOG AssecoBS wynik MM: " & wynik, "", "Ścieżka do plików LOG")

            Form1.TSL_Status.Text = "Start generowania / przetwarzania..."
        End If

    End Sub

    ''' <summary>
    ''' Wysyłka danych do AssecoBS
    ''' </summary>
    Private Function AssecoBS_Wyslij(_dane As String)

        ' The address and the full request body are logged before the send, so each request is
        ' kept in the log even when the send fails.
        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Wysyłka danych do AssecoBS - adres: " & AssecoBS_Adres, "", "Ścieżka do plików LOG")

        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Wysyłka danych do AssecoBS - Konunikat start...", "", "Ścieżka do plików LOG")
        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu(_dane, "", "Ścieżka do plików LOG")
        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Wysyłka danych do AssecoBS - Konunikat Koniec.", "", "Ścieżka do plików LOG")

        Form1.TSL_Status.Text = "wysyłka do AssecoBS..."

        Try
            ' ContentLength is taken from the UTF-8 byte count, not the string length, because
            ' Polish letters take two bytes each; "Główna" has 6 characters but 7 bytes.
            Dim i_content As Byte() = System.Text.Encoding.UTF8.GetBytes(_dane)

            Dim wr As System.Net.WebRequest

            wr = System.Net.WebRequest.Create(AssecoBS_Adres)
            wr.ContentType = "text/xml; charset=utf-8"
            wr.ContentLength = i_content.Length
            wr.Method = "POST"
            ' The body is written and the request stream closed before GetResponse, which sends
            ' the request and waits for the reply.
            Dim dataStream As IO.Stream = wr.GetRequestStream()
            dataStream.Write(i_content, 0, i_content.Length)
            dataStream.Close()

            Dim response As System.Net.WebResponse
            response = wr.GetResponse()

            dataStream = response.GetResponseStream()
            ' The reply is read to its end as text and returned whole, since the callers only
            ' search it for substrings.
            Dim reader As New IO.StreamReader(dataStream)

            Dim responseFromServer As String = reader.ReadToEnd()

            dataStream.Close()
            reader.Close()
            response.Close()

            ' The streams and the response are closed before returning.
            Return responseFromServer

        Catch ex As System.Net.WebException
            ' Only WebException is caught, and its text is returned in place of the reply. The
            ' callers find the exception's type name in it and mark nothing, whether the service
            ' answered 503 or 500, refused the connection or timed out. Any other exception type
            ' reaches the caller.
            Return ex.ToString
        End Try

    End Function

End Module
