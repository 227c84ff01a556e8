' Replacement of the maker's library JK_Bibliotekax_4: the base form with the settings menu (top) and the status strip (bottom).
Imports Microsoft.Win32

Namespace JK_Bibliotekax_4
    Public Class Form_Pusta
        Inherits Form
        Private Const Klucz_Run As String = "Software\Microsoft\Windows\CurrentVersion\Run"
        Public SS_Gorny As New MenuStrip With {.Visible = False}
        Public SS_Dolny As New StatusStrip With {.Visible = False}
        Public TSL_Status As New ToolStripStatusLabel With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
        Public TS_ProgressBar As New ToolStripProgressBar With {.Visible = False}
        Public TSMI_Parametry As New ToolStripMenuItem("Parametry")
        Public TSMI_UstawieniaSMTP As New ToolStripMenuItem("Ustawienia SMTP") With {.Visible = False}
        Public WithEvents TSMI_AutoStart As New ToolStripMenuItem("Autostart") With {.Visible = False}

        Public Sub New()
            SS_Gorny.Items.AddRange({TSMI_Parametry, TSMI_UstawieniaSMTP, TSMI_AutoStart})
            SS_Dolny.Items.AddRange({TSL_Status, TS_ProgressBar})
            Controls.Add(SS_Gorny)
            Controls.Add(SS_Dolny)
            MainMenuStrip = SS_Gorny
        End Sub

        ' The menu is built here: the parameters are registered in the constructor of the derived form.
        Protected Overrides Sub OnLoad(e As EventArgs)
            For Each grupa In MyApp_Par_Dodatkowe.Lista.GroupBy(Function(p) If(p.Grupa.Trim = "", "Ogólne", p.Grupa))
                Dim menu As New ToolStripMenuItem(grupa.Key)
                For Each p In grupa
                    Dodaj_Pole(menu, p.Nazwa, p.Typ = JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ToolStripComboBox, p.Elementy)
                Next
                TSMI_Parametry.DropDownItems.Add(menu)
            Next
            For Each nazwa In {"SMTP_Serwer", "SMTP_Port", "SMTP_Uzytkownik", "SMTP_Haslo", "SMTP_SSL", "SMTP_eMail"}
                Dodaj_Pole(TSMI_UstawieniaSMTP, nazwa, nazwa = "SMTP_SSL", {"Tak", "Nie"})
            Next
            Using k As RegistryKey = Registry.CurrentUser.CreateSubKey(Klucz_Run)
                TSMI_AutoStart.Checked = k.GetValue("JK_Optima_Cron") IsNot Nothing
            End Using
            MyBase.OnLoad(e)
        End Sub

        ' A label with the setting's name and its text box or combo box; a change is saved at once (the SMTP password encoded).
        Private Sub Dodaj_Pole(menu As ToolStripMenuItem, nazwa As String, lista As Boolean, elementy As String())
            Dim haslo As Boolean = nazwa = "SMTP_Haslo"
            Dim wartosc As String = If(haslo, JK_Kr(Rejestr_Odczytaj(nazwa), False), Rejestr_Odczytaj(nazwa))
            menu.DropDownItems.Add(New ToolStripLabel(nazwa))
            If lista Then
                Dim cb As New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Size = New Size(400, 23)}
                cb.Items.AddRange(elementy)
                cb.Text = wartosc
                AddHandler cb.SelectedIndexChanged, Sub() Rejestr_Zapisz(nazwa, cb.Text)
                menu.DropDownItems.Add(cb)
            Else
                Dim tb As New ToolStripTextBox With {.Text = wartosc, .AutoSize = False, .Size = New Size(400, 23)}
                If haslo Then tb.TextBox.PasswordChar = "*"c
                AddHandler tb.TextChanged, Sub() Rejestr_Zapisz(nazwa, If(haslo, JK_Kr(tb.Text), tb.Text))
                menu.DropDownItems.Add(tb)
            End If
        End Sub

        ' Adds or removes the program in the current user's Run key.
        Private Sub TSMI_AutoStart_Click(sender As Object, e As EventArgs) Handles TSMI_AutoStart.Click
            Using k As RegistryKey = Registry.CurrentUser.CreateSubKey(Klucz_Run)
                If TSMI_AutoStart.Checked Then k.DeleteValue("JK_Optima_Cron", False) Else k.SetValue("JK_Optima_Cron", """" & Application.ExecutablePath & """")
            End Using
            TSMI_AutoStart.Checked = Not TSMI_AutoStart.Checked
        End Sub
    End Class
End Namespace
