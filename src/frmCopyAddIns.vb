''' <summary>
''' Copies the registry values of add-ins selected in the main form's list into the registry hives
''' of the users checked in this form's list, and restores users' hives from a backup file dated
''' today. A copy run walks each checked user. It loads that user's hive under HKEY_USERS by SID
''' when the hive is not already loaded, copies each selected add-in key's values through CopyAddIn,
''' then unloads the hive unless the user is the current account or is otherwise logged on. Every
''' step is prepended to a text log through WriteToLogFile, and each user row's text and colour
''' report the outcome. g_blnDisableEvents lets bulk check changes skip the per-item label refresh,
''' and the checked users' SIDs and the window size are kept as settings between sessions.
''' </summary>
Public Class frmCopyAddIns
    ''' <summary>
    ''' Full path of the log file; it stays empty until the Load handler sets it, and
    ''' WriteToLogFile, OpenFile and DeleteFile all depend on it.
    ''' </summary>
    Private m_strFile As String = ""

    Private Sub frmCopyAddIns_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Lets the form's KeyDown handler see Esc before the focused child control does, so Esc
        ' closes the dialog from anywhere.
        Me.KeyPreview = True

        ' position of form on screen
        Me.Height = GetSetting("CopyDialogHeight", "200")
        ' Height (default 200) and width (default 333) come from the values stored in
        ' frmCopyAddIns_ResizeEnd; the setting strings are converted implicitly to the integer
        ' properties.
        Me.Width = GetSetting("CopyDialogWidth", "333")
        ' A stored or default value of -1 means no saved position. The checks below then place the
        ' dialog 25 pixels right of and below the main form's corner (for example, main form Top
        ' 100 gives Top 125), or at 0 when the main form sits at a negative coordinate.
        Me.Left = GetSetting("CopyDialogLeft", "-1")
        Me.Top = GetSetting("CopyDialogTop", "-1")
        If Me.Top < 0 Then
            If frmMain.Top >= 0 Then
                Me.Top = frmMain.Top + 25
            Else
                Me.Top = 0
            End If
        End If
        If Me.Left < 0 Then
            If frmMain.Left >= 0 Then
                Me.Left = frmMain.Left + 25
            Else
                Me.Left = 0
            End If
        End If

        ' The add-in count is set only here, when the dialog opens, so it shows the main form's
        ' selection at that moment.
        ToolStripLabelAddIns.Text = "Add-Ins: " & frmMain.ListView.SelectedItems.Count


        ' The same g_blnGerman flag also picks the language of every log entry and message box in
        ' this form.
        If g_blnGerman = True Then
            Me.Text = "Add-Ins kopieren"
            ToolStripLabelUser.Text = "Benutzer:"
            ToolStripButtonAll.ToolTipText = "Alle auswählen"
            ToolStripButtonCopy.ToolTipText = "Kopiervorgang starten"
            ToolStripButtonResult.ToolTipText = "Logdatei anzeigen (+STRG=Logdatei löschen)"
            ToolStripButtonRestore.ToolTipText = "Registrierung wiederherstellen"
            ToolStripButtonExit.ToolTipText = "Beenden"
        Else
            Me.Text = "Copy Add-Ins"
            ToolStripLabelUser.Text = "User:"
            ToolStripButtonAll.ToolTipText = "Select all"
            ToolStripButtonCopy.ToolTipText = "Start copy procedure"
            ToolStripButtonResult.ToolTipText = "Show log file (+CTRL=Delete log file)"
            ToolStripButtonRestore.ToolTipText = "Restore Registry"
            ToolStripButtonExit.ToolTipText = "Exit"
        End If

        ' The log sits in the Internet cache folder under a fixed name. The header entry is
        ' written only when the dialog opens and the file is missing, so a log deleted with
        ' DeleteFile while the dialog is open is recreated by its next entry without that header.
        m_strFile = Environment.GetFolderPath(Environment.SpecialFolder.InternetCache) & "\AddInManagerLogFile.txt"
        If My.Computer.FileSystem.FileExists(m_strFile) = False Then
            If g_blnGerman = True Then
                WriteToLogFile("Logdatei - erstellt vom AddInManager Version " & My.Application.Info.Version.ToString & " - http://www.addin-tools.example" & vbCrLf)
            Else
                WriteToLogFile("Logfile - created by AddInManager version " & My.Application.Info.Version.ToString & " - http://www.addin-tools.example" & vbCrLf)
            End If
        End If
    End Sub

    Private Sub frmCopyAddIns_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' FormClosed runs however the form closes (Esc, the Exit button or the window's close
        ' box), so the checked users are always saved.
        SaveCheckedUser()
    End Sub


    ''' <summary>
    ''' Keeps the newest entry at the top. It reads the whole file, puts a timestamped line in front
    ''' of it, and rewrites the file. A failed read, such as a missing file, leaves the old text
    ''' empty, so the file is created holding only the new entry. An exception from the write is not
    ''' caught here and reaches the caller.
    ''' </summary>
    Private Sub WriteToLogFile(ByVal strText As String)
        Dim strOldText As String = ""
        Try
            strOldText = My.Computer.FileSystem.ReadAllText(m_strFile)
        Catch ex As Exception
        End Try
        If strOldText <> "" Then
            ' For example, a log holding line B with new text A becomes the timestamped A line, a
            ' line break, then B.
            strOldText = "[" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "] - " & strText & vbCrLf & strOldText
        Else
            strOldText = "[" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "] - " & strText & vbCrLf
        End If
        ' False means overwrite rather than append, which is why the old text was joined in front
        ' first.
        My.Computer.FileSystem.WriteAllText(m_strFile, strOldText, False)
    End Sub

    Private Sub frmCopyAddIns_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' ESC pressed
        If e.KeyCode = Keys.Escape Then
            ' Closing raises FormClosed, so leaving with Esc also saves the checked users.
            Me.Close()
        End If
    End Sub

    Private Sub ToolStripButtonAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonAll.Click
        Dim t_SelectedUser As ListView.CheckedListViewItemCollection = Nothing
        Dim intCounter As Integer
        Dim intCounter2 As Integer

        ' While the flag is set, ListView_ItemChecked skips its label refresh for each item
        ' changed below; a single UpdateSelectedUser call follows the loop instead.
        g_blnDisableEvents = True

        t_SelectedUser = ListView.CheckedItems
        ListView.Focus()
        ' Works as a toggle. With 2 of 5 checked, all 5 become checked; with 5 of 5, all are
        ' cleared. An empty list takes the clearing branch, which then does nothing.
        If t_SelectedUser.Count <> ListView.Items.Count Then
            For intCounter = 0 To ListView.Items.Count - 1
                ListView.Items(intCounter).Checked = True
            Next
        Else
            For intCounter2 = 0 To ListView.Items.Count - 1
                ListView.Items(intCounter2).Checked = False
            Next
        End If

        UpdateSelectedUser()

        g_blnDisableEvents = False
    End Sub

    ''' <summary>
    ''' Runs the copy job: it checks the preconditions, then for each checked user it prepares the
    ''' hive, copies every selected add-in, and releases the hive as the user's logon state allows,
    ''' logging each outcome.
    ''' </summary>
    Private Sub ToolStripButtonCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonCopy.Click
        Dim t_SelectedUser As ListView.CheckedListViewItemCollection = Nothing
        Dim t_SelectedAddIn As ListView.SelectedListViewItemCollection = Nothing
        Dim objListViewItemAddIns As ListViewItem = Nothing
        Dim objListViewItemUser As ListViewItem = Nothing
        Dim objCurRegKey As Microsoft.Win32.RegistryKey = Nothing
        Dim objUserRegKey As Microsoft.Win32.RegistryKey = Nothing
        Dim strCurUser As String = ""
        Dim strCurSID As String = ""
        Dim strRegistryPath As String = ""
        Dim strRegistryKey As String = ""
        ' Counts, for the current user only, the add-ins whose every value was written and
        ' verified; it is reset for each user and compared with the selected count to choose the
        ' row colour.
        Dim intCopied As Long = 0

        objListViewItemUser = Nothing
        objListViewItemAddIns = Nothing
        t_SelectedAddIn = Nothing
        t_SelectedUser = Nothing

        ' get selected user
        t_SelectedUser = ListView.CheckedItems

        If g_blnGerman = True Then
            ' The start line is written before the checks below, so a run stopped by one of their
            ' message boxes leaves a start entry with no end entry.
            WriteToLogFile("- - - - - - - - - - - - - Neuer Kopierauftrag gestartet - - - - - - - - - - - - -")
        Else
            WriteToLogFile("- - - - - - - - - - - - - - - New copy job started - - - - - - - - - - - - - - -")
        End If

        ' Requires at least one checked user; otherwise the run stops with only a message.
        If t_SelectedUser.Count = 0 Then
            If g_blnGerman = True Then
                MsgBox("Bitte markieren Sie zum Kopieren von Add-Ins wenigstens 1 Benutzer.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Add-Ins kopieren")
            Else
                MsgBox("Please select at least 1 user to copy Add-Ins.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Copy Add-Ins")
            End If
            Exit Sub
        End If


        ' get selected add-in
        t_SelectedAddIn = frmMain.ListView.SelectedItems
        ' Requires at least one add-in selected in the main form.
        If t_SelectedAddIn.Count = 0 Then
            If g_blnGerman = True Then
                MsgBox("Bitte markieren Sie zum Kopieren von Add-Ins wenigstens 1 Add-In.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Add-Ins kopieren")
            Else
                MsgBox("Please select at least 1 Add-In to copy Add-Ins.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Copy Add-Ins")
            End If
            Exit Sub
        End If


        ' loop through all users
        For Each objListViewItemUser In t_SelectedUser
            ' reset counter for copied add-ins
            intCopied = 0

            ' save data
            strCurUser = objListViewItemUser.SubItems(1).Text
            ' Column 1 holds the user name, used for log text and logged-on checks; column 2 holds
            ' the SID, which addresses the user's hive under HKEY_USERS.
            strCurSID = objListViewItemUser.SubItems(2).Text


            If g_blnGerman = True Then
                WriteToLogFile("Bearbeite Benutzer """ & strCurUser & """")
            Else
                WriteToLogFile("Processing user """ & strCurUser & """")
            End If

            ' current user has no SID, throw back
            If strCurSID = "" Then
                ' A user without a SID is marked red and skipped before any hive is loaded.
                If g_blnGerman = True Then
                    objListViewItemUser.Text = strCurUser & " (keine SID gefunden)"
                    WriteToLogFile(strCurUser & ": Fehler (keine SID gefunden)")
                Else
                    objListViewItemUser.Text = strCurUser & " (SID not found)"
                    WriteToLogFile(strCurUser & ": Error (no SID found)")
                End If
                objListViewItemUser.ForeColor = Color.Red
                Continue For
            End If

            ' Clears a red status left on this row by an earlier run before it is processed again.
            objListViewItemUser.ForeColor = Color.Black

            ' load user registry
            If RegistryIsLoaded(strCurSID) = False Then
                ' A hive that is not yet loaded is loaded for this SID; if loading fails, the user
                ' is skipped with no add-ins tried.
                If UserRegistry.Load_User_Registry(strCurSID, strCurUser) = False Then
                    If g_blnGerman = True Then
                        objListViewItemUser.Text = strCurUser & " (kann Registrierung nicht laden)"
                        WriteToLogFile(strCurUser & ": Fehler (kann Registrierung nicht laden)")
                    Else
                        objListViewItemUser.Text = strCurUser & " (cannot load registry)"
                        WriteToLogFile(strCurUser & ": Error (cannot load registry)")
                    End If
                    ' next user
                    Continue For
                Else
                    objListViewItemUser.ForeColor = Color.Black
                    If g_blnGerman = True Then
                        WriteToLogFile(strCurUser & ": Erfolg (Benutzer-Registrierung geladen)")
                    Else
                        WriteToLogFile(strCurUser & ": Success (users registry loaded)")
                    End If
                End If
            Else
                ' The hive is already loaded. The cases below only log why: it is the account
                ' running the dialog, another logged-on account, or a hive loaded by other means.
                If strCurUser = Environment.UserName Then
                    If g_blnGerman = True Then
                        WriteToLogFile(strCurUser & ": Erfolg (angemeldeter Benutzer - Registrierung muss nicht geladen werden)")
                    Else
                        WriteToLogFile(strCurUser & ": Success (logged on user - must not load registry)")
                    End If
                Else
                    If UserLoggedOn(strCurUser) = True Then
                        If g_blnGerman = True Then
                            WriteToLogFile(strCurUser & ": Erfolg (angemeldeter Benutzer - Registrierung muss nicht geladen werden)")
                        Else
                            WriteToLogFile(strCurUser & ": Success (logged on user - must not load registry)")
                        End If
                    Else
                        If g_blnGerman = True Then
                            WriteToLogFile(strCurUser & ": Erfolg (Registrierung war bereits geladen)")
                        Else
                            WriteToLogFile(strCurUser & ": Success (Registry already loaded)")
                        End If
                    End If
                End If
            End If

            ' read every selected add-in
            For Each objListViewItemAddIns In t_SelectedAddIn
                If g_blnGerman = True Then
                    WriteToLogFile("Kopiere Add-In """ & objListViewItemAddIns.Text & """")
                Else
                    WriteToLogFile("Copying Add-In """ & objListViewItemAddIns.Text & """")
                End If

                ' Main-list column 3 holds the registry path and column 4 the add-in's key name;
                ' the source key is path\key.
                strRegistryPath = objListViewItemAddIns.SubItems(3).Text
                strRegistryKey = objListViewItemAddIns.SubItems(4).Text

                ' get current user registry key
                If objListViewItemAddIns.ForeColor = Color.Red Then
                    ' no HKEY_CURRENT_USER, take HKEY_LOCAL_MACHINE
                    Try
                        ' Add-in rows coloured red are read from HKEY_LOCAL_MACHINE. Other rows
                        ' are read from HKEY_CURRENT_USER when g_blnCurrentUser is set, and from
                        ' HKEY_USERS otherwise, where the path begins with a SID. The key opens
                        ' read-only, and any exception leaves it Nothing.
                        objCurRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strRegistryPath & "\" & strRegistryKey)
                    Catch ex As Exception
                    End Try
                Else
                    ' HKEY_CURRENT_USER
                    If g_blnCurrentUser Then
                        Try
                            objCurRegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strRegistryPath & "\" & strRegistryKey)
                        Catch ex As Exception
                        End Try
                    Else
                        ' HKEY_USERS
                        Try
                            objCurRegKey = Microsoft.Win32.Registry.Users.OpenSubKey(strRegistryPath & "\" & strRegistryKey)
                        Catch ex As Exception
                        End Try
                    End If
                End If

                ' Nothing means the source key is missing or unreadable. The add-in is skipped and
                ' not counted, so the user ends in blue at best.
                If objCurRegKey Is Nothing Then
                    ' no current user registry key - throw back
                    If g_blnGerman = True Then
                        WriteToLogFile(strCurUser & ": Fehler (kein Zugriff auf """ & strRegistryPath & "\" & strRegistryKey & """)")
                    Else
                        WriteToLogFile(strCurUser & ": Error (no access to """ & strRegistryPath & "\" & strRegistryKey & """)")
                    End If
                Else
                    ' current user registry key found - load selected user registry

                    ' remove HKEY_CURRENT_USER or HKEY_USERS from registry path
                    If g_blnCurrentUser = False And objListViewItemAddIns.ForeColor <> Color.Red Then
                        ' Everything up to and including the first backslash (the SID of a user's
                        ' entry; red ones have none) is dropped so the path can sit under the
                        ' target SID. For example, "X\Software\Vendor"
                        ' becomes "Software\Vendor". A path with no backslash stays unchanged,
                        ' because IndexOf returns -1 and Substring(0) keeps it whole.
                        strRegistryPath = strRegistryPath.Substring(strRegistryPath.IndexOf("\") + 1)
                    End If

                    Try
                        ' The target is opened writable under HKEY_USERS\SID, which is the user's
                        ' hive that was confirmed or loaded above.
                        objUserRegKey = Microsoft.Win32.Registry.Users.OpenSubKey(strCurSID & "\" & strRegistryPath & "\" & strRegistryKey, True)
                    Catch ex As Exception
                    End Try

                    ' When the add-in key is absent in the target hive, the parent branch is
                    ' probed to choose between building the whole branch and adding only the key.
                    If objUserRegKey Is Nothing Then
                        ' getting user registry key failed, try creating new registry key
                        ' 1. get branch
                        Try
                            ' The parent path is opened only to learn whether the branch already
                            ' exists.
                            objUserRegKey = Microsoft.Win32.Registry.Users.OpenSubKey(strCurSID & "\" & strRegistryPath, True)
                        Catch ex As Exception
                        End Try
                        If objUserRegKey Is Nothing Then
                            ' need to create branch, with the add-in's key in it
                            Try
                                ' CreateSubKey builds any missing intermediate keys as well, so
                                ' one call creates the branch and the add-in key and returns it
                                ' opened for writing.
                                objUserRegKey = Microsoft.Win32.Registry.Users.CreateSubKey(strCurSID & "\" & strRegistryPath & "\" & strRegistryKey)
                            Catch ex As Exception
                            End Try
                            If Not objUserRegKey Is Nothing Then
                                ' writing branch successful
                                If g_blnGerman = True Then
                                    WriteToLogFile(strCurUser & ": Erfolg (Zweig """ & strRegistryPath & """ angelegt)")
                                Else
                                    WriteToLogFile(strCurUser & ": Success (branch """ & strRegistryPath & """ created)")
                                End If
                            Else
                                ' writing branch failed
                                If g_blnGerman = True Then
                                    WriteToLogFile(strCurUser & ": Fehler (Zweig """ & strRegistryPath & """ konnte nicht angelegt werden)")
                                Else
                                    WriteToLogFile(strCurUser & ": Error (not possible to create branch """ & strRegistryPath & """)")
                                End If
                                ' next add-in
                                objCurRegKey.Close()
                                ' The source key is closed before skipping. Continue For here
                                ' moves the inner loop to the next add-in, not to the next user.
                                objCurRegKey = Nothing
                                Continue For
                            End If
                        Else
                            ' 2. get user registry key
                            Try
                                ' The parent handle served only as a probe, so it is closed before
                                ' the variable is reused, or it would stay open.
                                objUserRegKey.Close()
                                objUserRegKey = Microsoft.Win32.Registry.Users.CreateSubKey(strCurSID & "\" & strRegistryPath & "\" & strRegistryKey)
                            Catch ex As Exception

                            End Try

                            If Not objUserRegKey Is Nothing Then
                                ' branch/key exists now
                                If g_blnGerman = True Then
                                    WriteToLogFile(strCurUser & ": Erfolg (Zweig """ & strRegistryPath & "\" & strRegistryKey & """ angelegt)")
                                Else
                                    WriteToLogFile(strCurUser & ": Success (branch """ & strRegistryPath & "\" & strRegistryKey & """ created)")
                                End If
                            Else
                                ' branch/key creation failed
                                If g_blnGerman = True Then
                                    WriteToLogFile(strCurUser & ": Fehler (Zweig """ & strRegistryPath & "\" & strRegistryKey & """ konnte nicht angelegt werden)")
                                Else
                                    WriteToLogFile(strCurUser & ": Error (not possible to create branch """ & strRegistryPath & "\" & strRegistryKey & """)")
                                End If
                                ' next add-in
                                objCurRegKey.Close()
                                objCurRegKey = Nothing
                                Continue For
                            End If
                        End If
                    End If

                    ' copy add-in
                    If CopyAddIn(objCurRegKey, objUserRegKey, strCurUser) Then
                        ' An add-in is counted only when CopyAddIn reports that all its values
                        ' were written and matched.
                        intCopied = intCopied + 1
                    End If

                    ' close user registry
                    objCurRegKey.Close()
                    ' Both keys are closed and cleared, so each add-in starts with both variables
                    ' set to Nothing.
                    objUserRegKey.Close()
                    objCurRegKey = Nothing
                    objUserRegKey = Nothing
                End If
            Next
            ' Once all add-ins are done, the hive is handled by logon state. The dialog's own
            ' account and other logged-on users keep their hives loaded; any other user's hive is
            ' unloaded, including one that was already loaded before the run. For example, 3
            ' selected with 2 copied shows "(OK 2/3)" in blue, and all copied shows green.
            If strCurUser = Environment.UserName Then
                ' current user
                objListViewItemUser.Text = strCurUser & " (OK " & intCopied & "/" & frmMain.ListView.SelectedItems.Count & ")"
                If g_blnGerman = True Then
                    WriteToLogFile(strCurUser & ": Erfolg (angemeldeter Benutzer - Registrierung kann nicht entladen werden)")
                    WriteToLogFile(strCurUser & ": (OK " & intCopied & "/" & frmMain.ListView.SelectedItems.Count & ")")
                Else
                    WriteToLogFile(strCurUser & ": Success (logged on user - cannot unload registry)")
                    WriteToLogFile(strCurUser & ": (OK " & intCopied & "/" & frmMain.ListView.SelectedItems.Count & ")")
                End If
                If intCopied = frmMain.ListView.SelectedItems.Count Then
                    objListViewItemUser.ForeColor = Color.Green
                Else
                    objListViewItemUser.ForeColor = Color.Blue
                End If
            Else
                ' not current user
                If UserLoggedOn(strCurUser) Then
                    ' user logged on - do not unload registry
                    If g_blnGerman = True Then
                        objListViewItemUser.Text = strCurUser & " (OK " & intCopied & "/" & frmMain.ListView.SelectedItems.Count & ")"
                        WriteToLogFile(strCurUser & ": Erfolg (angemeldeter Benutzer - Registrierung kann nicht entladen werden)")
                        WriteToLogFile(strCurUser & ": (Erfolg " & intCopied & "/" & frmMain.ListView.SelectedItems.Count & ")")
                    Else
                        objListViewItemUser.Text = strCurUser & " (OK " & intCopied & "/" & frmMain.ListView.SelectedItems.Count & ")"
                        WriteToLogFile(strCurUser & ": Success (logged on user - cannot unload registry)")
                        WriteToLogFile(strCurUser & ": (Success " & intCopied & "/" & frmMain.ListView.SelectedItems.Count & ")")
                    End If
                    If intCopied = frmMain.ListView.SelectedItems.Count Then
                        objListViewItemUser.ForeColor = Color.Green
                    Else
                        objListViewItemUser.ForeColor = Color.Blue
                    End If
                Else
                    ' user not logged on - unload registry
                    If UserRegistry.Unload_User_Registry(strCurSID, strCurUser) = False Then
                        ' A failed unload marks the row red whatever the copy count, and the row
                        ' text still reports that count.
                        If g_blnGerman = True Then
                            objListViewItemUser.Text = strCurUser & " (Fehler " & intCopied & "/" & frmMain.ListView.SelectedItems.Count & " - kann Registrierung nicht entladen)"
                            WriteToLogFile(strCurUser & ": Fehler (kann Registrierung nicht entladen)")
                            WriteToLogFile(strCurUser & ": (Fehler " & intCopied & "/" & frmMain.ListView.SelectedItems.Count & ")")
                        Else
                            objListViewItemUser.Text = strCurUser & " (Error " & intCopied & "/" & frmMain.ListView.SelectedItems.Count & " - cannot unload registry)"
                            WriteToLogFile(strCurUser & ": Error (cannot unload registry)")
                            WriteToLogFile(strCurUser & ": (Error " & intCopied & "/" & frmMain.ListView.SelectedItems.Count & ")")
                        End If
                        objListViewItemUser.ForeColor = Color.Red
                    Else
                        objListViewItemUser.Text = strCurUser & " (OK " & intCopied & "/" & frmMain.ListView.SelectedItems.Count & ")"
                        If g_blnGerman = True Then
                            WriteToLogFile(strCurUser & ": Erfolg (Benutzer-Registrierung entladen)")
                            WriteToLogFile(strCurUser & ": (OK " & intCopied & "/" & frmMain.ListView.SelectedItems.Count & ")")
                        Else
                            WriteToLogFile(strCurUser & ": Success (user registry unloaded)")
                            WriteToLogFile(strCurUser & ": (OK " & intCopied & "/" & frmMain.ListView.SelectedItems.Count & ")")
                        End If
                        If intCopied = frmMain.ListView.SelectedItems.Count Then
                            objListViewItemUser.ForeColor = Color.Green
                        Else
                            objListViewItemUser.ForeColor = Color.Blue
                        End If
                    End If
                End If
            End If
        Next


        If g_blnGerman = True Then
            WriteToLogFile("- - - - - - - - - - - - -  Neuer Kopierauftrag beendet  - - - - - - - - - - - - -")
        Else
            WriteToLogFile("- - - - - - - - - - - - - -  New copy job finnished  - - - - - - - - - - - - - -")
        End If
    End Sub

    ''' <summary>
    ''' Copies only the values held directly in the source key, not its subkeys. Each value is
    ''' written with its own kind, then read back and compared. A mismatch or an exception logs the
    ''' value and sets the result to False, but the loop goes on with the remaining values. A key
    ''' with no values returns True. The caller opens and closes both keys.
    ''' </summary>
    Private Function CopyAddIn(ByRef objCurRegKey As Microsoft.Win32.RegistryKey, ByRef objUserRegKey As Microsoft.Win32.RegistryKey, ByVal strUserName As String) As Boolean
        Dim blnResult As Boolean = True
        Dim strRegValue As String = ""
        Dim ex As Exception = Nothing
        For Each strRegValue In objCurRegKey.GetValueNames()
            Try
                ' The value is copied unexpanded, with the kind it has in the source key.
                objUserRegKey.SetValue(strRegValue, objCurRegKey.GetValue(strRegValue, Nothing, Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames), objCurRegKey.GetValueKind(strRegValue))
                ' Both reads omit DoNotExpandEnvironmentNames, so expandable strings are compared
                ' in expanded form on both sides. For array values such as binary or multi-string
                ' data, ToString yields the type name, so this check compares content only for
                ' scalar and string values. A value missing on read-back gives Nothing, whose
                ' ToString throws into the Catch below.
                If objUserRegKey.GetValue(strRegValue).ToString = objCurRegKey.GetValue(strRegValue).ToString Then
                    If g_blnGerman = True Then
                        WriteToLogFile(strUserName & ": Erfolg (Schlüssel """ & strRegValue & """ mit Wert """ & objCurRegKey.GetValue(strRegValue).ToString & """ geschrieben)")
                    Else
                        WriteToLogFile(strUserName & ": Success (key """ & strRegValue & """ with value """ & objCurRegKey.GetValue(strRegValue).ToString & """ sucessfully written)")
                    End If
                Else
                    If g_blnGerman = True Then
                        WriteToLogFile(strUserName & ": Fehler (Werte von Schlüssel """ & strRegValue & """ ungleich. Geschrieben: """ & objCurRegKey.GetValue(strRegValue).ToString & """, gelesen: """ & objUserRegKey.GetValue(strRegValue).ToString & """)")
                    Else
                        WriteToLogFile(strUserName & ": Error (values of key """ & strRegValue & """ different. Written: """ & objCurRegKey.GetValue(strRegValue).ToString & """, read: """ & objUserRegKey.GetValue(strRegValue).ToString & """)")
                    End If
                    blnResult = False
                End If
            Catch ex
                ' The Catch reuses the ex variable declared above; its message reads the source
                ' value again to show what could not be written.
                If g_blnGerman = True Then
                    WriteToLogFile(strUserName & ": Fehler (konnte Schlüssel """ & strRegValue & """ mit Wert """ & objCurRegKey.GetValue(strRegValue).ToString & """ nicht schreiben)")
                Else
                    WriteToLogFile(strUserName & ": Error (it was not able to write the key """ & strRegValue & """ with value """ & objCurRegKey.GetValue(strRegValue).ToString & """)")
                End If
                blnResult = False
            End Try
        Next

        ' True only when every value passed the read-back check.
        Return blnResult
    End Function

    Private Sub ToolStripButtonResult_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonResult.Click
        ' The test is for Ctrl alone; with Ctrl+Shift the flags differ, so the log opens instead
        ' of being deleted.
        If Control.ModifierKeys = Keys.Control Then
            DeleteFile()
        Else
            OpenFile()
        End If
    End Sub

    Private Sub OpenFile()
        If My.Computer.FileSystem.FileExists(m_strFile) Then
            Try
                ' Opens the log in Notepad; a failure to start the process is shown in a message
                ' box.
                Process.Start("notepad", m_strFile)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
            End Try
        Else
            If g_blnGerman Then
                MsgBox("Es ist keine Log-Datei vorhanden. Diese wird beim Kopieren von Add-Ins angelegt.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Logdatei öffnen")
            Else
                MsgBox("No log file exists. It will be created when copying Add-Ins.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Open log file")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes only the log file; the next WriteToLogFile call creates a new one.
    ''' </summary>
    Private Sub DeleteFile()
        If My.Computer.FileSystem.FileExists(m_strFile) Then
            Try
                My.Computer.FileSystem.DeleteFile(m_strFile)
                If g_blnGerman Then
                    MsgBox("Logdatei wurde erfolgreich gelöscht.", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "Logdatei löschen")
                Else
                    MsgBox("Log file successfully deleted.", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "Delete log file")
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
            End Try
        Else
            If g_blnGerman Then
                MsgBox("Es ist keine Log-Datei vorhanden. Diese wird beim Kopieren von Add-Ins angelegt.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Logdatei löschen")
            Else
                MsgBox("No log file exists. It will be created when copying Add-Ins.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Delete log file")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Raised for each single check change; skipped while a bulk change has g_blnDisableEvents set.
    ''' </summary>
    Private Sub ListView_ItemChecked(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckedEventArgs) Handles ListView.ItemChecked
        If g_blnDisableEvents = False Then
            UpdateSelectedUser()
        End If
    End Sub

    Private Sub UpdateSelectedUser()
        If g_blnGerman = True Then
            ' For example, 3 of 5 users checked gives "User: 3/5".
            ToolStripLabelUser.Text = "Benutzer: " & ListView.CheckedItems.Count & "/" & ListView.Items.Count
            ToolStripLabelUser.ToolTipText = "...nach " & ListView.CheckedItems.Count & " Benutzer"
        Else
            ToolStripLabelUser.Text = "User: " & ListView.CheckedItems.Count & "/" & ListView.Items.Count
            ToolStripLabelUser.ToolTipText = "...to " & ListView.CheckedItems.Count & " user"
        End If

    End Sub

    ''' <summary>
    ''' Restores the hive of each checked user from a backup file dated today, after a confirmation,
    ''' and reports each result in the row and the log.
    ''' </summary>
    Private Sub ToolStripButtonRestore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonRestore.Click

        Dim t_SelectedUser As ListView.CheckedListViewItemCollection = Nothing
        Dim objListViewItemUser As ListViewItem = Nothing

        Dim strCurUser As String = ""
        Dim strUserPath As String = ""
        Dim strBackupFile As String = ""

        t_SelectedUser = ListView.CheckedItems

        If t_SelectedUser.Count = 0 Then
            If g_blnGerman = True Then
                MsgBox("Bitte markieren Sie zum Wiederherstellen der Registrierung wenigstens 1 Benutzer.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Registrierung wiederherstellen")
            Else
                MsgBox("Please select at least 1 user to copy Add-Ins.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Restore Registry")
            End If
            Exit Sub
        Else
            If g_blnGerman = True Then
                ' DefaultButton2 makes No the default, so pressing Enter cancels the restore.
                If MsgBox("Möchten Sie die Registrierung der markierten Benutzer wiederherstellen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "Registrierung wiederherstellen") = MsgBoxResult.No Then
                    Exit Sub
                End If
            Else
                If MsgBox("Do you want to restore the registries of the selected user?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "Restore Registry") = MsgBoxResult.No Then
                    Exit Sub
                End If
            End If
        End If


        If g_blnGerman = True Then
            WriteToLogFile("- - - - - - - - - - - Start Registrierungen wiederherstellen - - - - - - - - - - -")
        Else
            WriteToLogFile("- - - - - - - - - - - - - - start restoring registries - - - - - - - - - - - - - -")
        End If
        For Each objListViewItemUser In t_SelectedUser
            ' get user name and user path
            strCurUser = objListViewItemUser.SubItems(1).Text
            ' The user's profile path is looked up by name and is where the backup file is
            ' searched for.
            strUserPath = UserRegistry.GetUserPath(strCurUser)


            If g_blnGerman = True Then
                WriteToLogFile(strCurUser & ": Stelle Registrierung wieder her (Pfad: """ & strUserPath & """)")
            Else
                WriteToLogFile(strCurUser & ": Restore registry (path: """ & strUserPath & """)")
            End If

            ' find backup file for current day
            strBackupFile = GetBackupFile(strUserPath)

            ' An empty result means no backup dated today exists, so this user is marked red and
            ' nothing is restored.
            If strBackupFile = "" Then
                If g_blnGerman = True Then
                    objListViewItemUser.Text = strCurUser & " Fehler (keine Backupdatei gefunden)"
                    WriteToLogFile(strCurUser & ": Fehler (keine Backupdatei gefunden)")
                Else
                    objListViewItemUser.Text = strCurUser & " Error (no backup file found)"
                    WriteToLogFile(strCurUser & ": Error (no backup file found)")
                End If
                objListViewItemUser.ForeColor = Color.Red
            Else
                If g_blnGerman = True Then
                    WriteToLogFile(strCurUser & ": Erfolg (Backupdatei gefunden: """ & strBackupFile & """)")
                Else
                    WriteToLogFile(strCurUser & ": Success (backup file found: """ & strBackupFile & """)")
                End If
                ' restore the registry
                If UserRegistry.RestoreUserRegistry(strBackupFile, False) Then
                    If g_blnGerman = True Then
                        objListViewItemUser.Text = strCurUser & " Erfolg (Registrierung wurde wiederhergestellt)"
                        WriteToLogFile(strCurUser & ": Erfolg (Registrierung wurde wiederhergestellt)")
                    Else
                        objListViewItemUser.Text = strCurUser & " Suiccess (registry restored)"
                        WriteToLogFile(strCurUser & ": Suiccess (registry restored)")
                    End If
                    objListViewItemUser.ForeColor = Color.Green
                Else
                    If g_blnGerman = True Then
                        objListViewItemUser.Text = strCurUser & " Fehler (Registrierung konnte nicht wiederhergestellt werden)"
                        WriteToLogFile(strCurUser & ": Fehler (Registrierung konnte nicht wiederhergestellt werden)")
                    Else
                        objListViewItemUser.Text = strCurUser & " Error (it was not possible to restore the registry)"
                        WriteToLogFile(strCurUser & ": Error (it was not possible to restore the registry)")
                    End If
                    objListViewItemUser.ForeColor = Color.Red
                End If
            End If
        Next

        If g_blnGerman = True Then
            WriteToLogFile("- - - - - - - - - - - Ende Registrierungen wiederherstellen - - - - - - - - - - -")
        Else
            WriteToLogFile("- - - - - - - - - - - - - - end restoring registries - - - - - - - - - - - - - -")
        End If
    End Sub

    ''' <summary>
    ''' Builds the path as the user path, "\NTUSER-", today's local date in yyyy-MM-dd form, then
    ''' ".DAT", so only a backup from the current day is found. Returns an empty string when that
    ''' file is missing, which the caller checks for.
    ''' </summary>
    Private Function GetBackupFile(ByVal strUserPath As String) As String
        ' check if file exists
        Dim strBackupFile As String = strUserPath & "\NTUSER-" & Date.Now.ToString("yyyy-MM-dd") & ".DAT"
        GetBackupFile = ""
        If My.Computer.FileSystem.FileExists(strBackupFile) Then
            GetBackupFile = strBackupFile
        End If
    End Function

    Private Sub ToolStripButtonExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonExit.Click
        ' Closing here also raises FormClosed, which saves the checked users.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Stores the checked users as one setting: "_all_" when every row is checked, otherwise their
    ''' SIDs separated by semicolons.
    ''' </summary>
    Private Sub SaveCheckedUser()
        Dim t_SelectedUser As ListView.CheckedListViewItemCollection = Nothing
        Dim objListViewItem As ListViewItem = Nothing

        Dim strUser As String = ""

        SaveSetting("SelectedUser", "")
        t_SelectedUser = ListView.CheckedItems
        ' An empty list also gives "_all_", because 0 checked equals 0 items.
        If t_SelectedUser.Count = ListView.Items.Count Then
            strUser = "_all_"
        Else
            For Each objListViewItem In t_SelectedUser
                ' The SIDs from column 2 are joined with a trailing semicolon; for example, users
                ' A and B give "A;B;", which is trimmed below to "A;B".
                strUser = strUser & objListViewItem.SubItems.Item(2).Text & ";"
            Next
            Try
                ' With nothing checked, LastIndexOf returns -1 and Substring throws; the exception
                ' is caught, and the empty string is saved.
                strUser = strUser.Substring(0, strUser.LastIndexOf(";"))
            Catch ex As Exception
            End Try
        End If
        SaveSetting("SelectedUser", strUser)
    End Sub

    Private Sub frmCopyAddIns_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        ' store window size
        SaveSetting("CopyDialogHeight", Me.Height)
        ' Only the size is stored here; the Load handler reads it back with defaults of 200 and
        ' 333.
        SaveSetting("CopyDialogWidth", Me.Width)
    End Sub
End Class
