' Shared state and helpers behind an add-in manager window. The module holds the selected user's
' name and SID, the user list, the program list and flags, and offers registry, file and settings
' helpers for the form. LoadForm drives start-up in this order: it reads the language and saved
' filter choices through GetSetting, fills the toolbar combo boxes, resolves the chosen user to a
' SID, and loads that user's registry when it is not the logged-on user. It finishes by checking
' the Outlook security values through CheckAddInSettings. Settings go either to an ini file beside
' the executable or to My.Settings, decided again on every call by UseIniFile, while
' ShowRestartHint accumulates the programs to restart across changes.
Imports System.IO
Imports System.Management
Imports System.Security.Principal
Imports Microsoft.Win32

Module modMain
    ''' <summary>
    ''' Cleared at the start of each LoadForm run and searched by name in GetSID to map a user name
    ''' to its SID.
    ''' </summary>
    Public g_UserList As New List(Of UserInfo)
    ''' <summary>
    ''' Program names added after the fixed Office entry in the program combo; LoadForm tolerates
    ''' Nothing here and then lists only Office.
    ''' </summary>
    Public g_aryPrograms As String() ' Speichert Array
    ''' <summary>
    ''' Taken from the user combo text in LoadForm; compared with Environment.UserName in
    ''' IsCurrentUser and shown in the security warning title.
    ''' </summary>
    Public g_strUserName As String
    ''' <summary>
    ''' SID looked up from g_UserList; used as the first path segment under HKEY_USERS when another
    ''' user's registry is read or written.
    ''' </summary>
    Public g_strUserSID As String
    ''' <summary>
    ''' Accumulated names of programs to restart, joined with ' und ' or ' and '; empty until
    ''' ShowRestartHint first runs.
    ''' </summary>
    Public g_strRestart As String
    ''' <summary>
    ''' Counts calls to ShowRestartHint; a value of 2 or more switches the hint text to the plural
    ''' wording.
    ''' </summary>
    Public g_lngChanges As Long
    ''' <summary>
    ''' True while LoadForm fills and selects combo items, so code that checks it can tell these
    ''' programmatic changes from user input.
    ''' </summary>
    Public g_blnDisableEvents As Boolean
    Public g_blnCurrentUser As Boolean ' Gibt an, ob für den aktuellen Benutzer geöffnet wurde
    Public g_blnIsXPOrLater As Boolean = OSFeature.Feature.IsPresent(OSFeature.Themes) ' Gibt an, ob es sich um XP oder sogar Vista bzw. Windows7/8/8.1 handelt
    ''' <summary>
    ''' Set to true in LoadForm once the selected user's registry is available, either because it is
    ''' the current user or because loading the hive succeeded.
    ''' </summary>
    Public g_blnLoaded As Boolean = False ' Gibt an, ob Daten geladen wurden
    Public g_blnGerman As Boolean = True ' Gibt an, dass die Sprache Deutsch ist
    ''' <summary>
    ''' Read by UseIniFile: while this is false, settings go to My.Settings even when the ini file
    ''' exists.
    ''' </summary>
    Public g_blnWriteAccess As Boolean = False ' Gibt an, dass keine Schreibrechte vorliegen, sofern der Eintrag in der Ini-Datei nicht überschrieben wird

    ''' <summary>
    ''' These paths carry no hive prefix, so they are relative to whichever root key they are opened
    ''' under.
    ''' </summary>
    Public Const ECEENABLED As String = "Software\Microsoft\Exchange\Client\Extensions"
    ''' <summary>
    ''' Sub-key of the enabled path above, so an enumeration of the enabled key's sub-keys also
    ''' returns Disabled.
    ''' </summary>
    Public Const ECEDISABLED As String = "Software\Microsoft\Exchange\Client\Extensions\Disabled"

    ''' <summary>
    ''' Asks the current thread principal for membership in the built-in Administrators role. The
    ''' CType requires that principal to be a WindowsPrincipal, otherwise an InvalidCastException is
    ''' raised. LoadForm uses the result only to label the mode.
    ''' </summary>
    Public Function IsAdmin() As Boolean
        Dim wp As WindowsPrincipal = CType(Threading.Thread.CurrentPrincipal, WindowsPrincipal)
        IsAdmin = wp.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    ''' <summary>
    ''' Returns the text before the first backslash, e.g. 'HKEY_CURRENT_USER\Software\X' gives
    ''' 'HKEY_CURRENT_USER'. The name must contain a backslash, since IndexOf otherwise returns -1
    ''' and Substring with a negative length throws.
    ''' </summary>
    Public Function GetRoot(strKeyName As String) As String
        strKeyName = strKeyName.Substring(0, strKeyName.IndexOf("\"))
        Return strKeyName
    End Function

    ''' <summary>
    ''' Returns everything after the first backslash, e.g. 'HKEY_CURRENT_USER\Software\X' gives
    ''' 'Software\X'. Without a backslash IndexOf gives -1, the start index becomes 0 and the whole
    ''' string comes back.
    ''' </summary>
    Public Function GetPath(strKeyName As String) As String
        strKeyName = strKeyName.Substring(strKeyName.IndexOf("\") + 1)
        Return strKeyName
    End Function

    ''' <summary>
    ''' Linear search by exact name; the first match wins and an unknown name yields an empty
    ''' string.
    ''' </summary>
    Public Function GetSID(strUserName As String) As String
        GetSID = ""
        For i As Integer = 0 To g_UserList.Count - 1
            If g_UserList(i).Name = strUserName Then
                GetSID = g_UserList(i).SID
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Decides whether the selected user is the one running the program and stores the answer in
    ''' g_blnCurrentUser instead of returning it. It starts from true and clears the flag only when
    ''' the logged-on name is known, differs from the selected name, and the selection is neither of
    ''' the two 'current user' placeholder entries.
    ''' </summary>
    Public Sub IsCurrentUser()
        Dim strCU As String = ""
        g_blnCurrentUser = True
        Try
            ' If reading the name fails, strCU stays empty and the condition below keeps the
            ' current-user answer.
            strCU = Environment.UserName
        Catch ex As Exception
        End Try
        If strCU <> "" AndAlso strCU <> g_strUserName AndAlso g_strUserName <> "Aktueller Benutzer" And g_strUserName <> "Current user" Then
            g_blnCurrentUser = False
        End If
    End Sub

    ' Stellt fest ob Outlook installiert ist (Returncode = Versionsnummer (2000 bis 2013) oder 0) und schreibt die Ziffern in den per Ref übergebenen Parameter
    Public Function GetOutlookVersion(ByRef strVersion As String) As Integer
        ' Versions are probed from newest to oldest, so when several are registered the highest
        ' one wins. For example, with both 14.0 and 12.0 present, strVersion becomes '14.0' and
        ' 2010 is returned.
        If TestOutlookVersion("15.0") <> "" Then
            strVersion = "15.0"
            Return 2013
        ElseIf TestOutlookVersion("14.0") <> "" Then
            strVersion = "14.0"
            Return 2010
        ElseIf TestOutlookVersion("12.0") <> "" Then
            strVersion = "12.0"
            Return 2007
        ElseIf TestOutlookVersion("11.0") <> "" Then
            strVersion = "11.0"
            Return 2003
        ElseIf TestOutlookVersion("10.0") <> "" Then
            strVersion = "10.0"
            Return 2002
        ElseIf TestOutlookVersion("9.0") <> "" Then
            strVersion = "9.0"
            Return 2000
        End If
        ' No version found: the ByRef argument is cleared to an empty string and 0 is returned,
        ' which fails the >= 2002 test in CheckAddInSettings.
        strVersion = ""
        Return 0
    End Function

    ' Überprüft ob die entsprechende Outlook-Version in der Registrierung vorhanden ist
    Private Function TestOutlookVersion(strVersion As String) As String
        Dim objKey As RegistryKey = Nothing
        Dim strKeyName As String = "SOFTWARE\Microsoft\Office\" & strVersion & "\Outlook\InstallRoot\"
        Try
            ' Opened read-only under HKEY_LOCAL_MACHINE. A missing key gives Nothing rather than
            ' an exception, and access errors are caught and leave objKey as Nothing.
            objKey = Registry.LocalMachine.OpenSubKey(strKeyName, False)
        Catch ex As Exception
            ' Schlüssel existiert nicht
        End Try
        If objKey Is Nothing = False Then
            Try
                ' GetValue returns Nothing for a missing value, so ToString throws and the catch
                ' treats the version as not found; only a non-empty Path counts.
                If objKey.GetValue("Path").ToString <> "" Then
                    objKey.Close()
                    objKey = Nothing
                    Return strVersion
                End If
            Catch ex As Exception
                ' Kein Wert vorhanden
            End Try
        End If
        ' Reached when the key exists but Path is empty or missing; the handle is closed before
        ' objKey is reused for the second probe.
        If Not objKey Is Nothing Then
            objKey.Close()
        End If
        ' Abfrage ob Click-to-Run-Edition verwendet wird (nur ab Version 14 - Office 2010)
        If strVersion = "14.0" Or strVersion = "15.0" Then
            ' Second probe, only for 14.0 and 15.0: it looks at the Virtual sub-key and accepts a
            ' non-empty VirtualOutlook value in place of Path.
            strKeyName = "SOFTWARE\Microsoft\Office\" & strVersion & "\Outlook\InstallRoot\Virtual"
            Try
                objKey = Registry.LocalMachine.OpenSubKey(strKeyName, False)
            Catch ex As Exception
                ' Schlüssel existiert nicht
            End Try
            If objKey Is Nothing = False Then
                Try
                    If objKey.GetValue("VirtualOutlook").ToString <> "" Then
                        objKey.Close()
                        objKey = Nothing
                        Return strVersion
                    End If
                Catch ex As Exception
                    ' Kein Wert vorhanden
                End Try
            End If
            If Not objKey Is Nothing Then
                objKey.Close()
            End If
        End If
        ' An empty string means neither probe matched; GetOutlookVersion tests for exactly this
        ' value.
        Return ""
    End Function

    ''' <summary>
    ''' Builds 'major.minor.build.private' from the file's version resource, e.g. '15.0.4420.1017'.
    ''' Any exception from GetVersionInfo, such as a missing file, yields an empty string.
    ''' </summary>
    Public Function GetFileVersion(strFile As String) As String
        Dim objFileVersion As FileVersionInfo
        Try
            objFileVersion = FileVersionInfo.GetVersionInfo(strFile)
        Catch ex As Exception
            Return ""
        End Try
        Return objFileVersion.FileMajorPart & "." & objFileVersion.FileMinorPart & "." & objFileVersion.FileBuildPart & "." & objFileVersion.FilePrivatePart
    End Function

    ''' <summary>
    ''' Formats the size as a whole number with one unit. An empty string is returned when the path
    ''' is invalid or the file does not exist.
    ''' </summary>
    Public Function GetFileSize(strFile As String) As String
        Dim objFileInfo As FileInfo = Nothing
        Dim strFileSize As String = ""
        Try
            objFileInfo = New FileInfo(strFile)
        Catch ex As Exception
            ' Bei einem Fehler ist objFileInfo Nothing
        End Try
        If objFileInfo IsNot Nothing AndAlso objFileInfo.Exists = True Then
            ' 1073741824 is 1024 cubed. The thresholds are strict, so exactly 1024 bytes stays
            ' '1024 Byte', while 5000 bytes gives 5000/1024 = 4.88, rounded to '5 KB'. Math.Round
            ' uses banker's rounding here, so 2.5 becomes 2.
            If objFileInfo.Length > 1073741824 Then
                strFileSize = Math.Round((objFileInfo.Length / 1024) / 1024 / 1024, 0) & " GB"
            ElseIf objFileInfo.Length > 1048576 Then ' 1 MB
                strFileSize = Math.Round((objFileInfo.Length / 1024) / 1024, 0) & " MB"
            ElseIf objFileInfo.Length > 1024 Then
                strFileSize = Math.Round(objFileInfo.Length / 1024, 0) & " KB"
            Else
                strFileSize = Math.Round(objFileInfo.Length, 0) & " Byte"
            End If
        End If
        Return strFileSize
    End Function

    ''' <summary>
    ''' Builds the main window from scratch and can be rerun, because every list is cleared first.
    ''' Order matters: users must be listed before the tooltip counts them and before the saved user
    ''' index is applied, and the user and SID must be known before any registry access.
    ''' </summary>
    Public Sub LoadForm()
        Dim intI As Integer = 0
        With frmMain
            g_UserList.Clear()
            ' Held true until the last step, so every combo selection made below is flagged as
            ' programmatic.
            g_blnDisableEvents = True
            ' Any stored language other than 'de-DE', including an empty value, switches the whole
            ' window to English.
            If GetSetting("Language", "") <> "de-DE" Then g_blnGerman = False
            ' Administrator
            If IsAdmin() Then
                If g_blnGerman Then
                    .ToolStripLabelMode.Text = "Adminmodus"
                Else
                    .ToolStripLabelMode.Text = "Admin mode"
                End If
                .ToolStripLabelMode.ForeColor = Color.Red
            Else
                If g_blnGerman Then
                    .ToolStripLabelMode.Text = "Benutzermodus"
                Else
                    .ToolStripLabelMode.Text = "User mode"
                End If
                .ToolStripLabelMode.ForeColor = Color.Green
            End If
            .Text = My.Application.Info.ProductName
            ' Only the word 'für' in the product name is translated; the rest of the title stays
            ' as stored.
            If Not g_blnGerman Then
                .Text = .Text.Replace("für", "for")
            End If
            .ToolStripComboBoxUsers.Items.Clear()
            .ToolStripComboBoxProgram.Items.Clear()
            .ToolStripComboBoxInstallation.Items.Clear()
            .ToolStripComboBoxState.Items.Clear()
            .ToolStripComboBoxType.Items.Clear()
            ' The user combo was just emptied, so the count in the tooltips below reflects only
            ' what ListUser adds.
            ListUser()
            If g_blnGerman Then
                .ToolStripComboBoxUsers.ToolTipText = "Benutzer (" & .ToolStripComboBoxUsers.Items.Count & ")"
                .ToolStripComboBoxProgram.ToolTipText = "Programm"
                .ToolStripComboBoxInstallation.ToolTipText = "Installationsart"
                .ToolStripComboBoxState.ToolTipText = "Add-In-Zustand"
                .ToolStripComboBoxType.ToolTipText = "Add-In-Typ"
                .ToolStripButtonSaveState.ToolTipText = "Aktuellen Zustand speichern..."
                .ToolStripButtonRestoreState.ToolTipText = "Gespeicherten Zustand wiederherstellen..."
                .ToolStripButtonEnableAll.ToolTipText = "Alle Add-Ins aktivieren (+STRG=Hälfte aktivieren)"
                .ToolStripButtonDisableAll.ToolTipText = "Alle Add-Ins deaktivieren (+STRG=Hälfte deaktivieren)"
                .ToolStripButtonDeleteKey.ToolTipText = "Add-In aus Registry löschen"
                .ToolStripButtonInstallation.ToolTipText = "Installationsart wechseln"
                .ToolStripButtonList.ToolTipText = "Add-In-Liste erstellen..."
                .ToolStripButtonCopy.ToolTipText = "Add-Ins kopieren..."
                .ToolStripButtonRegistry.ToolTipText = "Registrierungszweig öffnen"
                .ToolStripButtonExit.ToolTipText = "Beenden"
                .ToolStripButtonExtendDat.ToolTipText = "Datei extend.dat löschen (siehe Hilfe)"
                .ToolStripButtonHelp.ToolTipText = "Online-Hilfe im Internet"
                .ToolStripButtonProperties.ToolTipText = "Eigenschaften anzeigen"
                .ToolStripButtonCleanUp.ToolTipText = "Registrierung bereinigen"
                .ToolStripButtonRestore.ToolTipText = "Registrierung wiederherstellen"
                .ToolStripButtonUpdate.ToolTipText = "Auf neue Version prüfen..."
                .ToolStripButtonRefresh.ToolTipText = "Add-In-Liste aktualisieren"
                .ToolStripButtonReset.ToolTipText = "Filter zurücksetzen"
                .ToolStripButtonSettings.ToolTipText = "Einstellungen..."
                .ToolStripButtonInfo.ToolTipText = "Nutzungsbestimmungen anzeigen"
            Else
                .ToolStripComboBoxUsers.ToolTipText = "User (" & .ToolStripComboBoxUsers.Items.Count & ")"
                .ToolStripComboBoxProgram.ToolTipText = "Program"
                .ToolStripComboBoxInstallation.ToolTipText = "Kind of installation"
                .ToolStripComboBoxState.ToolTipText = "Add-In state"
                .ToolStripComboBoxType.ToolTipText = "Add-In type"
                .ToolStripButtonSaveState.ToolTipText = "Save current state..."
                .ToolStripButtonRestoreState.ToolTipText = "Restore saved state..."
                .ToolStripButtonEnableAll.ToolTipText = "Activate all Add-Ins (+STRG=Activate half)"
                .ToolStripButtonDisableAll.ToolTipText = "Deactivate all Add-Ins (+STRG=Deactivate half)"
                .ToolStripButtonDeleteKey.ToolTipText = "Delete Add-In from the registry"
                .ToolStripButtonInstallation.ToolTipText = "Change kind of installation"
                .ToolStripButtonList.ToolTipText = "Create Add-In list..."
                .ToolStripButtonCopy.ToolTipText = "Copy Add-Ins..."
                .ToolStripButtonRegistry.ToolTipText = "Open registry"
                .ToolStripButtonExit.ToolTipText = "Close"
                .ToolStripButtonExtendDat.ToolTipText = "Delete file extend.dat (see help)"
                .ToolStripButtonHelp.ToolTipText = "Online help in the internet"
                .ToolStripButtonProperties.ToolTipText = "Show properties"
                .ToolStripButtonCleanUp.ToolTipText = "Clean Up Registry"
                .ToolStripButtonRestore.ToolTipText = "Restore registry"
                .ToolStripButtonUpdate.ToolTipText = "Check for new version..."
                .ToolStripButtonRefresh.ToolTipText = "Refresh Add-In list"
                .ToolStripButtonReset.ToolTipText = "Reset filter"
                .ToolStripButtonSettings.ToolTipText = "Settings..."
                .ToolStripButtonInfo.ToolTipText = "Show terms of use"
            End If
            ' Vorhandene in Einstellungen gespeicherte Werte den ComboBoxen zuweisen
            Try
                ' The stored string is converted to an index. A non-numeric value or an index
                ' beyond the list throws, and the first user is selected instead.
                .ToolStripComboBoxUsers.SelectedIndex = GetSetting("User", "0")
            Catch ex As Exception
                .ToolStripComboBoxUsers.SelectedIndex = 0
            End Try
            ' The chosen display name drives everything after this: the current-user test, the SID
            ' lookup and whether another user's registry must be loaded.
            g_strUserName = .ToolStripComboBoxUsers.Text
            IsCurrentUser()
            g_strUserSID = GetSID(g_strUserName)
            If g_blnCurrentUser = False Then
                ' For another user, the registry is loaded through the SID. On failure the message
                ' label is shown in place of the add-in list and g_blnLoaded is not set here.
                If Not UserRegistry.Load_User_Registry(g_strUserSID, g_strUserName) Then
                    If g_blnGerman Then
                        frmMain.LabelNoAddIns.Text = "Die Registrierung des Benutzers konnte nicht geladen werden. Eventuell ist der Benutzer deaktiviert, angemeldet oder Sie haben keinen Zugriff auf dessen Registrierung."
                    Else
                        frmMain.LabelNoAddIns.Text = "Unable to load the registry of the user. May be he is logged on, deactivated or you have no access to his registry."
                    End If
                    frmMain.LabelNoAddIns.Visible = True
                Else
                    g_blnLoaded = True
                End If
            Else
                g_blnLoaded = True
            End If
            GetAddIns() ' muss vor dem Hinzufügen der Programme ausgeführt werden
            ' A saved program that can no longer be found is replaced by 'Office' in the settings,
            ' so the restore further down reads an entry that exists.
            If ProgramExists(GetSetting("Program", "Outlook")) = False Then
                SaveSetting("Program", "Office")
            End If
            ' 'Office' is always item 0, ahead of the discovered programs.
            .ToolStripComboBoxProgram.Items.Add("Office")
            If Not g_aryPrograms Is Nothing Then
                For intI = 0 To g_aryPrograms.Length - 1
                    .ToolStripComboBoxProgram.Items.Add(g_aryPrograms(intI))
                Next
            End If
            ' The item order defines the index stored under 'Installation', so both languages keep
            ' the same sequence and a saved index means the same choice in either.
            If g_blnGerman Then
                .ToolStripComboBoxInstallation.Items.Add("Rot + Grün")
                .ToolStripComboBoxInstallation.Items.Add("Rot")
                .ToolStripComboBoxInstallation.Items.Add("Grün")
            Else
                .ToolStripComboBoxInstallation.Items.Add("Red + Green")
                .ToolStripComboBoxInstallation.Items.Add("Red")
                .ToolStripComboBoxInstallation.Items.Add("Green")
            End If
            ' Same index rule as above: 'State' stores the position, so the order all,
            ' deactivated, activated is fixed in both languages.
            If g_blnGerman Then
                .ToolStripComboBoxState.Items.Add("Alle")
                .ToolStripComboBoxState.Items.Add("Deaktiviert")
                .ToolStripComboBoxState.Items.Add("Aktiviert")
                .ToolStripComboBoxState.ToolTipText = "Add-In-Zustand"
            Else
                .ToolStripComboBoxState.Items.Add("All")
                .ToolStripComboBoxState.Items.Add("Deactivated")
                .ToolStripComboBoxState.Items.Add("Activated")
                .ToolStripComboBoxState.ToolTipText = "Add-In state"
            End If
            ' Same index rule for 'Type'; the five entries appear in the same order in both
            ' languages.
            If g_blnGerman Then
                .ToolStripComboBoxType.Items.Add("Alle")
                .ToolStripComboBoxType.Items.Add("Add-In")
                .ToolStripComboBoxType.Items.Add("ECE")
                .ToolStripComboBoxType.Items.Add("2010 Fix")
                .ToolStripComboBoxType.Items.Add("TALBEZO-Tools")
                .ToolStripComboBoxType.ToolTipText = "Add-In-Typ"
            Else
                .ToolStripComboBoxType.Items.Add("All")
                .ToolStripComboBoxType.Items.Add("Add-In")
                .ToolStripComboBoxType.Items.Add("ECE")
                .ToolStripComboBoxType.Items.Add("2010 Fix")
                .ToolStripComboBoxType.Items.Add("TALBEZO-Tools")
                .ToolStripComboBoxType.ToolTipText = "Add-In type"
            End If
            Try
                ' Selected by name rather than by index, so the choice does not depend on the
                ' order of the discovered programs.
                .ToolStripComboBoxProgram.Text = GetSetting("Program", "Outlook")
            Catch ex As Exception
                .ToolStripComboBoxProgram.SelectedIndex = 0
            End Try
            Try
                ' Each saved index is applied in its own Try, so one bad value falls back to 0
                ' without affecting the other combos.
                .ToolStripComboBoxInstallation.SelectedIndex = GetSetting("Installation", "0")
            Catch ex As Exception
                .ToolStripComboBoxInstallation.SelectedIndex = 0
            End Try
            Try
                .ToolStripComboBoxState.SelectedIndex = GetSetting("State", "0")
            Catch ex As Exception
                .ToolStripComboBoxState.SelectedIndex = 0
            End Try
            Try
                .ToolStripComboBoxType.SelectedIndex = GetSetting("Type", "0")
            Catch ex As Exception
                .ToolStripComboBoxType.SelectedIndex = 0
            End Try

            ' Kontextmenüs beschriften
            .ContextMenuStrip1.Items(0).Text = .ToolStripButtonInstallation.ToolTipText
            .ContextMenuStrip1.Items(0).Image = .ToolStripButtonInstallation.Image
            .ContextMenuStrip1.Items(1).Text = .ToolStripButtonProperties.ToolTipText
            .ContextMenuStrip1.Items(1).Image = .ToolStripButtonProperties.Image
            .ContextMenuStrip1.Items(2).Text = .ToolStripButtonRegistry.ToolTipText
            .ContextMenuStrip1.Items(2).Image = .ToolStripButtonRegistry.Image
            .ContextMenuStrip1.Items(3).Text = .ToolStripButtonDeleteKey.ToolTipText
            .ContextMenuStrip1.Items(3).Image = .ToolStripButtonDeleteKey.Image
            .ContextMenuStrip1.Items(4).Text = .ToolStripButton2010Fix.ToolTipText
            .ContextMenuStrip1.Items(4).Image = .ToolStripButton2010Fix.Image
            ' The copy caption is made singular because the context menu entry acts on a single
            ' add-in.
            .ContextMenuStrip1.Items(5).Text = .ToolStripButtonCopy.ToolTipText.Replace("Add-Ins", "Add-In")
            .ContextMenuStrip1.Items(5).Image = .ToolStripButtonCopy.Image
            If g_blnGerman Then
                .ContextMenuStrip1.Items(7).Text = "Liste aktualisieren"
                .ContextMenuStrip1.Items(8).Text = "Filter zurücksetzen"
            Else
                .ContextMenuStrip1.Items(7).Text = "Refresh list"
                .ContextMenuStrip1.Items(8).Text = "Reset filter"
            End If
            ' The second context menu reuses the refresh and reset captions just set on the first.
            .ContextMenuStrip2.Items(0).Text = .ContextMenuStrip1.Items(7).Text
            .ContextMenuStrip2.Items(1).Text = .ContextMenuStrip1.Items(8).Text
            ' Beschriftung
            If g_blnGerman Then
                .LabelMain.Text = "Aktivieren bzw. deaktivieren Sie hier die gewünschten Add-Ins:"
            Else
                .LabelMain.Text = "Activate and/or deactivate here the desired Add-Ins:"
            End If
            ' Runs near the end so the warning can use the g_strUserName and g_strUserSID resolved
            ' above.
            If CheckAddInSettings() = True Then
                .PictureBoxWarning.Visible = True
            End If
            ' Events are enabled again only after every combo has its final selection.
            g_blnDisableEvents = False
        End With
    End Sub

    ''' <summary>
    ''' Returns true when the selected user's Outlook security key holds Level = 1 or
    ''' DontTrustInstalledFiles = 1. In that case the combined warning is placed on the warning
    ''' picture's tooltip. Only versions from 10.0 upward are examined, and another user's key is
    ''' read through HKEY_USERS with the SID.
    ''' </summary>
    Public Function CheckAddInSettings() As Boolean
        Dim objKey As RegistryKey = Nothing
        Dim strVersion As String = ""
        Dim strLevel As String = ""
        Dim strWarning As String = ""
        Dim blnReturn As Boolean = False
        If GetOutlookVersion(strVersion) >= 2002 Then
            ' Sicherheitsstufe überprüfen (Level DWord 1-3)
            Try
                If g_blnCurrentUser = True Then
                    objKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & strVersion & "\Outlook\Security")
                Else
                    objKey = Registry.Users.OpenSubKey(g_strUserSID & "\Software\Microsoft\Office\" & strVersion & "\Outlook\Security")
                End If
            Catch ex As Exception
                ' Schlüssel existiert nicht
            End Try
            If objKey Is Nothing = False Then
                Try
                    ' A missing value leaves strLevel empty, which counts as no problem.
                    strLevel = objKey.GetValue("Level").ToString
                Catch ex As Exception
                    ' Kein Wert vorhanden
                End Try
                If strLevel = "1" Then
                    If g_blnGerman Then
                        strWarning = "Die Makrosicherheitseinstellungen stehen auf der niedrigsten Stufe 1!" & ControlChars.CrLf & "Damit werden alle Makros ohne Warnung ausgeführt, was nicht empfohlen wird." & ControlChars.CrLf & "Sofern diese Einstellung nicht bewusst vorgenommen wurde, sollte sie besser" & ControlChars.CrLf & "auf die Standardeinstellung (Stufe 3) zurückgesetzt werden."
                    Else
                        strWarning = "The macro secuirty settings are set to the lowest level 1!" & ControlChars.CrLf & "All macros will be executed without any warning message." & ControlChars.CrLf & "If this happend by accident it is recommended to set it back to the" & ControlChars.CrLf & "the default level 3."
                    End If
                End If
                ' Cleared so that the Level value cannot be taken for the second setting when that
                ' value is absent.
                strLevel = ""
                ' Abfrage auf Integrierten Virenscanner
                Try
                    strLevel = objKey.GetValue("DontTrustInstalledFiles").ToString
                Catch ex As Exception
                    ' Kein Wert vorhanden
                End Try
                ' This part always begins with two line breaks, which are removed further down
                ' when it is the only warning.
                If strLevel = "1" Then
                    With frmMain
                        If g_blnGerman Then
                            strWarning &= ControlChars.CrLf & ControlChars.CrLf & "Die Option zur Übernahme der Makrosicherheitseinstellungen für installierte Add-Ins ist aktiviert!" & ControlChars.CrLf & "Dies kann zur Beeinträchtigung oder Fehlfunktion von Add-Ins führen. Falls diese Option nicht" & ControlChars.CrLf & "bewusst aktiviert wurde, wird empfohlen die Einstellung rückgängig zu machen (Standard)."
                        Else
                            strWarning &= ControlChars.CrLf & ControlChars.CrLf & "The option to take over the macro security settings for installed Add-Ins! This may result" & ControlChars.CrLf & "in problems with Add-Ins. If this happend by accident it should be deactivated (default)."
                        End If
                    End With
                End If
                objKey.Close()
                objKey = Nothing
                If strWarning <> "" Then
                    ' Drops the leading break pair when the first warning is absent: Left takes
                    ' four characters, CR LF CR LF, and Mid from position 5 keeps the rest, so the
                    ' tooltip does not start with blank lines.
                    If Left(strWarning, 4) = ControlChars.CrLf & ControlChars.CrLf Then strWarning = Mid(strWarning, 5)
                    With frmMain
                        If g_blnGerman Then
                            .ToolTip1.ToolTipTitle = "Ein Problem mit den Sicherheitseinstellungen von " & g_strUserName & " wurde erkannt!"
                            strWarning &= ControlChars.CrLf & ControlChars.CrLf & "Wenn Sie die Sicherheitseinstellungen jetzt auf den Standardwert zurücksetzen möchten" & ControlChars.CrLf & "doppelklicken Sie bitte auf das Warnsymbol."
                        Else
                            .ToolTip1.ToolTipTitle = "A problem with the security settings of " & g_strUserName & " were detected!"
                            strWarning &= ControlChars.CrLf & ControlChars.CrLf & "If you want to reset your security settings to the default value, please" & ControlChars.CrLf & "double click on the warning icon."
                        End If
                        ' The appended hint points to the double-click on the warning icon, which
                        ' leads to the reset below.
                        .ToolTip1.SetToolTip(.PictureBoxWarning, strWarning)
                    End With
                    blnReturn = True
                End If
            End If
        End If
        Return blnReturn
    End Function

    ''' <summary>
    ''' Asks for confirmation, then writes Level = 3 and DontTrustInstalledFiles = 0 as DWORDs to
    ''' the selected user's security key and reads both back. True is returned only when both read
    ''' back as expected. Every path after the question ends in a message box, while a 'No' answer
    ''' returns false without one.
    ''' </summary>
    Public Function ResetAddInSettings() As Boolean
        Dim objKey As RegistryKey = Nothing
        Dim strVersion As String = ""
        Dim blnReturn As Boolean = False
        If g_blnGerman Then
            If MsgBox("Sicherheitseinstellungen jetzt auf den Standardwert zurücksetzen (empfohlen)?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Sicherheitseinstellungen zurücksetzen") = MsgBoxResult.No Then
                Return False
            End If
        Else
            If MsgBox("Reset security settings to the default value now (recommended)?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Reset security settings") = MsgBoxResult.No Then
                Return False
            End If
        End If
        ' The return value is ignored; only the version string is needed for the key path.
        GetOutlookVersion(strVersion)
        Try
            If g_blnCurrentUser = True Then
                ' Opened writable by the second argument. When that is refused, the exception is
                ' caught and objKey stays Nothing, which leads to the failure message.
                objKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & strVersion & "\Outlook\Security", True)
            Else
                objKey = Registry.Users.OpenSubKey(g_strUserSID & "\Software\Microsoft\Office\" & strVersion & "\Outlook\Security", True)
            End If
        Catch ex As Exception
            ' Schlüssel existiert nicht
        End Try
        If objKey IsNot Nothing = True Then
            Try
                ' Ändern der Werte
                objKey.SetValue("Level", 3, RegistryValueKind.DWord)
                objKey.SetValue("DontTrustInstalledFiles", 0, RegistryValueKind.DWord)
                ' Read back to confirm that both writes took effect before success is reported.
                If objKey.GetValue("Level").ToString = "3" And objKey.GetValue("DontTrustInstalledFiles").ToString = "0" Then
                    blnReturn = True
                End If
            Catch ex As Exception
            Finally
                ' Finally closes the key whether the writes succeeded or threw.
                objKey.Close()
                objKey = Nothing
            End Try
        End If
        If blnReturn = True Then
            If g_blnGerman Then
                MsgBox("Die Sicherheitseinstellungen wurden auf den Standardwert zurückgesetzt." & ControlChars.CrLf & "Hinweis: Die Änderung wird erst nach einem Neustart von Outlook wirksam", MsgBoxStyle.Information, "Sicherheitseinstellungen zurücksetzen")
            Else
                MsgBox("The security settings are now resetted to the default value." & ControlChars.CrLf & "Note: The changes take effect after a restart of Outlook", MsgBoxStyle.Information, "Reset security settings")
            End If
        Else
            If g_blnGerman Then
                MsgBox("Die Sicherheitseinstellungen konnten nicht zurückgesetzt werden.", MsgBoxStyle.Critical, "Sicherheitseinstellungen zurücksetzen")
            Else
                MsgBox("The security settings could not be reset.", MsgBoxStyle.Critical, "Reset security settings")
            End If
        End If
        Return blnReturn
    End Function

    ' Prüft, ob es sich um eines der eigenen Tools handelt
    Public Function IsStuffTool(ByVal strToolName As String) As Boolean
        ' Exact, whole-name match against a fixed list that includes German and English spellings
        ' of the same entries; anything else, including an empty string, returns false.
        Select Case strToolName
            Case "AttachmentsManager", "ChangeNames", "ContactMaker", "ContactMaker Pro", "ContactMakerPro", "ContactMakerExcel", "ContactMakerProExcel", "CopyFolder", "CustomAnniversaries", "CustomBirthdays", "EditContacts", "FixMyBars", "FormatNumbers", "ShowMailHeader", "SubjectMarker", "LiveUpdate für TALBEZO-Tools", "LiveUpdate for TALBEZO-Tools", "Lizenzierung für TALBEZO-Tools", "Licensing for TALBEZO-Tools", "LicenseTALBEZOTools"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ' Webseite aufrufen
    Public Sub GotoWebPage(ByVal strUrl As String)
        Try
            ' Process.Start opens the address with the shell's associated handler. Any failure is
            ' shown with the exception text and the address, and nothing is rethrown.
            Process.Start(strUrl)
        Catch ex As Exception
            If g_blnGerman Then
                MsgBox("Die Internetseite konnte leider nicht geöffnet werden." & ControlChars.CrLf & "(" & strUrl & ")" & ControlChars.CrLf & ControlChars.CrLf & "Fehler: " & ex.Message & ControlChars.CrLf & ControlChars.CrLf & "Bitte wenden Sie sich an den Hersteller.", MsgBoxStyle.Critical + MsgBoxStyle.ApplicationModal, "Webseite öffnen")
            Else
                MsgBox("It was not possible to open the webpage." & ControlChars.CrLf & "(" & strUrl & ")" & ControlChars.CrLf & ControlChars.CrLf & "Error: " & ex.Message & ControlChars.CrLf & ControlChars.CrLf & "Please contact the developer.", MsgBoxStyle.Critical + MsgBoxStyle.ApplicationModal, "Webseite öffnen")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shows the terms modally in the current language. The License setting is read only after
    ''' ShowDialog returns, so whatever was stored during the dialog decides whether the application
    ''' exits.
    ''' </summary>
    Public Sub ShowInfoDialog()
        With frmInfo
            If g_blnGerman Then
                .Text = "Nutzungsbestimmungen"
                .TextBoxInfo.Text = My.Resources.German
                .ButtonAccept.Text = "Akzeptieren"
                .ButtonDecline.Text = "Ablehnen"
            Else
                .Text = "Terms of use"
                .TextBoxInfo.Text = My.Resources.English
                .ButtonAccept.Text = "Accept"
                .ButtonDecline.Text = "Decline"
            End If
            ' The stored value decides whether the dialog stays above other windows; the False
            ' default is converted to a string for GetSetting.
            .TopMost = GetSetting("SettingsDialogTopMost", False)
            ' Puts the caret at the start so the text shows from the top.
            .TextBoxInfo.SelectionStart = 0
            .ShowDialog()
        End With
        ' Akzeptiert
        If GetSetting("License", False) = False Then
            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' Counts one change and adds the list item's group to the programs needing a restart, then
    ''' updates the warning tooltip and shows the warning picture.
    ''' </summary>
    Public Sub ShowRestartHint(objListItem As ListViewItem)
        With frmMain
            ' Hinweis anzeigen
            g_lngChanges += 1
            ' InStr prevents duplicates, and a name contained in one already listed is skipped as
            ' well. Example: changes in groups 'A', then 'B', then 'A' give 'A und B'. A change in
            ' the 'Office' group only sets 'Office' while the text is still empty.
            If InStr(g_strRestart, objListItem.Group.ToString) = 0 And objListItem.Group.ToString <> "Office" Then
                If g_strRestart = "" Then
                    ' Office nur hinzufügen, wenn nichts anderes hinzugefügt wurde
                    g_strRestart = objListItem.Group.ToString
                Else
                    g_strRestart &= " und " & objListItem.Group.ToString
                End If
                ' Replacing on every call keeps all separators English, because new ones are
                ' always appended as ' und '.
                If g_blnGerman = False Then g_strRestart = g_strRestart.Replace(" und ", " and ")
            ElseIf g_strRestart = "" Then
                g_strRestart = "Office"
            End If
            If g_blnGerman Then
                .ToolTip1.ToolTipTitle = "Neustart erforderlich!"
                ' Without themes support, the hint names the program selected in the combo instead
                ' of the accumulated list.
                If g_blnIsXPOrLater Then
                    If g_lngChanges < 2 Then
                        .ToolTip1.SetToolTip(.PictureWarning, "Damit die vorgenommene Änderung wirksam wird, müssen Sie " & g_strRestart & " neu starten.")
                    Else
                        .ToolTip1.SetToolTip(.PictureWarning, "Damit die vorgenommenen Änderungen wirksam werden, müssen Sie " & g_strRestart & " neu starten.")
                    End If
                Else
                    If g_lngChanges < 2 Then
                        .ToolTip1.SetToolTip(.PictureWarning, "Damit die vorgenommene Änderung wirksam wird, müssen Sie " & .ToolStripComboBoxProgram.Text & " neu starten.")
                    Else
                        .ToolTip1.SetToolTip(.PictureWarning, "Damit die vorgenommenen Änderungen wirksam werden, müssen Sie " & .ToolStripComboBoxProgram.Text & " neu starten.")
                    End If
                End If
            Else
                .ToolTip1.ToolTipTitle = "Restart required!"
                If g_blnIsXPOrLater Then
                    If g_lngChanges < 2 Then
                        .ToolTip1.SetToolTip(.PictureWarning, "To take effect of the adjustment you have to restart " & g_strRestart & ".")
                    Else
                        .ToolTip1.SetToolTip(.PictureWarning, "To take effect of the adjustments you have to restart " & g_strRestart & ".")
                    End If
                Else
                    If g_lngChanges < 2 Then
                        .ToolTip1.SetToolTip(.PictureWarning, "To take effect of the adjustment you have to restart " & .ToolStripComboBoxProgram.Text & ".")
                    Else
                        .ToolTip1.SetToolTip(.PictureWarning, "To take effect of the adjustments you have to restart " & .ToolStripComboBoxProgram.Text & ".")
                    End If
                End If
            End If
            ' The label moves right by 22 pixels only when the picture first becomes visible, so
            ' repeated calls do not shift it further.
            If .PictureWarning.Visible = False Then
                .LabelMain.Left += 22
            End If
            .PictureWarning.Visible = True
        End With
    End Sub

    ''' <summary>
    ''' ANSI entry point for reading ini values; it fills the supplied buffer and returns the number
    ''' of characters copied.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' ANSI entry point for writing an ini key; SaveSetting ignores its return value.
    ''' </summary>
    Private Declare Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Reads from section 'Settings' of the ini file when UseIniFile allows it, otherwise from
    ''' My.Settings, where strDefault is not used.
    ''' </summary>
    Public Function GetSetting(strKey As String, strDefault As String) As String
        Dim strIniFile As String = ""
        If UseIniFile(strIniFile) = False Then
            Return My.Settings(strKey).ToString
        Else
            Dim intRet As Integer
            ' 1024-character buffer, so longer values are cut to fit. The API returns the copied
            ' length, so Substring removes the padding: a stored '2' gives intRet 1 and the result
            ' '2'. A missing key returns strDefault the same way.
            Dim strData As String = Space(1024)
            intRet = GetPrivateProfileString("Settings", strKey, strDefault, strData, strData.Length, strIniFile)
            Return strData.Substring(0, intRet)
        End If
    End Function

    ''' <summary>
    ''' Writes to the same store GetSetting reads, chosen again by UseIniFile on each call.
    ''' </summary>
    Public Sub SaveSetting(strKey As String, strValue As String)
        Dim strIniFile As String = ""
        If UseIniFile(strIniFile) = False Then
            My.Settings(strKey) = strValue
        Else
            WritePrivateProfileString("Settings", strKey, strValue, strIniFile)
        End If
    End Sub

    ''' <summary>
    ''' True only when the ini file exists and g_blnWriteAccess is true. The ini path is returned
    ''' through strIniFile in every case.
    ''' </summary>
    Public Function UseIniFile(ByRef strIniFile As String) As Boolean
        UseIniFile = True
        strIniFile = GetIniFile() ' Als Ref Variable zurückgeben
        If My.Computer.FileSystem.FileExists(strIniFile) = False Then
            UseIniFile = False
        ElseIf g_blnWriteAccess = False Then
            UseIniFile = False
        End If
    End Function

    Public Function GetIniFile() As String
        ' The path is fixed to the program's startup folder, so the ini file must sit beside the
        ' executable.
        Return Application.StartupPath & "\AddInManager.ini"
    End Function

    ''' <summary>
    ''' Probes write permission by creating and then deleting an empty '~tmp.txt' in the folder that
    ''' contains strFile. Any exception during either step returns false.
    ''' </summary>
    Public Function WriteAccess(strFile As String) As Boolean
        Dim strTempFile As String = ""
        Try
            strTempFile = My.Computer.FileSystem.GetParentPath(strFile) & "\~tmp.txt"
            ' Testdatei erstellen
            My.Computer.FileSystem.WriteAllText(strTempFile, "", False)
            ' wieder löschen
            My.Computer.FileSystem.DeleteFile(strTempFile)
            ' Rückgabewert
            WriteAccess = True
        Catch ex As Exception
            WriteAccess = False
        End Try
    End Function


End Module
