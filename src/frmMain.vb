' Lists add-in registry entries for a chosen user account and lets the user filter, enable,
' disable, copy, clean up and delete them. The constructor settles write access and UI culture
' before the designer builds the controls. Load prepares the user registry and lists entries, and
' FormClosing unloads a hive that was loaded for another user who is not logged on. Filter combo
' boxes persist their choice with SaveSetting and relist, while the toolbar, the context menus and
' double-click route to shared helpers such as SetState, InstallationChange and DeleteKeys. The
' global g_blnDisableEvents flag is raised whenever code changes checkboxes or combos itself, so
' the change handlers do not write state back a second time, and every text is chosen at runtime
' between German and English by g_blnGerman.
Option Explicit On
Option Strict Off

Imports clsListView.ListView
Imports System.Security.Principal
Imports System.Threading
Imports System.Globalization
Imports System.Windows.Forms.LinkLabel

Public Class frmMain

#Region "Form status"

''' <summary>
''' The culture must be set before InitializeComponent so that the designer code loads resources in
''' the stored language. WriteAccess is evaluated first and kept in g_blnWriteAccess. On a first
''' start no language is stored, so the current UI culture name is saved and then read back.
''' </summary>
Public Sub New()

    MyBase.New()

    ' Versuchen, die Konfigurationsdatei anzulegen und bei Fehler Benutzer informieren
    g_blnWriteAccess = WriteAccess(GetIniFile)

    ' Prüfen, ob die Sprache festgelegt und diese ggf. speichern
    If GetSetting("Language", "") = "" Then SaveSetting("Language", Thread.CurrentThread.CurrentUICulture.ToString)

    ' Spracheinstellungen aus dem den gespeicherten Einstellungen laden
    Try
        ' An unknown or malformed culture name makes CultureInfo throw. The empty Catch then
        ' leaves the thread's UI culture as it was, and InitializeComponent still runs.
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(GetSetting("Language", ""))
    Catch ex As Exception

    End Try
    InitializeComponent()

End Sub

Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
' Together with frmMain_Deactivate, this keeps the window on top only while it is inactive and the
' SettingsDialogTopMost setting is true. Activating it drops TopMost again, so other windows can
' cover it normally.
TopMost = False
End Sub

Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    ' KeyPreview lets the form's KeyDown handler see Escape even when the list view or a toolbar
    ' control has focus.
    KeyPreview = True

    ' The user registry is prepared before LoadForm. Add-ins are listed only when g_blnLoaded
    ' reports that the selected user's registry is available; otherwise the list stays empty.
    Initialize_User_Registry()

    LoadForm()

    If g_blnLoaded Then ListAddIns()

End Sub

''' <summary>
''' With Option Strict Off, the stored string is compared with True after conversion. The info
''' dialog therefore appears on each start until the License setting holds a value that converts to
''' True. The default "False" shows it.
''' </summary>
Private Sub frmMain_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown

    ' Lizenzhinweis anzeigen
    If GetSetting("License", "False") <> True Then ShowInfoDialog()

End Sub

Private Sub frmMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

    ' Only Escape closes the window. Close raises FormClosing, which releases a hive loaded for
    ' another user.
    If e.KeyCode = Keys.Escape Then

        ' Anwendung beenden
        Close()

    End If


End Sub

Private Sub LinkLabel_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel.LinkClicked

    ' Webseite öffnen
    GotoWebPage("http://www.addin-help.example/")

End Sub

''' <summary>
''' A hive is unloaded only when three things hold: the selected account is not the current user,
''' its hive was loaded by this program, and that user is not logged on. Deinitialize_User_Registry
''' runs in every case, as the counterpart of Initialize_User_Registry in Load.
''' </summary>
Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    ' Wenn nicht der aktuelle Benutzer angemeldet ist, User Registry entladen
    If Not g_blnCurrentUser And g_blnLoaded Then
        If Not UserLoggedOn(g_strUserName) Then
            Unload_User_Registry(g_strUserSID, g_strUserName)
        End If
    End If

    Deinitialize_User_Registry()

End Sub

#End Region

#Region "Filter options"

''' <summary>
''' Switching user is a fixed sequence: release the previous user's hive, remember the new user,
''' resolve its SID, load its hive if needed, then read and list its add-ins. g_blnDisableEvents is
''' checked first, so that filling or preselecting the combo in code does not run this sequence.
''' </summary>
Private Sub ToolStripComboBoxUsers_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripComboBoxUsers.SelectedIndexChanged

    ' Wenn Ereignisse ignoriert werden sollen, die Funktion verlassen
    If g_blnDisableEvents Then Exit Sub

    ' Warnsymbol ausblenden
    PictureBoxWarning.Visible = False

    ' Registrierung des Benutzers entladen, falls nicht Administrator geändert und Registrierung des Benutzers geladen ist
    If Not g_blnCurrentUser And g_blnLoaded Then
        ' Wenn der Benutzer nicht angemeldet ist
        If Not UserLoggedOn(g_strUserName) Then
            ' Registrierung des Benutzers entladen
            If Not Unload_User_Registry(g_strUserSID, g_strUserName) Then
                g_blnLoaded = False
            End If
        End If
    End If

    ' Neuen Benutzer in Einstellungsdatei sichern
    SaveSetting("User", ToolStripComboBoxUsers.SelectedIndex.ToString)
    ' g_strUserName must hold the new name before IsCurrentUser and GetSID run. The setting stores
    ' the index, not the name, so a changed user order restores a different user.
    g_strUserName = ToolStripComboBoxUsers.Text

    ' SID des Benutzers feststellen
    IsCurrentUser()
    g_strUserSID = GetSID(g_strUserName)

    ' Prüfen, also der Benutzer der aktuell Angemeldete ist
    If Not g_blnCurrentUser Then

        ' Wenn Registry nicht geladen ist
        If Not RegistryIsLoaded(g_strUserSID) Then

            ' Registrierung des Benutzers laden
            If Not Load_User_Registry(g_strUserSID, g_strUserName) Then

                ' Meldung ausgeben
                ListView.Clear()
                ' With g_blnLoaded False, neither FormClosing nor the next user change tries to
                ' unload a hive for this user. The method returns before GetAddIns, leaving the
                ' list empty with only the message shown.
                If g_blnGerman Then
                    LabelNoAddIns.Text = "Die Registrierung des Benutzers konnte nicht geladen werden. Eventuell ist der Benutzer angemeldet oder Sie haben keinen Zugriff auf dessen Registrierung."
                Else
                    LabelNoAddIns.Text = "Unable to load the registry of the user. May be he is logged on or you have no access to his registry."
                End If
                LabelNoAddIns.Visible = True
                g_blnLoaded = False

                ' Funktion verlassen
                Exit Sub

            ' Registrierung erfolgeich geladen
            Else
                g_blnLoaded = True
            End If

        ' Wenn die Registry geladen ist
        Else
            ' A hive that RegistryIsLoaded already finds present counts as loaded without being
            ' loaded again.
            g_blnLoaded = True
        End If

    End If

    ' The programs with add-ins are those of the new user's hive.
    GetAddIns()

    ' Add-Ins auflisten
    ListAddIns()

    ' Status des Add-Ins prüfen
    If CheckAddInSettings() Then PictureBoxWarning.Visible = True

