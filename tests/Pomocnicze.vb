Imports System.Reflection
Imports Xunit
Imports JK_Optima_Cron

''' <summary>All tests share one database, one registry and the program's one Form1: they run one at a time.</summary>
<CollectionDefinition("JK", DisableParallelization:=True)>
Public Class Kolekcja_JK
    Implements ICollectionFixture(Of Rejestr_Programu)
End Class

''' <summary>The program's registry key as the run found it: copied and set aside before the first test, so that the program
''' registers its defaults as on a first start; written back after the last.</summary>
Public Class Rejestr_Programu
    Implements IDisposable
    Private Const Klucz As String = "Software\JK_Optima_Cron"
    Private ReadOnly _Wartosci As New Dictionary(Of String, (Wartosc As Object, Rodzaj As Microsoft.Win32.RegistryValueKind))

    Public Sub New()
        Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Klucz)
            For Each _Nazwa As String In k.GetValueNames
                _Wartosci(_Nazwa) = (k.GetValue(_Nazwa), k.GetValueKind(_Nazwa))
                k.DeleteValue(_Nazwa)
            Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Klucz)
            For Each _Nazwa As String In k.GetValueNames.Where(Function(n) Not _Wartosci.ContainsKey(n))
                k.DeleteValue(_Nazwa)
            Next
            For Each _Wartosc In _Wartosci
                k.SetValue(_Wartosc.Key, _Wartosc.Value.Wartosc, _Wartosc.Value.Rodzaj)
            Next
        End Using
    End Sub
End Class

Public Module Pomocnicze
    Public ReadOnly Katalog_Projektu As String = Szukaj_Katalogu()
    Private _Uslugi As Boolean = False

    Private Function Szukaj_Katalogu() As String
        Dim _Katalog As String = AppDomain.CurrentDomain.BaseDirectory
        While Not IO.File.Exists(IO.Path.Combine(_Katalog, "JKOptimaCron.sln"))
            _Katalog = IO.Path.GetDirectoryName(_Katalog.TrimEnd("/"c))
        End While
        Return _Katalog
    End Function

    ''' <summary>Services up, Form1 created and loaded as the program does it (constructor, then Load on Show).</summary>
    Public Function Przygotuj() As Form1
        If Not _Uslugi Then
            Using _Proces As Process = Process.Start(New ProcessStartInfo("bash", """" & IO.Path.Combine(Katalog_Projektu, "stubs", "uslugi.sh") & """") With {.UseShellExecute = False})
                _Proces.WaitForExit()
            End Using
            ' A long interval keeps the real timers from ticking in the middle of a test.
            Ustaw("Co ile sekund sprawdzać zadania", "3600")
            _Uslugi = True
        End If
        Dim _Forma As Form1 = Global.JK_Optima_Cron.My.MyProject.Forms.Form1
        If Not _Forma.Visible Then
            _Forma.Show()
            Pompuj()
        End If
        Return _Forma
    End Function

    ''' <summary>A few rounds of the message loop: the X server and its window manager answer only then.</summary>
    Public Sub Pompuj()
        For i As Integer = 1 To 20
            Application.DoEvents()
            Threading.Thread.Sleep(25)
        Next
    End Sub

    Public Sub Ustaw(ByVal _Nazwa As String, ByVal _Wartosc As String)
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz(_Nazwa, _Wartosc)
    End Sub

    Public Function Odczytaj(ByVal _Nazwa As String) As String
        Return JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(_Nazwa).ToString
    End Function

    Public Function Sql(ByVal _Polecenie As String, ParamArray _Parametry() As Object) As Object
        Using _Polaczenie = SqlServer_MariaDB.Szim_TSQL.Otworz(Odczytaj("Serwer_Polaczenie"))
            Return SqlServer_MariaDB.Szim_TSQL.Wykonaj(_Polaczenie, _Polecenie, _Parametry)
        End Using
    End Function

    Public Function Wiersze(ByVal _Polecenie As String, ParamArray _Parametry() As Object) As DataTable
        Using _Polaczenie = SqlServer_MariaDB.Szim_TSQL.Otworz(Odczytaj("Serwer_Polaczenie"))
            Return SqlServer_MariaDB.Szim_TSQL.Wybierz(_Polaczenie, _Polecenie, _Parametry)
        End Using
    End Function

    ''' <summary>Queues a task as a caller of the program would: one row of dbo.JK_Optima_Cron.</summary>
    Public Function Dodaj_Zadanie(ByVal _Dzialanie As String, ByVal _JSON As String) As Integer
        Return CInt(Sql("insert into JK_Optima_Cron (JK_Optima_Cron_Dzialanie, JK_Optima_Cron_JSON) values (@p0, @p1)", _Dzialanie, _JSON))
    End Function

    Public Function Zadanie(ByVal _ID As Integer) As DataRow
        Return Wiersze("select * from JK_Optima_Cron where JK_Optima_Cron_ID = @p0", _ID).Rows(0)
    End Function

    ''' <summary>Runs one of Form1's private handlers, as its event would.</summary>
    Public Sub Zdarzenie(ByVal _Nazwa As String, Optional ByVal _Argumenty As EventArgs = Nothing)
        Dim _Forma As Form1 = Przygotuj()
        GetType(Form1).GetMethod(_Nazwa, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_Forma, {_Forma, If(_Argumenty, EventArgs.Empty)})
    End Sub

    ''' <summary>One Automat pass (Timer1 tick), with the queue in the state the test left it.</summary>
    Public Sub Tik()
        Przygotuj().CheckBox_Automat.Checked = True
        Zdarzenie("Timer1_Tick")
    End Sub

    ''' <summary>Runs _Akcja with the licence flag off, as a licensed copy would, and puts it back.</summary>
    Public Sub Z_Licencja(ByVal _Akcja As Action)
        JK_Bibliotekax_4._Czy_Wersja_Demo = False
        Try
            _Akcja()
        Finally
            JK_Bibliotekax_4._Czy_Wersja_Demo = True
        End Try
    End Sub
End Module
