' Replacement of the maker's library JK_Bibliotekax_4: the program's parameters for the settings menu.
Namespace JK_Bibliotekax_4
    Public Module JK_Struktury
        Public MyApp_Par_Dodatkowe As New MyApp_Par_Dodatkowe_Class

        Public Class MyApp_Par_Dodatkowe_Class
            Public Class Par_Dodatkowy
                Public Enum MyApp_Par_Dodatkowe_Enum_Typ_Elementow
                    ToolStripTextBox
                    ToolStripComboBox
                End Enum
                Public Nazwa As String, Grupa As String, Typ As MyApp_Par_Dodatkowe_Enum_Typ_Elementow, Elementy As String()
            End Class

            Public Lista As New List(Of Par_Dodatkowy)

            ' Writes the default when the setting is missing and keeps the parameter for the menu of Form_Pusta.
            Public Sub AddNew(_Nazwa As String, _Domyslna As String, Optional _Grupa As String = "",
                              Optional _Typ As Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow = Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ToolStripTextBox,
                              Optional _Elementy As String() = Nothing)
                If Not Rejestr_Czy_jest(_Nazwa) Then Rejestr_Zapisz(_Nazwa, _Domyslna)
                Lista.RemoveAll(Function(p) p.Nazwa = _Nazwa)
                Lista.Add(New Par_Dodatkowy With {.Nazwa = _Nazwa, .Grupa = _Grupa, .Typ = _Typ, .Elementy = _Elementy})
            End Sub
        End Class
    End Module

    Public Module Module_JK_Zmienne
        ' Licence (demo) flag: starts True and nothing here sets it False.
        Public _Czy_Wersja_Demo As Boolean = True
        Public _Licencja_WersjaNr As Integer = 0
        Public _Wspolpraca_Z_Optima As Boolean, _Sprawdzac_Wersje As Boolean, _Bledy_Do_Komunikatu As Boolean, _Bledy_Do_Statusu As Boolean
        Public _Serwer_Baza As String = "", _Serwer_Baza_Akronim As String = ""

        ' Always refuses (True = refused).
        Public Function Sprawdz_Licencje_Bazy(_Baza As String, _Opcja As Boolean) As Boolean
            Return True
        End Function

        Public Sub JK_Progres_Pokaz_Center_Form(_Form As Form, _Progress As JK_Progress)
            _Progress.StartPosition = FormStartPosition.Manual
            _Progress.Location = New Point(_Form.Left + (_Form.Width - _Progress.Width) \ 2, _Form.Top + (_Form.Height - _Progress.Height) \ 2)
            _Progress.Show(_Form)
        End Sub

        Public Sub JK_Progres_Ukryj(_Progress As JK_Progress)
            _Progress.Close()
        End Sub
    End Module

    Public Class JK_Progress
        Inherits Form
        Public Sub New()
            Text = "Proszę czekać..."
            FormBorderStyle = FormBorderStyle.FixedToolWindow
            Size = New Size(300, 70)
            Controls.Add(New ProgressBar With {.Dock = DockStyle.Fill, .Style = ProgressBarStyle.Marquee})
        End Sub
    End Class

    Public Class JK_Form_Licencje_Baz
        Inherits Form
    End Class
End Namespace