End Sub

''' <summary>
''' The program filter is saved by its text, whereas the installation, state and type filters are
''' saved by index. Each change relists using all current filter values.
''' </summary>
Private Sub ToolStripComboBoxProgram_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripComboBoxProgram.SelectedIndexChanged

    ' Wenn Ereignisse ignoriert werden sollen, die Funktion verlassen
    If g_blnDisableEvents Then Exit Sub

    SaveSetting("Program", ToolStripComboBoxProgram.Text)
    ListAddIns()

End Sub

Private Sub ToolStripComboBoxInstallation_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripComboBoxInstallation.SelectedIndexChanged

    ' Wenn Ereignisse ignoriert werden sollen, die Funktion verlassen
    If g_blnDisableEvents Then Exit Sub

    SaveSetting("Installation", ToolStripComboBoxInstallation.SelectedIndex.ToString)
    ListAddIns()

End Sub

Private Sub ToolStripComboBoxState_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripComboBoxState.SelectedIndexChanged

    ' Wenn Ereignisse ignoriert werden sollen, die Funktion verlassen
    If g_blnDisableEvents Then Exit Sub

    SaveSetting("State", ToolStripComboBoxState.SelectedIndex.ToString)
    ListAddIns()

End Sub

Private Sub ToolStripComboBoxType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripComboBoxType.SelectedIndexChanged

    ' Wenn Ereignisse ignoriert werden sollen, die Funktion verlassen
    If g_blnDisableEvents Then Exit Sub

    SaveSetting("Type", ToolStripComboBoxType.SelectedIndex.ToString)
    ListAddIns()

End Sub

Private Sub ToolStripButtonRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonRefresh.Click

    RefreshList()

End Sub

Private Sub ToolStripButtonReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonReset.Click

    ResetFilter()

End Sub

#End Region

#Region "Main toolbar"

Private Sub ToolStripButtonSaveState_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonSaveState.Click

    SaveState()

End Sub

Private Sub ToolStripButtonRestoreState_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonRestoreState.Click

    RestoreState()

End Sub

Private Sub ToolStripButtonDeactivateAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonDisableAll.Click

    SetItems(False)

End Sub

Private Sub ToolStripButtonActivateAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonEnableAll.Click

    SetItems(True)

End Sub

