' Replacement of the JSON library System.Net.Json (not served here); reading is handed to Newtonsoft.Json.
Namespace System.Net.Json

    Public MustInherit Class JsonObject
        Public Property Name As String = ""
    End Class

    Public Class JsonStringValue
        Inherits JsonObject
        Public Property Value As String
    End Class

    Public Class JsonNumericValue
        Inherits JsonObject
        Public Property Value As Double
    End Class

    Public Class JsonBooleanValue
        Inherits JsonObject
        Public Property Value As Boolean?
    End Class

    ''' <summary>JSON null: a type of its own, which the program's decoder rejects.</summary>
    Public Class JsonNullValue
        Inherits JsonObject
    End Class

    ''' <summary>Keeps the members in the order read, repeated names included.</summary>
    Public MustInherit Class JsonCollection
        Inherits JsonObject
        Implements Global.System.Collections.IEnumerable
        Private ReadOnly Elementy As New Global.System.Collections.Generic.List(Of JsonObject)

        Public Sub Add(ByVal _Element As JsonObject)
            Elementy.Add(_Element)
        End Sub

        Default Public ReadOnly Property Item(ByVal _Indeks As Integer) As JsonObject
            Get
                Return Elementy(_Indeks)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Elementy.Count
            End Get
        End Property

        Public Function GetEnumerator() As Global.System.Collections.IEnumerator Implements Global.System.Collections.IEnumerable.GetEnumerator
            Return Elementy.GetEnumerator()
        End Function
    End Class

    Public Class JsonObjectCollection
        Inherits JsonCollection
    End Class

    Public Class JsonArrayCollection
        Inherits JsonCollection
    End Class

    Public Class JsonTextParser
        Public Function Parse(ByVal _Tekst As String) As JsonObject
            Using _Czytnik As New Newtonsoft.Json.JsonTextReader(New Global.System.IO.StringReader(_Tekst))
                _Czytnik.DateParseHandling = Newtonsoft.Json.DateParseHandling.None
                _Czytnik.FloatParseHandling = Newtonsoft.Json.FloatParseHandling.Double
                If Not _Czytnik.Read() Then Throw New FormatException("Pusty JSON.")
                Dim _Wynik As JsonObject = Czytaj(_Czytnik, "")
                If _Czytnik.Read() Then Throw New FormatException("Nadmiarowe dane po JSON: " & _Czytnik.Path)
                Return _Wynik
            End Using
        End Function

        Private Function Czytaj(ByVal _Czytnik As Newtonsoft.Json.JsonTextReader, ByVal _Nazwa As String) As JsonObject
            Dim _Wynik As JsonObject
            Select Case _Czytnik.TokenType
                Case Newtonsoft.Json.JsonToken.StartObject
                    Dim _Obiekt As New JsonObjectCollection
                    While _Czytnik.Read() AndAlso _Czytnik.TokenType = Newtonsoft.Json.JsonToken.PropertyName
                        Dim _Klucz As String = CStr(_Czytnik.Value)
                        _Czytnik.Read()
                        _Obiekt.Add(Czytaj(_Czytnik, _Klucz))
                    End While
                    _Wynik = _Obiekt
                Case Newtonsoft.Json.JsonToken.StartArray
                    Dim _Tablica As New JsonArrayCollection
                    While _Czytnik.Read() AndAlso _Czytnik.TokenType <> Newtonsoft.Json.JsonToken.EndArray
                        _Tablica.Add(Czytaj(_Czytnik, ""))
                    End While
                    _Wynik = _Tablica
                Case Newtonsoft.Json.JsonToken.String
                    _Wynik = New JsonStringValue With {.Value = CStr(_Czytnik.Value)}
                Case Newtonsoft.Json.JsonToken.Integer, Newtonsoft.Json.JsonToken.Float
                    _Wynik = New JsonNumericValue With {.Value = Convert.ToDouble(_Czytnik.Value, Global.System.Globalization.CultureInfo.InvariantCulture)}
                Case Newtonsoft.Json.JsonToken.Boolean
                    _Wynik = New JsonBooleanValue With {.Value = CBool(_Czytnik.Value)}
                Case Newtonsoft.Json.JsonToken.Null
                    _Wynik = New JsonNullValue
                Case Else
                    Throw New FormatException("Niepoprawny JSON: " & _Czytnik.Path)
            End Select
            _Wynik.Name = _Nazwa
            Return _Wynik
        End Function
    End Class
End Namespace
