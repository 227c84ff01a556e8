' Replacement of the maker's library JK_Bibliotekax_4: the connection and the table routines (through the MariaDB shim).
Imports SqlServer_MariaDB

Namespace JK_Bibliotekax_4
    Public Module Module_JK_Tabele

        ' Writes the first-run defaults, opens the database once, remembers the form; form.Tag False when it cannot be opened.
        Public Sub Ustal_Connection(_Form As Form_Pusta, Optional _Opcja As Boolean = False, Optional _Moduly As String = "")
            _Forma = _Form
            Dim domyslne(,) As String = {{"Serwer_Polaczenie", "Server=127.0.0.1;Port=3307;Database=dbo;User ID=optima;Password=optima;Character Set=utf8mb4;AllowUserVariables=True"},
                {"Serwer_Baza_Akronim", "CDN_Firma"}, {"Nakladka_Operator", "ADMIN"}, {"Nakladka_Haslo", JK_Kr("")},
                {"Sciezka_Optima", AppDomain.CurrentDomain.BaseDirectory}, {"SMTP_Serwer", "127.0.0.1"}, {"SMTP_Port", "2525"},
                {"SMTP_Uzytkownik", ""}, {"SMTP_Haslo", JK_Kr("")}, {"SMTP_SSL", "Nie"}, {"SMTP_eMail", "cron@localhost"}}
            For i As Integer = 0 To domyslne.GetUpperBound(0)
                If Not Rejestr_Czy_jest(domyslne(i, 0)) Then Rejestr_Zapisz(domyslne(i, 0), domyslne(i, 1))
            Next
            _Serwer_Baza_Akronim = Rejestr_Odczytaj("Serwer_Baza_Akronim")
            Try
                Using cn = Szim_TSQL.Otworz(Rejestr_Odczytaj("Serwer_Polaczenie"))
                    _Serwer_Baza = cn.Database
                End Using
                _Form.Tag = True
            Catch ex As Exception
                Zglos_Blad("Błąd połączenia z bazą danych: " & ex.Message)
                _Form.Tag = False
            End Try
        End Sub

        ' SELECT fields FROM table [WHERE where] [ORDER BY order]; empty table on an error. The configuration database is the same one here.
        Public Function Tabela_Select(_Pola As String, _Tabela As String, _Where As String, Optional _Order As String = "", Optional _Baza_Konfiguracyjna As Boolean = False, Optional _Timeout As Integer = 0) As DataTable
            Dim sql As String = "SELECT " & _Pola & " FROM " & _Tabela
            If _Where.Trim <> "" Then sql &= " WHERE " & _Where
            If _Order.Trim <> "" Then sql &= " ORDER BY " & _Order
            Try
                Using cn = Szim_TSQL.Otworz(Rejestr_Odczytaj("Serwer_Polaczenie"))
                    Return Szim_TSQL.Wybierz(cn, sql)
                End Using
            Catch ex As Exception
                Zglos_Blad("Błąd SQL: " & ex.Message & " [" & sql & "]")
                Return New DataTable
            End Try
        End Function

        ' Returns the new identity (0 on an error).
        Public Function Tabela_Insert(_Tabela As String, _Kolumny As String, _Wartosci As String, _Kolumna_ID As String, Optional _Kolumna_Zwracana As String = "", Optional _Baza_Konfiguracyjna As Boolean = False, Optional _Timeout As Integer = 0) As Integer
            Return CInt(Wykonaj_Sql("INSERT INTO " & _Tabela & " (" & _Kolumny & ") VALUES (" & _Wartosci & ")", 0))
        End Function

        Public Function Tabela_WykonajPolecenie(_Sql As String, Optional _Baza_Konfiguracyjna As Boolean = False, Optional _Timeout As Integer = 0) As Boolean
            Return Wykonaj_Sql(_Sql, Nothing) IsNot Nothing
        End Function

        Private Function Wykonaj_Sql(sql As String, _Przy_Bledzie As Object) As Object
            Try
                Using cn = Szim_TSQL.Otworz(Rejestr_Odczytaj("Serwer_Polaczenie"))
                    Return If(Szim_TSQL.Wykonaj(cn, sql), 0)
                End Using
            Catch ex As Exception
                Zglos_Blad("Błąd SQL: " & ex.Message & " [" & sql & "]")
                Return _Przy_Bledzie
            End Try
        End Function
    End Module
End Namespace