''' <summary>
''' Checks or unchecks entries through SetState, and a checkbox is changed only when SetState
''' reports success, so the list shows the state that was actually written. With Shift held alone,
''' entries whose second column IsStuffTool accepts are left alone. With Ctrl held alone, only about
''' half of the entries that would change are processed. g_blnDisableEvents is raised for the whole
''' run so that ListView_ItemChecked does not call SetState again for each checkbox set here.
''' </summary>
Private Sub SetItems(ByVal blnCheckIt As Boolean)
    Dim i As Integer
    Dim c As Integer
    Dim blnStuffTool As Boolean
    Dim blnSkipStuffTools As Boolean
    Dim intLimit As Integer = 0

    c = 0
    blnSkipStuffTools = False
    g_blnDisableEvents = True

    ' ModifierKeys is compared for equality. Shift together with Ctrl therefore matches neither
    ' branch, and every entry is set.
    If Control.ModifierKeys = Keys.Shift Then
        blnSkipStuffTools = True
    End If

    If Control.ModifierKeys = Keys.Control Then

        ' Zunächst die Anzahl der Elemente ermitteln
        For i = 0 To ListView.Items.Count - 1
            ' Prüfen, ob sich an dem Zustand etwas ändern soll
            If ListView.Items(i).Checked <> blnCheckIt Then
                ' c counts only the entries whose state differs from the target; it is the base of
                ' the limit in the next loop.
                c += 1
            End If
        Next

        ' Einstellungen vornehmen
        For i = 0 To ListView.Items.Count - 1
            ' Maximale Anzahl der zu ändernden Elemente ist erreicht
            If (intLimit) >= (c / 2) Then Exit For
            ' Prüfen, ob sich an dem Zustand etwas ändern soll
            If ListView.Items(i).Checked <> blnCheckIt Then
                ' Status setzen
                If SetState(i, blnCheckIt) Then
                    ' The limit is compared with c / 2 as a Double. With c = 5 the loop stops once
                    ' intLimit reaches 3 (3 >= 2.5); with c = 4 it stops after 2 changes. Entries
                    ' whose SetState fails do not count toward the limit.
                    intLimit += 1
                    ListView.Items(i).Checked = blnCheckIt
                End If
            End If
        Next

    Else

        ' Einstellungen vornehmen
        For i = 0 To ListView.Items.Count - 1
            ' The flag is reset for each row, so skipping one entry never carries over to the
            ' next.
            blnStuffTool = False

            ' Prüfen, ob Stufftool
            If blnSkipStuffTools And IsStuffTool(ListView.Items(i).SubItems(1).Text) Then blnStuffTool = True

            ' Status setzen
            If Not blnStuffTool Then
                If SetState(i, blnCheckIt) Then
                    ListView.Items(i).Checked = blnCheckIt
                End If
            End If
        Next
    End If

    ' Events are enabled again before CountAddIns, so later clicks by the user reach
    ' ListView_ItemChecked.
    g_blnDisableEvents = False
    CountAddIns()


End Sub

Private Sub ToolStripButtonInstallation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonInstallation.Click

    InstallationChange()

End Sub

Private Sub ToolStripButtonProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonProperties.Click

    ShowProperties(ListView)

End Sub

Private Sub ToolStripButtonRegistry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonRegistry.Click

    Open_Registry(ListView)

End Sub

Private Sub ToolStripButtonDeleteKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonDeleteKey.Click

    DeleteKeys(ListView.SelectedItems, False)

End Sub

Private Sub ToolStripButton2010Fix_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButton2010Fix.Click

    Fix2010()

End Sub

''' <summary>
''' The guards run in order: admin rights, at least two users in the combo, and at least one
''' selected entry. Each failure shows a message and returns before frmCopyAddIns is shown. The copy
''' window is then filled with every user except the source user and preselected from the
''' SelectedUser setting.
''' </summary>
Private Sub ToolStripButtonCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonCopy.Click

    Dim strUser() As String
    Dim intCounter As Integer
    Dim objListItem As ListViewItem = Nothing
    Dim strUserName As String
    Dim strLogonName As String = ""
    Dim strLogonSID As String = ""
    Dim strUsers As String = ""

    ' Admin?
    If Not IsAdmin() Then

        If g_blnGerman Then
            MsgBox("Zum Kopieren von Add-Ins werden Adminrechte benötigt (siehe Hilfe)", MsgBoxStyle.Critical, "Add-Ins kopieren")
        Else
            MsgBox("To copy Add-Ins admin rights are required (see help)", MsgBoxStyle.Critical, "Copy Add-Ins")
        End If

        Exit Sub

    End If

    ' Mindestens 2 Benutzer?
    If ToolStripComboBoxUsers.Items.Count < 2 Then

        If g_blnGerman Then
            MsgBox("Zum Kopieren von Add-Ins werden wenigsten 2 Benutzer benötigt (siehe Hilfe)", MsgBoxStyle.Critical, "Add-Ins kopieren")
        Else
            MsgBox("To copy Add-Ins there are at least 2 users required (see help)", MsgBoxStyle.Critical, "Copy Add-Ins")
        End If

        Exit Sub

    End If

    ' Prüfen, ob Add-Ins ausgewählt sind
    If ListView.SelectedItems.Count = 0 Then

        If g_blnGerman Then
            MsgBox("Bitte markieren Sie zum Kopieren von Add-Ins wenigstens 1 Add-In.", MsgBoxStyle.Exclamation, "Add-Ins kopieren")
        Else
            MsgBox("Please select at least 1 Add-In to copy Add-Ins.", MsgBoxStyle.Exclamation, "Copy Add-Ins")
        End If

        Exit Sub

    End If

    ' Formular anzeigen
    frmCopyAddIns.Show()

    ' Ereignisse ignorieren
    g_blnDisableEvents = True

    ' Label für Anzahl der markierten Items aktualisieren
    If g_blnGerman Then
        ' The tool tip is singular for exactly one selected entry. ListView_SelectedIndexChanged
        ' later rewrites it in plural form only.
        If ListView.SelectedItems.Count = 1 Then
            frmCopyAddIns.ToolStripLabelAddIns.ToolTipText = "Kopiere 1 Add-In..."
        Else
            frmCopyAddIns.ToolStripLabelAddIns.ToolTipText = "Kopiere " & ListView.SelectedItems.Count & " Add-Ins..."
        End If
    Else
        If ListView.SelectedItems.Count = 1 Then
            frmCopyAddIns.ToolStripLabelAddIns.ToolTipText = "Copy 1 Add-In..."
        Else
            frmCopyAddIns.ToolStripLabelAddIns.ToolTipText = "Copy " & ListView.SelectedItems.Count & " Add-Ins..."
        End If
    End If

    ' Liste leeren
    frmCopyAddIns.ListView.Items.Clear()
    ' SelectedUser is read here for the SID test in the loop. The special value _all_ checks every
    ' listed user.
    strUsers = GetSetting("SelectedUser", "")


    ' Benutzer eintragen
    For intCounter = 0 To ToolStripComboBoxUsers.Items.Count - 1
        ' Benutzernamen auslesen
        strLogonName = ToolStripComboBoxUsers.Items(intCounter).ToString

        ' Nicht aufnehmen, wenn der Benutzer der Ausgangsbenutzer ist
        If strLogonName <> g_strUserName Then

            ' Inserting at Count appends, so the users keep the combo box order. The name is both
            ' the text and the first subitem, and the SID is the second subitem and the tool tip.
            objListItem = frmCopyAddIns.ListView.Items.Insert(frmCopyAddIns.ListView.Items.Count, strLogonName)
            objListItem.SubItems.Add(strLogonName)
            ' SID auslesen
            strLogonSID = GetSID(strLogonName)
            objListItem.SubItems.Add(strLogonSID)
            objListItem.ToolTipText = strLogonSID

            ' Prüfen, ob der Benutzer in den Einstellungen schon markiert wurde
            If InStr(strUsers, strLogonSID) > 0 Or strUsers = "_all_" Then
                ' A user is checked when its SID occurs anywhere in the stored text, or when the
                ' setting is _all_.
                objListItem.Checked = True
            End If

            ' The counter label is rewritten after each added user. After the loop it shows the
            ' checked and total counts, e.g. User: 1/3 when one of three users is checked.
            If g_blnGerman Then
                frmCopyAddIns.ToolStripLabelUser.Text = "Benutzer: " & frmCopyAddIns.ListView.CheckedItems.Count & "/" & frmCopyAddIns.ListView.Items.Count
                frmCopyAddIns.ToolStripLabelUser.ToolTipText = "...nach " & frmCopyAddIns.ListView.CheckedItems.Count & " Benutzer"
            Else
                frmCopyAddIns.ToolStripLabelUser.Text = "User: " & frmCopyAddIns.ListView.CheckedItems.Count & "/" & frmCopyAddIns.ListView.Items.Count
                frmCopyAddIns.ToolStripLabelUser.ToolTipText = "...to " & frmCopyAddIns.ListView.CheckedItems.Count & " user"
            End If
        End If
    Next

    ' Prüfen, ob ein Benutzer aus den Einstellungen markiert werden soll
    strUser = Nothing
    strUserName = ""
    intCounter = 0


    ' This second pass splits the same setting at ";". FindItemWithText also searches subitems and
    ' matches by prefix from index 0, so each stored value checks the first item whose text or
    ' subitem begins with it. A value with no match returns Nothing, and the resulting exception
    ' is ignored. An empty value (nothing stored) would match the first item and is skipped.
    strUser = Split(GetSetting("SelectedUser", ""), ";")

    ' Ggf. eine Auswahl treffen, wenn gespeichert
    If Not strUser Is Nothing Then
        For intCounter = 0 To strUser.Length - 1
            strUserName = strUser(intCounter)
            Try
                If strUserName <> "" Then frmCopyAddIns.ListView.FindItemWithText(strUserName, True, 0).Checked = True
            Catch ex As Exception

            End Try
        Next
    End If

    ' Ereignisse anzeigen
    g_blnDisableEvents = False

    ' Sollen Einstellungsdialoge im Vordergrund dargestellt werden
    frmCopyAddIns.TopMost = CBool(GetSetting("SettingsDialogTopMost", "False"))

End Sub

''' <summary>
''' Builds the frmCleanUp list in three passes over the main list. The first pass collects entries
''' whose program path is missing or whose drive-qualified program file does not exist. The second
''' and third passes collect duplicates found from red entries, then from green ones. blnADMIN and
''' blnNoADMIN record whether any collected entry is red or not red; FindItem sets them through
''' ByRef.
''' </summary>
Private Sub ToolStripButtonCleanUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonCleanUp.Click

    Dim objListItem As ListViewItem = Nothing
    Dim strProgramFile As String = ""
    Dim blnADMIN As Boolean = False
    Dim blnNoADMIN As Boolean = False
    Dim i As Integer

    ' Liste leeren
    frmCleanUp.ListView.Items.Clear()
    frmCleanUp.ListView.Columns.Clear()

    ' Items auflisten
    For i = 0 To ListView.Items.Count - 1

        ' GetProgramFile is called with two empty strings. An empty result is reported as a
        ' missing program path.
        strProgramFile = GetProgramFile(ListView.Items.Item(i), "", "")

        If strProgramFile = "" Then

            If g_blnGerman Then
                AddItem(ListView.Items(i), "Programmpfad nicht gefunden")
            Else
                AddItem(ListView.Items(i), "Program path not found")
            End If

            ' Red marks the entries counted as needing admin rights. Every other colour counts
            ' toward blnNoADMIN.
            If ListView.Items.Item(i).ForeColor = Color.Red Then
                blnADMIN = True
            Else
                blnNoADMIN = True
            End If

        Else
            ' Programmdatei prüfen
            If InStr(strProgramFile, ":") <> 0 Then
                ' Only paths containing a colon are checked on disk, so a bare file name is never
                ' reported as missing. InList keeps an entry from being added twice.
                If Not My.Computer.FileSystem.FileExists(strProgramFile) AndAlso Not InList(ListView.Items(i)) Then

                    If g_blnGerman Then
                        AddItem(ListView.Items(i), "Programmdatei nicht gefunden")
                    Else
                        AddItem(ListView.Items(i), "Program file not found")
                    End If

                    If ListView.Items(i).ForeColor = Color.Red Then
                        blnADMIN = True
                    Else
                        blnNoADMIN = True
                    End If
                End If
            End If
        End If

    Next

    ' Nach Einträgen suchen
    For i = 0 To ListView.Items.Count - 1

        ' ADMIN
        If ListView.Items.Item(i).ForeColor = Color.Red Then
            ' Red entries are passed first and green ones second, so duplicates found from the red
            ' side are added before those found from the green side.
            FindItem(ListView.Items(i), blnADMIN, blnNoADMIN)
        End If

    Next

    ' Nach Einträgen suchen
    For i = 0 To ListView.Items.Count - 1

        ' NO ADMIN
        If ListView.Items.Item(i).ForeColor = Color.Green Then
            FindItem(ListView.Items(i), blnADMIN, blnNoADMIN)
        End If

    Next

    ' Ergebnis anzeigen
    If frmCleanUp.ListView.Items.Count > 0 Then
        ' IsAdmin is checked only when something was found. If a non-admin has only red findings,
        ' a message appears and no dialog opens. With mixed findings, a warning appears and the
        ' dialog still opens.
        If Not IsAdmin() Then
            If blnADMIN And Not blnNoADMIN Then
                If g_blnGerman Then
                    MsgBox("Es wurden Add-Ins zum Löschen gefunden, jedoch werden dazu Adminrechte benötigt (siehe Hilfe)", MsgBoxStyle.Exclamation, "Registrierung bereinigen")
                Else
                    MsgBox("Add-Ins for deleting were found but you need admin rights to delete them (see help)", MsgBoxStyle.Exclamation, "Clean up registry")
                End If
                Exit Sub
            ElseIf blnADMIN And blnNoADMIN Then
                If g_blnGerman Then
                    MsgBox("Es wurden Add-Ins zum Löschen gefunden, jedoch können können nicht alle gelöscht werden, da Sie keine Adminrechte haben (siehe Hilfe)", MsgBoxStyle.Exclamation, "Registrierung bereinigen")
                Else
                    MsgBox("Add-Ins for deleting were found but you cannot delete all because you are not an administrator (see help)", MsgBoxStyle.Exclamation, "Clean up registry")
                End If
            End If
        End If

        ' Formular aufrufen
        frmCleanUp.TopMost = CBool(GetSetting("SettingsDialogTopMost", "False"))
        ' ShowDialog is modal, so the main window takes no input until the clean-up window closes.
        frmCleanUp.ShowDialog()

    Else
        If g_blnGerman Then
            MsgBox("Nichts gefunden, was zu bereinigen wäre.", MsgBoxStyle.Information, "Registrierung bereinigen")
        Else
            MsgBox("Nothing found to clean up.", MsgBoxStyle.Information, "Clean up registry")
        End If

    End If

