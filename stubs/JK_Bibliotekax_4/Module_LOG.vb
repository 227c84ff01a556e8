' Replacement of the maker's library JK_Bibliotekax_4: the day's log file and the reporting of errors.
Imports System.IO

Namespace JK_Bibliotekax_4
    Public Module Module_LOG
        Private _Sciezka_LOG As String = ""
        Friend _Forma As Form_Pusta

        Public Sub LOG_Ustaw_Sciezke_Do_Pliku(_Sciezka As String)
            _Sciezka_LOG = _Sciezka
        End Sub

        ' Appends "timestamp text" to the file (default: yyyy-MM-dd.log) in the folder of the setting, else of LOG_Ustaw_Sciezke_Do_Pliku.
        Public Sub LOG_Zapisz_do_LOGu(_Tekst As String, Optional _Plik As String = "", Optional _Ustawienie As String = "")
            Try
                Dim folder As String = If(_Ustawienie <> "", Rejestr_Odczytaj(_Ustawienie), "")
                If folder.Trim = "" Then folder = _Sciezka_LOG
                If folder.Trim = "" Then folder = AppDomain.CurrentDomain.BaseDirectory
                If _Plik.Trim = "" Then _Plik = Format(Now, "yyyy-MM-dd") & ".log"
                ' Outside Windows a folder such as C:\JK_Optima_Cron\LOG is the same path from the root.
                If Path.DirectorySeparatorChar = "/"c Then folder = Text.RegularExpressions.Regex.Replace(folder, "^[A-Za-z]:", "").Replace("\", "/")
                Directory.CreateDirectory(folder)
                File.AppendAllText(Path.Combine(folder, _Plik), Format(Now, "yyyy-MM-dd HH:mm:ss") & " " & _Tekst & vbCrLf)
            Catch
            End Try
        End Sub

        ' An error goes to the log, to the status label when _Bledy_Do_Statusu, to a message box when _Bledy_Do_Komunikatu.
        Friend Sub Zglos_Blad(_Tekst As String)
            LOG_Zapisz_do_LOGu(_Tekst)
            Try
                If _Bledy_Do_Statusu AndAlso _Forma IsNot Nothing Then _Forma.TSL_Status.Text = _Tekst
                If _Bledy_Do_Komunikatu Then MessageBox.Show(_Tekst, "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch
            End Try
        End Sub

        Public Sub oo()
            If Err.Number <> 0 Then Zglos_Blad("Błąd: " & Err.Description)
        End Sub

        Public Sub Form_Status_Dodaj_Opis(_Opis As String)
            If _Opis.StartsWith("#") AndAlso _Opis.Length > 1 Then _Opis = _Opis.Substring(2)
            LOG_Zapisz_do_LOGu(_Opis)
            If _Forma IsNot Nothing Then _Forma.TSL_Status.Text = _Opis
        End Sub
    End Module
End Namespace
