' Replacement of the maker's library JK_Bibliotekax_4: small helper functions, memory, message box and mail.
Imports System.Net.Mail
Imports System.Text

Namespace JK_Bibliotekax_4
    Public Module Module_JK_Funkcje
        ' Plain reversible encoding of stored secrets (Base64 of UTF-8): encodes by default, decodes with _Koduj False. It hides nothing.
        Public Function JK_Kr(_Tekst As String, Optional _Koduj As Boolean = True, Optional _Klucz As String = "") As String
            If _Koduj Then Return Convert.ToBase64String(Encoding.UTF8.GetBytes(_Tekst))
            Try
                Return Encoding.UTF8.GetString(Convert.FromBase64String(_Tekst))
            Catch
                Return _Tekst
            End Try
        End Function

        Public Function JK_LastChar(_Tekst As String, _Znak As String) As String
            Return If(_Tekst.EndsWith(_Znak), _Tekst, _Tekst & _Znak)
        End Function

        Public Function JK_Null(_Wartosc As Object, _Domyslna As Object) As Object
            Return If(_Wartosc Is Nothing OrElse IsDBNull(_Wartosc), _Domyslna, _Wartosc)
        End Function

        Public Function JK_MIN(_A As Double, _B As Double) As Double
            Return Math.Min(_A, _B)
        End Function

        ' The text followed by the separator, or "" for an empty text.
        Public Function JK_Czy_Puste(_Tekst As String, _Separator As String) As String
            Return If(_Tekst = "", "", _Tekst & _Separator)
        End Function
    End Module

    Public Module JK_Reduktor_Pamieci
        Public Sub JK_Redukuj_Pamiec()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Sub
    End Module

    Public Module JK_Funkcje_Graficzne
        Public Enum _Tlo
            Czerwone
        End Enum
        Public Enum _Ikona
            Wykrzyknik
        End Enum

        Public Sub JK_Komunikat(_Tlo_Komunikatu As _Tlo, _Ikona_Komunikatu As _Ikona, _Tytul As String, _Tekst As String, _Dodatkowy As String)
            ' A window of the kind's colour with the text in a read-only box, so that a long result can be read and copied.
            Using _Okno As New Form With {.Text = _Tytul, .BackColor = Color.MistyRose, .Icon = SystemIcons.Exclamation, .Size = New Size(600, 300), .StartPosition = FormStartPosition.CenterScreen}
                Dim _OK As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
                _Okno.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Text = _Tekst & If(_Dodatkowy <> "", vbCrLf & _Dodatkowy, "")})
                _Okno.Controls.Add(_OK)
                _Okno.AcceptButton = _OK
                _Okno.ShowDialog()
            End Using
        End Sub
    End Module

    Public Module Module_JK_Poczta
        ' Sends through the SMTP_* settings; never throws: False and a log line (and a message box when _Komunikat_Bledu) on an error.
        ' _Potwierdzenie and _Zalaczniki are not used (the only caller passes False and Nothing).
        Public Function JK_Wyslij_PoczteSMTP(_Od As String, _Do As String, _Odpowiedz_Do As String, _Temat As String, _Tresc As String,
                                             _Czy_HTML As Boolean, _Potwierdzenie As Boolean, _Zalaczniki As Object, _Komunikat_Bledu As Boolean) As Boolean
            Try
                Using m As New MailMessage(_Od, _Do, _Temat, _Tresc), smtp As New SmtpClient(Rejestr_Odczytaj("SMTP_Serwer"), CInt(Rejestr_Odczytaj("SMTP_Port")))
                    If _Odpowiedz_Do <> "" Then m.ReplyToList.Add(_Odpowiedz_Do)
                    m.IsBodyHtml = _Czy_HTML
                    smtp.EnableSsl = Rejestr_Odczytaj("SMTP_SSL").Trim.ToUpper = "TAK"
                    If Rejestr_Odczytaj("SMTP_Uzytkownik") <> "" Then smtp.Credentials = New Net.NetworkCredential(Rejestr_Odczytaj("SMTP_Uzytkownik"), JK_Kr(Rejestr_Odczytaj("SMTP_Haslo"), False))
                    smtp.Send(m)
                End Using
                Return True
            Catch ex As Exception
                LOG_Zapisz_do_LOGu("Błąd wysyłki poczty do " & _Do & ": " & ex.Message)
                If _Komunikat_Bledu Then MessageBox.Show(ex.Message, "Poczta", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
        End Function
    End Module
End Namespace