End Sub

''' <summary>
''' Copies a list entry into the clean-up list with all its subitems and appends strReason as the
''' last column. ForeColor is copied so the admin marking survives, and the state and
''' description for the properties. On XP or later the source item must have a group, whose name
''' is used as both key and header of the group created here.
''' </summary>
Private Sub AddItem(ByVal objListViewItem As ListViewItem, ByVal strReason As String)

    Dim ListViewItem As ListViewItem = Nothing
    Dim Counter As Integer
    Dim objListViewGroup As ListViewGroup = Nothing
    Dim blnGroup As Boolean = False

    ' Gruppe prüfen
    If g_blnIsXPOrLater Then
        For Each objListViewGroup In frmCleanUp.ListView.Groups
            If objListViewGroup Is objListViewItem.Group Then blnGroup = True
        Next
        If Not blnGroup Then frmCleanUp.ListView.Groups.Add(objListViewItem.Group.Name, objListViewItem.Group.Name)
    End If

    ' Vorlage kopieren
    ListViewItem = frmCleanUp.ListView.Items.Insert(frmCleanUp.ListView.Items.Count, objListViewItem.Text)

    With ListViewItem
        ' Subitem 0 is the item text already passed to Insert, so copying starts at index 1.
        ' strReason then lands one column after the last copied subitem.
        For Counter = 1 To objListViewItem.SubItems.Count - 1
            .SubItems.Add(objListViewItem.SubItems(Counter).Text)
        Next
        .SubItems.Add(strReason)
        ' Groups(name) looks up the group by the key given when it was added above.
        If g_blnIsXPOrLater Then .Group = frmCleanUp.ListView.Groups(objListViewItem.Group.Name)
        .ForeColor = objListViewItem.ForeColor
        .Checked = objListViewItem.Checked
        .ToolTipText = objListViewItem.ToolTipText
    End With

