Imports Xunit

''' <summary>AIP part-sheets and the export to the Asseco BS stand-in, through Form1's Timer1 tick.</summary>
<Collection("JK")>
Public Class Testy_WMS

    Private Shared ReadOnly A As XNamespace = "http://www.assecobs.pl"
    ''' <summary>
    ''' The asserted levels count the segments of a path: MG\GR.PRODUKTOW\GA… has three, so GA is
    ''' expected at Level 3 and GB at Level 4.
    ''' </summary>
    Private Const Prefiks As String = "MG\GR.PRODUKTOW"
    ''' <summary>
    ''' Each test method runs on a new instance of the class, so this suffix differs per test. It
    ''' keeps codes, statuses and keys apart from rows left by other runs, and lets the SQL filters
    ''' and Przyjety's single match find only this test's records.
    ''' </summary>
    Private ReadOnly _Z As String = "W" & Guid.NewGuid.ToString("N").Substring(0, 8)

    <Fact>
    Public Sub AIP_arkusze_po_3_pozycje_numerowane_po_ostatnim()
        Przygotuj()
        ' The status carries _Z, so when it is given as the generation status only this test's
        ' rows qualify.
        Dim _Status As String = "Zamknięty " & _Z
        ' The code takes the value Sql returns for an insert as the new row's ID.
        Dim _AI As Integer = CInt(Sql("insert into cdn.TraNag (TrN_NumerPelny) values (@p0)", "AI/" & _Z))
        For i As Integer = 1 To 7
            Dim _Twr As Integer = Towar(_Z & "-" & i, 0)
            Sql("insert into cdn.TraElem (TrE_TrNId, TrE_Lp, TrE_TwrId) values (@p0, @p1, @p2)", _AI, i, _Twr)
            Sql("insert into WMS_AIP2OPT (AI_ID, Twr_ID, IloscJM, Status) values (@p0, @p1, @p2, @p3)", _AI, _Twr, i + 0.5D, _Status)
        Next
        ' This "Zamknięta" row is expected to read "Wczytane do AIP" after the tick.
        Sql("insert into WMS_Inwent_Status (WMS_AI_TrnID, WMS_AI_Status) values (@p0, @p1)", _AI, "Zamknięta")
        ' The highest sheet number is raised by 5 on a sheet of document 0, which no query here
        ' selects. The new sheets must continue from this maximum, not from a count of sheets: if
        ' the maximum was 10, this row gets 15 and the sheets 16, 17 and 18.
        Sql("insert into cdn.PodArkuszInwenNag (PAI_TrNId, PAI_NumerNr) select 0, ifnull(max(PAI_NumerNr), 0) + 5 from cdn.PodArkuszInwenNag")
        Dim _Ostatni As Integer = CInt(Wiersze("select max(PAI_NumerNr) as n from cdn.PodArkuszInwenNag").Rows(0)("n"))

        Tik_Z("Czy generować AIP <Tak/Nie>", "Tak", "Ile pozycji na 1 AIP", "3", "Status generowania AIP", _Status)

        Dim _Arkusze As DataTable = Wiersze("select PAI_NumerNr, count(*) as ile from cdn.PodArkuszInwenNag inner join cdn.PodArkuszInwenElem on PAE_PAIId = PAI_PAIId where PAI_TrNId = @p0 group by PAI_NumerNr order by PAI_NumerNr", _AI)
        Assert.Equal({_Ostatni + 1, _Ostatni + 2, _Ostatni + 3}, _Arkusze.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("PAI_NumerNr"))))
        ' Seven rows at three per sheet give 3, 3 and 1.
        Assert.Equal({3, 3, 1}, _Arkusze.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ile"))))
        ' Each item copies its document line, product and quantity (31.5 = 1.5 + … + 7.5).
        Dim _Pozycje As DataRow = Wiersze("select count(*) as ile, sum(PAE_Ilosc) as suma, max(PAE_Lp) as lp from cdn.PodArkuszInwenNag inner join cdn.PodArkuszInwenElem on PAE_PAIId = PAI_PAIId inner join cdn.TraElem on TrE_TrEID = PAE_TrEId and TrE_TwrId = PAE_TwrId inner join cdn.Towary on Twr_TwrId = PAE_TwrId and Twr_Kod = PAE_TwrKod and Twr_Nazwa = PAE_TwrNazwa and Twr_EAN = PAE_TwrEAN and Twr_JM = PAE_Jm where PAI_TrNId = @p0", _AI).Rows(0)
        Assert.Equal(7, CInt(_Pozycje("ile")))
        Assert.Equal(31.5D, CDec(_Pozycje("suma")))
        ' A highest line number of 3 across seven items shows that numbering restarts on each
        ' sheet.
        Assert.Equal(3, CInt(_Pozycje("lp")))
        Assert.Equal("Wczytane do AIP", Wiersze("select WMS_AI_Status from WMS_Inwent_Status where WMS_AI_TrnID = @p0", _AI).Rows(0)(0).ToString)
        ' A second pass finds no rows of that status left, so no sheet is made again.
        Tik_Z("Czy generować AIP <Tak/Nie>", "Tak", "Ile pozycji na 1 AIP", "3", "Status generowania AIP", _Status)
        ' Still three sheets for the document.
        Assert.Equal(3, CInt(Wiersze("select count(*) from cdn.PodArkuszInwenNag where PAI_TrNId = @p0", _AI).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Eksport_grup_towarow_i_MM_raz()
        Przygotuj()
        ' The export marks sent records with the Eksport_WMS attribute, so definitions of types 1
        ' and 4 must exist first.
        Atrybut(1) : Atrybut(4)
        ' The Polish letter, "&" and "<B>" check escaping; XElement.Value returns the unescaped
        ' text compared at the assertion.
        Dim _GA As Integer = Grupa("GA" & _Z, "Grupa Ą & <B> " & _Z, 0)
        ' With an empty name, the group's Description is expected to fall back to its code.
        Dim _GB As Integer = Grupa("GB" & _Z, "", _GA)
        Dim _Twr As Integer = Towar("T" & _Z, _GB)
        ' Only the target warehouse is new; the source warehouse 1 is expected to appear as
        ' "MAGAZYN".
        Dim _MagD As Integer = CInt(Sql("insert into cdn.Magazyny (Mag_Symbol) values (@p0)", "M" & _Z))
        ' The MM comes from the queue with no operation date: it is exported with its document date.
        Dim _Zadanie As Integer = Dodaj_Zadanie("Dodaj_dokumentHA", "{""DDf_Symbol"":""MM"",""TrN_Bufor"":0,""TrN_MagZrdId"":1,""TrN_MagDocId"":" & _MagD & ",""TrN_DataDok"":""2024-05-06"",""Trn_Opis"":""Opis & <uwagi>""}#" &
                                                "{""TrE_TwrID"":" & _Twr & ",""TrE_IloscJM"":2.5,""TrE_TwrID"":" & _Twr & ",""TrE_IloscJM"":2.5}#")
        ' This tick processes the queued task, and its result holds the MM's ID in a "TrN_TrNID":n
        ' pair.
        Z_Licencja(AddressOf Tik)
        Dim _MM As Integer = CInt(Text.RegularExpressions.Regex.Match(Zadanie(_Zadanie)("JK_Optima_Cron_Rezultat").ToString, """TrN_TrNID"":(\d+)").Groups(1).Value)

        ' The same assertions run after both passes. Przyjety requires exactly one match, so a
        ' record resent on the second pass fails it.
        For _Przebieg As Integer = 1 To 2
            ' The filters narrow the export to this test's product and MM.
            Tik_Z("Czy generować grupy magazynowe do AssecoBS <Tak/Nie>", "Tak", "Czy generować towary do AssecoBS <Tak/Nie>", "Tak", "Czy generować dokumenty MM do AssecoBS <Tak/Nie>", "Tak",
                  "Filtr SQL towarów do wysyłki do AssecoBS", " Twr_Typ = 1 and Twr_NieAktywny = 0 and Twr_Kod = 'T" & _Z & "' ",
                  "Filtr SQL dokumentów MM do wysyłki do AssecoBS", " Trn_Bufor = 0 and TrN_TrNID = " & _MM & " ")
            ' The stand-in holds each record once, so the second pass sent nothing.
            Dim _GrA As XElement = Przyjety("ThorGroupMaterialAdd", "Path", Prefiks & "\GA" & _Z)
            Assert.Equal({Prefiks, "3", "Grupa Ą & <B> " & _Z}, {_GrA.Element(A + "ParentPath").Value, _GrA.Element(A + "Level").Value, _GrA.Element(A + "Description").Value.Trim})
            Dim _GrB As XElement = Przyjety("ThorGroupMaterialAdd", "Path", Prefiks & "\GA" & _Z & "\GB" & _Z)
            Assert.Equal({Prefiks & "\GA" & _Z, "4", "GB" & _Z}, {_GrB.Element(A + "ParentPath").Value, _GrB.Element(A + "Level").Value, _GrB.Element(A + "Description").Value.Trim})
            Dim _T As XElement = Przyjety("WMS_MATERIAL_MODIFY", "MaterialCode", "T" & _Z)
            ' A volume of 50×40×30 cm = 60000 cm³ is expected as 0.06 m³ with eight decimals. The
            ' weight 1.25 kg is expected with four decimals.
            Assert.Equal({"0.06000000", Prefiks & "\GA" & _Z & "\GB" & _Z, "szt", "1.2500", "Towar O'Neil & <Syn> T" & _Z}, {_T.Element(A + "Volume").Value, _T.Element(A + "GroupCode").Value, _T.Element(A + "UM").Value, _T.Element(A + "Weight").Value, _T.Element(A + "Description").Value})
            Dim _D As XElement = Przyjety("WMS_DOC_CREATE", "DocId", _MM.ToString)
            Assert.Equal({"M" & _Z, "MAGAZYN", "2024-05-06T00:00:00"}, {_D.Element(A + "Warehouse").Value, _D.Element(A + "RelatedWarehouse").Value, _D.Element(A + "DocDate").Value})
            Assert.EndsWith("Opis & <uwagi>", _D.Element(A + "Description").Value)
            ' The task's JSON repeats both keys, and two lines numbered 1 and 2 of 2.5 each are
            ' expected.
            Assert.Equal({"1 T" & _Z & " 2.5000", "2 T" & _Z & " 2.5000"}, _D.Descendants(A + "WMSDocLines").Select(Function(l) l.Element(A + "No").Value & " " & l.Element(A + "MaterialCode").Value & " " & l.Element(A + "Quantity").Value))
        Next
        ' Each sent item carries the attribute once, its value the send time.
        Dim _Atrybuty As DataTable() = {Wiersze("select TwGA_WartoscTxt from cdn.TwrGrupyAtrybuty where TwGA_TwGId in (@p0, @p1)", _GA, _GB),
                                        Wiersze("select TwA_WartoscTxt from cdn.TwrAtrybuty where TwA_TwrId = @p0", _Twr),
                                        Wiersze("select DAt_WartoscTxt from cdn.DokAtrybuty where DAt_TrNId = @p0 and DAt_Kod = 'Eksport_WMS'", _MM)}
        ' Two groups, one product and one document each hold the attribute once, despite two
        ' passes.
        Assert.Equal({2, 1, 1}, _Atrybuty.Select(Function(t) t.Rows.Count))
        ' The value is parsed as yyyy-MM-dd HH:mm:ss and must be within five minutes of now.
        Assert.All(_Atrybuty.SelectMany(Function(t) t.Rows.Cast(Of DataRow)), Sub(r) Assert.True(Math.Abs(Now.Subtract(Date.ParseExact(r(0).ToString, "yyyy-MM-dd HH:mm:ss", Nothing)).TotalMinutes) < 5))
    End Sub

    <Fact>
    Public Sub Odrzucony_rekord_nic_nie_oznacza_a_odpowiedz_w_logu()
        Przygotuj()
        Atrybut(1)
        Dim _Dobry As Integer = Towar("T" & _Z, 0)
        Dim _Pusty As Integer = Towar("", 0)
        Try
            ' A send that gets no reply (here a refused connection) marks nothing either.
            Tik_Z("Czy generować towary do AssecoBS <Tak/Nie>", "Tak", "Filtr SQL towarów do wysyłki do AssecoBS", " Twr_TwrID = " & _Dobry & " ", "Adres do API AssecoBS dla towarów", "http://127.0.0.1:1/WMS_MATERIAL_MODIFY")
            ' The module logs into the folder of the setting it names ("Ścieżka do plików LOG").
            Tik_Z("Czy generować towary do AssecoBS <Tak/Nie>", "Tak", "Filtr SQL towarów do wysyłki do AssecoBS", " Twr_TwrID in (" & _Dobry & ", " & _Pusty & ") ", "Ścieżka do plików LOG", "/tmp/jk_log_wms")
            ' Both products stay unmarked, even _Dobry, which the reply accepted with Status 1:
            ' one rejection in the batch leaves the whole batch unmarked.
            Assert.Equal(0, CInt(Wiersze("select count(*) from cdn.TwrAtrybuty where TwA_TwrId in (@p0, @p1)", _Dobry, _Pusty).Rows(0)(0)))
            ' The log is one file per day in that folder.
            Dim _Log As String = IO.File.ReadAllText("/tmp/jk_log_wms/" & Format(Now, "yyyy-MM-dd") & ".log")
            Assert.Contains(_Log.Split(ChrW(10)), Function(l) l.Contains("LOG AssecoBS wynik TWR:") And l.Contains("<Key>T" & _Z & "</Key><Status>1</Status>") And l.Contains("<Status>0</Status><Message>pusty klucz MaterialCode"))
        Finally
            ' The empty-code product is removed even when an assertion fails.
            Sql("delete from cdn.Towary where Twr_TwrId = @p0", _Pusty)
        End Try
    End Sub

    ' One tick behind the licence with the addresses of the stand-in and the given settings (name, value, …), which come after; the settings are put back, the last first.
    Private Sub Tik_Z(ParamArray _Ustawienia() As String)
        _Ustawienia = {"Adres do API AssecoBS dla grup magazynowych", "http://127.0.0.1:8089/ThorGroupMaterialAdd", "Adres do API AssecoBS dla towarów", "http://127.0.0.1:8089/WMS_MATERIAL_MODIFY", "Adres do API AssecoBS dla dokumentów MM", "http://127.0.0.1:8089/WMS_DOC_CREATE"}.Concat(_Ustawienia).ToArray
        Dim _Stare As New List(Of String)
        ' The settings come as name–value pairs; an odd count would read past the end at i + 1.
        For i As Integer = 0 To _Ustawienia.Length - 1 Step 2
            _Stare.Add(Odczytaj(_Ustawienia(i)))
            Ustaw(_Ustawienia(i), _Ustawienia(i + 1))
        Next
        Try
            Z_Licencja(AddressOf Tik)
        Finally
            For i As Integer = _Ustawienia.Length - 2 To 0 Step -2
                Ustaw(_Ustawienia(i), _Stare(i \ 2))
            Next
        End Try
    End Sub

    Private Function Towar(_Kod As String, _GIDGrupy As Integer) As Integer
        ' The dimensions and weight give the Volume and Weight asserted in the export test. The
        ' name's apostrophe, "&" and "<Syn>" test quoting.
        Return CInt(Sql("insert into cdn.Towary (Twr_Kod, Twr_Nazwa, Twr_EAN, Twr_TwGGIDNumer, Twr_JMDlugCm, Twr_JMSzerCm, Twr_JMWysCm, Twr_WagaKG) values (@p0, @p1, @p2, @p3, 50, 40, 30, 1.25)",
                        _Kod, "Towar O'Neil & <Syn> " & _Kod, "590" & _Kod, _GIDGrupy))
    End Function

    ' A group under the parent's GIDNumer; its own GIDNumer is its ID.
    Private Function Grupa(_Kod As String, _Nazwa As String, _GIDRodzica As Integer) As Integer
        ' GIDNumer starts as -1 and is set to the new ID by the next statement.
        Dim _ID As Integer = CInt(Sql("insert into cdn.TwrGrupy (TwG_GIDNumer, TwG_GrONumer, TwG_Kod, TwG_Nazwa) values (-1, @p0, @p1, @p2)", _GIDRodzica, _Kod, _Nazwa))
        Sql("update cdn.TwrGrupy set TwG_GIDNumer = TwG_TwGID where TwG_TwGID = @p0", _ID)
        Return _ID
    End Function

    ' The definition of the "sent" attribute (default code) of the type, when missing.
    Private Sub Atrybut(_Typ As Integer)
        ' The not-exists guard keeps repeated calls from adding a second definition.
        Sql("insert into cdn.DefAtrybuty (DeA_Kod, DeA_Typ) select 'Eksport_WMS', @p0 from dual where not exists (select 1 from cdn.DefAtrybuty where DeA_Kod = 'Eksport_WMS' and DeA_Typ = @p0)", _Typ)
    End Sub

    ' The one record of that kind with that key that the stand-in accepted.
    Private Function Przyjety(_Operacja As String, _Pole As String, _Klucz As String) As XElement
        Dim _Rekordy As New List(Of XElement)
        ' Fragment conformance allows the file's many top-level record elements.
        Using r As Xml.XmlReader = Xml.XmlReader.Create(New IO.StreamReader(IO.Path.Combine("/tmp/jk_assecobs", _Operacja & ".xml")), New Xml.XmlReaderSettings With {.ConformanceLevel = Xml.ConformanceLevel.Fragment})
            r.MoveToContent()
            While Not r.EOF
                ' ReadFrom already moves the reader past the element, so Read is called only on
                ' other nodes; calling both would skip a record.
                If r.NodeType = Xml.XmlNodeType.Element Then _Rekordy.Add(CType(XNode.ReadFrom(r), XElement)) Else r.Read()
            End While
        End Using
        ' Assert.Single fails on no match and on a duplicate.
        Return Assert.Single(_Rekordy, Function(e) e.Element(A + _Pole).Value = _Klucz)
    End Function

End Class
