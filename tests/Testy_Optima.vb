Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit
Imports JK_Optima_Cron

''' <summary>The queued document and attribute tasks with their mail, RW => PW, PW => RW with features and the RO conversion, through the program's own code, behind the licence, on rows and files made here.</summary>
<Collection("JK")>
Public Class Testy_Optima
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own time suffix. It is
    ''' appended to codes, numbers and folder names so that rows from different tests and runs do
    ''' not clash in the shared database.
    ''' </summary>
    Private ReadOnly k As String = Now.ToString("HHmmssfff")

    ''' <summary>
    ''' The code, with the suffix, is used as both code and name. Sql's result is taken as the new
    ''' row's ID, just as Dodaj_Zadanie does.
    ''' </summary>
    Private Function Towar(_Kod As String, Optional _EAN As String = "", Optional _Produkt As Integer = 0, Optional _Typ As Integer = 1, Optional _Koszt As Double = 0) As Integer
        Return CInt(Sql("insert into cdn.Towary (Twr_Kod, Twr_Nazwa, Twr_EAN, Twr_Produkt, Twr_Typ, Twr_KosztUslugi) values (@p0, @p0, @p1, @p2, @p3, @p4)", _Kod & k, _EAN, _Produkt, _Typ, _Koszt))
    End Function

    Private Function Dokument(_Typ As Integer, Optional _Podmiot As Integer = 1, Optional _Operator As Integer = 1) As Integer
        ' Every test document is numbered "T/" plus the suffix, sits in warehouse 1 and is dated
        ' 2024-03-15.
        Return CInt(Sql("insert into cdn.TraNag (TrN_TypDokumentu, TrN_NumerPelny, TrN_PodID, TrN_MagZrdId, TrN_DataDok, TrN_OpeZalID) values (@p0, @p1, @p2, 1, '2024-03-15', @p3)", _Typ, "T/" & k, _Podmiot, _Operator))
    End Function

    Private Function Element(_Dokument As Integer, _Towar As Integer, _Ilosc As Double, Optional _Cena As Double = 0) As Integer
        ' The one quantity is written to both TrE_Ilosc and TrE_IloscJM.
        Return CInt(Sql("insert into cdn.TraElem (TrE_TrNId, TrE_TwrId, TrE_Ilosc, TrE_IloscJM, TrE_Cena0) values (@p0, @p1, @p2, @p2, @p3)", _Dokument, _Towar, _Ilosc, _Cena))
    End Function

    Private Function Wstaw(_Tabela_Kolumny As String, ParamArray _Wartosci() As Object) As Integer
        ' One parameter @p0, @p1 and so on is built for each value, and the table-and-columns text
        ' is spliced into the command as it stands.
        Return CInt(Sql("insert into " & _Tabela_Kolumny & " values (" & String.Join(", ", _Wartosci.Select(Function(w, i) "@p" & i)) & ")", _Wartosci))
    End Function

    ''' <summary>Rows joined by ";", columns by "|", values as invariant text.</summary>
    Private Function Tekst(_Sql As String, ParamArray _Parametry() As Object) As String
        ' Invariant culture prints decimals with a dot, so a stored 2.5 compares as "2.5000".
        Return String.Join(";", Wiersze(_Sql, _Parametry).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(x) Convert.ToString(x, CultureInfo.InvariantCulture)))))
    End Function

    ''' <summary>Queues the task, runs one Timer1 pass with the licence flag off and returns the task's row.</summary>
    Private Function Wykonaj(_Dzialanie As String, _JSON As String) As DataRow
        Dim _ID As Integer = Dodaj_Zadanie(_Dzialanie, _JSON)
        ' A single Timer1 pass runs every open task, this one included.
        Z_Licencja(AddressOf Tik)
        Return Zadanie(_ID)
    End Function

    ''' <summary>A folder of collector files and one of archived files, under one new temporary folder.</summary>
    Private Function Katalogi() As (We As String, Wy As String)
        ' Both folders sit under one parent, so a test can remove everything by deleting that
        ' parent.
        Dim _Katalog As String = Path.Combine(Path.GetTempPath, "jk_kolektor" & k)
        Return (Directory.CreateDirectory(Path.Combine(_Katalog, "we")).FullName, Directory.CreateDirectory(Path.Combine(_Katalog, "wy")).FullName)
    End Function

    <Fact>
    Public Sub Dodaj_dokumentHA_naglowek_elementy_i_powiazania()
        Przygotuj()
        Dim _A = Towar("A"), _B = Towar("B"), _Powiazany = Dokument(308)
        Dim _Knt = Wstaw("cdn.Kontrahenci (Knt_Kod, Knt_Nazwa1)", "K" & k, "Odbiorca")
        ' The task text is three parts joined by '#': the header, the elements, where the repeated
        ' keys make two elements, and the related document IDs in braces.
        Dim _Zadanie = Wykonaj("Dodaj_dokumentHA", "{""DDf_Symbol"":""RW"",""TrN_PodID"":" & _Knt & ",""TrN_MagZrdId"":1,""TrN_DataDok"":""2024-05-06"",""TrN_DataOpe"":""2024-05-07""}#" &
                               "{""TrE_TwrID"":" & _A & ",""TrE_IloscJM"":2.5,""TrE_CenaT"":""10.5"",""TrE_TwrID"":" & _B & ",""TrE_IloscJM"":3}#{" & _Powiazany & "}")
        Assert.True(CBool(_Zadanie("JK_Optima_Cron_Poprawnie")))
        ' The result must carry the new ID and a number of the form RW/n/2024, the year matching
        ' TrN_DataDok.
        Dim _Wynik = Regex.Match(_Zadanie("JK_Optima_Cron_Rezultat"), "^\{""success"":true,""results"":\{""TrN_TrNID"":(\d+),""TrN_NumerPelny"":""(RW/\d+/2024)""\}\}$")
        Assert.True(_Wynik.Success)
        Dim _ID As Integer = CInt(_Wynik.Groups(1).Value)
        ' The symbol RW must give document type 304, with the dates as sent and operator 1.
        Assert.Equal(_Wynik.Groups(2).Value & "|304|" & _Knt & "|1|2024-05-06|2024-05-07|1", Tekst("select TrN_NumerPelny, TrN_TypDokumentu, TrN_PodID, TrN_MagZrdId, cast(TrN_DataDok as char), cast(TrN_DataOpe as char), TrN_OpeZalID from cdn.TraNag where TrN_TrNID = @p0", _ID))
        ' Elements are numbered 1 and 2 in JSON order. The price 10.5 sent as text is stored, and
        ' the element sent with no price gets 0.
        Assert.Equal("1|A" & k & "|2.5000|10.50;2|B" & k & "|3.0000|0.00", Tekst("select TrE_Lp, TrE_TwrKod, TrE_IloscJM, TrE_CenaT from cdn.TraElem where TrE_TrNId = @p0 order by TrE_Lp", _ID))
        ' The relation is written both ways: one row from the related 308 document to the new one,
        ' and one back, in that order.
        Assert.Equal("308|" & _Powiazany & "|304|" & _ID & ";304|" & _ID & "|308|" & _Powiazany, Tekst("select TrR_TrNTyp, TrR_TrNId, TrR_FaTyp, TrR_FaId from cdn.TraNagRelacje where TrR_TrNId in (@p0, @p1) order by TrR_TrRId", _ID, _Powiazany))
    End Sub

    <Fact>
    Public Sub Zmien_dokumentHA_naglowek_nowy_element_i_powiazania()
        Przygotuj()
        Dim _A = Towar("A"), _B = Towar("B"), _Dokument = Dokument(304), _Powiazany = Dokument(308)
        Element(_Dokument, _A, 1)
        ' The header is changed, a B element is added and a related document is linked, while the
        ' existing A element must stay.
        Dim _Zadanie = Wykonaj("Zmien_dokumentHA", "{""TrN_TrNID"":" & _Dokument & ",""TrN_DataDok"":""2024-06-01"",""TrN_Termin"":""2024-06-30"",""TrN_Bufor"":0}#{""TrE_TwrID"":" & _B & ",""TrE_IloscJM"":4}#{" & _Powiazany & "}")
        Assert.Equal("{""success"":true,""results"":{""TrN_TrNID"":" & _Dokument & "}}", _Zadanie("JK_Optima_Cron_Rezultat"))
        Assert.Equal("2024-06-01|2024-06-30|0", Tekst("select cast(TrN_DataDok as char), cast(TrN_Termin as char), TrN_Bufor from cdn.TraNag where TrN_TrNID = @p0", _Dokument))
        ' The existing A element keeps its quantity of 1, and the B element is appended after it.
        Assert.Equal(_A & "|1.0000;" & _B & "|4.0000", Tekst("select TrE_TwrId, TrE_IloscJM from cdn.TraElem where TrE_TrNId = @p0 order by TrE_TrEID", _Dokument))
        ' Exactly two relation rows are expected to link the pair, one for each direction.
        Assert.Equal("2", Tekst("select count(*) from cdn.TraNagRelacje where TrR_TrNId in (@p0, @p1) and TrR_FaId in (@p0, @p1)", _Dokument, _Powiazany))
    End Sub

    ''' <summary>Two elements of one product and one of another: the given total is split over the first, the other is deleted.</summary>
    Private Sub Korekta(_Dzialanie As String, _Typ As Integer, _Znak As Integer)
        Przygotuj()
        Dim _A = Towar("A"), _B = Towar("B"), _Dokument = Dokument(_Typ)
        ' The document holds A at 2 and 3 (5 in all) and B at 4, each times the sign.
        Dim _E1 = Element(_Dokument, _A, 2 * _Znak), _E2 = Element(_Dokument, _A, 3 * _Znak)
        Element(_Dokument, _B, 4 * _Znak)
        ' The task asks for A at 4 times the sign, with an empty third part. The test expects each
        ' A element to end at 2 and B's element to be gone.
        Dim _Zadanie = Wykonaj(_Dzialanie, "{""TrN_TrNID"":" & _Dokument & ",""TrN_Bufor"":0}#{""TrE_TwrID"":" & _A & ",""TrE_IloscJM"":" & 4 * _Znak & "}#")
        Assert.Equal("{""success"":true,""results"":{""TrN_TrNID"":" & _Dokument & "}}", _Zadanie("JK_Optima_Cron_Rezultat"))
        Assert.Equal(_E1 & "|" & 2 * _Znak & ".0000;" & _E2 & "|" & 2 * _Znak & ".0000", Tekst("select TrE_TrEID, TrE_IloscJM from cdn.TraElem where TrE_TrNId = @p0 order by TrE_TrEID", _Dokument))
        ' The TrN_Bufor of 0 sent in the header must be stored.
        Assert.Equal("0", Tekst("select TrN_Bufor from cdn.TraNag where TrN_TrNID = @p0", _Dokument))
    End Sub

    <Fact>
    Public Sub Koryguj_dokumentHA_ilosci_ujemne_wg_towaru()
        ' A type 304 document is corrected with negative quantities.
        Korekta("Koryguj_dokumentHA", 304, -1)
    End Sub

    <Fact>
    Public Sub Koryguj_dokumentHAMM_ilosci_wg_towaru()
        ' A type 312 document is corrected with positive quantities.
        Korekta("Koryguj_dokumentHAMM", 312, 1)
    End Sub

    <Fact>
    Public Sub Dodaj_Atrybuty_Towaru()
        Przygotuj()
        Dim _A = Towar("A")
        Wstaw("cdn.DefAtrybuty (DeA_Kod)", "KOL" & k)
        Wstaw("cdn.DefAtrybuty (DeA_Kod)", "ROZ" & k)
        ' The filter is a SQL condition on products. The attribute key "kol" is lower case while
        ' its definition is "KOL", so codes are matched without regard to case.
        Dim _Zadanie = Wykonaj("Dodaj_Atrybuty_Towaru", "{""Filtr_Towaru"":""Twr_Kod = 'A" & k & "'"",""kol" & k & """:""czerwony"",""ROZ" & k & """:""XL""}")
        Assert.Equal("{""success"":true,""results"":{""Dodano atrybutów"":2}}", _Zadanie("JK_Optima_Cron_Rezultat"))
        Assert.Equal("KOL" & k & "|czerwony;ROZ" & k & "|XL", Tekst("select DeA_Kod, TwA_WartoscTxt from cdn.TwrAtrybuty inner join cdn.DefAtrybuty on DeA_DeAId = TwA_DeAId where TwA_TwrId = @p0 order by TwA_TwAId", _A))
    End Sub

    <Fact>
    Public Sub Usun_Atrybuty_Towaru_az_do_ostatniego_danego_kodu()
        Przygotuj()
        Dim _A = Towar("A"), _X = Wstaw("cdn.DefAtrybuty (DeA_Kod)", "X" & k), _Y = Wstaw("cdn.DefAtrybuty (DeA_Kod)", "Y" & k)
        ' Attribute X is given twice and Y once, to check that every X row is removed, not just
        ' the first.
        For Each _Atrybut In {_X, _Y, _X}
            Wstaw("cdn.TwrAtrybuty (TwA_TwrId, TwA_DeAId, TwA_WartoscTxt)", _A, _Atrybut, "w")
        Next
        Dim _Zadanie = Wykonaj("Usun_Atrybuty_Towaru", "{""Filtr_Towaru"":""Twr_TwrId = " & _A & """,""Kod_Atrybutu"":""X" & k & """}")
        Assert.Equal(GenerujDokumenty._Odp_OK, _Zadanie("JK_Optima_Cron_Rezultat"))
        ' Only the Y attribute may remain.
        Assert.Equal(_Y.ToString, Tekst("select TwA_DeAId from cdn.TwrAtrybuty where TwA_TwrId = @p0", _A))
    End Sub

    <Fact>
    Public Sub Poczta_do_operatora_dokumentu_powiazanego()
        Przygotuj()
        Dim _Ope = Wstaw("cdn.Operatorzy (Ope_Kod, Ope_Email)", "O" & k, "o" & k & "@localhost")
        Dim _Knt = Wstaw("cdn.Kontrahenci (Knt_Kod, Knt_Nazwa1)", "K" & k, "Firma" & k)
        ' The related document is created by the new operator, whose address is expected to
        ' receive the mail.
        Dim _Powiazany = Dokument(308, 1, _Ope)
        Ustaw("Wysylac_Email <Tak/Nie>", "Tak")
        ' Each @@field@@ in the subject is expected to be filled from the new document and its
        ' contractor.
        Ustaw("Temat_Email", "Dok @@TrN_NumerPelny@@ [@@Knt_Kod@@] @@Knt_Nazwa1@@")
        Try
            Dim _Zadanie = Wykonaj("Dodaj_dokumentHA", "{""DDf_Symbol"":""RW"",""TrN_PodID"":" & _Knt & "}#{""TrE_TwrID"":" & Towar("A") & "}#{" & _Powiazany & "}")
            Dim _Numer As String = Regex.Match(_Zadanie("JK_Optima_Cron_Rezultat"), "RW/\d+/\d{4}").Value
            ' Delivered mail is read from /tmp/jk_poczta/new, and only messages to this operator's
            ' address count; exactly one must arrive.
            Dim _Poczta = Directory.GetFiles("/tmp/jk_poczta/new").Select(Function(f) File.ReadAllText(f)).Where(Function(t) t.Contains("o" & k & "@localhost")).ToList
            Assert.Single(_Poczta)
            Assert.Contains("Subject: Dok " & _Numer & " [K" & k & "] Firma" & k, _Poczta(0))
        Finally
            Ustaw("Wysylac_Email <Tak/Nie>", "Nie")
        End Try
    End Sub

    <Fact>
    Public Sub Bledy_operatora_definicji_i_towaru_zapisane_w_zadaniu()
        Dim _Forma = Przygotuj()
        ' Retry is turned off so each failing task ends in one pass; Finally restores it.
        Dim _Ponownie As Boolean = _Forma.Probowac_Ponownie
        _Forma.Probowac_Ponownie = False
        Try
            Dim _Element As String = "#{""TrE_TwrID"":" & Towar("A") & "}#"
            Dim _Definicja = Dodaj_Zadanie("Dodaj_dokumentHA", "{""DDf_Symbol"":""BRAK" & k & """}" & _Element)
            ' The doubled backslash in the JSON text decodes to one backslash in the filter.
            Dim _Towar = Dodaj_Zadanie("Dodaj_Atrybuty_Towaru", "{""Filtr_Towaru"":""Twr_Kod = 'BRAK\\" & k & "'""}")
            ' A correction task with this header is expected to be rejected over its first part.
            Dim _Naglowek = Dodaj_Zadanie("Koryguj_dokumentHA", "{""TrN_TrNID"":1}" & _Element)
            ' One pass handles all three tasks.
            Z_Licencja(AddressOf Tik)
            Assert.StartsWith("{""success"":false,""results"":{""error"":""Brak rekordu: DDf_Nieaktywna = 0 and DDf_Symbol='BRAK" & k, Zadanie(_Definicja)("JK_Optima_Cron_Rezultat"))
            ' The error text is a JSON string: its backslash is escaped, its apostrophes are not.
            Assert.Equal("{""success"":false,""results"":{""error"":""Brak towaru! (filtr: Twr_Kod = 'BRAK\\" & k & "')""}}", Zadanie(_Towar)("JK_Optima_Cron_Rezultat"))
            Assert.StartsWith("{""success"":false,""results"":{""error"":""Zła składnia pierwszego członu", Zadanie(_Naglowek)("JK_Optima_Cron_Rezultat"))
            ' An operator name that does not exist makes the logon to Optima fail, which ends the
            ' task as unsuccessful.
            Ustaw("Nakladka_Operator", "NIKT" & k)
            Dim _Zadanie = Wykonaj("Dodaj_dokumentHA", "{""DDf_Symbol"":""RW""}" & _Element)
            Assert.Equal("{""success"":false,""results"":{""error"":""BŁĄD logowania do Optimy! (1 z 10) Brak operatora NIKT" & k & """}}", _Zadanie("JK_Optima_Cron_Rezultat"))
            Assert.True(CBool(_Zadanie("JK_Optima_Cron_Zakonczony")) And Not CBool(_Zadanie("JK_Optima_Cron_Poprawnie")))
        Finally
            ' The operator ADMIN is restored for later tests.
            Ustaw("Nakladka_Operator", "ADMIN")
            _Forma.Probowac_Ponownie = _Ponownie
        End Try
    End Sub

    <Fact>
    Public Sub RW_PW_z_kolektora_oraz_PW_bez_receptury()
        Przygotuj()
        Dim _Katalogi = Katalogi(), _We = _Katalogi.We, _Wy = _Katalogi.Wy
        Dim _M1 = Wstaw("cdn.Magazyny (Mag_Symbol)", "M1" & k), _M2 = Wstaw("cdn.Magazyny (Mag_Symbol)", "M2" & k)
        ' P is a product with EAN "P"+k. U has type 0 and cost 4. BEZ has an EAN but no recipe.
        Dim _P = Towar("P", "P" & k, 1), _C1 = Towar("C1"), _C2 = Towar("C2"), _C3 = Towar("C3"), _U = Towar("U", "", 0, 0, 4), _Bez = Towar("BEZ", "BEZ" & k)
        Dim _Receptura = Wstaw("cdn.ProdReceptury (PdR_TwrId, PdR_Ilosc)", _P, 10)
        ' Each tuple gives a component, its warehouse, its quantity in the recipe and its price
        ' number 1; the recipe makes 10 units of P.
        For Each s In {({_C1, _M1, 2, 3}), ({_C2, _M1, 5, 1}), ({_C3, _M2, 1, 10}), ({_U, _M1, 1, 0})}
            Wstaw("cdn.ProdSkladniki (PdS_PdRId, PdS_TwrId, PdS_MagId, PdS_Ilosc)", _Receptura, s(0), s(1), s(2))
            Wstaw("cdn.TwrCeny (TwC_TwrID, TwC_TwCNumer, TwC_Wartosc)", s(0), 1, s(3))
        Next
        ' Product Q's recipe holds a component with no price: its line fails after its documents were saved.
        Dim _Q = Towar("Q", "Q" & k, 1), _Receptura_Q = Wstaw("cdn.ProdReceptury (PdR_TwrId, PdR_Ilosc)", _Q, 1)
        ' C4 has no price row.
        Wstaw("cdn.ProdSkladniki (PdS_PdRId, PdS_TwrId, PdS_MagId, PdS_Ilosc)", _Receptura_Q, Towar("C4"), _M1, 1)
        ' A collector line is a line number, an EAN, a quantity and a warehouse code.
        File.WriteAllText(Path.Combine(_We, "a.txt"), "1,P" & k & ",5,MAGAZYN" & vbCrLf & "2,P" & k & ",10,MAGAZYN" & vbCrLf & "3,Q" & k & ",1,MAGAZYN" & vbCrLf)
        File.WriteAllText(Path.Combine(_We, "b.txt"), "1,BEZ" & k & ",2,MAGAZYN" & vbCrLf)
        ' An earlier file of the same name in the archive folder does not keep b.txt back.
        File.WriteAllText(Path.Combine(_Wy, "b.txt"), "")
        Ustaw("Scieżka do plików z kolektorów (produkcja Evnelia)", _We)
        Ustaw("Scieżka zapisu plików po imporcie z kolektorów (produkcja Evnelia)", _Wy)
        Ustaw("Symbol dokumentu RW", "RW")
        Ustaw("Symbol dokumentu PW", "PW")
        Ustaw("Dokumenty RW / PW do bufora <Tak/Nie>", "Nie")
        ' The second run finds no file left: no document is made twice.
        Z_Licencja(AddressOf Module_Generowanie_RW_PW.JK_Generowanie_RW_PW_Produkcja)
        Z_Licencja(AddressOf Module_Generowanie_RW_PW.JK_Generowanie_RW_PW_Produkcja)

        ' The PW price is the recipe's cost of one unit: (2 * 3 + 5 * 1 + 1 * 10 + 1 * 4) / 10.
        Dim _Dokumenty As String = "select left(n.TrN_NumerPelny, 3), n.TrN_Bufor, n.TrN_MagZrdId, e.TrE_TwrId, e.TrE_Ilosc, e.TrE_Cena0 from cdn.TraElem e inner join cdn.TraNag n on n.TrN_TrNID = e.TrE_TrNId where e.TrE_TwrId in "
        ' Each file line gives its own PW in warehouse 1, out of the buffer, for 5 and 10 units.
        Assert.Equal("PW/|0|1|" & _P & "|5.0000|2.50;PW/|0|1|" & _P & "|10.0000|2.50", Tekst(_Dokumenty & "(@p0) order by e.TrE_TrEID", _P))
        ' Q's failed line leaves its PW in the buffer at price 0.
        Assert.Equal("PW/|1|1|" & _Q & "|1.0000|0.00", Tekst(_Dokumenty & "(@p0)", _Q))
        ' RW quantities scale the recipe by scanned/10. For 5 units that is C1 2×5/10=1, C2 2.5
        ' and C3 0.5, C3 from M2; for 10 units it is 2, 5 and 1.
        Assert.Equal(String.Format("RW/|0|{0}|{2}|1.0000|0.00;RW/|0|{0}|{3}|2.5000|0.00;RW/|0|{1}|{4}|0.5000|0.00;RW/|0|{0}|{2}|2.0000|0.00;RW/|0|{0}|{3}|5.0000|0.00;RW/|0|{1}|{4}|1.0000|0.00", _M1, _M2, _C1, _C2, _C3),
                     Tekst(_Dokumenty & "(@p0, @p1, @p2) order by e.TrE_TrEID", _C1, _C2, _C3))
        ' A product without a recipe gets a PW alone, at price 0.
        Assert.Equal("PW/|0|1|" & _Bez & "|2.0000|0.00", Tekst(_Dokumenty & "(@p0)", _Bez))
        Assert.Empty(Directory.GetFiles(_We))
        ' Two files in the archive means b.txt did not land beside the older file of the same name
        ' as a third one.
        Assert.Equal(2, Directory.GetFiles(_Wy).Length)
        Directory.Delete(Path.GetDirectoryName(_We), True)
    End Sub

    <Fact>
    Public Sub PW_RW_z_cechami_oraz_plik_bez_pasujacej_dostawy()
        Przygotuj()
        Dim _Katalogi = Katalogi(), _We = _Katalogi.We, _Wy = _Katalogi.Wy
        Dim _Sur = Wstaw("cdn.DefAtrybuty (DeA_Kod)", "SUR" & k)
        Wstaw("cdn.DefAtrybuty (DeA_Kod, DeA_Format)", "PROD" & k, 2)
        Dim _R = Towar("R"), _P = Towar("P", "P" & k), _Przyjecie = Dokument(303), _Dostawy As New List(Of Integer)
        ' Two deliveries of R: 10 units at price 4 with feature S1, and 5 at 6 with S2. Each
        ' delivery row points to itself as its source.
        For Each d In {({10, 4, "S1"}), ({5, 6, "S2"})}
            Dim _Dostawa = Wstaw("cdn.TraSElemDost (TsD_TrEId, TsD_Ilosc, TsD_Cecha1_DeAId, TsD_Cecha1_Kod, TsD_Cecha1_Wartosc)", Element(_Przyjecie, _R, d(0), d(1)), d(0), _Sur, "SUR" & k, d(2))
            Sql("update cdn.TraSElemDost set TsD_TrSIdDost = TsD_TsDId where TsD_TsDId = @p0", _Dostawa)
            _Dostawy.Add(_Dostawa)
        Next
        ' A file line is an EAN, a quantity and a feature value joined by '^'. b's value S9
        ' matches no delivery.
        File.WriteAllText(Path.Combine(_We, "a.PWP_RWS"), "P" & k & "^3^S2" & vbCrLf)
        File.WriteAllText(Path.Combine(_We, "b.PWP_RWS"), "P" & k & "^1^S9" & vbCrLf)
        For Each u In {({"Kody cech dla PW rozdzielone # (PW => RW (z cechami))", "PROD" & k}), ({"Kody cech dla RW rozdzielone # (PW => RW (z cechami))", "SUR" & k}),
                       ({"Kod magazynu dla PW (PW => RW (z cechami))", "MAGAZYN"}), ({"Kod magazynu dla RW (PW => RW (z cechami))", "MAGAZYN"}),
                       ({"Symbol dokumentu RW (z cechami)", "RW"}), ({"Symbol dokumentu PW (z cechami)", "PW"}), ({"Rozszerzenie pliku do importu (PW => RW (z cechami)", "PWP_RWS"}),
                       ({"Dokumenty PW / RW do bufora (PW => RW (z cechami)) <Tak/Nie>", "Nie"}), ({"Scieżka do plików z kolektorów (PW => RW (z cechami))", _We}),
                       ({"Scieżka zapisu plików po imporcie z kolektorów (PW => RW (z cechami))", _Wy})}
            Ustaw(u(0), u(1))
        Next
        Z_Licencja(AddressOf Module_Generowanie_PW_RW_cechy.JK_Generowanie_PW_RW_cechy)

        ' Each file is logged as one queue row whose JSON holds the suffix. Ordering by JSON puts
        ' a before b.
        Dim _Zapisy = Wiersze("select JK_Optima_Cron_Zakonczony, JK_Optima_Cron_Poprawnie, JK_Optima_Cron_Rezultat from JK_Optima_Cron where JK_Optima_Cron_Dzialanie = 'Generowanie_PW_RW_cechy' and JK_Optima_Cron_JSON like @p0 order by JK_Optima_Cron_JSON", "%" & k & "%").Rows
        Assert.Equal(2, _Zapisy.Count)
        Assert.Matches("^Plik przetworzony, powstały dokumenty: RW/\d+/\d{4} oraz PW/\d+/\d{4}$", _Zapisy(0)("JK_Optima_Cron_Rezultat"))
        Assert.True(CBool(_Zapisy(0)(0)) And CBool(_Zapisy(0)(1)))
        Assert.True(CBool(_Zapisy(1)(0)) And Not CBool(_Zapisy(1)(1)))
        Assert.Equal("Plik NIE przetworzony, blad: Brak rekordu: Twr_TwrID = -1 ", _Zapisy(1)(2))
        Dim _Dokumenty As String = "select n.TrN_TypDokumentu, n.TrN_Bufor, e.TrE_Ilosc, e.TrE_Cena0, d.TsD_TrSIdDost = d.TsD_TsDId, d.TsD_Ilosc, d.TsD_Cecha1_Kod, d.TsD_Cecha1_Wartosc, d.TsD_Cecha1_Format " &
            "from cdn.TraElem e inner join cdn.TraNag n on n.TrN_TrNID = e.TrE_TrNId inner join cdn.TraSElemDost d on d.TsD_TrEId = e.TrE_TrEID where e.TrE_TwrId = @p0 and n.TrN_TypDokumentu = @p1"
        ' The RW takes 3 units from the S2 delivery at price 0. Its delivery row is not its own
        ' source, and it carries feature SUR S2 with format 0.
        Assert.Equal("304|0|3.0000|0.00|0|3.0000|SUR" & k & "|S2|0", Tekst(_Dokumenty, _R, 304))
        ' The RW's delivery row points to the S2 delivery as its source.
        Assert.Equal(_Dostawy(1).ToString, Tekst("select TsD_TrSIdDost from cdn.TraSElemDost d inner join cdn.TraElem e on e.TrE_TrEID = d.TsD_TrEId where e.TrE_TwrId = @p0 and d.TsD_TrSIdDost <> d.TsD_TsDId", _R))
        ' The receipt takes the scanned quantity at the issue's unit price (18.00 / 3).
        Assert.Equal("303|0|3.0000|6.00|1|3.0000|PROD" & k & "|S2|2", Tekst(_Dokumenty, _P, 303))
        ' The failed file b stays in the input folder, and only a is archived.
        Assert.Equal({Path.Combine(_We, "b.PWP_RWS")}, Directory.GetFiles(_We))
        Assert.Equal({Path.Combine(_Wy, "a.PWP_RWS")}, Directory.GetFiles(_Wy))
        Directory.Delete(Path.GetDirectoryName(_We), True)
    End Sub

    <Fact>
    Public Sub RO_zatwierdzone_z_PWP_i_MM_oraz_RO_bez_produktow()
        Przygotuj()
        ' The contractor code starts "AAA" and the warehouse symbol "M", the two prefixes set
        ' below.
        Dim _Knt = Wstaw("cdn.Kontrahenci (Knt_Kod)", "AAA" & k), _Mag = Wstaw("cdn.Magazyny (Mag_Symbol)", "M" & k)
        Dim _P = Towar("P", "", 1), _T = Towar("T"), _RO1 = Dokument(308, _Knt), _RO2 = Dokument(308, _Knt)
        Element(_RO1, _P, 2)
        Element(_RO1, _T, 5)
        Element(_RO2, _T, 1)
        ' The filter is a SQL condition that limits the run to these two ROs while they are in the
        ' buffer.
        Ustaw("Filtr dla dokumentów RO", "TrN_TrNID in (" & _RO1 & ", " & _RO2 & ") and TrN_Bufor = 1")
        Ustaw("Przedrostek magazynu", "M")
        Ustaw("Przedrostek kontrahenta", "AAA")
        Z_Licencja(Sub() Module_Generowanie_PWP_RWS_MM.JK_Generowanie_RO(0))

        ' Both ROs leave the buffer, are given warehouse _Mag as their target and are marked with
        ' TrN_RezerwacjaWew 1.
        Assert.Equal(String.Format("0|{0}|1;0|{0}|1", _Mag), Tekst("select TrN_Bufor, TrN_MagDocId, TrN_RezerwacjaWew from cdn.TraNag where TrN_TrNID in (@p0, @p1) order by TrN_TrNID", _RO1, _RO2))
        ' RO1, holding product P and item T, gets a 317 document with P into _Mag and an MM with P
        ' and T. RO2 gets only an MM with T. Each MM runs from warehouse 1 to _Mag, dated like its
        ' RO.
        Assert.Equal(String.Format("{0}|317|317|0|2024-03-15|{2}|0|{3};{0}|312|312|0|2024-03-15|1|{2}|{3},{4};{1}|312|312|0|2024-03-15|1|{2}|{4}", _RO1, _RO2, _Mag, _P, _T),
                     Tekst("select r.TrR_TrNId, r.TrR_FaTyp, n.TrN_TypDokumentu, n.TrN_Bufor, cast(n.TrN_DataDok as char), n.TrN_MagZrdId, n.TrN_MagDocId, " &
                           "(select group_concat(e.TrE_TwrId order by e.TrE_Lp) from cdn.TraElem e where e.TrE_TrNId = n.TrN_TrNID) " &
                           "from cdn.TraNagRelacje r inner join cdn.TraNag n on n.TrN_TrNID = r.TrR_FaId where r.TrR_TrNTyp = 308 and r.TrR_TrNId in (@p0, @p1) order by r.TrR_TrNId, r.TrR_TrRId", _RO1, _RO2))
        ' Each MM has its own number, though both were numbered in the current year and dated 2024 after.
        Assert.Equal("2", Tekst("select count(distinct n.TrN_NumerPelny) from cdn.TraNagRelacje r inner join cdn.TraNag n on n.TrN_TrNID = r.TrR_FaId where r.TrR_FaTyp = 312 and r.TrR_TrNId in (@p0, @p1)", _RO1, _RO2))
    End Sub
End Class