End Sub

''' <summary>
''' Compares column 4 of objListItem with every other entry of the main list. For each match, only
''' the other entry at Counter is added, and only if neither of the pair is in the clean-up list
''' yet. Example: entries A and B share column 4. FindItem(A) adds B with the multiple-entry reason,
''' and a later FindItem(B) adds nothing because B is already listed.
''' </summary>
Private Sub FindItem(ByVal objListItem As ListViewItem, ByRef blnAdmin As Boolean, ByRef blnNoAdmin As Boolean)

    Dim Counter As Integer

    For Counter = 0 To ListView.Items.Count - 1

        ' Keine Items betrachten, die geleich sind
        If ListView.Items(Counter) Is objListItem Then
            ' Skipping the item itself by reference keeps an entry from matching its own column 4.
            Continue For
        End If

        ' Nach doppelten Einträgen suchen
        If ListView.Items(Counter).SubItems(4).Text = objListItem.SubItems(4).Text Then

            ' Doppelten Eintrag hinzufügen, wenn nicht schon in der Liste
            If Not InList(objListItem) AndAlso Not InList(ListView.Items(Counter)) Then

                ' Doppelte Einträge ermitteln und Item hinzufügen
                If ListView.Items(Counter).ForeColor = Color.Red Then
                    blnAdmin = True
                Else
                    blnNoAdmin = True
                End If

                If g_blnGerman Then
                    AddItem(ListView.Items(Counter), "Mehrfacher Eintrag")
                Else
                    AddItem(ListView.Items(Counter), "Multiple entry")
                End If

            End If
        End If
    Next

