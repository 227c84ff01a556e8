' Logs in to the CDNBase Application and supplies customer objects to callers.
' JK_OPT_Wielofirmowosc fills a form's database combo box based on _Licencja_WersjaNr, and
' JK_CDN_LogowanieAutomatyczne logs in to the database named by that combo box or by the registry,
' storing the result in JK_OPT_Login. The customer functions open sessions from JK_OPT_Login, so a
' successful login must come first. Wylogowanie clears the login, the application object and the
' cached !NIEOKREŚLONY! customer. opc tests single bits of the same license number.
Imports CDNBase
Imports System.Net.Json
Imports JK_Bibliotekax_4

Module Module_OPT
    ''' <summary>
    ''' Cached !NIEOKREŚLONY! customer object shared by every JK_OPT_Uzyj_KNT_Nieokreslony call
    ''' until Wylogowanie sets it back to Nothing.
    ''' </summary>
    Public JK_OPT_Nieokreslony = Nothing
    ''' <summary>
    ''' Created when the module loads and replaced by a new instance on each
    ''' JK_CDN_LogowanieAutomatyczne call, so settings such as HASPServerCommandLine apply only to
    ''' the login that follows them.
    ''' </summary>
    Public JK_OPT_Application As New CDNBase.Application
    ''' <summary>
    ''' Holds the object returned by Application.Login; both customer functions call CreateSession
    ''' on it, so it must be set before they run.
    ''' </summary>
    Public JK_OPT_Login
    Public JK_OPT_Sesja


    '------------------------------------------------------------
    'region - Subroutine :   Wielofirmowość
    '------------------------------------------------------------
    Public Sub JK_OPT_Wielofirmowosc(_Form)
        ' _Form is late-bound, so every member used below is resolved at run time and a form
        ' without these controls fails into the Catch.
        Dim _Progress As New JK_Progress
        Try
            ' Three license cases follow: 1 or less gives a single fixed database, 2 to 998 gives
            ' a counted list, and 999 gives every active database.
            _Form.ComboBox_Bazy_Wielofirmowosc.Enabled = (_Licencja_WersjaNr > 1)
            If _Licencja_WersjaNr <= 1 Then
                _Form.ComboBox_Bazy_Wielofirmowosc.Items.Add(_Serwer_Baza_Akronim)
                _Form.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = 0
            End If
            If _Licencja_WersjaNr > 1 Then
                _Form.TS_Srodkowy.Visible = True
                ' The button is read back as Items(0), so TS_Srodkowy is expected to be empty
                ' before this call.
                _Form.TS_Srodkowy.Items.Add("", My.Resources.Resources.KONFIGURACJA_16x16)
                Dim TS_Srodkowy_Button As New System.Windows.Forms.ToolStripButton
                TS_Srodkowy_Button = _Form.TS_Srodkowy.Items(0)
                AddHandler TS_Srodkowy_Button.Click, AddressOf JK_Licencje_Baz
                _Form.TS_Srodkowy.Items(0).Name = "Konfig"
            End If
            If ((_Licencja_WersjaNr > 1) And (_Licencja_WersjaNr < 999)) Then
                JK_Progres_Pokaz_Center_Form(_Form, _Progress)
                Dim _Baza_Lista As DataTable
                ' Only active databases are read, sorted by Baz_Nazwa, so the cut-off below keeps
                ' the first ones alphabetically.
                _Baza_Lista = Tabela_Select("Baz_Nazwa, Baz_NazwaBazy", "CDN.Bazy", "(Baz_Nieaktywna = 0)", "Baz_Nazwa")
                ' DoEvents keeps the form repainting while the database list is read and checked
                ' one row at a time under the progress window.
                _Form.Application.DoEvents()
                Dim _Licznik As Integer = 0
                For Each _Baza As DataRow In _Baza_Lista.Rows
                    _Form.Application.DoEvents()
                    ' Only databases for which Sprawdz_Licencje_Bazy returns False are listed and
                    ' counted.
                    If Not Sprawdz_Licencje_Bazy(_Baza("Baz_NazwaBazy"), True) Then
                        _Form.Application.DoEvents()
                        _Licznik = _Licznik + 1
                        ' Entries are stored as "Baz_Nazwa;Baz_NazwaBazy"; the login splits on ";"
                        ' and uses only the first part.
                        _Form.ComboBox_Bazy_Wielofirmowosc.Items.Add(_Baza("Baz_Nazwa") & ";" & _Baza("Baz_NazwaBazy"))
                        ' The license number caps the list length: with _Licencja_WersjaNr = 3,
                        ' the loop stops after the third database that passes the check.
                        If _Licencja_WersjaNr <= _Licznik Then Exit For
                    End If
                Next
                _Form.Application.DoEvents()
                Sprawdz_Licencje_Bazy(_Serwer_Baza, True)
                _Form.Application.DoEvents()
                If _Form.ComboBox_Bazy_Wielofirmowosc.Items.Count > 0 Then _Form.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = 0
                JK_Progres_Ukryj(_Progress)
            End If
            ' Here there is no license check and no count limit, and no progress window is shown.
            If _Licencja_WersjaNr = 999 Then
                _Form.Application.DoEvents()
                Dim _Baza_Lista As DataTable
                _Baza_Lista = Tabela_Select("Baz_Nazwa, Baz_NazwaBazy", "CDN.Bazy", "(Baz_Nieaktywna = 0)", "Baz_Nazwa")
                For Each _Baza As DataRow In _Baza_Lista.Rows
                    _Form.Application.DoEvents()
                    _Form.ComboBox_Bazy_Wielofirmowosc.Items.Add(_Baza("Baz_Nazwa") & ";" & _Baza("Baz_NazwaBazy"))
                    _Form.Application.DoEvents()
                Next
                If _Form.ComboBox_Bazy_Wielofirmowosc.Items.Count > 0 Then _Form.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = 0
            End If
        Catch ex As Exception
            ' An exception leaves the combo box with whatever entries were added before the
            ' failure; only the progress window is hidden here.
            oo()
            JK_Progres_Ukryj(_Progress)
        End Try
    End Sub
    '------------------------------------------------------------
    'end region - Subroutine :   Wielofirmowość
    '------------------------------------------------------------


    '------------------------------------------------------------
    'region - Subroutine : Licencje Baz
    '------------------------------------------------------------
    Public Sub JK_Licencje_Baz()
        Dim _Form As New JK_Form_Licencje_Baz
        _Form.ShowDialog()
    End Sub

    Public Function opc(_Numer_Opcji As Integer) As Boolean
        ' Example: _Licencja_WersjaNr = 5 gives "101", which is padded to "00000000000000000101".
        ' Option 1 reads position 20 ("1", True), option 2 reads position 19 ("0", False) and
        ' option 3 reads position 18 ("1", True), so option n is binary bit n-1. The number must
        ' fit in 20 binary digits, or Space receives a negative count.
        Dim _System_binarny = Convert.ToString(_Licencja_WersjaNr, 2)
        Dim _System_binarny_Dopelnienie As String = Space(20 - _System_binarny.Length).Replace(" ", "0") & _System_binarny
        Return IIf(Mid(_System_binarny_Dopelnienie, 21 - _Numer_Opcji, 1) = 1, True, False)
    End Function

    ''' <summary>
    ''' Returns True only if a Login call completes and HASPErrorDesc is empty afterwards; every
    ''' failure is written to the status form instead of being thrown.
    ''' </summary>
    Public Function JK_CDN_LogowanieAutomatyczne(_Moduly As String, _ComboBox_Bazy_Wielofirmowosc As System.Windows.Forms.ComboBox) As Boolean
        Dim Czy_Zalogowac_do_Optimy As Boolean = False
        Form_Status_Dodaj_Opis("Rozpoczynam logowanie do Optimy...")
        Try
            Dim _Opt_Konsultant As String = Rejestr_Odczytaj("Nakladka_Operator")
            ' The stored password is passed through JK_Kr before use; the operator name is used
            ' exactly as stored.
            Dim _Opt_Haslo As String = JK_Kr(Rejestr_Odczytaj("Nakladka_Haslo"))
            Dim _ComboBox_Bazy_Wielofirmowosc_Nazwa_logowania As String = ""
            If _Licencja_WersjaNr > 1 Then
                If Not IsNothing(_ComboBox_Bazy_Wielofirmowosc) Then
                    ' A combo box entry without ";" yields itself as element 0, so single names
                    ' work here as well.
                    Dim _Tablica_Baza As String() = _ComboBox_Bazy_Wielofirmowosc.Text.Split(";")
                    _ComboBox_Bazy_Wielofirmowosc_Nazwa_logowania = _Tablica_Baza(0)
                Else
                    _ComboBox_Bazy_Wielofirmowosc_Nazwa_logowania = Rejestr_Odczytaj("Serwer_Baza_Akronim")
                End If
            Else
                _ComboBox_Bazy_Wielofirmowosc_Nazwa_logowania = Rejestr_Odczytaj("Serwer_Baza_Akronim")
            End If
            Rejestr_Odczytaj_Sciezka_Optima()

            ' The working directory is set to the registry path before the new Application
            ' instance is created just below.
            System.Environment.CurrentDirectory = Rejestr_Odczytaj_Sciezka_Optima()
            My.Computer.FileSystem.CurrentDirectory = Rejestr_Odczytaj_Sciezka_Optima()

            JK_OPT_Application = New CDNBase.Application
            If Rejestr_Czy_jest("Serwer_HASP") Then
                Dim _Serwer_HASP As String = Rejestr_Odczytaj("Serwer_HASP").ToString().Trim
                If _Serwer_HASP <> "" Then JK_OPT_Application.HASPServerCommandLine = _Serwer_HASP
            End If
            'wprowadzenie parametru globalnego wymaganych modułów Optimy
            If Not Rejestr_Czy_jest("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>") Then
                If _Moduly.Trim <> "" Then
                    Rejestr_Zapisz("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", _Moduly)
                Else
                    Rejestr_Zapisz("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", "")
                End If
            End If
            Try
                If Rejestr_Odczytaj("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>").ToString().Trim <> "" Then
                    ' Codes are upper-cased and split on ";". Unknown codes and empty parts are
                    ' ignored by the Select Case.
                    Dim _Moduly_tablica As String() = Rejestr_Odczytaj("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>").ToString().Trim().ToUpper.Split(";")
                    Dim _PK As Boolean = False
                    Dim _KH As Boolean = False
                    Dim _ST As Boolean = False
                    Dim _FA As Boolean = False
                    Dim _MAG As Boolean = False
                    Dim _PKB As Boolean = False
                    Dim _PKP As Boolean = False
                    Dim _ANL As Boolean = False
                    Dim _CRM As Boolean = False
                    Dim _CRMP As Boolean = False
                    Dim _KHP As Boolean = False
                    Dim _DET As Boolean = False
                    Dim _BIU As Boolean = False
                    Dim _SRW As Boolean = False
                    Dim _OBD As Boolean = False
                    Dim _KB As Boolean = False
                    Dim _KBP As Boolean = False
                    Dim _HAP As Boolean = False
                    For Each _Modul As String In _Moduly_tablica
                        Select Case _Modul
                            ' The mapping is not by name: "KP" sets _PK, "PK" sets _PKB and "PK+"
                            ' sets _PKP, while both "MAG" and "HA" set _MAG.
                            Case "KP" : _PK = True
                            Case "KH" : _KH = True
                            Case "ST" : _ST = True
                            Case "FA" : _FA = True
                            Case "MAG", "HA" : _MAG = True
                            Case "PK" : _PKB = True
                            Case "PK+" : _PKP = True
                            Case "ANL" : _ANL = True
                            Case "CRM" : _CRM = True
                            Case "CRM+" : _CRMP = True
                            Case "KH+" : _KHP = True
                            Case "DET" : _DET = True
                            Case "BIU" : _BIU = True
                            Case "SRW" : _SRW = True
                            Case "OBD" : _OBD = True
                            Case "KB" : _KB = True
                            Case "KB+" : _KBP = True
                            Case "HA+" : _HAP = True
                        End Select
                    Next
                    ' Login takes these flags by position, so their order here must match the
                    ' order Login expects.
                    JK_OPT_Login = JK_OPT_Application.Login(_Opt_Konsultant, _Opt_Haslo, _ComboBox_Bazy_Wielofirmowosc_Nazwa_logowania, _PK,
                                                            _KH, _KHP, _ST, _FA, _MAG, _PKB, _PKP, _CRM, _ANL, _DET, _BIU, _SRW, _OBD, _KB, _KBP, _HAP, _CRMP)
                Else
                    JK_OPT_Login = JK_OPT_Application.Login(_Opt_Konsultant, _Opt_Haslo, _ComboBox_Bazy_Wielofirmowosc_Nazwa_logowania)
                End If
            Catch ex As Exception
                ' A Login with module flags that throws is retried without flags. If the retry
                ' throws too, the outer Catch reports it and the function returns False.
                If Not IsNothing(ex.InnerException) Then
                    Form_Status_Dodaj_Opis("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message)
                Else
                    Form_Status_Dodaj_Opis("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbCrLf & ex.Message)
                End If
                JK_OPT_Login = JK_OPT_Application.Login(_Opt_Konsultant, _Opt_Haslo, _ComboBox_Bazy_Wielofirmowosc_Nazwa_logowania)
            End Try
            ' Success is decided by HASPErrorDesc rather than by the Login call, so a login that
            ' does not throw can still return False.
            If JK_OPT_Application.HASPErrorDesc.Trim <> "" Then
                Form_Status_Dodaj_Opis("#CHASPError (sprawdź w konfiguracji aplikacji ustawienia wymaganych modułów): " & JK_OPT_Application.HASPErrorDesc.Trim)
            Else
                Czy_Zalogowac_do_Optimy = True
                Form_Status_Dodaj_Opis("Logowanie do Optimy poprawne.")
            End If
        Catch ex As Exception
            Form_Status_Dodaj_Opis("#CBłąd logowania do Optimy! " & vbCrLf & ex.Message)
        End Try
        Return Czy_Zalogowac_do_Optimy
    End Function


    '------------------------------------------------------------
    'region - Subroutine : Wylogowanie
    '------------------------------------------------------------
    Public Sub Wylogowanie()
        ' Exceptions are swallowed so logout never throws. The next login creates a fresh
        ' Application, and the !NIEOKREŚLONY! customer of this login is not reused.
        Try
            JK_OPT_Nieokreslony = Nothing
            JK_OPT_Login = Nothing
            JK_OPT_Application.UnlockApp()
            JK_OPT_Application = Nothing
        Catch ex As Exception
        End Try
    End Sub


    '------------------------------------------------------------
    'region - Subroutine : Użyj kontrahenta: !NIEOKREŚLONY!
    '------------------------------------------------------------
    Public Function JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe As Boolean, _Dodatkowe As String, _NIP As String, _Nazwa As String, _KodPocztowy As String, _Miasto As String, _Ulica As String)
        ' The !NIEOKREŚLONY! customer is loaded once per login and cached. Every later call
        ' before Wylogowanie returns the same object.
        If IsNothing(JK_OPT_Nieokreslony) Then
            ' The session opened here is used only to load the customer, and nothing is saved in
            ' it; edits below stay on the cached object.
            Dim _Sesja = JK_OPT_Login.CreateSession
            JK_OPT_Nieokreslony = _Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")
        End If
        Dim Net_Kontrahent As Object = JK_OPT_Nieokreslony
        With Net_Kontrahent
            ' Spaces and hyphens are removed, so "123-456-78 90" becomes "1234567890".
            .NipE = _NIP.Replace(" ", "").Replace("-", "").Trim()
            ' The name is split into 50-character parts: a 120-character name gives Nazwa1 = 1–50,
            ' Nazwa2 = 51–100 and Nazwa3 = 101–120, while anything past character 150 is dropped.
            ' Mid returns "" for parts beyond the end.
            .Nazwa1 = Mid(_Nazwa.Trim, 1, 50)
            .Nazwa2 = Mid(_Nazwa.Trim, 51, 50)
            .Nazwa3 = Mid(_Nazwa.Trim, 101, 50)
            ' Either the free-form Dodatkowe address or the street, postcode and city fields are
            ' set, never both.
            If _czy_Dodatkowe Then
                .Adres.Dodatkowe = _Dodatkowe.Trim()
            Else
                .Adres.Ulica = _Ulica.Trim()
                .Adres.KodPocztowyZKreska = _KodPocztowy.Trim()
                .Adres.Miasto = _Miasto.Trim()
            End If
        End With
        ' The same cached object is returned each time, so every call overwrites the NIP, name and
        ' address seen by earlier callers.
        Return Net_Kontrahent
    End Function
    '------------------------------------------------------------
    'end region - Subroutine : Użyj kontrahenta: !NIEOKREŚLONY!
    '------------------------------------------------------------


    '------------------------------------------------------------
    'region - Subroutine : Dodaj kontrahenta
    '------------------------------------------------------------
    Public Function JK_OPT_Dodaj_KNT(_czy_Nieokreslony As Boolean, _czy_Dodatkowe As Boolean, _Dodatkowe As String, _NIP As String, _Nazwa As String, _KodPocztowy As String, _Miasto As String, _Ulica As String)
        Dim Net_Kontrahent As Object
        ' Callers that request the placeholder skip the lookup and validation that follow.
        If _czy_Nieokreslony Then
            Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!")
            Net_Kontrahent = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
            Return Net_Kontrahent
        End If
        Dim _NIP_OK = _NIP.Replace(" ", "").Replace("-", "").Trim()
        If _NIP_OK <> "" Then
            Try
                Dim _Sesja = JK_OPT_Login.CreateSession
                Dim Net_KontrahenciModule = _Sesja.CreateObject("CDN.Kontrahenci")
                Net_Kontrahent = Net_KontrahenciModule.addNew
                ' A result of 0 from SprawdzNIP is treated as an invalid NIP and sends the call to
                ' the placeholder customer.
                Dim Wynik_SprawdzNip = Net_Kontrahent.NumerNIP.SprawdzNIP("", _NIP_OK)
                If Wynik_SprawdzNip = 0 Then
                    Form_Status_Dodaj_Opis("#PBłędny NIP: " & _NIP_OK & " !|Akronimem kontrahenta będzie: !NIEOKREŚLONY!")
                    _NIP_OK = ""
                    Net_Kontrahent = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
                    Return Net_Kontrahent
                End If
                With Net_Kontrahent
                    ' The cleaned NIP becomes the acronym, which is also the key used to reload
                    ' the record after saving.
                    .Akronim = _NIP_OK
                    .NipE = _NIP_OK
                    .Finalny = 0
                    .Nazwa1 = Mid(_Nazwa.Trim, 1, 50)
                    .Nazwa2 = Mid(_Nazwa.Trim, 51, 50)
                    .Nazwa3 = Mid(_Nazwa.Trim, 101, 50)
                    If _czy_Dodatkowe Then
                        .Adres.Dodatkowe = _Dodatkowe.Trim()
                    Else
                        .Adres.Ulica = _Ulica.Trim()
                        .Adres.KodPocztowyZKreska = _KodPocztowy.Trim()
                        .Adres.Miasto = _Miasto.Trim()
                    End If
                    _Sesja.Save()
                    Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & _Nazwa.Trim & " , NIP: " & _NIP_OK)
                    ' The record is reloaded by Knt_Kod from the saved data rather than returned
                    ' as the object that was just added.
                    Net_Kontrahent = _Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & Net_Kontrahent.Akronim & "'")
                    Return Net_Kontrahent
                End With
            Catch ex As Exception
                Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & _Nazwa.Trim & " , NIP: " & _NIP_OK & "|Użyję kontrahenta: !NIEOKREŚLONY!")
                Net_Kontrahent = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
                Return Net_Kontrahent
            End Try
        Else
            ' A NIP that is empty after removing spaces and hyphens never reaches CDN.Kontrahenci
            ' and goes straight to the placeholder.
            Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta (brak NIP-u): " & _Nazwa.Trim & "|Użyję kontrahenta: !NIEOKREŚLONY!")
            Net_Kontrahent = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
            Return Net_Kontrahent
        End If
    End Function
    '------------------------------------------------------------
    'end region - Subroutine : Dodaj kontrahenta
    '------------------------------------------------------------
End Module
