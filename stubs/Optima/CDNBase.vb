' Stands in for the ERP's COM API base (CDNBase, ADODB.Recordset): login, session, and one generic row object and collection over the company database.
Imports System.Reflection
Imports MySqlConnector
Imports SqlServer_MariaDB

Namespace CDNBase

    Public Class Application
        Private _Polaczenie As MySqlConnection
        Public Property HASPServerCommandLine As String = ""
        Public ReadOnly Property HASPErrorDesc As String = ""

        ' The company is the line "<company>=<connection string>" of Firmy.txt in the current folder; the operator must be in CDN.Operatorzy.
        Public Function Login(_Operator As String, _Haslo As String, _Firma As String, ParamArray _Moduly() As Object) As Logowanie
            ' Only the operator's code is looked up here: _Haslo and _Moduly are never read, so
            ' any password is accepted. The ERP's own Login refuses a wrong password.
            Dim _Linia As String = IO.File.ReadAllLines(IO.Path.Combine(Environment.CurrentDirectory, "Firmy.txt")).FirstOrDefault(Function(l) l.Split("="c)(0).Trim.Equals(_Firma.Trim, StringComparison.OrdinalIgnoreCase))
            If _Linia Is Nothing Then Throw New Exception("Brak firmy " & _Firma & " w pliku Firmy.txt")
            _Polaczenie = Szim_TSQL.Otworz(_Linia.Substring(_Linia.IndexOf("="c) + 1).Trim)
            Dim _Ope As DataTable = Szim_TSQL.Wybierz(_Polaczenie, "SELECT Ope_OpeID FROM CDN.Operatorzy WHERE Ope_Kod = @p0", _Operator)
            If _Ope.Rows.Count = 0 Then
                UnlockApp()
                Throw New Exception("Brak operatora " & _Operator)
            End If
            Return New Logowanie(_Polaczenie, CInt(_Ope.Rows(0)(0)))
        End Function

        Public Sub UnlockApp()
            If _Polaczenie IsNot Nothing Then _Polaczenie.Dispose()
            _Polaczenie = Nothing
        End Sub
    End Class

    Public Class Logowanie
        Private ReadOnly _Polaczenie As MySqlConnection, _Operator As Integer
        Friend Sub New(_Cn As MySqlConnection, _Ope As Integer)
            _Polaczenie = _Cn
            _Operator = _Ope
        End Sub
        Public Function CreateSession() As Sesja
            Return New Sesja(_Polaczenie, _Operator)
        End Function
    End Class

    ''' <summary>Holds every row read or made through it; Save writes the new, changed and deleted ones in the order they came.</summary>
    Public Class Sesja
        Public ReadOnly Property Connection As MySqlConnection
        Friend ReadOnly Operator_ID As Integer
        Private ReadOnly _Wiersze As New List(Of Wiersz)
        Private ReadOnly _Kolumny As New Dictionary(Of String, HashSet(Of String))

        Friend Sub New(_Cn As MySqlConnection, _Ope As Integer)
            Connection = _Cn
            Operator_ID = _Ope
        End Sub

        Public Function CreateObject(ProgId As String) As Object
            Select Case ProgId
                Case "CDN.DokumentyHaMag" : Return New CDNHlmn.DokumentyHaMag(Me)
                Case "CDN.Towary" : Return New CDNTwrb1.Towary(Me)
                Case "CDN.DefAtrybuty" : Return New CDNTwrb1.DefAtrybuty(Me)
                Case "CDN.Kontrahenci" : Return New ClientCollectionClass(Me, Function() New CDNHeal.Kontrahent)
                Case "CDN.Magazyny" : Return New ClientCollectionClass(Me, Function() New CDNHlmn.Magazyn)
                Case "CDN.DefinicjeDokumentow" : Return New ClientCollectionClass(Me, Function() New OP_KASBOLib.DefinicjaDokumentu)
                Case "CDN.TwrGrupy" : Return New ClientCollectionClass(Me, Function() New CDNTwrb1.TwrGrupaClass)
                Case "CDN.FormyPlatnosci" : Return New ClientCollectionClass(Me, Function() New FormaPlatnosci)
                Case "CDN.SerwisHaMag" : Return New CDNHlmn.SerwisHaMag(Me)
                Case "ADODB.Recordset" : Return New ADODB.Recordset
            End Select
            Throw New ArgumentException("Nieznany obiekt: " & ProgId)
        End Function

        Public Sub Save(Optional _Opcja As Object = Nothing)
            For Each w In _Wiersze.ToArray
                If w.Usuniety Then
                    If Not w.Nowy Then Szim_TSQL.Wykonaj(Connection, "DELETE FROM " & w.Tabela & " WHERE " & w.Klucz & " = @p0", w.ID)
                    _Wiersze.Remove(w)
                    Continue For
                End If
                w.Przed_Zapisem()
                If w.Nowy Then
                    Dim _Nowe = w.Wartosci().Where(Function(k) k.Value IsNot Nothing AndAlso k.Key <> w.Klucz).ToList
                    If w.Rodzic IsNot Nothing Then _Nowe.Add(New KeyValuePair(Of String, Object)(w.Klucz_Rodzica, w.Rodzic.ID))
                    w.ID = CInt(Szim_TSQL.Wykonaj(Connection, "INSERT INTO " & w.Tabela & " (" & String.Join(", ", _Nowe.Select(Function(k) k.Key)) & ") VALUES (" &
                                                  String.Join(", ", _Nowe.Select(Function(k, i) "@p" & i)) & ")", _Nowe.Select(Function(k) k.Value).ToArray))
                    w.Nowy = False
                    w.Stan = w.Wartosci()
                    w.Po_Wstawieniu()
                End If
                Dim _Zmiany = w.Wartosci().Where(Function(k) Not Equals(k.Value, w.Stan(k.Key))).ToList
                If _Zmiany.Count > 0 Then
                    Szim_TSQL.Wykonaj(Connection, "UPDATE " & w.Tabela & " SET " & String.Join(", ", _Zmiany.Select(Function(k, i) k.Key & " = @p" & i)) & " WHERE " & w.Klucz & " = @p" & _Zmiany.Count,
                                      _Zmiany.Select(Function(k) k.Value).Concat({w.ID}).ToArray)
                End If
                w.Stan = w.Wartosci()
            Next
        End Sub

        ' The row's object: the one already held by the session, or a new one read from the row.
        Friend Function Wez(_Fabryka As Func(Of Wiersz), _Wiersz As DataRow) As Wiersz
            Dim w As Wiersz = _Fabryka()
            Dim _Jest = _Wiersze.FirstOrDefault(Function(x) Not x.Nowy AndAlso x.Tabela = w.Tabela AndAlso x.ID = CInt(_Wiersz(w.Klucz)))
            If _Jest IsNot Nothing Then Return _Jest
            w.Sesja = Me
            w.Wczytaj(_Wiersz)
            w.Nowy = False
            w.Stan = w.Wartosci()
            _Wiersze.Add(w)
            Return w
        End Function

        Friend Function Wez_ID(_Fabryka As Func(Of Wiersz), _ID As Integer) As Wiersz
            Dim w As Wiersz = _Fabryka()
            Dim t As DataTable = Szim_TSQL.Wybierz(Connection, "SELECT * FROM " & w.Tabela & " WHERE " & w.Klucz & " = @p0", _ID)
            If t.Rows.Count = 0 Then Throw New Exception("Brak rekordu " & w.Klucz & " = " & _ID)
            Return Wez(_Fabryka, t.Rows(0))
        End Function

        Friend Function Dodaj(w As Wiersz, _Rodzic As Wiersz, _Klucz_Rodzica As String) As Wiersz
            w.Sesja = Me
            w.Rodzic = _Rodzic
            w.Klucz_Rodzica = _Klucz_Rodzica
            _Wiersze.Add(w)
            Return w
        End Function

        Friend Function Kolumny(_Tabela As String) As HashSet(Of String)
            If Not _Kolumny.ContainsKey(_Tabela) Then
                _Kolumny(_Tabela) = New HashSet(Of String)(Szim_TSQL.Wybierz(Connection, "SELECT * FROM " & _Tabela & " WHERE 1 = 0").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName), StringComparer.OrdinalIgnoreCase)
            End If
            Return _Kolumny(_Tabela)
        End Function
    End Class

    ''' <summary>Names the column of a property: prefix of the table and this name.</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class Kolumna
        Inherits Attribute
        Friend ReadOnly Nazwa As String
        Public Sub New(_Nazwa As String)
            Nazwa = _Nazwa
        End Sub
    End Class

    ''' <summary>One row of a company table. Each simple property is the column prefix and its name (or its Kolumna), ID the key;
    ''' the properties of an Adres property are prefix, its name, "_" and theirs. Columns missing from the table are not written.</summary>
    Public MustInherit Class Wiersz
        Friend Sesja As Sesja, Rodzic As Wiersz, Klucz_Rodzica As String
        Friend ReadOnly Tabela As String, Prefiks As String, Klucz As String
        Friend Nowy As Boolean = True, Usuniety As Boolean
        Friend Stan As Dictionary(Of String, Object)

        Protected Sub New(_Tabela As String, _Prefiks As String, _Klucz As String)
            Tabela = _Tabela
            Prefiks = _Prefiks
            Klucz = _Klucz
        End Sub

        Public Property ID As Integer

        Private Iterator Function Pola(o As Object, _Prefiks As String) As IEnumerable(Of (Kolumna As String, Wlasciwosc As PropertyInfo, Obiekt As Object))
            For Each p In o.GetType.GetProperties(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
                If p.PropertyType Is GetType(Adres) Then
                    For Each x In Pola(p.GetValue(o), _Prefiks & p.Name & "_")
                        Yield x
                    Next
                ElseIf p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters.Length = 0 AndAlso Type.GetTypeCode(p.PropertyType) <> TypeCode.Object Then
                    Yield (If(p.Name = "ID" AndAlso o Is Me, Klucz, _Prefiks & If(p.GetCustomAttribute(Of Kolumna)?.Nazwa, p.Name)), p, o)
                End If
            Next
        End Function

        Friend Function Wartosci() As Dictionary(Of String, Object)
            Dim _Kolumny = Sesja.Kolumny(Tabela)
            Dim w As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each p In Pola(Me, Prefiks).Where(Function(x) _Kolumny.Contains(x.Kolumna))
                Dim v As Object = p.Wlasciwosc.GetValue(p.Obiekt)
                w(p.Kolumna) = If(TypeOf v Is Date AndAlso CDate(v) = Date.MinValue, Nothing, v)
            Next
            Return w
        End Function

        Friend Sub Wczytaj(_Wiersz As DataRow)
            For Each p In Pola(Me, Prefiks).Where(Function(x) _Wiersz.Table.Columns.Contains(x.Kolumna))
                If Not IsDBNull(_Wiersz(p.Kolumna)) Then p.Wlasciwosc.SetValue(p.Obiekt, Convert.ChangeType(_Wiersz(p.Kolumna), p.Wlasciwosc.PropertyType))
            Next
        End Sub

        Friend Overridable Sub Przed_Zapisem()
        End Sub

        Friend Overridable Sub Po_Wstawieniu()
        End Sub

        ' The collection of child rows (column _Klucz = this ID), made once.
        Protected Function Dzieci(ByRef _Pole As ClientCollectionClass, _Fabryka As Func(Of Wiersz), _Klucz As String) As ClientCollectionClass
            If _Pole Is Nothing Then _Pole = New ClientCollectionClass(Sesja, _Fabryka, Me, _Klucz)
            Return _Pole
        End Function
    End Class

    Public Class Adres
        Public Property Ulica As String
        Public Property NrDomu As String
        Public Property NrLokalu As String
        Public Property KodPocztowyZKreska As String
        Public Property Miasto As String
    End Class

    Public MustInherit Class Atrybut
        Inherits Wiersz
        Protected Sub New(_Tabela As String, _Prefiks As String, _Klucz As String)
            MyBase.New(_Tabela, _Prefiks, _Klucz)
        End Sub
        Public Property Kod As String
        Public Property DeAID As Integer
        <Kolumna("WartoscTxt")> Public Property Wartosc As String
    End Class

    Public Class FormaPlatnosci
        Inherits Wiersz
        Public Sub New()
            MyBase.New("CDN.FormyPlatnosci", "FPl_", "FPl_FPlId")
        End Sub
    End Class

    ''' <summary>A collection: without a parent its filter is T-SQL on the table; with one it holds the parent's rows
    ''' (read once, plus the new ones) and filters them in memory. For Each runs over a copy.</summary>
    Public Class ICollection
        Implements IEnumerable
        Private ReadOnly _Sesja As Sesja, _Fabryka As Func(Of Wiersz), _Rodzic As Wiersz, _Klucz_Rodzica As String
        Private _Lista As List(Of Wiersz)

        Friend Sub New(s As Sesja, _Fab As Func(Of Wiersz), Optional _Rodz As Wiersz = Nothing, Optional _Klucz As String = Nothing)
            _Sesja = s
            _Fabryka = _Fab
            _Rodzic = _Rodz
            _Klucz_Rodzica = _Klucz
        End Sub

        Friend Function Lista() As List(Of Wiersz)
            If _Lista Is Nothing OrElse _Rodzic Is Nothing Then
                Dim w As Wiersz = _Fabryka()
                If _Rodzic IsNot Nothing AndAlso _Rodzic.Nowy Then
                    _Lista = New List(Of Wiersz)
                Else
                    Dim t As DataTable = Szim_TSQL.Wybierz(_Sesja.Connection, "SELECT * FROM " & w.Tabela & If(_Rodzic Is Nothing, "", " WHERE " & _Klucz_Rodzica & " = @p0") & " ORDER BY " & w.Klucz, _Rodzic?.ID)
                    _Lista = t.Rows.Cast(Of DataRow).Select(Function(r) _Sesja.Wez(_Fabryka, r)).Where(Function(x) Not x.Usuniety).ToList
                End If
            End If
            Return _Lista
        End Function

        Default Public ReadOnly Property Item(Indeks As Object) As Object
            Get
                If TypeOf Indeks IsNot String Then Return Lista()(CInt(Indeks))
                If _Rodzic Is Nothing Then
                    Dim t As DataTable = Szim_TSQL.Wybierz(_Sesja.Connection, "SELECT * FROM " & _Fabryka().Tabela & " WHERE " & CStr(Indeks))
                    If t.Rows.Count = 0 Then Throw New Exception("Brak rekordu: " & CStr(Indeks))
                    Return _Sesja.Wez(_Fabryka, t.Rows(0))
                End If
                Dim _Tabela As New DataTable
                For Each w In Lista()
                    Dim v = w.Wartosci()
                    If _Tabela.Columns.Count = 0 Then v.ToList.ForEach(Sub(k) _Tabela.Columns.Add(k.Key, If(k.Value?.GetType, GetType(String))))
                    _Tabela.Rows.Add(v.Values.Select(Function(x) If(x, DBNull.Value)).ToArray)
                Next
                Dim _Znalezione As DataRow() = If(_Tabela.Columns.Count = 0, New DataRow() {}, _Tabela.Select(CStr(Indeks)))
                If _Znalezione.Length = 0 Then Throw New Exception("Brak rekordu: " & CStr(Indeks))
                Return Lista()(_Tabela.Rows.IndexOf(_Znalezione(0)))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Lista().Count
            End Get
        End Property

        Public Function AddNew() As Object
            Return Dodaj(_Fabryka())
        End Function

        Friend Function Dodaj(w As Wiersz) As Wiersz
            If _Rodzic IsNot Nothing Then Lista().Add(w)
            Return _Sesja.Dodaj(w, _Rodzic, _Klucz_Rodzica)
        End Function

        ' _Co: the object or a filter; the first row it picks is removed at the next Save.
        Public Sub Delete(_Co As Object)
            Dim w As Wiersz = If(TypeOf _Co Is String, Item(_Co), _Co)
            w.Usuniety = True
            If _Rodzic IsNot Nothing Then Lista().Remove(w)
        End Sub

        Public Sub DeleteSoft(_Co As Object)
            Delete(_Co)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Lista().ToArray.GetEnumerator
        End Function
    End Class

    Public Class ClientCollectionClass
        Inherits ICollection
        Friend Sub New(s As Sesja, _Fab As Func(Of Wiersz), Optional _Rodz As Wiersz = Nothing, Optional _Klucz As String = Nothing)
            MyBase.New(s, _Fab, _Rodz, _Klucz)
        End Sub
    End Class

End Namespace

Namespace ADODB
    ''' <summary>
    ''' This stub holds only Open and the table it reads. An ADO Recordset also has Fields, EOF,
    ''' MoveNext and the rest of its members.
    ''' </summary>
    Public Class Recordset
        Friend Tabela As DataTable
        ''' <summary>
        ''' CursorType, LockType and Options are ignored: the whole result of Source is read into
        ''' Tabela in one go. In ADO these three arguments choose the cursor, the locking and how
        ''' Source is read.
        ''' </summary>
        Public Sub Open(Source As Object, Optional ActiveConnection As Object = Nothing, Optional CursorType As Integer = 0, Optional LockType As Integer = 0, Optional Options As Integer = 0)
            Tabela = Szim_TSQL.Wybierz(ActiveConnection, CStr(Source))
        End Sub
    End Class
End Namespace