End Sub

''' <summary>
''' For an empty clean-up list, the function returns the default False of its name. Otherwise it
''' scans every row and sets True when Is finds the row text and the item text to be the same string
''' reference.
''' </summary>
Private Function InList(ByVal objListItem As ListViewItem) As Boolean

    Dim Counter As Integer

    ' Liste schon gefüllt?
    If frmCleanUp.ListView.Items.Count = 0 Then Exit Function

    ' Ist der Eintrag schon in der Liste?
    For Counter = 0 To frmCleanUp.ListView.Items.Count - 1
        If frmCleanUp.ListView.Items(Counter).Text Is objListItem.Text Then
            InList = True
        End If
    Next

End Function

Private Sub ToolStripButtonList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonList.Click

    CreateAddInList()

End Sub

''' <summary>
''' Deletes extend.dat below the local application data folder. Dir returns the file name when the
''' file exists, so the same test runs again after Kill. A file still present means deletion failed,
''' and the user may open the folder in Explorer. When Dir finds no file before deleting, the user
''' is offered the folder as well.
''' </summary>
Private Sub ToolStripButtonExtendDat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonExtendDat.Click

    Dim strDeletePath As String
    Dim strExtendDatPath As String

    ' Pfad zum Löschen festlegen
    strDeletePath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
    strDeletePath = strDeletePath & "\Microsoft\Outlook"
    strExtendDatPath = strDeletePath & "\extend.dat"

    ' Prüfen, ob die Datei im Datensicherungsordner respektive Applikationsordner vorhanden ist
    If LCase(Dir(strExtendDatPath, FileAttribute.Normal)) = "extend.dat" Then
        ' Errors from Kill, such as a file held open by another process, are swallowed. The second
        ' Dir check alone decides which message appears.
        Try
            ' Löschen
            Kill(strExtendDatPath)
        Catch ex As Exception

        End Try

        If LCase(Dir(strExtendDatPath, FileAttribute.Normal)) = "extend.dat" Then

            If g_blnGerman Then
                If MsgBox("Die Datei ""Extend.dat"" konnte nicht gelöscht werden." & ControlChars.NewLine & ControlChars.NewLine & "Bitte schließen Sie Outlook und versuchen Sie es erneut." & ControlChars.NewLine & ControlChars.NewLine & "Verzeichnis """ & strDeletePath & """ öffnen?", _
                       MsgBoxStyle.YesNo + MsgBoxStyle.Critical, "Extend.dat löschen") = MsgBoxResult.Yes Then
                    ' Verzeichnis anzeigen
                    Process.Start("explorer", strDeletePath)
                End If
            Else
                If MsgBox("Could not delete the file ""Extend.dat""" & ControlChars.NewLine & ControlChars.NewLine & "Please close Outlook and try it again." & ControlChars.NewLine & ControlChars.NewLine & "Open directory """ & strDeletePath & """?", _
                       MsgBoxStyle.YesNo + MsgBoxStyle.Critical, "Delete Extend.dat") = MsgBoxResult.Yes Then
                    ' Verzeichnis anzeigen
                    Process.Start("explorer", strDeletePath)
                End If
            End If

        Else
            If g_blnGerman Then
                MsgBox("Die Datei ""Extend.dat"" wurde erfolgreich gelöscht.", MsgBoxStyle.Information, "Extend.dat löschen")
            Else
                MsgBox("The File ""Extend.dat"" was successfully deleted.", MsgBoxStyle.Information, "Delete Extend.dat")
            End If
        End If
    Else
        If g_blnGerman Then
            If MsgBox("Es wurde keine Datei ""Extend.dat"" im Verzeichnis" & ControlChars.NewLine & ControlChars.NewLine & """" & strDeletePath & """" & ControlChars.NewLine & ControlChars.NewLine & "gefunden. Verzeichnis öffnen?", _
                   MsgBoxStyle.YesNo + MsgBoxStyle.Critical, "Extend.dat löschen") = MsgBoxResult.Yes Then
                ' Verzeichnis anzeigen
                Process.Start("explorer", strDeletePath)
            End If
        Else
            If MsgBox("No file ""Extend.dat"" was found in the directory" & ControlChars.NewLine & ControlChars.NewLine & """" & strDeletePath & """." & ControlChars.NewLine & ControlChars.NewLine & "Open directory?", _
                   MsgBoxStyle.YesNo + MsgBoxStyle.Critical, "Delete Extend.dat") = MsgBoxResult.Yes Then
                ' Verzeichnis anzeigen
                Process.Start("explorer", strDeletePath)
            End If
        End If
    End If

End Sub

''' <summary>
''' The loop repeats while the dialog ends with OK. A name containing ntuser.dat is rejected as not
''' a backup, and the dialog opens again. Any other file goes to RestoreUserRegistry, and the loop
''' ends whether or not the restore succeeded. Cancel leaves without any change.
''' </summary>
Private Sub ToolStripButtonRestore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonRestore.Click

    Dim OpenFileDialog As New OpenFileDialog
    Dim strFile As String = ""

    ' Dialog definieren und aufrufen
    With OpenFileDialog

        ' Eigenschaften definieren
        If g_blnGerman Then
            .Title = "Bitte wählen Sie eine Registrierung aus:"
            .Filter = "Registrierungsdateien|NTUSER-*.DAT"
        Else
            .Title = "Please choose a registry:"
            .Filter = "Registry files|NTUSER-*.DAT"
        End If
        ' CheckFileExists makes the dialog refuse names of files that do not exist, so
        ' RestoreUserRegistry receives an existing path.
        .CheckFileExists = True
        .RestoreDirectory = True

    End With

    ' Dialog anzeigen
    Do Until DialogResult.OK <> OpenFileDialog.ShowDialog
        ' Dateinamen auslesen
        strFile = OpenFileDialog.FileName
        ' Prüfen, ob datei NTUSER-*.DAT
        If InStr(LCase(strFile), "ntuser.dat") > 0 Then
            If g_blnGerman Then
                MsgBox("Die ausgewählte Datei ist keine Backup-Datei." & ControlChars.NewLine & "Backup-Dateien enthalten im Dateinamen das Datum der Sicherung.", MsgBoxStyle.Critical, "Registrierung wiederherstellen")
            Else
                MsgBox("The choosen file is no backup file." & ControlChars.NewLine & "Backup files contains the date of the backup in their names.", MsgBoxStyle.Critical, "Restore Registry")
            End If
        Else
            ' Registrierung wiederherstellen
            If RestoreUserRegistry(strFile, True) Then

                ' Erfolgsmeldung
                If g_blnGerman Then
                    MsgBox("Registrierung wurde wiederhergestellt.", MsgBoxStyle.Information, "Registrierung wiederherstellen")
                Else
                    MsgBox("Registry successfully restored.", MsgBoxStyle.Information, "Restore Registry")
                End If

            End If

            Exit Do
        End If
    Loop

