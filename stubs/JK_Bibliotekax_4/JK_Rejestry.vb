' Replacement of the maker's library JK_Bibliotekax_4: settings in the registry of the current user.
Imports Microsoft.Win32

Namespace JK_Bibliotekax_4
    Public Module JK_Rejestry
        Private Const Klucz As String = "Software\JK_Optima_Cron"

        ' The second argument of the callers is accepted and not used.
        Public Function Rejestr_Odczytaj(_Nazwa As String, Optional _Opcja As Boolean = True) As String
            Using k As RegistryKey = Registry.CurrentUser.CreateSubKey(Klucz)
                Dim w As Object = k.GetValue(_Nazwa)
                Return If(w Is Nothing, "", w.ToString)
            End Using
        End Function

        Public Sub Rejestr_Zapisz(_Nazwa As String, _Wartosc As Object)
            Using k As RegistryKey = Registry.CurrentUser.CreateSubKey(Klucz)
                k.SetValue(_Nazwa, If(_Wartosc Is Nothing, "", _Wartosc.ToString))
            End Using
        End Sub

        Public Function Rejestr_Czy_jest(_Nazwa As String) As Boolean
            Using k As RegistryKey = Registry.CurrentUser.CreateSubKey(Klucz)
                Return k.GetValue(_Nazwa) IsNot Nothing
            End Using
        End Function

        Public Function Rejestr_Odczytaj_Sciezka_Optima() As String
            Return Rejestr_Odczytaj("Sciezka_Optima")
        End Function
    End Module
End Namespace
