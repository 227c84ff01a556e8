' Stands in for the ERP's trade and warehouse documents API (CDNHlmn): documents, elements, lots, warehouses, the document service.
Imports CDNBase
Imports SqlServer_MariaDB

Namespace CDNHlmn

    Public Class DokumentyHaMag
        Inherits ClientCollectionClass
        Friend Sub New(s As Sesja)
            MyBase.New(s, Function() New DokumentHaMagClass)
        End Sub
    End Class

    Public Class DokumentHaMagClass
        Inherits DokumentHaMag
    End Class

    ''' <summary>Header of a document (CDN.TraNag); its first save numbers it from its definition and records the operator.</summary>
    Public Class DokumentHaMag
        Inherits Wiersz
        Private _Elementy, _Atrybuty As ClientCollectionClass
        Public Sub New()
            MyBase.New("CDN.TraNag", "TrN_", "TrN_TrNID")
        End Sub

        Public Property Rodzaj As Integer
        Public Property TypDokumentu As Integer
        Public Property FaID As Integer
        Public Property ZwrID As Integer
        Public Property Bufor As Integer = 1
        Public Property DataDok As Date
        <Kolumna("DataOpe")> Public Property DataSprzedazy As Date
        Public Property DataWys As Date
        Public Property Termin As Date
        Public Property TypNB As Integer
        <Kolumna("MagZrdId")> Public Property MagazynZrodlowyID As Integer
        <Kolumna("MagDocId")> Public Property MagazynDocelowyID As Integer
        <Kolumna("Waluta")> Public Property WalutaSymbol As String
        <Kolumna("Opis")> Public Property Uwagi As String
        Public Property OdbNazwa1 As String
        Public Property OdbNazwa2 As String
        Public Property OdbNazwa3 As String
        Public ReadOnly Property OdbAdres As New Adres
        Public Property NumerPelny As String
        Public Property RezerwacjaWew As Integer
        Friend Property PodID As Integer
        Friend Property OdbID As Integer
        Friend Property FPlId As Integer
        Friend Property DDfId As Integer
        Friend Property Seria As String
        Friend Property NumerNr As Integer
        Friend Property OpeZalID As Integer

        Public Property Podmiot As CDNHeal.Kontrahent
            Get
                Return Sesja.Wez_ID(Function() New CDNHeal.Kontrahent, PodID)
            End Get
            Set(v As CDNHeal.Kontrahent)
                PodID = v.ID
            End Set
        End Property

        Public WriteOnly Property Odbiorca As CDNHeal.Kontrahent
            Set(v As CDNHeal.Kontrahent)
                OdbID = v.ID
            End Set
        End Property

        Public WriteOnly Property FormaPlatnosci As FormaPlatnosci
            Set(v As FormaPlatnosci)
                FPlId = v.ID
            End Set
        End Property

        Public Property MagazynDocelowy As Magazyn
            Get
                Return Sesja.Wez_ID(Function() New Magazyn, MagazynDocelowyID)
            End Get
            Set(v As Magazyn)
                MagazynDocelowyID = v.ID
            End Set
        End Property

        Public ReadOnly Property Numerator As OP_KASBOLib.Numerator
            Get
                Return New OP_KASBOLib.Numerator(Me)
            End Get
        End Property

        Public ReadOnly Property Elementy As CDNBase.ICollection
            Get
                Return Dzieci(_Elementy, Function() New ElementHaMag, "TrE_TrNId")
            End Get
        End Property

        Public ReadOnly Property Atrybuty As ClientCollectionClass
            Get
                Return Dzieci(_Atrybuty, Function() New DokAtrybut, "DAt_TrNId")
            End Get
        End Property

        ' Number symbol/number/year from the definition set (else the first active one of the document type), counted by the year in the number;
        ' operation and issue dates not set take the document date.
        Friend Overrides Sub Przed_Zapisem()
            If Not Nowy Then Return
            Dim _Definicja As DataTable = Szim_TSQL.Wybierz(Sesja.Connection, "SELECT DDf_DDfID, DDf_Symbol, DDf_Klasa FROM CDN.DokDefinicje WHERE " &
                                                            If(DDfId <> 0, "DDf_DDfID = @p0", "DDf_Klasa = @p1 AND DDf_Nieaktywna = 0 ORDER BY DDf_DDfID"), DDfId, TypDokumentu)
            If _Definicja.Rows.Count = 0 Then Throw New Exception("Brak definicji dokumentu typu " & TypDokumentu)
            DDfId = CInt(_Definicja.Rows(0)("DDf_DDfID"))
            If TypDokumentu = 0 Then TypDokumentu = CInt(_Definicja.Rows(0)("DDf_Klasa"))
            If DataDok = Date.MinValue Then DataDok = Today
            If DataSprzedazy = Date.MinValue Then DataSprzedazy = DataDok
            If DataWys = Date.MinValue Then DataWys = DataDok
            NumerNr = CInt(Szim_TSQL.Wybierz(Sesja.Connection, "SELECT IFNULL(MAX(TrN_NumerNr), 0) + 1 FROM CDN.TraNag WHERE TrN_DDfId = @p0 AND TrN_NumerPelny LIKE CONCAT('%/', @p1)", DDfId, DataDok.Year).Rows(0)(0))
            ' In this stub the full number is always symbol/number/year, counted separately for
            ' each year; the ERP builds it from the definition's numbering scheme, and the series
            ' set through Numerator.Rejestr plays no part here.
            NumerPelny = _Definicja.Rows(0)("DDf_Symbol") & "/" & NumerNr & "/" & DataDok.Year
            OpeZalID = Sesja.Operator_ID
        End Sub
    End Class

    ''' <summary>Element of a document (CDN.TraElem); a new one holds quantity 1.</summary>
    Public Class ElementHaMag
        Inherits Wiersz
        Private _Dostawy As ClientCollectionClass
        Public Sub New()
            MyBase.New("CDN.TraElem", "TrE_", "TrE_TrEID")
        End Sub

        <Kolumna("TwrId")> Public Property TowarID As Integer
        <Kolumna("TwrKod")> Public Property TowarKod As String
        <Kolumna("TwrNazwa")> Public Property TowarNazwa As String
        <Kolumna("TwrOpis")> Public Property TowarOpis As String
        Public Property JM As String
        Public Property IloscJM As Double = 1
        Public Property CenaT As Double
        Public Property CenaWWD As Double
        Public Property Cena0WD As Double
        Public Property Cena0 As Double
        Public Property Rabat As Double
        Public Property ZwrID As Integer
        Friend Property Lp As Integer

        Public Property Ilosc As Double
            Get
                Return IloscJM
            End Get
            Set(v As Double)
                IloscJM = v
            End Set
        End Property

        Public Property Towar As CDNTwrb1.Towar
            Get
                Return Sesja.Wez_ID(Function() New CDNTwrb1.TowarClass, TowarID)
            End Get
            Set(v As CDNTwrb1.Towar)
                TowarID = v.ID
                TowarKod = v.Kod
                TowarNazwa = v.Nazwa
                JM = v.JM
            End Set
        End Property

        Public ReadOnly Property Dostawy As ClientCollectionClass
            Get
                Return Dzieci(_Dostawy, Function() New DostawaElem, "TsD_TrEId")
            End Get
        End Property

        Private Function Dostawy_Z_Iloscia() As List(Of DostawaElem)
            Return If(_Dostawy Is Nothing, New List(Of DostawaElem), _Dostawy.Lista.Cast(Of DostawaElem).Where(Function(d) d.Ilosc > 0).ToList)
        End Function

        ' Quantity times price; with lots given, their quantities times their receipt prices.
        Public ReadOnly Property WartoscNetto As Double
            Get
                Dim l = Dostawy_Z_Iloscia()
                Return If(l.Count > 0, l.Sum(Function(d) d.Ilosc * d.Cena), Ilosc * Cena0)
            End Get
        End Property

        ' The product's lots with quantity available, each with quantity 0.
        Public Sub UstawDostawy()
            For Each r As DataRow In Szim_TSQL.Wybierz(Sesja.Connection, "SELECT l.*, e.TrE_Cena0 AS TsD_Cena, l.TsD_Ilosc - IFNULL((SELECT SUM(w.TsD_Ilosc) FROM CDN.TraSElemDost w " &
                    "WHERE w.TsD_TrSIdDost = l.TsD_TsDId AND w.TsD_TsDId <> l.TsD_TsDId), 0) AS TsD_IloscDostepna FROM CDN.TraSElemDost l INNER JOIN CDN.TraElem e ON e.TrE_TrEID = l.TsD_TrEId " &
                    "WHERE e.TrE_TwrId = @p0 AND l.TsD_TrSIdDost = l.TsD_TsDId HAVING TsD_IloscDostepna > 0 ORDER BY l.TsD_TsDId", TowarID).Rows
                Dim d As New DostawaElem
                d.Wczytaj(r)
                d.ID = 0
                d.Ilosc = 0
                Dostawy.Dodaj(d)
            Next
        End Sub

        Friend Overrides Sub Przed_Zapisem()
            Dim l = Dostawy_Z_Iloscia()
            If l.Count > 0 Then Ilosc = l.Sum(Function(d) d.Ilosc)
            If Nowy Then Lp = CInt(Szim_TSQL.Wybierz(Sesja.Connection, "SELECT COUNT(*) + 1 FROM CDN.TraElem WHERE TrE_TrNId = @p0", Rodzic.ID).Rows(0)(0))
        End Sub
    End Class

    ''' <summary>A lot of an element (CDN.TraSElemDost); TrSIdDost is the lot taken from, a new lot is its own.</summary>
    Public Class DostawaElem
        Inherits Wiersz
        Public Sub New()
            MyBase.New("CDN.TraSElemDost", "TsD_", "TsD_TsDId")
        End Sub

        Public Property Ilosc As Double
        Public Property IloscDostepna As Double
        Public Property TrSIdDost As Integer
        Friend Property Cena As Double
        Public Property Cecha1_DeAId As Integer
        Public Property Cecha1_Kod As String = ""
        Public Property Cecha1_Wartosc As String = ""
        Public Property Cecha1_Format As Integer
        Public Property Cecha2_DeAId As Integer
        Public Property Cecha2_Kod As String = ""
        Public Property Cecha2_Wartosc As String = ""
        Public Property Cecha2_Format As Integer
        Public Property Cecha3_DeAId As Integer
        Public Property Cecha3_Kod As String = ""
        Public Property Cecha3_Wartosc As String = ""
        Public Property Cecha3_Format As Integer
        Public Property Cecha4_DeAId As Integer
        Public Property Cecha4_Kod As String = ""
        Public Property Cecha4_Wartosc As String = ""
        Public Property Cecha4_Format As Integer
        Public Property Cecha5_DeAId As Integer
        Public Property Cecha5_Kod As String = ""
        Public Property Cecha5_Wartosc As String = ""
        Public Property Cecha5_Format As Integer
        Public Property Cecha6_DeAId As Integer
        Public Property Cecha6_Kod As String = ""
        Public Property Cecha6_Wartosc As String = ""
        Public Property Cecha6_Format As Integer
        Public Property Cecha7_DeAId As Integer
        Public Property Cecha7_Kod As String = ""
        Public Property Cecha7_Wartosc As String = ""
        Public Property Cecha7_Format As Integer
        Public Property Cecha8_DeAId As Integer
        Public Property Cecha8_Kod As String = ""
        Public Property Cecha8_Wartosc As String = ""
        Public Property Cecha8_Format As Integer
        Public Property Cecha9_DeAId As Integer
        Public Property Cecha9_Kod As String = ""
        Public Property Cecha9_Wartosc As String = ""
        Public Property Cecha9_Format As Integer
        Public Property Cecha10_DeAId As Integer
        Public Property Cecha10_Kod As String = ""
        Public Property Cecha10_Wartosc As String = ""
        Public Property Cecha10_Format As Integer

        Friend Overrides Sub Przed_Zapisem()
            If Nowy AndAlso Ilosc = 0 Then Ilosc = CType(Rodzic, ElementHaMag).Ilosc
        End Sub

        Friend Overrides Sub Po_Wstawieniu()
            If TrSIdDost = 0 Then TrSIdDost = ID
        End Sub
    End Class

    Public Class DokAtrybut
        Inherits Atrybut
        Public Sub New()
            MyBase.New("CDN.DokAtrybuty", "DAt_", "DAt_DAtId")
        End Sub
    End Class

    Public Class Magazyn
        Inherits Wiersz
        Public Sub New()
            MyBase.New("CDN.Magazyny", "Mag_", "Mag_MagId")
        End Sub
    End Class

    Friend Class Relacja
        Inherits Wiersz
        Public Sub New()
            MyBase.New("CDN.TraNagRelacje", "TrR_", "TrR_TrRId")
        End Sub
        Public Property TrNTyp As Integer
        Public Property TrNId As Integer
        Public Property FaTyp As Integer
    End Class

    Public Class SerwisHaMag
        Private ReadOnly _Sesja As Sesja
        Friend Sub New(s As Sesja)
            _Sesja = s
        End Sub

        ''' <summary>One new document (in the buffer) of type _Typ_Docelowy with the elements of the documents whose IDs the
        ''' recordset holds, linked to each in CDN.TraNagRelacje; a PWP (317) only when one of the products has Twr_Produkt = 1.
        ''' Its warehouse is _Magazyn (0: the source's), an MM goes to the source's target warehouse.</summary>
        Public Sub AgregujDokumenty(_Typ As Integer, _Zrodla As ADODB.Recordset, _Magazyn As Integer, _Typ_Docelowy As Integer)
            Dim _Dokumenty = _Zrodla.Tabela.Rows.Cast(Of DataRow).Select(Function(r) CType(_Sesja.Wez_ID(Function() New DokumentHaMagClass, CInt(r("ID"))), DokumentHaMag)).ToList
            Dim _Elementy = _Dokumenty.SelectMany(Function(d) d.Elementy.Lista.Cast(Of ElementHaMag)).ToList
            If _Typ_Docelowy = 317 AndAlso Not _Elementy.Any(Function(e) Szim_TSQL.Wybierz(_Sesja.Connection, "SELECT 1 FROM CDN.Towary WHERE Twr_TwrId = @p0 AND Twr_Produkt = 1", e.TowarID).Rows.Count > 0) Then Return
            Dim _Nowy As DokumentHaMag = New DokumentyHaMag(_Sesja).AddNew
            _Nowy.TypDokumentu = _Typ_Docelowy
            _Nowy.Rodzaj = _Typ_Docelowy * 1000
            _Nowy.PodID = _Dokumenty(0).PodID
            _Nowy.MagazynZrodlowyID = If(_Magazyn <> 0, _Magazyn, _Dokumenty(0).MagazynZrodlowyID)
            If _Typ_Docelowy = 312 Then _Nowy.MagazynDocelowyID = _Dokumenty(0).MagazynDocelowyID
            For Each e In _Elementy
                Dim n As ElementHaMag = _Nowy.Elementy.AddNew
                n.TowarID = e.TowarID
                n.TowarKod = e.TowarKod
                n.TowarNazwa = e.TowarNazwa
                n.JM = e.JM
                n.Ilosc = e.Ilosc
                n.Cena0 = e.Cena0
                n.CenaT = e.CenaT
            Next
            For Each d In _Dokumenty
                _Sesja.Dodaj(New Relacja With {.TrNTyp = d.TypDokumentu, .TrNId = d.ID, .FaTyp = _Typ_Docelowy}, _Nowy, "TrR_FaId")
            Next
        End Sub
    End Class

End Namespace
