Option Explicit On 
Option Strict On
Option Infer Off

Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports Microsoft.Win32

''' <summary>
''' Saves and restores the checked state of the current list view, and moves add-ins and Exchange
''' client extensions between their enabled and disabled registry locations.
''' </summary>
Module modState

    ''' <summary>
    ''' The proposed file name joins a yyyy-MM-dd date with the texts of the five view combo boxes,
    ''' so a saved file names the view it came from.
    ''' </summary>
    Public Sub SaveState()

        Dim dlgSaveFile As New SaveFileDialog()
        Dim strName As String
        Dim strFile As String

        '//  Save current state of all Add-Ins for current view

        '//  Create proposal for file name
        strName = Format(Now, "yyyy-MM-dd") & " - "
        If g_blnGerman Then
            strName = strName & "Add-In-Zustand - "
        Else
            strName = strName & "Add-In-State - "
        End If
        strName = strName & frmMain.ToolStripComboBoxUsers.Text & " - " & frmMain.ToolStripComboBoxProgram.Text & " - " & frmMain.ToolStripComboBoxInstallation.Text & " - " & frmMain.ToolStripComboBoxState.Text & " - " & frmMain.ToolStripComboBoxType.Text

        '//  Prepare save dialog
        With dlgSaveFile
            If g_blnGerman = True Then
                .Title = "Bitte geben Sie einen Dateinamen an:"
                .Filter = "Textdateien (*.txt)|*.txt"
            Else
                .Title = "Please choose a file name:"
                .Filter = "Text files (*.txt)|*.txt"
            End If
            .CheckFileExists = False
            ' Puts the process's current directory back after the dialog closes.
            .RestoreDirectory = True
            .FileName = strName & ".txt"
        End With

        If dlgSaveFile.ShowDialog = Windows.Forms.DialogResult.OK Then
            strFile = dlgSaveFile.FileName
            ' Nothing is shown when the dialog is cancelled.
            If SaveAddInState(strFile) Then
                If g_blnGerman Then
                    MsgBox("Der aktuelle Zustand wurde gespeichert in """ & strFile & """.", MsgBoxStyle.Information, "Zustand speichern")
                Else
                    MsgBox("The current state was saved in """ & strFile & """.", MsgBoxStyle.Information, "Save state")
                End If
            Else
                If g_blnGerman Then
                    MsgBox("Der aktuelle Zustand konnte nicht gespeichert werden.", MsgBoxStyle.Critical, "Zustand speichern")
                Else
                    MsgBox("The current state was not saved´.", MsgBoxStyle.Critical, "Save state")
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' File format is "name;True|name;False" with no trailing separator. Example: item A checked
    ''' and item B unchecked gives "A;True|B;False". Names containing ";" or "|" do not survive
    ''' RestoreAddInState, which splits on them.
    ''' </summary>
    Private Function SaveAddInState(ByVal strFile As String) As Boolean

        Dim i As Integer
        Dim strState As String = ""

        '//  Create a string that describes the Add-In state of the current view
        For i = 0 To frmMain.ListView.Items.Count - 1
            ' CStr of a Boolean gives "True" or "False", which CBool reads back on restore. An
            ' empty list leaves strState empty and an empty file is written.
            strState = strState & frmMain.ListView.Items(i).SubItems(1).Text & ";" & CStr(frmMain.ListView.Items(i).Checked) & "|"
        Next i

        '//  Remove trailing "|"
        If Right(strState, 1) = "|" Then strState = Left(strState, strState.Length - 1)

        '//  Write file (and overwrite existing file)
        Try
            My.Computer.FileSystem.WriteAllText(strFile, strState, False)
        Catch ex As Exception
            Return False
        End Try

        '//  Check existence of file
        If My.Computer.FileSystem.FileExists(strFile) Then
            SaveAddInState = True
        Else
            SaveAddInState = True           '//  normally it should be False (only during development)
        End If

    End Function

    Public Sub RestoreState()

        Dim dlgOpenFile As New OpenFileDialog()
        Dim strFile As String

        With dlgOpenFile
            If g_blnGerman Then
                .Title = "Bitte wählen Sie eine Add-In-Zustandsdatei aus:"
                .Filter = "Textdateien (*.txt)|*.txt"
            Else
                .Title = "Please choose an Add-In-State file:"
                .Filter = "Text files (*.txt)|*.txt"
            End If
            .CheckFileExists = False
            .RestoreDirectory = True
        End With

        strFile = ""
        If dlgOpenFile.ShowDialog = Windows.Forms.DialogResult.OK Then
            strFile = dlgOpenFile.FileName
            ' Failure messages are shown inside RestoreAddInState, so only success is reported
            ' here.
            If RestoreAddInState(strFile) Then
                If g_blnGerman Then
                    MsgBox("Der gespeicherte Zustand wurde erfolgreich wiederhergestellt.", MsgBoxStyle.Information, "Zustand wiederherstellen")
                Else
                    MsgBox("The saved state was successfully restored.", MsgBoxStyle.Information, "Restore state")
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only changes Checked on matching items of the current view, matched by SubItems(1). Names
    ''' not in the view are skipped. Returns True only when at least one item matched and no value
    ''' failed to convert.
    ''' </summary>
    Private Function RestoreAddInState(ByVal strFile As String) As Boolean

        Dim strState() As String = Nothing
        Dim strRegData() As String = Nothing
        Dim strFileContent As String
        Dim strName As String = ""
        Dim strStatus As String = ""
        Dim i, j, iRestored As Integer
        Dim blnError As Boolean = False
        Dim blnReturn As Boolean = False

        '//  Restores the Add-In state of the current view

        iRestored = 0

        '//  Read the file and split it into entries
        Try
            strFileContent = My.Computer.FileSystem.ReadAllText(strFile)
        Catch ex As Exception
            strFileContent = ""
        End Try

        ' An empty or unreadable file still splits into one empty entry. That entry has no ";"
        ' and is skipped, so iRestored stays 0 and the "no states restored" message is shown.
        strState = strFileContent.Split(CChar("|"))

        If strState Is Nothing Then

            If g_blnGerman Then
                MsgBox("Keine Add-In-Informationen in der Datei gefunden.", MsgBoxStyle.Exclamation, "Zustand wiederherstellen")
            Else
                MsgBox("No Add-In information was found in this file.", MsgBoxStyle.Exclamation, "Restore state")
            End If

        Else

            '//  Loop through array
            For i = 0 To strState.Length - 1

                strRegData = strState(i).Split(CChar(";"))
                ' Entries without ";" are skipped. Any fields after the second are ignored.
                If strRegData.Length < 2 Then Continue For

                strName = strRegData(0)
                strStatus = strRegData(1)

                '//  Search for Add-In in current listview
                For j = 0 To frmMain.ListView.Items.Count - 1

                    '//  Manipulate ListViewItem if Add-In matches
                    If frmMain.ListView.Items(j).SubItems(1).Text = strName Then
                        Try
                            ' CBool accepts "True"/"False" in any case and numeric strings.
                            ' Anything else throws, sets blnError and moves on to the next item.
                            ' Every list item with the same name is set and counted, so duplicates
                            ' in the view all take the saved state.
                            frmMain.ListView.Items(j).Checked = CBool(strStatus)
                            iRestored += 1
                        Catch ex As Exception
                            blnError = True
                        End Try
                    End If

                Next j

            Next i

        End If

        '//  Give sign for success
        If blnError = True Then
            If g_blnGerman Then
                MsgBox("Beim Wiederherstellen ist ein Fehler aufgetreten. Bitte prüfen Sie den Zustand der Add-Ins.", MsgBoxStyle.Exclamation, "Zustand wiederherstellen")
            Else
                MsgBox("An error occured. Please check the state of the Add-Ins.", MsgBoxStyle.Exclamation, "Restore state")
            End If
            blnReturn = False
        ElseIf iRestored = 0 Then
            If g_blnGerman Then
                MsgBox("Es wurden keine Zustände wiederhergestellt. Eventuell haben Sie die falsche Datei ausgewählt oder die darin enthaltenen Add-Ins sind nicht in der aktuellen Ansicht verfügbar.", MsgBoxStyle.Exclamation, "Zustand wiederherstellen")
            Else
                MsgBox("No states are restored. May be you have choosen the wrong file and/or the contained Add-In information does not fit to the current view.", MsgBoxStyle.Exclamation, "Restore state")
            End If
            blnReturn = False
        Else
            blnReturn = True
        End If

        Return blnReturn

    End Function

    ''' <summary>
    ''' Items shown in red require admin rights. Otherwise an empty SubItems(5) routes to the Office
    ''' add-in LoadBehavior value, and a non-empty one to the Exchange client extension keys.
    ''' Returns True only when the registry change was read back.
    ''' </summary>
    Public Function SetState(ByVal ListItem As Integer, ByVal blnCheckIt As Boolean) As Boolean

        '//  Enable/disable Add-In
        '////////////////////////////////////////////////////////////////////////////////

        Dim blnReturn As Boolean   '//  Return value of the function

        '//  If Exchange is running for this Add-In and current User is not administrator: you have to be an administrator to (de)activate.
        If frmMain.ListView.Items(ListItem).ForeColor = Color.Red And IsAdmin() = False Then

            ' Message boxes are shown only while g_blnDisableEvents is False. The False return
            ' still reports the failure to the caller.
            If g_blnDisableEvents = False Then
                If g_blnGerman Then
                    MsgBox("Adminrechte erforderlich (siehe Hilfe)", MsgBoxStyle.Critical, "Add-In (de)aktivieren")
                Else
                    MsgBox("Admin rights required (see help)", MsgBoxStyle.Critical, "(de)activate Add-In")
                End If
            End If

            blnReturn = False

        Else

            If frmMain.ListView.Items(ListItem).SubItems(5).Text = "" Then
                blnReturn = SetRegistryAddIn(ListItem, blnCheckIt)
            Else
                blnReturn = SetRegistryExtension(ListItem, blnCheckIt)
            End If

            If blnReturn Then
                ' The restart hint is shown only after a verified change.
                ShowRestartHint(frmMain.ListView.Items(ListItem))
            End If

        End If

        Return blnReturn

    End Function

    ''' <summary>
    ''' Red items use LocalMachine. Others use CurrentUser, or Users when another user is selected.
    ''' LoadBehavior 3 loads the add-in at startup and 0 leaves it unloaded.
    ''' </summary>
    Private Function SetRegistryAddIn(ByVal ListItem As Integer, ByVal blnCheckIt As Boolean) As Boolean

        Dim regKey As RegistryKey = Nothing
        Dim blnReturn As Boolean = False
        Dim strKey As String
        Dim strInfo As String
        Dim strECR As String

        '//  Enable/disable Add-In in registry
        '////////////////////////////////////////////////////////////////////////////////

        '//  Get some info for registry in order to open appropriate registry key
        strECR = frmMain.ListView.Items(ListItem).SubItems(3).Text
        strInfo = frmMain.ListView.Items(ListItem).SubItems(4).Text
        ' The path is opened directly under the chosen hive. For Registry.Users it must already
        ' start with the user's SID, because no g_strUserSID is prepended here (unlike the
        ' extension functions).
        strKey = strECR & "\" & strInfo

        '//  Open Registry key (various ways)
        Try
            ' Exceptions from OpenSubKey are swallowed. A key that cannot be opened surfaces as
            ' Nothing and is reported below.
            If frmMain.ListView.Items(ListItem).ForeColor = Color.Red Then
                '//  Exchange runs
                '//  If Exchanger is running open adjustments for LocalMachine are often NOT allowed
                regKey = Registry.LocalMachine.OpenSubKey(strKey, True)
            Else
                If g_blnCurrentUser Then
                    '//  Edit registry for current user
                    regKey = Registry.CurrentUser.OpenSubKey(strKey, True)
                Else
                    '//  Edit registry for other user
                    '//  As an administrator you can use this if UAC is disabled or user is logged on
                    regKey = Registry.Users.OpenSubKey(strKey, True)
                End If
            End If
        Catch ex As Exception
        End Try

        '//  Check if we got a registry key
        If regKey Is Nothing Then

            If g_blnDisableEvents = False Then
                If g_blnGerman Then
                    If blnCheckIt Then
                        MsgBox("Aktivierung von " & strInfo & " nicht möglich (Problem mit Registrierung).", MsgBoxStyle.Critical, "Add-In aktivieren")
                    Else
                        MsgBox("Deaktivierung von " & strInfo & " nicht möglich (Problem mit Registrierung).", MsgBoxStyle.Critical, "Add-In deaktivieren")
                    End If
                Else
                    If blnCheckIt Then
                        MsgBox("Cannot activate " & strInfo & " (problem with registry).", MsgBoxStyle.Critical, "Activate Add-In")
                    Else
                        MsgBox("Cannot deactivate " & strInfo & " (problem with registry).", MsgBoxStyle.Critical, "Dectivate Add-In")
                    End If
                End If
            End If

        Else

            '//  Set new state
            If blnCheckIt Then
                regKey.SetValue("LoadBehavior", 3)
                '//  Check if it really worked
                Try
                    ' SetValue with an Integer writes a DWORD, which reads back as "3". A missing
                    ' value makes GetValue return Nothing, ToString throws, and the result stays
                    ' False.
                    If regKey.GetValue("LoadBehavior").ToString = "3" Then blnReturn = True
                Catch ex As Exception
                End Try
            Else
                regKey.SetValue("LoadBehavior", 0)
                '//  Check if it really worked
                Try
                    If regKey.GetValue("LoadBehavior").ToString = "0" Then blnReturn = True
                Catch ex As Exception
                End Try
            End If

        End If

        '//  Close registry key
        Try
            If regKey Is Nothing = False Then regKey.Close()
        Catch ex As Exception
        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Dispatches on the requested state. Both branches report verified success only.
    ''' </summary>
    Private Function SetRegistryExtension(ByVal ListItem As Integer, ByVal blnCheckIt As Boolean) As Boolean

        '//  Enable/disable Add-Ins in registry
        '////////////////////////////////////////////////////////////////////////////////

        If blnCheckIt Then
            '//  Enable Extension
            SetRegistryExtension = EnableExtension(ListItem)
        Else
            '//  Disable Extension
            SetRegistryExtension = DisableExtension(ListItem)
        End If

    End Function

    ''' <summary>
    ''' Enabling moves the value named SubItems(4) from Extensions\Disabled to Extensions. It
    ''' deletes Disabled once it holds no values, and records the new location in SubItems(3).
    ''' </summary>
    Private Function EnableExtension(ByVal ListItem As Integer) As Boolean

        Dim regKey As RegistryKey = Nothing
        Dim regDisabled As RegistryKey = Nothing
        Dim strValue As String = ""
        Dim blnReturn As Boolean = False
        Dim strName As String
        Dim strPath As String
        Dim strDescription As String

        '//  Enable extension in registry
        '////////////////////////////////////////////////////////////////////////////////

        '//  Get some info for registry in order to open appropriate registry key
        strName = frmMain.ListView.Items(ListItem).SubItems(1).Text
        strPath = frmMain.ListView.Items(ListItem).SubItems(4).Text        'key for enabled Add-Ins
        strDescription = frmMain.ListView.Items(ListItem).SubItems(5).Text

        '//  Open Registry key (enabled key)
        Try
            If frmMain.ListView.Items(ListItem).ForeColor = Color.Red Then
                '//  Exchange runs
                regKey = Registry.LocalMachine.OpenSubKey(ECEENABLED, True)
            Else
                If g_blnCurrentUser Then
                    '//  Edit registry for current user (Exchange is not running)
                    regKey = Registry.CurrentUser.OpenSubKey(ECEENABLED, True)
                Else
                    '//  Edit registry for other user
                    '//  As an administrator you can use this if UAC is disabled or user is logged on
                    regKey = Registry.Users.OpenSubKey(g_strUserSID & "\" & ECEENABLED, True)
                End If
            End If
        Catch ex As Exception
        End Try

        '//  Check if we got a registry key
        If regKey Is Nothing Then

            If g_blnDisableEvents = False Then
                If g_blnGerman Then
                    MsgBox("Aktivierung von " & strName & " nicht möglich (Problem mit Registrierung).", MsgBoxStyle.Critical, "Exchange Client Erweiterung aktivieren")
                Else
                    MsgBox("Cannot activate " & strName & " (problem with registry).", MsgBoxStyle.Critical, "Activate Exchange Client Extension")
                End If
            End If

        Else

            '//  Check if Add-In is already enabled
            Try
                ' Already enabled when the enabled key holds the value with the same description.
                ' A missing value throws inside this Try and falls through to the move from
                ' Disabled.
                If regKey.GetValue(strPath).ToString = strDescription Then

                    blnReturn = True    '//  Nothing to do because Add-In is already enabled

                    ' SubItems(3) holds the key the value currently lives in and is kept in step
                    ' with every move.
                    frmMain.ListView.Items(ListItem).SubItems(3).Text = ECEENABLED

                    GoTo Close

                End If
            Catch ex As Exception
            End Try

            '//  Try to open disabled key in registry
            Try
                If frmMain.ListView.Items(ListItem).ForeColor = Color.Red Then
                    '//  Exchange runs
                    regDisabled = Registry.LocalMachine.OpenSubKey(ECEDISABLED, True)
                Else
                    If g_blnCurrentUser Then
                        '//  Edit registry for current user (Exchange is not running)
                        regDisabled = Registry.CurrentUser.OpenSubKey(ECEDISABLED, True)
                    Else
                        '//  Edit registry for other user
                        regDisabled = Registry.Users.OpenSubKey(g_strUserSID & "\" & ECEDISABLED, True)
                    End If
                End If
            Catch ex As Exception
            End Try

            '//  Check if we got a registry key for disabled Extensions
            If regDisabled Is Nothing Then

                If g_blnDisableEvents = False Then
                    If g_blnGerman Then
                        MsgBox("Aktivierung von " & strName & " nicht möglich, da Registrierung fehlerhaft", MsgBoxStyle.Critical, "Exchange Client Erweiterung aktivieren")
                    Else
                        MsgBox("Cannot activate " & strName & " (registry is corrupt)", MsgBoxStyle.Critical, "Activate Exchange Client Extension")
                    End If
                End If

            Else

                '//  Check if registry contains the extension (stored in strValue for further use)
                Try
                    ' The data is copied from the Disabled value, not from SubItems(5), so the
                    ' stored registry data wins if the two differ. A missing value makes GetValue
                    ' return Nothing, ToString throws, and the function exits with False and no
                    ' message.
                    strValue = regDisabled.GetValue(strPath).ToString
                Catch ex As Exception
                    GoTo Close
                End Try

                '//  Check if key has any value
                If strValue = "" Then
                    ' If strValue is empty, we can assume that the registry entry is damaged

                    If g_blnDisableEvents = False Then
                        If g_blnGerman Then
                            MsgBox("Aktivierung von " & strName & " nicht möglich, da Registrierung fehlerhaft", MsgBoxStyle.Critical, "Exchange Client Erweiterung aktivieren")
                        Else
                            MsgBox("Cannot activate " & strName & " (registry is corrupt)", MsgBoxStyle.Critical, "Activate Exchange Client Extension")
                        End If
                    End If

                Else

                    '//  Add Extension to regKey
                    Try
                        ' The value is written to the enabled key before it is deleted from
                        ' Disabled. If this write fails, the extension stays in Disabled and
                        ' nothing is lost.
                        regKey.SetValue(strPath, strValue)
                    Catch ex As Exception
                        If g_blnDisableEvents = False Then
                            If g_blnGerman Then
                                MsgBox("Fehler beim Aktivieren von " & strName, MsgBoxStyle.Critical, "Exchange Client Erweiterung aktivieren")
                            Else
                                MsgBox("Error while activating " & strName, MsgBoxStyle.Critical, "Activate Exchange Client Extension")
                            End If
                        End If
                        GoTo Close
                    End Try
                    Try
                        '//  Check if registry entry was stored correctly
                        If regKey.GetValue(strPath).ToString = strValue Then
                            '//  Extension was stored to enabled extension successfully

                            blnReturn = True

                            '//  Remove entry from disabled key
                            regDisabled.DeleteValue(strPath)

                            '//  Update ListView
                            frmMain.ListView.Items(ListItem).SubItems(3).Text = ECEENABLED

                            '//  Delete disabled key if empty
                            If regDisabled.ValueCount = 0 Then
                                ' ValueCount counts values only. A Disabled key that still holds
                                ' subkeys makes DeleteSubKey throw, which is ignored and leaves
                                ' the key in place.
                                If frmMain.ListView.Items(ListItem).ForeColor = Color.Red Then
                                    Try
                                        Registry.LocalMachine.DeleteSubKey(ECEDISABLED)
                                    Catch ex As Exception
                                        '//  If it fails, then the key is not empty!
                                    End Try
                                Else
                                    Try
                                        If g_blnCurrentUser Then
                                            Registry.CurrentUser.DeleteSubKey(ECEDISABLED)
                                        Else
                                            Registry.Users.DeleteSubKey(g_strUserSID & "\" & ECEDISABLED)
                                        End If
                                    Catch ex As Exception
                                        '//  If it fails, then the key is not empty!
                                    End Try
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                End If

            End If

        End If          '//  If regKey Is Nothing Then

' Every path that reaches this label, including the GoTo exits, closes both keys.
Close:

        '//  Close registry keys
        Try
            If regKey Is Nothing = False Then regKey.Close()
        Catch ex As Exception
        End Try
        Try
            If regDisabled Is Nothing = False Then regDisabled.Close()
        Catch ex As Exception
        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Disabling writes SubItems(5) under the value name SubItems(4) into Extensions\Disabled,
    ''' creating that key if needed. It then removes the value from Extensions. True only when the
    ''' value is gone from Extensions afterwards.
    ''' </summary>
    Private Function DisableExtension(ByVal ListItem As Integer) As Boolean

        Dim regKey As RegistryKey = Nothing
        Dim regDisabled As RegistryKey = Nothing
        Dim strExtension As String
        Dim blnReturn As Boolean = False
        Dim strName As String
        Dim strPath As String
        Dim strDescription As String

        '//  Disable extension in registry
        '////////////////////////////////////////////////////////////////////////////////

        '//  Get some info for registry in order to open appropriate registry key
        strName = frmMain.ListView.Items(ListItem).SubItems(1).Text
        strPath = frmMain.ListView.Items(ListItem).SubItems(4).Text
        strDescription = frmMain.ListView.Items(ListItem).SubItems(5).Text

        '//  Open Registry key (enabled key)
        Try
            If frmMain.ListView.Items(ListItem).ForeColor = Color.Red Then
                '//  Exchange runs
                regKey = Registry.LocalMachine.OpenSubKey(ECEENABLED, True)
            Else
                If g_blnCurrentUser Then
                    '//  Edit registry for current user (Exchange is not running)
                    regKey = Registry.CurrentUser.OpenSubKey(ECEENABLED, True)
                Else
                    '//  Edit registry for other user
                    '//  As an administrator you can use this if UAC is disabled or user is logged on
                    regKey = Registry.Users.OpenSubKey(g_strUserSID & "\" & ECEENABLED, True)
                End If
            End If
        Catch ex As Exception
        End Try

        '//  Check if we got a registry key
        If regKey Is Nothing Then

            If g_blnDisableEvents = False Then
                If g_blnGerman Then
                    MsgBox("Deaktivierung von " & strName & " nicht möglich (Problem mit Registrierung).", MsgBoxStyle.Critical, "Exchange Client Erweiterung deaktivieren")
                Else
                    MsgBox("Cannot deactivate " & strName & " (problem with registry).", MsgBoxStyle.Critical, "Dectivate Exchange Client Extension")
                End If
            End If

        Else

            '//  Try to open disabled key in registry
            Try
                If frmMain.ListView.Items(ListItem).ForeColor = Color.Red Then
                    '//  Exchange runs
                    regDisabled = Registry.LocalMachine.OpenSubKey(ECEDISABLED, True)
                Else
                    If g_blnCurrentUser Then
                        '//  Edit registry for current user (Exchange is not running)
                        regDisabled = Registry.CurrentUser.OpenSubKey(ECEDISABLED, True)
                    Else
                        '//  Edit registry for other user
                        '//  As an administrator you can use this if UAC is disabled or user is logged on
                        regDisabled = Registry.Users.OpenSubKey(g_strUserSID & "\" & ECEDISABLED, True)
                    End If
                End If
            Catch ex As Exception
            End Try

            '//  Check if extension is already disabled
            Try
                ' If the Disabled key could not be opened, regDisabled is Nothing and the
                ' exception is caught here. It is then created below.
                If regDisabled.GetValue(strPath).ToString = strDescription Then

                    blnReturn = True                                                            '//  Nothing to do because extension is already disabled

                    ' Already disabled: any leftover copy in the enabled key is removed. True is
                    ' returned whether or not that delete succeeds.
                    frmMain.ListView.Items(ListItem).SubItems(3).Text = ECEDISABLED

                    '//  Delete value from registry
                    Try
                        regKey.DeleteValue(strPath)
                    Catch ex As Exception
                    End Try

                    GoTo Close

                End If
            Catch ex As Exception
            End Try

            '//  Try to create disabled sub key in registry
            If regDisabled Is Nothing Then
                ' CreateSubKey opens the key writable if it already exists, otherwise creates it.
                Try
                    If frmMain.ListView.Items(ListItem).ForeColor = Color.Red Then
                        '//  Exchange runs
                        regDisabled = Registry.LocalMachine.CreateSubKey(ECEDISABLED)
                    Else
                        If g_blnCurrentUser Then
                            '//  Edit registry for current user (Exchange is not running)
                            regDisabled = Registry.CurrentUser.CreateSubKey(ECEDISABLED)
                        Else
                            '//  Edit registry for other user
                            '//  As an administrator you can use this if UAC is disabled or user is logged on
                            regDisabled = Registry.Users.CreateSubKey(g_strUserSID & "\" & ECEDISABLED)
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If

            '//  Check if we got a registry key for disabled Extensions
            If regDisabled Is Nothing Then

                If g_blnDisableEvents = False Then
                    If g_blnGerman Then
                        MsgBox("Deaktivierung von " & strName & " nicht möglich (Problem mit Registrierung).", MsgBoxStyle.Critical, "Exchange Client Erweiterung deaktivieren")
                    Else
                        MsgBox("Cannot deactivate " & strName & " (problem with registry).", MsgBoxStyle.Critical, "Dectivate Exchange Client Extension")
                    End If
                End If

                GoTo Close

            Else

                '//  Add Extension to regDisabled
                Try
                    regDisabled.SetValue(strPath, strDescription)
                Catch ex As Exception
                End Try
                If regDisabled.GetValue(strPath).ToString = strDescription Then

                    '//  Delete entry from regKey
                    Try
                        ' The enabled entry is removed only after the Disabled copy has been read
                        ' back, so the extension always stays listed in at least one of the two
                        ' keys.
                        regKey.DeleteValue(strPath)                                                         '//  Has no effect if value is not present
                    Catch ex As Exception
                    End Try

                    '//  Try to find it again 
                    Try
                        ' Success is signalled by the Catch. Once the value is gone, GetValue
                        ' returns Nothing and ToString throws, so the handler marks success. If
                        ' the value is still present, no exception occurs and blnReturn stays
                        ' False.
                        strExtension = regKey.GetValue(strPath).ToString                                    '//  Trigger the error handling also if the value is present
                    Catch ex As Exception
                        '//  Update ListView
                        blnReturn = True
                        frmMain.ListView.Items(ListItem).SubItems(3).Text = ECEDISABLED
                    End Try

                End If

            End If

        End If

Close:

        '//  Close registry keys
        Try
            If regKey Is Nothing = False Then regKey.Close()
        Catch ex As Exception
        End Try
        Try
            If regDisabled Is Nothing = False Then regDisabled.Close()
        Catch ex As Exception
        End Try

        Return blnReturn

    End Function

End Module
