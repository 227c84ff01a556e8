' Runs Optima operations behind JSON strings. Each public operation logs its call and opens an
' Optima session through Logowanie_Do_Optimy. It then flattens its JSON input with dekoduj_dane
' into a list of {level, name, value} triples, drives the CDN COM objects, saves, calls
' Wylogowanie and returns an envelope built by Return_OK, Return_OK_Tekst or Return_Blad. Success
' is recognised by exact string equality with _Odp_OK. The session sits in the shared
' JK_OPT_Application, JK_OPT_Login and JK_OPT_Sesja fields, so operations must run one at a time.
' Callers can add or remove product attributes, and can create, amend or cut down warehouse
' documents, optionally linking them to other documents and mailing the issuing operator.
Imports ADODB
Imports JK_Bibliotekax_4.Module_LOG

Module GenerujDokumenty
    ''' <summary>
    ''' Canonical success envelope. Every status check in this module compares a returned string
    ''' with this exact text, so Return_OK returns it unchanged and any edit here changes what
    ''' counts as success everywhere.
    ''' </summary>
    Public _Odp_OK As String = "{""success"":true,""results"":{""error"":""""}}"
    ''' <summary>
    ''' Status of the most recent dekoduj_dane2 step. The recursive decoder overwrites it at every
    ''' nesting level, so it reflects only the last step taken. It starts out equal to _Odp_OK.
    ''' </summary>
    Public _Last_Error As String = _Odp_OK

#Region "Funkcje pomocnicze"
    ''' <summary>
    ''' Opens an Optima session and stores it in the shared JK_OPT_* fields for the calling
    ''' operation. It returns _Odp_OK on success and a Return_Blad envelope otherwise. Callers go on
    ''' only when the result equals _Odp_OK, and are then expected to call Wylogowanie themselves.
    ''' </summary>
    Public Function Logowanie_Do_Optimy(_Funkcja_Wolajaca As String) As String
        ' This text is replaced on every path below, either by the Return_OK result or by a
        ' Return_Blad envelope.
        Dim _ReturnStr As String = "BŁĄD logowania do Optimy!"

        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu(_Funkcja_Wolajaca, "", "Ścieżka do plików LOG")

        Dim JK_OPT_Katalog_Optimy As String
        Dim Status As String
        Dim User As String
        Dim password As String
        Dim Firma As String
        Dim i As Integer

        ' The Optima folder comes from the registry. When that folder does not exist, no COM login
        ' is attempted and an error naming the folder is returned.
        JK_OPT_Katalog_Optimy = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj_Sciezka_Optima()

        Status = Form1.TSL_Status.Text
        i = 1

        Try
            My.Application.DoEvents()
            User = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Nakladka_Operator", False)
            ' The stored password is passed through JK_Kr before use. Login receives whatever
            ' JK_Kr returns.
            password = JK_Bibliotekax_4.Module_JK_Funkcje.JK_Kr(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Nakladka_Haslo", False), False, "")
            ' The company name is the database acronym with every "CDN_" removed, e.g. "CDN_ABC"
            ' becomes "ABC".
            Firma = Replace(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Serwer_Baza_Akronim", False), "CDN_", "")

            JK_OPT_Application = New CDNBase.Application
            If Microsoft.VisualBasic.FileIO.FileSystem.DirectoryExists(JK_OPT_Katalog_Optimy) = True Then
                ' Both the .NET and the My.Computer views of the working directory are set to the
                ' Optima folder before Login runs. Neither is restored afterwards, so later
                ' relative paths in the process resolve against that folder.
                System.Environment.CurrentDirectory = JK_OPT_Katalog_Optimy
                My.Computer.FileSystem.CurrentDirectory = JK_OPT_Katalog_Optimy
                JK_OPT_Login = JK_OPT_Application.Login(User, password, Firma)
                JK_OPT_Sesja = JK_OPT_Login.CreateSession()
                ' After both Login and CreateSession succeed, JK_OPT_Sesja is ready for
                ' CreateObject calls in the caller.
                _ReturnStr = Return_OK()
            Else
                _ReturnStr = Return_Blad("Błąd! Nie znalazłem Optimy w katalogu : " + JK_OPT_Katalog_Optimy)
            End If
        Catch ex As Exception
            ' Any failure after the COM application was created goes through Wylogowanie before
            ' the error is reported, so a half-built login is not left in the shared fields.
            Wylogowanie()
            _ReturnStr = Return_Blad("BŁĄD logowania do Optimy! (" + i.ToString + " z 10) " + ex.Message)
        End Try
        Return _ReturnStr
    End Function

    ''' <summary>
    ''' Output buffer for dekoduj_dane2. dekoduj_dane replaces it with a fresh list on every call
    ''' and returns that list, so a list returned earlier is not touched by later calls. Two
    ''' decodings must not run at the same time, because dekoduj_dane2 appends to whichever list
    ''' this field holds.
    ''' </summary>
    Dim pom_tbl_for_JSON = New ArrayList

    ''' <summary>
    ''' Flattens a JSON text into an ArrayList of {level, name, value} arrays. A blank or
    ''' whitespace-only input returns Nothing, and a parse or type error returns a Return_Blad
    ''' string instead of a list. Callers that assign the result straight to an ArrayList therefore
    ''' fail on bad input and end up in their own Catch.
    ''' </summary>
    Public Function dekoduj_dane(ByVal jsonText As String)
        pom_tbl_for_JSON = New ArrayList
        Dim pom_Wynik = Nothing

        If jsonText.Trim <> "" Then
            Try
                Dim parsedObject As System.Net.Json.JsonObject
                Dim tp As New System.Net.Json.JsonTextParser
                parsedObject = tp.Parse(jsonText)

                ' The parsed root is placed in a collection so that Item(0) yields it as a plain
                ' Object. Its runtime type name then decides between the array path and the object
                ' path.
                Dim PojemnikNaJSON As New System.Net.Json.JsonObjectCollection

                PojemnikNaJSON.Add(parsedObject)

                Dim pom_dane_z_JSON As Object = PojemnikNaJSON.Item(0)
                If pom_dane_z_JSON.GetType().Name = "JsonArrayCollection" Then  ' jest to Array [{},{}]
                    Dim no As Integer = 0
                    For Each obj In pom_dane_z_JSON
                        no = no + 1

                        ' Each top-level array element is flattened with a six-digit ordinal
                        ' prefix. For [{"x":1},{"x":2}] the triples are {0,"000001__x",1} and
                        ' {0,"000002__x",2}, so names from different elements stay distinct.
                        _Last_Error = dekoduj_dane2(obj, Format(no, "000000") + "__", 0)
                        ' The first element that fails stops the loop. Triples already added are
                        ' dropped with the list, because the error string is returned instead of
                        ' it.
                        If _Last_Error <> _Odp_OK Then
                            Return _Last_Error
                        End If
                    Next
                Else ' jest to pojedynczy obiekt, który może mieć zagnieżdżenia :  [{},{}]
                    ' A root object is flattened without a prefix.
                    ' {"TrN_TrNID":2331,"TrN_Bufor":1} gives {0,"TrN_TrNID",2331} and
                    ' {0,"TrN_Bufor",1}, in source order, which is the layout the header checks
                    ' below rely on.
                    _Last_Error = dekoduj_dane2(pom_dane_z_JSON, "", 0)
                    If _Last_Error <> _Odp_OK Then
                        Return _Last_Error
                    End If
                End If

                ' The list is returned only after the whole tree was flattened without error.
                pom_Wynik = pom_tbl_for_JSON
            Catch ex As Exception
                Return Return_Blad(ex.Message)
            End Try
        End If

        Return pom_Wynik
    End Function

    ''' <summary>
    ''' Recursive worker for dekoduj_dane. It walks one collection, appends a triple for each
    ''' scalar, and descends into nested arrays and objects with the parent name plus "_" as prefix
    ''' and the level raised by one. It returns _Odp_OK, or the first error met anywhere below.
    ''' </summary>
    Private Function dekoduj_dane2(obj As Object, ByVal _name As String, _poziom As Integer) As String
        Dim pom_Wynik As String

        Try
            ' obj is late-bound, so Count, item access, name and value are resolved at run time on
            ' the parser's collection and value types.
            For i As Integer = 0 To obj.count - 1
                Select Case obj(i).GetType().Name
                    Case "JsonStringValue"
                        ' Name is the inherited prefix plus this key, e.g. key "b" inside object
                        ' "a" at the root gives {1,"a_b",value}.
                        pom_tbl_for_JSON.Add({_poziom, _name & obj(i).name, obj(i).value})
                    Case "JsonBooleanValue"
                        ' A boolean whose value is Nothing is stored as an empty string, so later
                        ' Trim and comparison code always receives a string there.
                        pom_tbl_for_JSON.Add({_poziom, _name & obj(i).name, IIf(IsNothing(obj(i).value), "", obj(i).value)})
                    Case "JsonNumericValue"
                        pom_tbl_for_JSON.Add({_poziom, _name & obj(i).name, obj(i).value})
                    Case "JsonArrayCollection"

                        ' Empty arrays are skipped entirely and add no triple, so an empty list
                        ' and a missing key look the same to callers.
                        If obj(i).count > 0 Then
                            ' The prefix is saved and restored around the recursion so that
                            ' sibling keys after this array keep the parent prefix and not the
                            ' array's name.
                            Dim pom_name_old As String = _name
                            _name = _name & obj(i).name

                            ' An unnamed child at the root (empty prefix and empty name) gets no
                            ' "_" appended, which avoids names that start with an underscore.
                            If _name.Trim <> "" Then
                                _name = _name + "_"
                            End If
                            _Last_Error = dekoduj_dane2(obj(i), _name, _poziom + 1)
                            If _Last_Error <> _Odp_OK Then
                                Return _Last_Error
                            End If
                            _name = pom_name_old
                        End If
                    Case "JsonObjectCollection"
                        Dim pom_name_old As String = _name
                        _name = _name & obj(i).name

                        If _name.Trim <> "" Then
                            _name = _name + "_"
                        End If
                        ' Objects recurse even when empty, unlike arrays. An empty object simply
                        ' adds nothing.
                        _Last_Error = dekoduj_dane2(obj(i), _name, _poziom + 1)
                        If _Last_Error <> _Odp_OK Then
                            Return _Last_Error
                        End If
                        _name = pom_name_old
                    ' Any other value type, for example a JSON null, aborts the whole decoding
                    ' with an error that names the unsupported type.
                    Case Else
                        Return Return_Blad("Nie obsługiwany typ danych: " + obj(i).GetType().Name)
                End Select
            Next

            pom_Wynik = _Odp_OK

        Catch ex As Exception
            pom_Wynik = Return_Blad(ex.Message)
        End Try

        Return pom_Wynik
    End Function

    ''' <summary>
    ''' Returns the value of the first triple whose flattened name matches _Szukane, ignoring case
    ''' and surrounding spaces. When nothing matches it returns a Return_Blad envelope, so a caller
    ''' can tell a missing field from a value only by inspecting the returned text.
    ''' </summary>
    Public Function _Oddaj_z_pom_dane_z_JSON(ByVal _Szukane As String, ByVal pom_dane_z_JSON As ArrayList) As String
        Dim pom_Return = ""

        Try
            For Each itm In pom_dane_z_JSON
                If _Szukane.Trim.ToUpper = itm(1).ToString.Trim.ToUpper Then
                    ' The value may be a number or a boolean. It is converted to String on return,
                    ' e.g. the numeric 2331 comes back as "2331".
                    Return itm(2)
                End If
            Next

            pom_Return = Return_Blad("Brak pola: " + _Szukane + " w JSON.")

        Catch ex As Exception
            pom_Return = Return_Blad(ex.Message)
        End Try

        Return pom_Return

    End Function

    ''' <summary>
    ''' Builds and logs a failure envelope. The log receives the raw text, while the returned JSON
    ''' carries the escaped text, so a message with quotes appears differently in the log and in the
    ''' response.
    ''' </summary>
    Public Function Return_Blad(ByVal _Tekst As String) As String
        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("{""success"":false,""results"":{""error"":""" + _Tekst + """}}", "", "Ścieżka do plików LOG")

        ' Backslashes and double quotes are escaped so that the message text does not end the JSON
        ' string early. An apostrophe needs no escape in JSON.
        Return "{""success"":false,""results"":{""error"":""" & _Tekst.Replace("\", "\\").Replace("""", "\""") & """}}"
    End Function

    ''' <summary>
    ''' Wraps already-serialised JSON as the results member. _JSON is inserted verbatim, so it must
    ''' itself be valid JSON: "{\"Dodano atrybutów\":3}" yields {"success":true,"results":{"Dodano
    ''' atrybutów":3}}.
    ''' </summary>
    Public Function Return_OK_Tekst(ByVal _JSON As String) As String
        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("{""success"":true,""results"":" + _JSON + "}", "", "Ścieżka do plików LOG")

        Return "{""success"":true,""results"":" & _JSON & "}"
    End Function

    ''' <summary>
    ''' Logs and returns _Odp_OK itself. Callers test success by equality with that field, so this
    ''' must not build its own copy with different text.
    ''' </summary>
    Public Function Return_OK() As String
        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu(_Odp_OK, "", "Ścieżka do plików LOG")
        Return _Odp_OK
    End Function

    ''' <summary>
    ''' Removes, from one product, every attribute whose definition matches each Kod_Atrybutu in the
    ''' JSON. The product is chosen by the first Filtr_Towaru value. With no Filtr_Towaru key, the
    ''' session is closed and the empty string is returned instead of a success or error envelope.
    ''' </summary>
    Public Function JK_Usun_Atrybuty_Towaru(_JSON As String, _Funkcja_Wolajaca As String) As String
        Dim _ReturnStr As String = ""

        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", "", "Ścieżka do plików LOG")

        ' A failed login is returned to the caller unchanged. Nothing else runs in that case.
        Dim _Status As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca)
        If _Status = _Odp_OK Then
            Try
                Dim Towar As CDNTwrb1.Towary = JK_OPT_Sesja.CreateObject("CDN.Towary")
                Dim DefAtrybuty As CDNTwrb1.DefAtrybuty = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty")

                ' The JSON is decoded only after login, so a bad input still opens and closes an
                ' Optima session before failing in the Catch below.
                Dim pom_dane_z_JSON As ArrayList = dekoduj_dane(_JSON)

                Dim pom_towar As CDNTwrb1.Towar = Nothing
                ' Only the first Filtr_Towaru is used. Exit For stops the scan as soon as one was
                ' found or failed.
                For Each itm In pom_dane_z_JSON
                    Select Case itm(1).ToString.Trim.ToUpper
                        Case "Filtr_Towaru".Trim.ToUpper
                            Try
                                ' The trimmed filter text goes to the Towary indexer. Any failure
                                ' there is reported as a missing product that echoes the filter.
                                pom_towar = Towar(itm(2).ToString.Trim)
                            Catch ex As Exception
                                Wylogowanie()
                                _ReturnStr = Return_Blad("Brak towaru! (filtr: " & itm(2).ToString.Trim & ")")
                                Return _ReturnStr
                            End Try
                            Exit For
                    End Select
                Next

                If IsNothing(pom_towar) = False Then

                    For Each itm In pom_dane_z_JSON
                        Select Case itm(1).ToString.Trim.ToUpper
                            Case "Kod_Atrybutu".Trim.ToUpper
                                ' Apostrophes are doubled so that the code stays inside the quoted
                                ' filter, e.g. O'X becomes O''X. An unknown code throws and is
                                ' handled by the outer Catch, which ends the whole call.
                                Dim DefAtrybut As CDNTwrb1.DefAtrybut = DefAtrybuty("DeA_Kod = '" & itm(2).ToString.Trim.Replace("'", "''") & "'")

                                Try
                                    ' Deletes and saves one matching attribute per pass and loops
                                    ' until Delete or Save throws. The empty Catch treats that
                                    ' throw as the end of the loop, so an error here is
                                    ' indistinguishable from having nothing left to delete.
                                    While (True)
                                        pom_towar.Atrybuty.Delete("TwA_DeAId = " & DefAtrybut.ID)
                                        JK_OPT_Sesja.Save()
                                    End While
                                Catch ex As Exception
                                End Try

                        End Select
                    Next

                    Wylogowanie()

                    _ReturnStr = Return_OK()
                Else
                    Wylogowanie()
                End If


            Catch ex As Exception
                Wylogowanie()
                _ReturnStr = Return_Blad(ex.Message)
            End Try
        Else
            _ReturnStr = _Status
        End If

        Return _ReturnStr
    End Function

    ''' <summary>
    ''' Adds attributes to the product chosen by the first Filtr_Towaru value. Every other flattened
    ''' key is taken as an attribute definition code, and its value is stored as that attribute's
    ''' value. All additions are saved at once, and the count is returned. With no Filtr_Towaru key,
    ''' the empty string is returned after logout.
    ''' </summary>
    Public Function JK_Dodaj_Atrybuty_Towaru(_JSON As String, _Funkcja_Wolajaca As String) As String
        Dim _ReturnStr As String = ""

        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", "", "Ścieżka do plików LOG")

        Dim _Status As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca)
        If _Status = _Odp_OK Then
            Try
                Dim Towar As CDNTwrb1.Towary = JK_OPT_Sesja.CreateObject("CDN.Towary")
                Dim DefAtrybuty As CDNTwrb1.DefAtrybuty = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty")

                Dim pom_dane_z_JSON As ArrayList = dekoduj_dane(_JSON)

                Dim pom_towar As CDNTwrb1.Towar = Nothing
                For Each itm In pom_dane_z_JSON
                    Select Case itm(1).ToString.Trim.ToUpper
                        Case "Filtr_Towaru".Trim.ToUpper
                            Try
                                pom_towar = Towar(itm(2).ToString.Trim)
                            Catch ex As Exception
                                Wylogowanie()
                                _ReturnStr = Return_Blad("Brak towaru! (filtr: " & itm(2).ToString.Trim & ")")
                                Return _ReturnStr
                            End Try
                            Exit For
                    End Select
                Next

                If IsNothing(pom_towar) = False Then

                    Dim DefAtrybut As CDNTwrb1.DefAtrybut
                    Dim Atrybut As CDNTwrb1.TwrAtrybut
                    Dim _ilosc As Integer = 0

                    For Each itm In pom_dane_z_JSON
                        Select Case itm(1).ToString.Trim.ToUpper
                            ' The filter key is skipped here, so it is never taken for an
                            ' attribute code.
                            Case "Filtr_Towaru".Trim.ToUpper

                            Case Else
                                ' The key, not the value, selects the definition. It is
                                ' upper-cased and its apostrophes doubled before the lookup. An
                                ' unknown code throws, and because the single Save below never
                                ' runs, none of the attributes is saved.
                                DefAtrybut = DefAtrybuty("DeA_Kod = '" & itm(1).ToString.Trim.ToUpper.Replace("'", "''") & "'")
                                Atrybut = pom_towar.Atrybuty.AddNew()
                                Atrybut.DeAID = DefAtrybut.ID
                                Atrybut.Wartosc = itm(2).ToString.Trim
                                _ilosc = _ilosc + 1
                        End Select
                    Next

                    ' One Save covers every AddNew above. For {"Filtr_Towaru":..,"A":"1","B":"2"}
                    ' two attributes are saved and the result is {"Dodano atrybutów":2}.
                    JK_OPT_Sesja.Save()
                    Wylogowanie()

                    _ReturnStr = Return_OK_Tekst("{""Dodano atrybutów"":" & _ilosc & "}")
                Else
                    Wylogowanie()
                End If


            Catch ex As Exception
                Wylogowanie()
                _ReturnStr = Return_Blad(ex.Message)
            End Try
        Else
            _ReturnStr = _Status
        End If

        Return _ReturnStr

    End Function

    Public Function JK_dodaj_firme(_NazwaBazy As String, _NazwaBazyWzoru As String, _Funkcja_Wolajaca As String, _KEY As String) As String
        Return ""
    End Function

    Public Function JK_wykonaj_kopie_firmy(_NazwaBazy As String)
        Return Nothing
    End Function

    Public Function JK_przywroc_kopie_firmy(_NazwaBazy As String, _NazwaBazyWzoru As String) As String
        Return ""
    End Function

#End Region


    Public Function generuj_deklaracje(_DkN_TypDeklar As Integer, _DkN_Wersja As Integer,
                                       _DkN_RokMiesiac As Integer, _Funkcja_Wolajaca As String, _KEY As String) As String
        Return ""

    End Function

    Public Function generuj_deklaracje_per_pracownik(_DkN_TypDeklar As Integer, _DkN_Wersja As Integer, _DkN_RokMiesiac As Integer, _DkN_PraID As Integer, _Funkcja_Wolajaca As String, _KEY As String) As String

        Return ""
    End Function


    Public Function JK_Wydruk_Generuj(_Wydruk_Filtr As String, _Wydruk_TYP As String,
                                        _Wydruk_ID As String, _Wydruk_Nazwa As String,
                                        _KEY As String) As String
        Return ""
    End Function

    ''' <summary>
    ''' Cuts an existing warehouse document down to the products and quantities listed in
    ''' _JSON_Elem, for documents whose element quantities are negative. It sets the buffer flag,
    ''' caps each matching element, deletes elements of unlisted products, saves and mails the
    ''' operator of this document. The header must decode with TrN_TrNID first and TrN_Bufor second,
    ''' otherwise no login happens and a syntax error with an example is returned.
    ''' </summary>
    Public Function koryguj_dokumentHA(_JSON_Nag As String, _JSON_Elem As String, _LISTA_ID As String, _Funkcja_Wolajaca As String) As String
        Dim _ReturnStr As String

        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu(_Funkcja_Wolajaca & " (_JSON_Nag = " & _JSON_Nag & ") (_JSON_Elem = " & _JSON_Elem & ")", "", "Ścieżka do plików LOG")

        ' A header that does not decode to a list (blank or malformed) gets the syntax error below.
        Dim pom_dane_z_JSON_Nag As ArrayList = TryCast(dekoduj_dane(_JSON_Nag), ArrayList)

        ' Both leading keys are checked by position, not by search.
        ' {"TrN_Bufor":1,"TrN_TrNID":2331} is therefore rejected even though it holds the same
        ' data.
        If pom_dane_z_JSON_Nag IsNot Nothing AndAlso pom_dane_z_JSON_Nag.Count > 1 AndAlso (pom_dane_z_JSON_Nag(0)(1).ToString.Trim.ToUpper = "TRN_TRNID" And pom_dane_z_JSON_Nag(1)(1).ToString.Trim.ToUpper = "TRN_BUFOR") Then
            Dim _Status As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca)
            If _Status = _Odp_OK Then
                Try
                    Dim DokumentyHaMag As CDNHlmn.DokumentyHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag")
                    ' The upper-cased key is reused as the column name in the filter, giving
                    ' "TRN_TRNID = 2331". A value that is not a whole number makes Long.Parse
                    ' throw into the Catch.
                    Dim DokumentHaMag As CDNHlmn.DokumentHaMag = DokumentyHaMag(pom_dane_z_JSON_Nag(0)(1).ToString.Trim.ToUpper & " = " & Long.Parse(pom_dane_z_JSON_Nag(0)(2).ToString.Trim))

                    DokumentHaMag.Bufor = pom_dane_z_JSON_Nag(1)(2).ToString.Trim.ToUpper

                    Dim pom_dane_z_JSON_Elem As ArrayList = dekoduj_dane(_JSON_Elem)
                    Dim pom_zw_Twr_ID As New ArrayList(), pom_zw_Ilosc As New ArrayList()
                    Dim pom_zw_Twr_ID_last As String = "-1"

                    Dim pom_elementy As CDNBase.ICollection = DokumentHaMag.Elementy

                    ' Sums quantities per product ID in JSON order. Each TrE_TwrID makes that
                    ' product current, adding it with total 0 on first sight, and each TrE_IloscJM
                    ' adds to the current product's total. For TwrID 5, Ilosc -2, TwrID 5, Ilosc
                    ' -1, product 5 totals -3. A quantity that comes before any TwrID indexes -1
                    ' and throws.
                    For Each itm In pom_dane_z_JSON_Elem
                        Select Case itm(1).ToString.Trim.ToUpper
                            Case "TrE_TwrID".Trim.ToUpper
                                pom_zw_Twr_ID_last = itm(2).ToString.Trim
                                If pom_zw_Twr_ID.IndexOf(pom_zw_Twr_ID_last) = -1 Then
                                    pom_zw_Twr_ID.Add(pom_zw_Twr_ID_last)
                                    pom_zw_Ilosc.Add(0)
                                End If
                            Case "TrE_IloscJM".Trim.ToUpper
                                ' The dot is turned into a comma before the late-bound addition
                                ' parses the text as a number. The parse follows the current
                                ' culture, which is expected to use a comma as the decimal
                                ' separator.
                                pom_zw_Ilosc(pom_zw_Twr_ID.IndexOf(pom_zw_Twr_ID_last)) += itm(2).ToString.Trim.Replace(".", ",")
                        End Select
                    Next

                    Dim _No_Del As New ArrayList(), _Indeks As Integer

                    ' Elements of a listed product draw in turn on that product's running total.
                    ' Each one is set to -JK_MIN(-remaining, -current), and the same amount is
                    ' taken from the remainder. Every matched element is kept, even one whose
                    ' quantity is set to zero, because its ID goes into _No_Del.
                    For Each Element As CDNHlmn.ElementHaMag In pom_elementy
                        ' Product IDs are compared as strings, so the JSON value must print
                        ' exactly as TowarID.ToString does. "5" matches, but "05" does not.
                        _Indeks = pom_zw_Twr_ID.IndexOf(Element.TowarID.ToString)
                        If (_Indeks > -1) Then
                            Dim pom_Ilosc As Double = JK_Bibliotekax_4.Module_JK_Funkcje.JK_MIN(pom_zw_Ilosc(_Indeks) * -1, Element.IloscJM * -1)

                            Element.IloscJM = pom_Ilosc * -1
                            pom_zw_Ilosc(_Indeks) -= (pom_Ilosc * -1)

                            _No_Del.Add(Element.ID.ToString)
                        End If
                    Next

                    ' Second pass: every element whose ID was not recorded above belongs to an
                    ' unlisted product and is deleted. The first pass must finish first so that
                    ' _No_Del is complete.
                    For Each Element As CDNHlmn.ElementHaMag In pom_elementy
                        If _No_Del.IndexOf(Element.ID.ToString) = -1 Then
                            pom_elementy.Delete(Element)
                        End If
                    Next

                    ' Quantity changes, deletions and the buffer flag are committed with this one
                    ' Save, before the mail, so the mail describes the saved document.
                    JK_OPT_Sesja.Save()

                    ' The mail goes to the operator who issued this same document, looked up by
                    ' its own ID.
                    WyslijPoczte(DokumentHaMag, DokumentHaMag.ID)

                    Wylogowanie()

                    _ReturnStr = Return_OK_Tekst("{""TrN_TrNID"":" & DokumentHaMag.ID & "}")
                Catch ex As Exception
                    Wylogowanie()
                    _ReturnStr = Return_Blad(ex.Message)
                End Try
            Else
                _ReturnStr = _Status
            End If
        Else
            _ReturnStr = Return_Blad("Zła składnia pierwszego członu, przykład: {""TrN_TrNID"":2331,""TrN_Bufor"":1}")
        End If

        Return _ReturnStr
    End Function


    ''' <summary>
    ''' Same flow as koryguj_dokumentHA, for documents with positive element quantities: each listed
    ''' product's total is spread over its elements without negation, unlisted products' elements
    ''' are deleted, then the document is saved and mailed.
    ''' </summary>
    Public Function koryguj_dokumentHAMM(_JSON_Nag As String, _JSON_Elem As String, _LISTA_ID As String, _Funkcja_Wolajaca As String) As String
        Dim _ReturnStr As String

        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu(_Funkcja_Wolajaca & " (_JSON_Nag = " & _JSON_Nag & ") (_JSON_Elem = " & _JSON_Elem & ")", "", "Ścieżka do plików LOG")

        ' A header that does not decode to a list (blank or malformed) gets the syntax error below.
        Dim pom_dane_z_JSON_Nag As ArrayList = TryCast(dekoduj_dane(_JSON_Nag), ArrayList)

        If pom_dane_z_JSON_Nag IsNot Nothing AndAlso pom_dane_z_JSON_Nag.Count > 1 AndAlso (pom_dane_z_JSON_Nag(0)(1).ToString.Trim.ToUpper = "TRN_TRNID" And pom_dane_z_JSON_Nag(1)(1).ToString.Trim.ToUpper = "TRN_BUFOR") Then
            Dim _Status As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca)
            If _Status = _Odp_OK Then
                Try
                    Dim DokumentyHaMag As CDNHlmn.DokumentyHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag")
                    Dim DokumentHaMag As CDNHlmn.DokumentHaMag = DokumentyHaMag(pom_dane_z_JSON_Nag(0)(1).ToString.Trim.ToUpper & " = " & Long.Parse(pom_dane_z_JSON_Nag(0)(2).ToString.Trim))

                    DokumentHaMag.Bufor = pom_dane_z_JSON_Nag(1)(2).ToString.Trim.ToUpper

                    Dim pom_dane_z_JSON_Elem As ArrayList = dekoduj_dane(_JSON_Elem)
                    Dim pom_zw_Twr_ID As New ArrayList(), pom_zw_Ilosc As New ArrayList()
                    Dim pom_zw_Twr_ID_last As String = "-1"

                    Dim pom_elementy As CDNBase.ICollection = DokumentHaMag.Elementy

                    For Each itm In pom_dane_z_JSON_Elem
                        Select Case itm(1).ToString.Trim.ToUpper
                            Case "TrE_TwrID".Trim.ToUpper
                                pom_zw_Twr_ID_last = itm(2).ToString.Trim
                                If pom_zw_Twr_ID.IndexOf(pom_zw_Twr_ID_last) = -1 Then
                                    pom_zw_Twr_ID.Add(pom_zw_Twr_ID_last)
                                    pom_zw_Ilosc.Add(0)
                                End If
                            Case "TrE_IloscJM".Trim.ToUpper
                                pom_zw_Ilosc(pom_zw_Twr_ID.IndexOf(pom_zw_Twr_ID_last)) += itm(2).ToString.Trim.Replace(".", ",")
                        End Select
                    Next

                    Dim _No_Del As New ArrayList(), _Indeks As Integer

                    For Each Element As CDNHlmn.ElementHaMag In pom_elementy
                        _Indeks = pom_zw_Twr_ID.IndexOf(Element.TowarID.ToString)
                        If (_Indeks > -1) Then
                            ' No sign flip here. The element receives JK_MIN(remaining, current)
                            ' directly, and that amount is taken from the product's remaining
                            ' total.
                            Dim pom_Ilosc As Double = JK_Bibliotekax_4.Module_JK_Funkcje.JK_MIN(pom_zw_Ilosc(_Indeks), Element.IloscJM)

                            Element.IloscJM = pom_Ilosc
                            pom_zw_Ilosc(_Indeks) -= pom_Ilosc

                            _No_Del.Add(Element.ID.ToString)
                        End If
                    Next

                    For Each Element As CDNHlmn.ElementHaMag In pom_elementy
                        If _No_Del.IndexOf(Element.ID.ToString) = -1 Then
                            pom_elementy.Delete(Element)
                        End If
                    Next

                    JK_OPT_Sesja.Save()

                    WyslijPoczte(DokumentHaMag, DokumentHaMag.ID)

                    Wylogowanie()

                    _ReturnStr = Return_OK_Tekst("{""TrN_TrNID"":" & DokumentHaMag.ID & "}")
                Catch ex As Exception
                    Wylogowanie()
                    _ReturnStr = Return_Blad(ex.Message)
                End Try
            Else
                _ReturnStr = _Status
            End If
        Else
            _ReturnStr = Return_Blad("Zła składnia pierwszego członu, przykład: {""TrN_TrNID"":2331,""TrN_Bufor"":1}")
        End If

        Return _ReturnStr
    End Function


    ''' <summary>
    ''' Variant keyed by product code rather than product ID. Each TrE_TwrKod selects the element
    ''' with that code, and the following TrE_IloscJM sets its quantity directly, with no summing or
    ''' capping. Elements whose code is not listed are deleted before saving.
    ''' </summary>
    Public Function koryguj_dokumentHA_TwrKod(_JSON_Nag As String, _JSON_Elem As String, _LISTA_ID As String, _Funkcja_Wolajaca As String) As String
        Dim _ReturnStr As String

        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu(_Funkcja_Wolajaca & " (_JSON_Nag = " & _JSON_Nag & ") (_JSON_Elem = " & _JSON_Elem & ")", "", "Ścieżka do plików LOG")

        ' A header that does not decode to a list (blank or malformed) gets the syntax error below.
        Dim pom_dane_z_JSON_Nag As ArrayList = TryCast(dekoduj_dane(_JSON_Nag), ArrayList)

        If pom_dane_z_JSON_Nag IsNot Nothing AndAlso pom_dane_z_JSON_Nag.Count > 1 AndAlso (pom_dane_z_JSON_Nag(0)(1).ToString.Trim.ToUpper = "TRN_TRNID" And pom_dane_z_JSON_Nag(1)(1).ToString.Trim.ToUpper = "TRN_BUFOR") Then
            Dim _Status As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca)
            If _Status = _Odp_OK Then
                Try
                    Dim DokumentyHaMag As CDNHlmn.DokumentyHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag")
                    Dim DokumentHaMag As CDNHlmn.DokumentHaMag = DokumentyHaMag(pom_dane_z_JSON_Nag(0)(1).ToString.Trim.ToUpper & " = " & Long.Parse(pom_dane_z_JSON_Nag(0)(2).ToString.Trim))

                    DokumentHaMag.Bufor = pom_dane_z_JSON_Nag(1)(2).ToString.Trim.ToUpper

                    Dim pom_dane_z_JSON_Elem As ArrayList = dekoduj_dane(_JSON_Elem)
                    Dim pom_elementy As CDNBase.ICollection = DokumentHaMag.Elementy
                    Dim pom_TwrKod As New ArrayList()
                    Dim pom_Element As CDNHlmn.ElementHaMag = Nothing

                    For Each itm In pom_dane_z_JSON_Elem
                        Select Case itm(1).ToString.Trim.ToUpper
                            Case "TrE_TwrKod".Trim.ToUpper
                                pom_TwrKod.Add(itm(2).ToString.Trim)
                                ' The element is found by a filter on the document's element
                                ' collection, with apostrophes doubled. A code that is absent from
                                ' the document throws into the Catch, so nothing is saved.
                                pom_Element = pom_elementy("TrE_TwrKod = '" + itm(2).ToString.Trim.Replace("'", "''") + "'")
                            Case "TrE_IloscJM".Trim.ToUpper
                                ' Sets, not adds. When a code appears twice, the later quantity
                                ' wins. A quantity before any TrE_TwrKod has no element to write
                                ' to and throws.
                                pom_Element.IloscJM = itm(2).ToString.Trim.Replace(".", ",")
                        End Select
                    Next

                    For Each Element As CDNHlmn.ElementHaMag In pom_elementy
                        ' Codes are compared by exact string equality against the trimmed inputs,
                        ' so a difference in case keeps the element out of the list and it is
                        ' deleted.
                        If pom_TwrKod.IndexOf(Element.TowarKod) = -1 Then
                            pom_elementy.Delete(Element)
                        End If
                    Next

                    JK_OPT_Sesja.Save()

                    WyslijPoczte(DokumentHaMag, DokumentHaMag.ID)

                    Wylogowanie()

                    _ReturnStr = Return_OK_Tekst("{""TrN_TrNID"":" & DokumentHaMag.ID & "}")
                Catch ex As Exception
                    Wylogowanie()
                    _ReturnStr = Return_Blad(ex.Message)
                End Try

            Else
                _ReturnStr = _Status
            End If
        Else
            _ReturnStr = Return_Blad("Zła składnia pierwszego członu, przykład: {""TrN_TrNID"":2331,""TrN_Bufor"":1}")
        End If

        Return _ReturnStr
    End Function

    ''' <summary>
    ''' Applies header fields and appends new elements to a document, then links it both ways to
    ''' each numeric ID in _LISTA_ID and mails the operator of the first linked document. Header
    ''' keys are applied in JSON order and blank values are skipped. Existing elements are neither
    ''' changed nor removed, only new ones are added. Returns the document ID.
    ''' </summary>
    Public Function zmien_dokumentHA(_JSON_Nag As String, _JSON_Elem As String, _LISTA_ID As String, _Funkcja_Wolajaca As String) As String
        Dim _ReturnStr As String

        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu(_Funkcja_Wolajaca & " (_JSON_Nag = " & _JSON_Nag & ") (_JSON_Elem = " & _JSON_Elem & ")", "", "Ścieżka do plików LOG")

        Dim _Status As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca)
        If _Status = _Odp_OK Then
            Try
                Dim DokumentyHaMag As CDNHlmn.DokumentyHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag")
                Dim pom_dane_z_JSON_Nag As ArrayList = dekoduj_dane(_JSON_Nag)

                ' Placeholder object that is replaced once TrN_TrNID is reached. Fields that
                ' appear before TrN_TrNID in the JSON are set on this placeholder and lost, so
                ' TrN_TrNID must come first.
                Dim DokumentHaMag As CDNHlmn.DokumentHaMag = New CDNHlmn.DokumentHaMagClass

                For Each itm In pom_dane_z_JSON_Nag
                    If itm(2).ToString.Trim <> "" Then
                        Select Case itm(1).ToString.Trim.ToUpper
                            Case "TrN_TrNID".Trim.ToUpper
                                DokumentHaMag = DokumentyHaMag("Trn_TrnID = " & Long.Parse(itm(2).ToString.Trim))
                            Case "TrN_Rodzaj".Trim.ToUpper
                                DokumentHaMag.Rodzaj = itm(2).ToString.Trim
                            Case "TrN_TypDokumentu".Trim.ToUpper
                                DokumentHaMag.TypDokumentu = itm(2).ToString.Trim
                            Case "TrN_FaID".Trim.ToUpper
                                DokumentHaMag.FaID = itm(2).ToString.Trim
                            Case "TrN_ZwrId".Trim.ToUpper
                                DokumentHaMag.ZwrID = itm(2).ToString.Trim
                            Case "DDf_Symbol".Trim.ToUpper
                                ' Only an active definition with the given symbol is used.
                                ' Assigning it, like the series below, goes through the document's
                                ' Numerator cast to the OP_KASBOLib type.
                                Dim Definicja = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Nieaktywna = 0 and DDf_Symbol='" + itm(2).ToString.Trim.Replace("'", "''") + "'")
                                CType(DokumentHaMag.Numerator, OP_KASBOLib.Numerator).DefinicjaDokumentu = Definicja
                            Case "DDf_Seria".Trim.ToUpper
                                CType(DokumentHaMag.Numerator, OP_KASBOLib.Numerator).Rejestr = itm(2).ToString.Trim
                            Case "TrN_Bufor".Trim.ToUpper
                                DokumentHaMag.Bufor = itm(2).ToString.Trim
                            Case "TrN_DataDok".Trim.ToUpper
                                DokumentHaMag.DataDok = itm(2).ToString.Trim
                            Case "TrN_DataOpe".Trim.ToUpper
                                DokumentHaMag.DataSprzedazy = itm(2).ToString.Trim
                            Case "TrN_TypNB".Trim.ToUpper
                                DokumentHaMag.TypNB = itm(2).ToString.Trim
                            Case "TrN_FPlId".Trim.ToUpper
                                ' Payment form and both contractors are looked up by numeric ID. A
                                ' non-numeric value throws and ends the whole call in the Catch,
                                ' before Save.
                                DokumentHaMag.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_FPlId=" & Long.Parse(itm(2).ToString.Trim))
                            Case "TrN_Termin".Trim.ToUpper
                                DokumentHaMag.Termin = itm(2).ToString.Trim
                            Case "TrN_PodID".Trim.ToUpper
                                DokumentHaMag.Podmiot = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("KnT_KnTID=" & Long.Parse(itm(2).ToString.Trim))
                            Case "TrN_OdbID".Trim.ToUpper
                                DokumentHaMag.Odbiorca = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("KnT_KnTID=" & Long.Parse(itm(2).ToString.Trim))
                            Case "TrN_MagZrdId".Trim.ToUpper
                                DokumentHaMag.MagazynZrodlowyID = itm(2).ToString.Trim
                            Case "TrN_MagDocId".Trim.ToUpper
                                DokumentHaMag.MagazynDocelowyID = itm(2).ToString.Trim
                            Case "TrN_Waluta".Trim.ToUpper
                                DokumentHaMag.WalutaSymbol = itm(2).ToString.Trim
                        End Select
                    End If

                Next

                Dim pom_dane_z_JSON_Elem As ArrayList = dekoduj_dane(_JSON_Elem)
                Dim pom_elementy As Object = DokumentHaMag.Elementy

                Dim pom_Element As CDNHlmn.ElementHaMag = Nothing

                ' Element keys are read in order. Each TrE_TwrID appends a new element, and the
                ' keys after it fill that element until the next TrE_TwrID. Any element key before
                ' the first TrE_TwrID has no element and throws.
                For Each itm In pom_dane_z_JSON_Elem
                    If itm(2).ToString.Trim <> "" Then
                        Select Case itm(1).ToString.Trim.ToUpper
                            Case "TrE_TwrID".Trim.ToUpper
                                pom_Element = pom_elementy.AddNew()

                                Dim pom_Artykul As CDNTwrb1.TowarClass = JK_OPT_Sesja.CreateObject("CDN.Towary").Item("Twr_TwrID = '" + itm(2).ToString.Trim.Replace("'", "''") + "'")

                                pom_Element.Towar = pom_Artykul
                            Case "TrE_IloscJM".Trim.ToUpper
                                pom_Element.IloscJM = itm(2).ToString.Trim.Replace(".", ",")
                            Case "TrE_ZwrId".Trim.ToUpper
                                pom_Element.ZwrID = itm(2).ToString.Trim.Replace(".", ",")
                            Case "TrE_Jm".Trim.ToUpper
                                pom_Element.JM = itm(2).ToString.Trim
                            Case "TrE_CenaT".Trim.ToUpper
                                ' Numeric element fields get the decimal-comma form, so the
                                ' late-bound assignment parses them under a comma-separator
                                ' culture.
                                pom_Element.CenaT = itm(2).ToString.Trim.Replace(".", ",")
                            Case "TrE_CenaWWD".Trim.ToUpper
                                pom_Element.CenaWWD = itm(2).ToString.Trim.Replace(".", ",")
                            Case "TrE_Cena0WD".Trim.ToUpper
                                pom_Element.Cena0WD = itm(2).ToString.Trim.Replace(".", ",")
                            Case "TrE_Rabat".Trim.ToUpper
                                pom_Element.Rabat = itm(2).ToString.Trim.Replace(".", ",")
                            Case "TrE_TwrNazwa".Trim.ToUpper
                                pom_Element.TowarNazwa = itm(2).ToString.Trim
                            Case "TrE_TwrOpis".Trim.ToUpper
                                pom_Element.TowarOpis = itm(2).ToString.Trim
                        End Select
                    End If
                Next

                ' Document and elements are saved before the relation rows are written, so
                ' DokumentHaMag.ID is set when the relation SQL is built.
                JK_OPT_Sesja.Save()

                ' Braces are stripped and the rest split on commas, e.g. "{12, 15}" gives " 12"
                ' and " 15", each trimmed and parsed below.
                _LISTA_ID = _LISTA_ID.Replace("{", "").Replace("}", "")
                If _LISTA_ID.Trim <> "" Then
                    Dim Tablica_ID As String()
                    Tablica_ID = _LISTA_ID.Split(",")

                    For Each id As String In Tablica_ID
                        Dim pom_ID As Long
                        ' Entries that do not parse as whole numbers are skipped silently, while
                        ' the remaining ones are still linked.
                        If Not Long.TryParse(id.Trim, pom_ID) Then Continue For

                        ' Two rows per linked ID, one in each direction, each holding the type and
                        ' ID of both documents. The types are taken by subselects on CDN.TraNag at
                        ' insert time. Only parsed numbers are concatenated into the SQL.
                        Dim _SQL_requestPOM As String = "(SELECT TrN_TypDokumentu  FROM CDN.TraNag WHERE (TrN_TrNID = " & pom_ID & ")) ," & pom_ID & ",(SELECT TrN_TypDokumentu  FROM CDN.TraNag WHERE (TrN_TrNID = " & DokumentHaMag.ID & "))," & DokumentHaMag.ID & ",0"
                        Dim _SQL_requestPOM2 As String = "(SELECT TrN_TypDokumentu  FROM CDN.TraNag WHERE (TrN_TrNID = " & DokumentHaMag.ID & "))," & DokumentHaMag.ID & ",(SELECT TrN_TypDokumentu  FROM CDN.TraNag WHERE (TrN_TrNID = " & pom_ID & "))," & pom_ID & ",0"

                        JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Insert(" CDN.TraNagRelacje", "TrR_TrNTyp, TrR_TrNId, TrR_FaTyp, TrR_FaId, TrR_Flaga", _SQL_requestPOM, "TrR_TrRId", "TrR_TrRId", False, 0)
                        JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Insert(" CDN.TraNagRelacje", "TrR_TrNTyp, TrR_TrNId, TrR_FaTyp, TrR_FaId, TrR_Flaga", _SQL_requestPOM2, "TrR_TrRId", "TrR_TrRId", False, 0)
                    Next

                    ' The recipient is the operator who issued the first listed related document,
                    ' not this one. A first entry that is not a number gives 0: no mail.
                    WyslijPoczte(DokumentHaMag, Val(Tablica_ID(0)))
                End If

                Wylogowanie()

                _ReturnStr = Return_OK_Tekst("{""TrN_TrNID"":" & DokumentHaMag.ID & "}")
            Catch ex As Exception
                Wylogowanie()
                _ReturnStr = Return_Blad(ex.Message)
            End Try
        Else
            _ReturnStr = _Status
        End If

        Return _ReturnStr

    End Function

    ''' <summary>
    ''' Creates a new document from the header and element JSON, saves it, links it both ways to
    ''' each numeric ID in _LISTA_ID and mails the operator of the first linked document. Returns
    ''' the new ID and full number. Blank values are skipped, and keys are applied in JSON order.
    ''' </summary>
    Public Function dodaj_dokumentHA(_JSON_Nag As String, _JSON_Elem As String, _LISTA_ID As String, _Funkcja_Wolajaca As String) As String
        Dim _ReturnStr As String

        JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu(_Funkcja_Wolajaca & " (_JSON_Nag = " & _JSON_Nag & ") (_JSON_Elem = " & _JSON_Elem & ")", "", "Ścieżka do plików LOG")

        Dim _Status As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca)
        If _Status = _Odp_OK Then
            Try
                Dim DokumentyHaMag As CDNHlmn.DokumentyHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag")
                Dim pom_dane_z_JSON_Nag As ArrayList = dekoduj_dane(_JSON_Nag)

                ' AddNew gives the fresh document that every header key below writes into. Unlike
                ' zmien_dokumentHA, no TrN_TrNID key is read here.
                Dim DokumentHaMag As CDNHlmn.DokumentHaMag = DokumentyHaMag.AddNew

                For Each itm In pom_dane_z_JSON_Nag
                    If itm(2).ToString.Trim <> "" Then
                        Select Case itm(1).ToString.Trim.ToUpper
                            Case "TrN_Rodzaj".Trim.ToUpper
                                DokumentHaMag.Rodzaj = itm(2).ToString.Trim
                            Case "TrN_TypDokumentu".Trim.ToUpper
                                DokumentHaMag.TypDokumentu = itm(2).ToString.Trim
                            Case "TrN_FaID".Trim.ToUpper
                                DokumentHaMag.FaID = itm(2).ToString.Trim
                            Case "TrN_ZwrId".Trim.ToUpper
                                DokumentHaMag.ZwrID = itm(2).ToString.Trim
                            Case "DDf_Symbol".Trim.ToUpper
                                Dim Definicja = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Nieaktywna = 0 and DDf_Symbol='" + itm(2).ToString.Trim.Replace("'", "''") + "'")
                                CType(DokumentHaMag.Numerator, OP_KASBOLib.Numerator).DefinicjaDokumentu = Definicja
                            Case "DDf_Seria".Trim.ToUpper
                                CType(DokumentHaMag.Numerator, OP_KASBOLib.Numerator).Rejestr = itm(2).ToString.Trim
                            Case "TrN_Bufor".Trim.ToUpper
                                DokumentHaMag.Bufor = itm(2).ToString.Trim
                            Case "TrN_DataDok".Trim.ToUpper
                                DokumentHaMag.DataDok = itm(2).ToString.Trim
                            Case "TrN_DataOpe".Trim.ToUpper
                                DokumentHaMag.DataSprzedazy = itm(2).ToString.Trim
                            Case "TrN_DataWys".Trim.ToUpper
                                DokumentHaMag.DataWys = itm(2).ToString.Trim
                            Case "TrN_TypNB".Trim.ToUpper
                                If itm(2).ToString.Trim <> "" Then
                                    DokumentHaMag.TypNB = itm(2).ToString.Trim
                                End If

                            Case "TrN_FPlId".Trim.ToUpper
                                DokumentHaMag.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_FPlId=" & Long.Parse(itm(2).ToString.Trim))
                            Case "TrN_Termin".Trim.ToUpper
                                DokumentHaMag.Termin = itm(2).ToString.Trim
                            Case "TrN_PodID".Trim.ToUpper
                                DokumentHaMag.Podmiot = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("KnT_KnTID=" & Long.Parse(itm(2).ToString.Trim))
                            Case "TrN_OdbID".Trim.ToUpper
                                DokumentHaMag.Odbiorca = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("KnT_KnTID=" & Long.Parse(itm(2).ToString.Trim))
                            Case "TrN_MagZrdId".Trim.ToUpper
                                DokumentHaMag.MagazynZrodlowyID = itm(2).ToString.Trim
                            Case "TrN_MagDocId".Trim.ToUpper
                                DokumentHaMag.MagazynDocelowyID = itm(2).ToString.Trim
                            Case "TrN_Waluta".Trim.ToUpper
                                DokumentHaMag.WalutaSymbol = itm(2).ToString.Trim
                            Case "Trn_Opis".Trim.ToUpper
                                DokumentHaMag.Uwagi = itm(2).ToString.Trim
                            Case "Trn_OdbNazwa1".Trim.ToUpper
                                DokumentHaMag.OdbNazwa1 = itm(2).ToString.Trim
                            Case "Trn_OdbNazwa2".Trim.ToUpper
                                DokumentHaMag.OdbNazwa2 = itm(2).ToString.Trim
                            Case "Trn_OdbNazwa3".Trim.ToUpper
                                DokumentHaMag.OdbNazwa3 = itm(2).ToString.Trim
                            Case "Trn_OdbAdres_KodPocztowyZKreska".Trim.ToUpper
                                ' The recipient address parts are written into the document's
                                ' OdbAdres object one field at a time.
                                DokumentHaMag.OdbAdres.KodPocztowyZKreska = itm(2).ToString.Trim
                            Case "Trn_OdbAdres_Miasto".Trim.ToUpper
                                DokumentHaMag.OdbAdres.Miasto = itm(2).ToString.Trim
                            Case "Trn_OdbAdres_Ulica".Trim.ToUpper
                                DokumentHaMag.OdbAdres.Ulica = itm(2).ToString.Trim
                            Case "Trn_OdbAdres_NrDomu".Trim.ToUpper
                                DokumentHaMag.OdbAdres.NrDomu = itm(2).ToString.Trim
                            Case "Trn_OdbAdres_NrLokalu".Trim.ToUpper
                                DokumentHaMag.OdbAdres.NrLokalu = itm(2).ToString.Trim
                        End Select

                    End If

                Next

                Dim pom_dane_z_JSON_Elem As ArrayList = dekoduj_dane(_JSON_Elem)
                Dim pom_elementy As Object = DokumentHaMag.Elementy

                Dim pom_Element As CDNHlmn.ElementHaMag = Nothing

                For Each itm In pom_dane_z_JSON_Elem
                    If itm(2).ToString.Trim <> "" Then
                        ' The decimal-comma form is computed once per value, because the numeric
                        ' element fields below all need it.
                        Dim _Wartosc As String = itm(2).ToString.Trim.Replace(".", ",")
                        Select Case itm(1).ToString.Trim.ToUpper
                            Case "TrE_TwrID".Trim.ToUpper
                                ' Each TrE_TwrID appends a new element and makes it current for
                                ' the keys that follow. An element key before the first TrE_TwrID
                                ' throws into the Catch and the document is not saved.
                                pom_Element = pom_elementy.AddNew()

                                Dim pom_Artykul As CDNTwrb1.TowarClass = JK_OPT_Sesja.CreateObject("CDN.Towary").Item("Twr_TwRID = '" + itm(2).ToString.Trim.Replace("'", "''") + "'")
                                pom_Element.Towar = pom_Artykul
                            Case "TrE_IloscJM".Trim.ToUpper
                                pom_Element.IloscJM = _Wartosc
                            Case "TrE_ZwrId".Trim.ToUpper
                                ' The return ID is converted with CInt from the comma form. A
                                ' non-numeric value throws into the Catch.
                                pom_Element.ZwrID = CInt(_Wartosc)
                            Case "TrE_Jm".Trim.ToUpper
                                pom_Element.JM = itm(2).ToString.Trim
                            Case "TrE_CenaT".Trim.ToUpper
                                pom_Element.CenaT = _Wartosc
                            Case "TrE_CenaWWD".Trim.ToUpper
                                pom_Element.CenaWWD = _Wartosc
                            Case "TrE_Cena0WD".Trim.ToUpper
                                pom_Element.Cena0WD = _Wartosc
                            Case "TrE_Rabat".Trim.ToUpper
                                pom_Element.Rabat = _Wartosc
                            Case "TrE_TwrNazwa".Trim.ToUpper
                                pom_Element.TowarNazwa = itm(2).ToString.Trim
                            Case "TrE_TwrOpis".Trim.ToUpper
                                pom_Element.TowarOpis = itm(2).ToString.Trim
                        End Select
                    End If
                Next

                ' Nothing reaches the database until this Save. After it, the new ID and
                ' NumerPelny exist for the relation rows and the response.
                JK_OPT_Sesja.Save()

                _LISTA_ID = _LISTA_ID.Replace("{", "").Replace("}", "")
                If _LISTA_ID.Trim <> "" Then
                    Dim Tablica_ID As String()
                    Tablica_ID = _LISTA_ID.Split(",")

                    For Each id As String In Tablica_ID
                        Dim pom_ID As Long
                        If Not Long.TryParse(id.Trim, pom_ID) Then Continue For

                        Dim _SQL_requestPOM As String = "(SELECT TrN_TypDokumentu  FROM CDN.TraNag WHERE (TrN_TrNID = " & pom_ID & ")) ," & pom_ID & ",(SELECT TrN_TypDokumentu  FROM CDN.TraNag WHERE (TrN_TrNID = " & DokumentHaMag.ID & "))," & DokumentHaMag.ID & ",0"
                        Dim _SQL_requestPOM2 As String = "(SELECT TrN_TypDokumentu  FROM CDN.TraNag WHERE (TrN_TrNID = " & DokumentHaMag.ID & "))," & DokumentHaMag.ID & ",(SELECT TrN_TypDokumentu  FROM CDN.TraNag WHERE (TrN_TrNID = " & pom_ID & "))," & pom_ID & ",0"

                        JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Insert(" CDN.TraNagRelacje", "TrR_TrNTyp, TrR_TrNId, TrR_FaTyp, TrR_FaId, TrR_Flaga", _SQL_requestPOM, "TrR_TrRId", "TrR_TrRId", False, 0)
                        JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Insert(" CDN.TraNagRelacje", "TrR_TrNTyp, TrR_TrNId, TrR_FaTyp, TrR_FaId, TrR_Flaga", _SQL_requestPOM2, "TrR_TrRId", "TrR_TrRId", False, 0)
                    Next

                    ' The recipient is the operator who issued the first listed related document.
                    ' A first entry that is not a number gives 0: no mail.
                    WyslijPoczte(DokumentHaMag, Val(Tablica_ID(0)))
                End If

                Wylogowanie()

                ' The response carries both the numeric ID and NumerPelny. NumerPelny is placed
                ' inside JSON quotes as a string.
                _ReturnStr = Return_OK_Tekst("{""TrN_TrNID"":" & DokumentHaMag.ID & ",""TrN_NumerPelny"":""" & DokumentHaMag.NumerPelny & """}")
            Catch ex As Exception
                Wylogowanie()
                _ReturnStr = Return_Blad(ex.Message)
            End Try
        Else
            _ReturnStr = _Status
        End If

        Return _ReturnStr

    End Function

    Public Function dok_do_VAT(_TrN_TrNID As Integer, _Rejestr As String, _Funkcja_Wolajaca As String, _KEY As String) As String

        Return ""
    End Function

    Public Function srodek_trwaly_generuj_am(_SrTID As Integer, _poczOORok As Integer, _poczOOMiesiac As Integer, _dlugoscOO As Integer, _rokAM As Integer, _miesiacAM As Integer, _Funkcja_Wolajaca As String, _KEY As String) As String
        Return ""
    End Function

    Public Function srodek_trwaly_ksieguj_am_KPiR(_SrH_SrHID As Integer, _Funkcja_Wolajaca As String, _KEY As String) As String
        Return ""
    End Function

    Public Function ksieguj_HA_do_KH(_TypDok As Integer, _DataKs As Date, _TrN_TrNID As Integer, _SKN_SKNID As Integer, _Funkcja_Wolajaca As String, _KEY As String) As String
        Return ""
    End Function
    Public Function ksieguj_VAT_do_KH(_rejestr_Z_S As Integer, _DataKs As Date, _VaN_VaNId As Integer, _SKN_SKNID As Integer, _Funkcja_Wolajaca As String, _KEY As String) As String
        Return ""
    End Function

    Public Function ksieguj_do_KPiR(_TypDok As Integer, _dokID As Integer, _Funkcja_Wolajaca As String, _KEY As String) As String
        Return ""
    End Function

    Private Sub WyslijPoczte(dokumentHA As CDNHlmn.DokumentHaMag, _ID As Integer)
        ' Mail is sent only when the registry switch reads "TAK" after trimming and upper-casing.
        ' Any other value, such as "Nie", skips all the lookups.
        If JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Wysylac_Email <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK" Then
            Try
                ' Two steps: the issuing operator's ID comes from the document row, then that
                ' operator's address from CDN.Operatorzy. A missing row at either step means no
                ' mail.
                Dim pom_Tabela_email_Operatora As Data.DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("TrN_OpeZalID", "CDN.TraNag", "(TrN_TrNID = " & _ID & ")", "", False, 0)
                If pom_Tabela_email_Operatora.Rows.Count > 0 Then
                    Dim pom_Tabela As Data.DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("Ope_Email", "CDN.Operatorzy", "(Ope_OpeID = " & pom_Tabela_email_Operatora.Rows(0)("TrN_OpeZalID") & ")", "", True, 0)
                    If pom_Tabela.Rows.Count > 0 Then
                        If pom_Tabela.Rows(0)("Ope_Email").ToString.Trim <> "" Then
                            Dim pom_Email As String = pom_Tabela.Rows(0)("Ope_Email").ToString.Trim
                            Dim pom_Temat As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Temat_Email", False).ToString.Trim

                            pom_Temat = pom_Temat.Replace("@@TrN_NumerPelny@@", dokumentHA.NumerPelny)
                            ' The subject uses the document's Podmiot. A document with no Podmiot
                            ' throws here and the mail is dropped by the Catch.
                            pom_Temat = pom_Temat.Replace("@@Knt_Kod@@", dokumentHA.Podmiot.Akronim)
                            pom_Temat = pom_Temat.Replace("@@Knt_Nazwa1@@", dokumentHA.Podmiot.Nazwa1)

                            Dim pom_Wiadomosc As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Wiadomosc_Email", False).ToString.Trim

                            pom_Wiadomosc = pom_Wiadomosc.Replace("@@TrN_NumerPelny@@", dokumentHA.NumerPelny)
                            pom_Wiadomosc = pom_Wiadomosc.Replace("@@Knt_Kod@@", dokumentHA.Podmiot.Akronim)
                            pom_Wiadomosc = pom_Wiadomosc.Replace("@@Knt_Nazwa1@@", dokumentHA.Podmiot.Nazwa1)

                            ' All three parts must be non-blank, so an empty subject or body
                            ' template in the registry switches mailing off in practice.
                            If pom_Temat.Trim <> "" And pom_Wiadomosc.Trim <> "" And pom_Email.Trim <> "" Then
                                ' The same registry address is passed in both the first and the
                                ' third argument of JK_Wyslij_PoczteSMTP.
                                JK_Bibliotekax_4.Module_JK_Poczta.JK_Wyslij_PoczteSMTP(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("SMTP_eMail", False).ToString.Trim,
                                                                                       pom_Email,
                                                                                       JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("SMTP_eMail", False).ToString.Trim,
                                                                                       pom_Temat,
                                                                                       pom_Wiadomosc,
                                                                                       False, False, Nothing, False)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try

        End If
    End Sub


End Module
