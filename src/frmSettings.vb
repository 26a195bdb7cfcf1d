' Runs the settings dialog, where each change is stored at once through SaveSetting and applied to
' this form or to frmMain. Loading fills every label and drop-down in the current language while
' the shared g_blnDisableEvents flag is set, so restoring saved indexes does not run the change
' handlers; every handler checks that flag before doing anything. Switching the storage location
' copies the same 23 keys between My.Settings and the ini file from GetIniFile. Switching the
' language rebuilds the form's controls and repeats the whole load sequence under the same flag.
Imports System.Globalization
Imports System.Threading

Public Class frmSettings
    ' ######################### Event subs #########################

    Private Sub frmSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' KeyPreview lets the form see key presses before the focused control does, so Escape
        ' closes the dialog from any control in frmSettings_KeyDown.
        Me.KeyPreview = True

        ' Temporarily disable events
        g_blnDisableEvents = True

        ' Initialize language and settings
        InitializeSettingsForm()

        ' The flag is cleared only after every control holds its saved value, so later changes
        ' made by the user are handled and stored.
        g_blnDisableEvents = False
    End Sub

    Private Sub frmSettings_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Index 0 moves the settings from the ini file into My.Settings and deletes the file, and
    ''' index 1 creates the ini file from My.Settings. On every path that does not exit early, the
    ''' chosen index is then stored as SettingsDialogSettings, including when the handler runs with
    ''' events disabled.
    ''' </summary>
    Private Sub ComboBoxSettings_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxSettings.SelectedIndexChanged
        ' The path stays empty when events are disabled, because only the guarded block needs it.
        Dim IniFilePath As String = ""

        ' Do only if events are not disabled
        If Not g_blnDisableEvents Then
            ' Get ini file
            IniFilePath = GetIniFile()

            ' Move settings to user directory
            If Me.ComboBoxSettings.SelectedIndex = 0 Then
                ' Skip if ini file does not exist
                If My.Computer.FileSystem.FileExists(IniFilePath) Then
                    ' Show warning message
                    If g_blnGerman Then
                        ' DefaultButton2 makes Cancel the default button, so pressing Enter keeps
                        ' the ini file. Cancel puts the box back on index 1 before the handler
                        ' exits.
                        If MsgBox("Ihre Einstellungen werden ins Benutzerverzeichnis kopiert und die Ini-Datei gelöscht.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2, "Im Benutzerverzeichnis speichern") = MsgBoxResult.Cancel Then
                            ' Revert changes
                            g_blnDisableEvents = True
                            ' Setting SelectedIndex raises this handler again. With the flag set,
                            ' that nested call skips the migration but still stores "1", so the
                            ' stored location matches the box even though the outer call exits
                            ' here.
                            Me.ComboBoxSettings.SelectedIndex = 1
                            g_blnDisableEvents = False

                            ' Do not continue
                            Exit Sub
                        End If
                    Else
                        If MsgBox("Your settings will be saved to your user directory and the ini file will be deleted.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2, "Save in user directory") = MsgBoxResult.Cancel Then
                            ' Revert changes
                            g_blnDisableEvents = True
                            Me.ComboBoxSettings.SelectedIndex = 1
                            g_blnDisableEvents = False

                            ' Do not continue
                            Exit Sub
                        End If
                    End If

                    ' Move settings to user directory
                    My.Settings.Program = GetSetting("Program", "Outlook")
                    ' Each value is read through GetSetting while the ini file still exists,
                    ' because the file is deleted only after the last read. The defaults match
                    ' those used elsewhere in the form, for example "400" by "250" for the
                    ' properties dialog size. This list holds the same 23 keys as the write-back
                    ' further down, so a key added to one list must be added to the other as well.
                    My.Settings.Installation = GetSetting("Installation", "0")
                    My.Settings.Language = GetSetting("Language", "")
                    My.Settings.User = GetSetting("User", "0")
                    My.Settings.State = GetSetting("State", "0")
                    My.Settings.Listkind = GetSetting("Listkind", "Attachment")
                    My.Settings.OpenFile = GetSetting("OpenFile", "True")
                    My.Settings.Cancel = GetSetting("Cancel", "False")
                    My.Settings.Type = GetSetting("Type", "0")
                    My.Settings.PropertiesDialogWidth = GetSetting("PropertiesDialogWidth", "400")
                    My.Settings.PropertiesDialogHeight = GetSetting("PropertiesDialogHeight", "250")
                    My.Settings.PropertiesDialogLeft = GetSetting("PropertiesDialogLeft", "-1")
                    My.Settings.PropertiesDialogTop = GetSetting("PropertiesDialogTop", "-1")
                    My.Settings.SettingsDialogDoubleClickAction = GetSetting("SettingsDialogDoubleClickAction", "0")
                    My.Settings.SettingsDialogCopyToClipboard = GetSetting("SettingsDialogCopyToClipboard", "False")
                    My.Settings.SettingsDialogLanguage = GetSetting("SettingsDialogLanguage", "0")
                    My.Settings.SettingsDialogTopMost = GetSetting("SettingsDialogTopMost", "False")
                    My.Settings.License = GetSetting("License", "False")
                    My.Settings.SettingsDialogDebug = GetSetting("SettingsDialogDebug", "False")
                    My.Settings.SelectedUser = GetSetting("SelectedUser", "")
                    My.Settings.SettingsDialogBackup = GetSetting("SettingsDialogBackup", "True")
                    My.Settings.SettingsDialogSettings = GetSetting("SettingsDialogSettings", "0")
                    My.Settings.SettingsDialogSortOrder = GetSetting("SettingsDialogSortOrder", "0")

                    ' Delete ini file
                    Try
                        ' If the delete fails, the user only sees the message and the handler
                        ' continues, because My.Settings already holds the copied values.
                        My.Computer.FileSystem.DeleteFile(IniFilePath)
                    Catch ex As Exception
                        If g_blnGerman Then
                            MsgBox("Kann Ini-Datei nicht löschen." & vbNewLine & "Fehler: " & ex.Message, MsgBoxStyle.Critical, "Im Benutzerverzeichnis speichern")
                        Else
                            MsgBox("Cannot delete ini file." & vbNewLine & "Error: " & ex.Message, MsgBoxStyle.Critical, "Save in user directory")
                        End If
                    End Try
                End If
            Else
                ' Program-directory storage is refused when g_blnWriteAccess is false. The box
                ' returns to index 0, so both the nested call and this call store "0" as the
                ' location.
                If Not g_blnWriteAccess Then
                    ' Show error message
                    If g_blnGerman Then
                        MsgBox("Sie haben im Programmverzeichnis keine Schreibrechte." & vbNewLine & "Bitte starten Sie das Programm als Administrator oder" & vbNewLine & "kopieren Sie das Programm in ein anderes Verzeichnis.", MsgBoxStyle.Critical, "Im Programmverzeichnis speichern")
                    Else
                        MsgBox("You do not have write access to the program directory." & vbNewLine & "Please start the program as administrator or copy it" & vbNewLine & "to a different directory.", MsgBoxStyle.Critical, "Save in program directory")
                    End If

                    ' Revert changes
                    g_blnDisableEvents = True
                    Me.ComboBoxSettings.SelectedIndex = 0
                    g_blnDisableEvents = False

                ElseIf Not My.Computer.FileSystem.FileExists(IniFilePath) Then
                    ' Do not do anything if ini file already exists
                    ' Write settings
                    My.Computer.FileSystem.WriteAllText(IniFilePath, "", False)

                    ' The ini file is created empty just above and only when it does not exist
                    ' yet. An existing file keeps its contents, and nothing is copied into it.
                    ' Otherwise these 23 writes mirror the 23 reads in the index-0 branch.
                    SaveSetting("Program", My.Settings.Program)
                    SaveSetting("Installation", My.Settings.Installation)
                    SaveSetting("Language", My.Settings.Language)
                    SaveSetting("User", My.Settings.User)
                    SaveSetting("State", My.Settings.State)
                    SaveSetting("Listkind", My.Settings.Listkind)
                    SaveSetting("OpenFile", My.Settings.OpenFile)
                    SaveSetting("Cancel", My.Settings.Cancel)
                    SaveSetting("Type", My.Settings.Type)
                    SaveSetting("PropertiesDialogWidth", My.Settings.PropertiesDialogWidth)
                    SaveSetting("PropertiesDialogHeight", My.Settings.PropertiesDialogHeight)
                    SaveSetting("PropertiesDialogLeft", My.Settings.PropertiesDialogLeft)
                    SaveSetting("PropertiesDialogTop", My.Settings.PropertiesDialogTop)
                    SaveSetting("SettingsDialogDoubleClickAction", My.Settings.SettingsDialogDoubleClickAction)
                    SaveSetting("SettingsDialogCopyToClipboard", My.Settings.SettingsDialogCopyToClipboard)
                    SaveSetting("SettingsDialogLanguage", My.Settings.SettingsDialogLanguage)
                    SaveSetting("SettingsDialogTopMost", My.Settings.SettingsDialogTopMost)
                    SaveSetting("License", My.Settings.License)
                    SaveSetting("SettingsDialogDebug", My.Settings.SettingsDialogDebug)
                    SaveSetting("SelectedUser", My.Settings.SelectedUser)
                    SaveSetting("SettingsDialogBackup", My.Settings.SettingsDialogBackup)
                    SaveSetting("SettingsDialogSettings", My.Settings.SettingsDialogSettings)
                    SaveSetting("SettingsDialogSortOrder", My.Settings.SettingsDialogSortOrder)
                End If
            End If
        End If

        ' Save settings in registry
        SaveSetting("SettingsDialogSettings", Me.ComboBoxSettings.SelectedIndex.ToString())
    End Sub

    ''' <summary>
    ''' The selected index is saved and picks the new language: 1 (English) switches to en-GB, 0
    ''' (German) to de-DE.
    ''' </summary>
    Private Sub ComboBoxLanguage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxLanguage.SelectedIndexChanged
        ' Do only if events are not disabled
        If Not g_blnDisableEvents Then
            ' Save settings in registry
            SaveSetting("SettingsDialogLanguage", Me.ComboBoxLanguage.SelectedIndex.ToString())

            ' Switch language and show message
            If Me.ComboBoxLanguage.SelectedIndex = 1 Then
                ' g_blnGerman must be set before SwitchLanguage, because the
                ' InitializeSettingsForm call inside it picks the German or English texts from
                ' this flag.
                g_blnGerman = False
                Call SwitchLanguage("en-GB")
            Else
                g_blnGerman = True
                Call SwitchLanguage("de-DE")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The sort order is stored first and then the list is refreshed through frmMain's refresh
    ''' button. PerformClick runs that button's Click handler, so the list is rebuilt the same way
    ''' as a manual refresh.
    ''' </summary>
    Private Sub ComboBoxSortOrder_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxSortOrder.SelectedIndexChanged
        ' Do only if events are not disabled
        If Not g_blnDisableEvents Then
            ' Save settings in registry
            SaveSetting("SettingsDialogSortOrder", Me.ComboBoxSortOrder.SelectedIndex.ToString())

            ' Refresh list of add-ins
            frmMain.ToolStripButtonRefresh.PerformClick()
        End If
    End Sub

    ''' <summary>
    ''' After storing the index, InitializeDoubleClickAction updates whether the clipboard option is
    ''' available, since that option depends on the chosen action.
    ''' </summary>
    Private Sub ComboBoxDoubleClickAction_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxDoubleClickAction.SelectedIndexChanged
        ' Do only if events are not disabled
        If Not g_blnDisableEvents Then
            ' Save settings in registry
            SaveSetting("SettingsDialogDoubleClickAction", Me.ComboBoxDoubleClickAction.SelectedIndex.ToString())

            ' Init double click action
            InitializeDoubleClickAction()
        End If
    End Sub

    ''' <summary>
    ''' These check boxes use Click rather than CheckedChanged. A check box toggles Checked before
    ''' it raises Click, so the stored text ("True" or "False") is the new state. Setting Checked
    ''' from code raises no Click, so InitializeSettingsForm does not trigger this.
    ''' </summary>
    Private Sub CheckBoxCopyToClipboard_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxCopyToClipboard.Click
        ' Do only if events are not disabled
        If Not g_blnDisableEvents Then
            ' Save settings in registry
            SaveSetting("SettingsDialogCopyToClipboard", Me.CheckBoxCopyToClipboard.Checked.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Stores the backup option in the same way as the clipboard option: the new Checked state as
    ''' "True" or "False".
    ''' </summary>
    Private Sub CheckBoxBackup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxBackup.Click
        ' Do only if events are not disabled
        If Not g_blnDisableEvents Then
            ' Save settings in registry
            SaveSetting("SettingsDialogBackup", Me.CheckBoxBackup.Checked.ToString())
        End If
    End Sub

    ''' <summary>
    ''' frmMain takes the check box state directly. This form reads the stored string back, and VB
    ''' converts the text "True" or "False" to a Boolean when it is assigned to TopMost.
    ''' </summary>
    Private Sub CheckBoxTopMost_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxTopMost.Click
        ' Do only if events are not disabled
        If Not g_blnDisableEvents Then
            ' Save settings in registry
            SaveSetting("SettingsDialogTopMost", Me.CheckBoxTopMost.Checked.ToString())

            ' Init top most setting
            frmMain.TopMost = Me.CheckBoxTopMost.Checked

            ' Init top most setting
            Me.TopMost = GetSetting("SettingsDialogTopMost", "False")
        End If
    End Sub

    ''' <summary>
    ''' The debug option is only stored here; nothing else on this form reacts to it.
    ''' </summary>
    Private Sub CheckBoxDebug_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxDebug.Click
        ' Do only if events are not disabled
        If Not g_blnDisableEvents Then
            ' Save settings in registry
            SaveSetting("SettingsDialogDebug", Me.CheckBoxDebug.Checked.ToString())
        End If
    End Sub

    ' ######################### Inits #########################

    Public Sub InitializeSettingsForm()
        ' Init language
        If g_blnGerman Then
            ' German
            Me.Text = "Einstellungen"
            ' The labels and check boxes are relabelled on every call, because SwitchLanguage runs
            ' this method again after recreating the controls.
            Me.LabelSettings.Text = "Speicherort:"
            Me.LabelLanguage.Text = "Sprache:"
            Me.LabelSortOrder.Text = "Sortierung:"
            Me.LabelDoubleClickAction.Text = "Aktion bei Doppelklick:"
            Me.CheckBoxCopyToClipboard.Text = "In die Zwischenablage kopieren"
            Me.CheckBoxTopMost.Text = "Add-In-Manager immer im Vordergrund halten"
            Me.CheckBoxDebug.Text = "Debug-Meldungen ausgeben"
            Me.CheckBoxBackup.Text = "Registrierungen anderer Benutzer bei Bedarf sichern"
        Else
            ' English
            Me.Text = "Settings"
            Me.LabelSettings.Text = "Location:"
            Me.LabelLanguage.Text = "Language:"
            Me.LabelSortOrder.Text = "Sortorder:"
            Me.LabelDoubleClickAction.Text = "Action on double click:"
            Me.CheckBoxCopyToClipboard.Text = "Copy to clip board"
            Me.CheckBoxTopMost.Text = "Keep Add-In-Manager on top"
            Me.CheckBoxDebug.Text = "Display debug messages"
            Me.CheckBoxBackup.Text = "Backup registry of other user when needed"
        End If

        ' Init drop-downs
        Me.ComboBoxSettings.Items.Clear()
        ' All four lists are cleared before refilling, so a repeat call after a language switch
        ' does not append a second set of items.
        Me.ComboBoxLanguage.Items.Clear()
        Me.ComboBoxSortOrder.Items.Clear()
        Me.ComboBoxDoubleClickAction.Items.Clear()
        ' The order of the added items defines the indexes the handlers rely on. ComboBoxSettings
        ' uses 0 for the user directory and 1 for the program directory. ComboBoxLanguage uses 0
        ' for German and 1 for English. ComboBoxDoubleClickAction uses 2 for showing properties.
        ' Both language branches must add items in the same order.
        If g_blnGerman Then
            ' German
            Me.ComboBoxSettings.Items.Add("Im Benutzerverzeichnis speichern")
            Me.ComboBoxSettings.Items.Add("Im Programmverzeichnis speichern")
            Me.ComboBoxLanguage.Items.Add("Deutsch")
            Me.ComboBoxLanguage.Items.Add("Englisch")
            Me.ComboBoxSortOrder.Items.Add("Alphabetisch sortieren (Standard)")
            Me.ComboBoxSortOrder.Items.Add("Nach Ladereihenfolge sortieren")
            Me.ComboBoxDoubleClickAction.Items.Add("Aktivieren/Deaktivieren (Standard)")
            Me.ComboBoxDoubleClickAction.Items.Add("Installationsart wechseln")
            Me.ComboBoxDoubleClickAction.Items.Add("Eigenschaften anzeigen")
            Me.ComboBoxDoubleClickAction.Items.Add("Registrierung öffnen")
            Me.ComboBoxDoubleClickAction.Items.Add("Eintrag löschen")
            Me.ComboBoxDoubleClickAction.Items.Add("2010 Fix anwenden")
            Me.ComboBoxDoubleClickAction.Items.Add("Add-In kopieren")
        Else
            ' English
            Me.ComboBoxSettings.Items.Add("Save in user directory")
            Me.ComboBoxSettings.Items.Add("Save in program directory")
            Me.ComboBoxLanguage.Items.Add("German")
            Me.ComboBoxLanguage.Items.Add("English")
            Me.ComboBoxSortOrder.Items.Add("Sort alphabetically (default)")
            Me.ComboBoxSortOrder.Items.Add("Sort by load order")
            Me.ComboBoxDoubleClickAction.Items.Add("Activate/Deactivate (default)")
            Me.ComboBoxDoubleClickAction.Items.Add("Change type of installation")
            Me.ComboBoxDoubleClickAction.Items.Add("Show properties")
            Me.ComboBoxDoubleClickAction.Items.Add("Open registry")
            Me.ComboBoxDoubleClickAction.Items.Add("Delete entry")
            Me.ComboBoxDoubleClickAction.Items.Add("Apply 2010 Fix")
            Me.ComboBoxDoubleClickAction.Items.Add("Copy Add-In")
        End If

        ' Get settings from settings
        Try
            ' CInt throws on text that is not a number, and SelectedIndex throws on an index
            ' outside the list. Either way the catch falls back to 0, so "5" stored for this
            ' two-item box selects "user directory". Callers set g_blnDisableEvents first, because
            ' each assignment raises the box's SelectedIndexChanged handler.
            Me.ComboBoxSettings.SelectedIndex = CInt(GetSetting("SettingsDialogSettings", "0"))
        Catch ex As Exception
            Me.ComboBoxSettings.SelectedIndex = 0
        End Try

        Try
            ' The same fallback applies here: a bad stored language index selects 0, which is the
            ' German entry.
            Me.ComboBoxLanguage.SelectedIndex = CInt(GetSetting("SettingsDialogLanguage", "0"))
        Catch ex As Exception
            Me.ComboBoxLanguage.SelectedIndex = 0
        End Try

        Try
            ' A bad stored sort order falls back to 0, the alphabetical entry.
            Me.ComboBoxSortOrder.SelectedIndex = CInt(GetSetting("SettingsDialogSortOrder", "0"))
        Catch ex As Exception
            Me.ComboBoxSortOrder.SelectedIndex = 0
        End Try

        Try
            ' The action list has seven entries, indexes 0 to 6. A stored "7" therefore throws and
            ' falls back to 0, activate or deactivate.
            Me.ComboBoxDoubleClickAction.SelectedIndex = CInt(GetSetting("SettingsDialogDoubleClickAction", "0"))
        Catch ex As Exception
            Me.ComboBoxDoubleClickAction.SelectedIndex = 0
        End Try

        ' Init double click action
        Call InitializeDoubleClickAction()

        ' Get other settings from registry
        Me.CheckBoxCopyToClipboard.Checked = CBool(GetSetting("SettingsDialogCopyToClipboard", "False"))
        ' CBool converts the stored "True" or "False" text. The backup and top-most options
        ' default to checked when nothing is stored, and the clipboard and debug options default
        ' to unchecked.
        Me.CheckBoxBackup.Checked = CBool(GetSetting("SettingsDialogBackup", "True"))
        Me.CheckBoxTopMost.Checked = CBool(GetSetting("SettingsDialogTopMost", "True"))
        Me.CheckBoxDebug.Checked = CBool(GetSetting("SettingsDialogDebug", "False"))

        ' Init top most
        Me.TopMost = GetSetting("SettingsDialogTopMost", "True")
    End Sub

    ''' <summary>
    ''' The clipboard check box is enabled only for action index 2, the show-properties entry. For
    ''' example, index 0 or 4 disables it while keeping its Checked value. This runs both at load
    ''' time and after each change of the action.
    ''' </summary>
    Private Sub InitializeDoubleClickAction()
        If Me.ComboBoxDoubleClickAction.SelectedIndex = 2 Then
            Me.CheckBoxCopyToClipboard.Enabled = True
        Else
            Me.CheckBoxCopyToClipboard.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The UI culture is set before InitializeComponent recreates the controls, so anything that
    ''' reads CurrentUICulture during the rebuild uses the new language. Controls.Clear removes the
    ''' old controls first, so the new ones are not added beside them. Events stay disabled from
    ''' this point, because the rebuild and InitializeSettingsForm assign values that would
    ''' otherwise run the change handlers.
    ''' </summary>
    Private Sub SwitchLanguage(ByVal Lang As String)
        ' Set language
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(Lang)

        ' Temporarily disable events
        g_blnDisableEvents = True

        ' Clear controls
        Me.Controls.Clear()

        ' Save settings in registry
        SaveSetting("Language", Lang)

        ' Initialize component and add-ins
        InitializeComponent()
        ' LoadForm and ListAddIns run on the recreated controls before InitializeSettingsForm
        ' restores this dialog's own texts and saved selections.
        LoadForm()
        ListAddIns()

        ' Temporarily disable events
        g_blnDisableEvents = True

        ' Initialize language and settings
        InitializeSettingsForm()

        ' Events are enabled again only after the controls have been rebuilt and refilled,
        ' matching the order used in frmSettings_Load.
        g_blnDisableEvents = False
    End Sub
End Class