End Sub

Private Sub ToolStripButtonSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonSettings.Click

    ' An open settings window is only brought forward; otherwise it opens modally.
    If frmSettings.Visible = True Then
        frmSettings.BringToFront()
    Else
        frmSettings.ShowDialog()
    End If

End Sub

Private Sub ToolStripButtonHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonHelp.Click

    ' The stored language name is appended to the help address, so the page opened depends on the
    ' chosen language.
    Process.Start("http://www.addin-help.example/r.php?x=oam-" & GetSetting("Language", ""))

End Sub

Private Sub ToolStripButtonUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonUpdate.Click

    ' Meldung anzeigen
    If g_blnGerman Then
        ' Answering No ends here. Yes opens the version page, whose address also carries the
        ' language name.
        If MsgBox("Sie verwenden aktuell die Version " & My.Application.Info.Version.ToString & ControlChars.NewLine & ControlChars.NewLine & "Möchten Sie die Programmhomepage besuchen," & ControlChars.NewLine & "um zu prüfen, ob es eine neuere Version gibt?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.No Then Exit Sub
    Else
        If MsgBox("You are currently using version " & My.Application.Info.Version.ToString & ControlChars.NewLine & ControlChars.NewLine & "Would you like to visit the program homepage" & ControlChars.NewLine & "to check for a newer version?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.No Then Exit Sub
    End If

    ' Seite aufrufen
    GotoWebPage("http://www.addin-help.example/r.php?x=oam-" & GetSetting("Language", "") & "-version")

End Sub

''' <summary>
''' Holding Ctrl alone shows the machine name and the logged-on user name with German labels. Any
''' other click shows the info dialog.
''' </summary>
Private Sub ToolStripButtonInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonInfo.Click

    ' Infos anzeigen
    If Control.ModifierKeys = Keys.Control Then
        MsgBox("Computername: " & Environment.MachineName & ControlChars.NewLine & "Angemeldeter Benutzer: " & Environment.UserName, MsgBoxStyle.Information, "Systeminformation")
    Else
        ShowInfoDialog()
    End If

End Sub

Private Sub ToolStripLabelMode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripLabelMode.Click

    If g_blnGerman Then
        ' IsAdmin only decides which message appears; no rights are changed here.
        If IsAdmin() Then
            MsgBox("Sie arbeiten mit Adminrechten und können alle Funktionen nutzen.", MsgBoxStyle.Information, "Adminmodus")
        Else
            MsgBox("Sie arbeiten mit eingeschränkten Rechten und können nicht alle Funktionen nutzen (siehe Hilfe).", MsgBoxStyle.Information, "Benutzermodus")
        End If
    Else
        If IsAdmin() Then
            MsgBox("You are working as administrator and can use all functions.", MsgBoxStyle.Information, "Admin mode")
        Else
            MsgBox("You are working as user and can not use all functions.", MsgBoxStyle.Information, "User mode")
        End If
    End If

End Sub

Private Sub ToolStripLabelMode_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ToolStripLabelMode.MouseMove

    ' The help cursor is set on every mouse move over the mode label, signalling that a click
    ' explains the mode.
    Cursor.Current = Cursors.Help

End Sub

Private Sub ToolStripButtonExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonExit.Click

    ' Anwendung beenden
    Me.Close()

End Sub

#End Region

#Region "Main window"

Private Sub frmMain_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate

    ' This is the counterpart of frmMain_Activated. The inactive window stays on top only when
    ' SettingsDialogTopMost converts to True.
    TopMost = CBool(GetSetting("SettingsDialogTopMost", "False"))

End Sub

Private Sub ListView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ListView.MouseUp

    Dim objListViewItem As ListViewItem

    ' Prüfen, ob rechte Maustaste losgelassen wurde
    If e.Button = System.Windows.Forms.MouseButtons.Right Then

        ' ItemUnterMausobjekt finden
        With ListView
            ' GetItemAt takes client coordinates from e, while both menus open at MousePosition in
            ' screen coordinates. The item menu appears only when the click hits an entry.
            objListViewItem = .GetItemAt(e.Location.X, e.Location.Y)

            ' Wenn unter der Maus ein Item liegt, Kontextmenü 1 anzeigen, ansonsten Kontextmenü 2
            If Not objListViewItem Is Nothing Then

                ' Kontextmenü 1 anzeigen
                ContextMenuStrip1.Show(MousePosition.X, MousePosition.Y)

            Else

                ' Kontextmenü 2 anzeigen
                ContextMenuStrip2.Show(MousePosition.X, MousePosition.Y)

            End If

        End With

    End If

End Sub

''' <summary>
''' SettingsDialogDoubleClickAction picks the action. 0 toggles the first selected entry's checkbox,
''' which runs ListView_ItemChecked and SetState. 1 to 5 call the same helpers as the toolbar, and 6
''' clicks the copy button. Any other number does nothing, and CountAddIns runs afterwards in every
''' case.
''' </summary>
Private Sub ListView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView.DoubleClick

    If ListView.SelectedItems.Count = 0 Then Exit Sub

    ' Welche Aktion soll bei einem Doppelklick ausgeführt werden?
    Select Case CInt(GetSetting("SettingsDialogDoubleClickAction", "0"))

        Case 0
            ListView.SelectedItems(0).Checked = Not ListView.SelectedItems(0).Checked
        Case 1
            InstallationChange()
        Case 2
            ShowProperties(ListView)
        Case 3
            Open_Registry(ListView)
        Case 4
            DeleteKeys(ListView.SelectedItems, False)
        Case 5
            Fix2010()
        Case 6
            ToolStripButtonCopy.PerformClick()
    End Select

    ' Die Zahl der aktiven und inaktiven Add-Ins anzeigen
    CountAddIns()

End Sub

''' <summary>
''' Runs on every selection change but only touches the copy window while it is shown, keeping its
''' add-in count in step with the selection.
''' </summary>
Private Sub ListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView.SelectedIndexChanged

    ' Label für Anzahl der markierten Items aktualisieren
    If frmCopyAddIns.Visible Then
        frmCopyAddIns.ToolStripLabelAddIns.Text = "Add-Ins: " & ListView.SelectedItems.Count

        ' Label für Anzahl der markierten Items aktualisieren
        If g_blnGerman Then
            frmCopyAddIns.ToolStripLabelAddIns.ToolTipText = "Kopiere " & ListView.SelectedItems.Count & " Add-Ins..."
        Else
            frmCopyAddIns.ToolStripLabelAddIns.ToolTipText = "Copy " & ListView.SelectedItems.Count & " Add-Ins..."
        End If
    End If

End Sub

''' <summary>
''' If SetState fails, the checkbox is reverted with events disabled. Otherwise setting Checked here
''' would raise this handler again and call SetState for the reverted state. On success, the totals
''' are recounted. An exception is swallowed, and the checkbox then keeps the user's click.
''' </summary>
Private Sub ListView_ItemChecked(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckedEventArgs) Handles ListView.ItemChecked

    ' Prüfen, ob Ereignisse an- oder abgeschaltet sind
    If g_blnDisableEvents Then Exit Sub

    Dim blnChecked As Boolean

    ' The new state is read back from the list item at the event's index.
    blnChecked = ListView.Items(e.Item.Index).Checked

    ' Status ändern und wenn dabei ein Fehler aufgetreten ist, den Haken entfernen
    Try
        If Not SetState(e.Item.Index, blnChecked) Then
            g_blnDisableEvents = True
            ListView.Items(e.Item.Index).Checked = Not blnChecked
            g_blnDisableEvents = False
        Else
            CountAddIns()
        End If
    Catch ex As Exception

    End Try


End Sub

''' <summary>
''' Menu item positions map to actions, and index 6 has no action here. The menu is closed in every
''' case.
''' </summary>
Private Sub ContextMenuStrip1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenuStrip1.Click

    If ContextMenuStrip1.Items(0).Selected Then
        InstallationChange()
    ElseIf ContextMenuStrip1.Items(1).Selected Then
        ShowProperties(ListView)
    ElseIf ContextMenuStrip1.Items(2).Selected Then
        Open_Registry(ListView)
    ElseIf ContextMenuStrip1.Items(3).Selected Then
        DeleteKeys(ListView.SelectedItems, False)
    ElseIf ContextMenuStrip1.Items(4).Selected Then
        Fix2010()
    ElseIf ContextMenuStrip1.Items(5).Selected Then
        ToolStripButtonCopy.PerformClick()
    ElseIf ContextMenuStrip1.Items(7).Selected Then
        RefreshList()
    ElseIf ContextMenuStrip1.Items(8).Selected Then
        ResetFilter()
    End If

    ContextMenuStrip1.Close()

End Sub

Private Sub ContextMenuStrip2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenuStrip2.Click

    ' Only the first two positions have actions: refresh and reset of the filters.
    If ContextMenuStrip2.Items(0).Selected Then
        RefreshList()
    ElseIf ContextMenuStrip2.Items(1).Selected Then
        ResetFilter()
    End If

    ContextMenuStrip2.Close()

End Sub

Private Sub PictureBoxWarning_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBoxWarning.DoubleClick

    ' Einstellungen auf MS Standard zurücksetzen
    If ResetAddInSettings() Then

        ' Warnsymbol ausblenden
        PictureBoxWarning.Visible = False

    End If

End Sub

#End Region

End Class
