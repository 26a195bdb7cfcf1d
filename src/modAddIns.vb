Imports Microsoft.Win32

Module modAddIns

    ''' <summary>
    ''' Rebuilds g_aryPrograms from the user's Office key and then from HKLM. The list has no
    ''' duplicates and is sorted at the end. If neither the current user nor a loaded hive is
    ''' selected, only HKLM is scanned.
    ''' </summary>
    Public Sub GetAddIns()

        Dim objRegKey As RegistryKey = Nothing
        Dim strRoot As String
        Dim strSID As String

        'Initialisation
        strSID = ""
        strRoot = ""
        ' Must start empty, because AddOfficeProgram only appends and the scans below run
        ' again on each call.
        g_aryPrograms = Nothing 'Remove all elements in array

        'Open registry keys and look for add-ins
        'First: Enumerate and list "Outlook Current User" Add-Ins
        If g_blnCurrentUser Then
            'Current user
            Try
                objRegKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office")
                ' strRoot tells FindECE which hive to search for client extensions.
                strRoot = "CU"
            Catch ex As Exception
            End Try
        ElseIf g_blnLoaded Then
            'Somebody else
            Try
                objRegKey = Registry.Users.OpenSubKey(g_strUserSID & "\Software\Microsoft\Office")
                strRoot = "Users"
                strSID = g_strUserSID
            Catch ex As Exception
            End Try
        End If

        If Not objRegKey Is Nothing Then
            EnumerateOffice(objRegKey)
            FindECE(strRoot, strSID)
            objRegKey.Close()
            objRegKey = Nothing
        End If

        'Second: Enumerate and list "Outlook Local Machine" Add-Ins
        'Local machine
        Try
            objRegKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Office")
        Catch ex As Exception
        End Try

        If Not objRegKey Is Nothing Then
            EnumerateOffice(objRegKey)
            FindECE("LM", "")
            objRegKey.Close()
            objRegKey = Nothing
        End If

        If Not g_aryPrograms Is Nothing Then
            Array.Sort(g_aryPrograms)
        End If

    End Sub

    ''' <summary>
    ''' Each subkey of Office is a program name. It is added only when its Addins key exists and
    ''' has at least one subkey.
    ''' </summary>
    Private Sub EnumerateOffice(ByRef objRegKey As RegistryKey)

        Dim objSubRegKey As RegistryKey = Nothing
        Dim objProgramRegKey As RegistryKey = Nothing
        Dim strSubKey As String

        For Each strSubKey In objRegKey.GetSubKeyNames()
            Try
                ' If the program key can't be opened, the second OpenSubKey throws, and the
                ' catch leaves objSubRegKey as Nothing, so that subkey is skipped.
                objProgramRegKey = objRegKey.OpenSubKey(strSubKey)
                objSubRegKey = objProgramRegKey.OpenSubKey("Addins")
                objProgramRegKey.Close()
            Catch ex As Exception
            End Try

            If Not objSubRegKey Is Nothing Then
                'Add product only if add-ins exist
                If objSubRegKey.GetSubKeyNames.Length > 0 Then
                    AddOfficeProgram(strSubKey)
                End If
                objSubRegKey.Close()
                objSubRegKey = Nothing
            End If
        Next strSubKey

    End Sub

    ''' <summary>
    ''' Appends a program name unless it is already present.
    ''' </summary>
    Private Sub AddOfficeProgram(ByVal strSubKeyName As String)

        'Add program to array
        If g_aryPrograms Is Nothing Then
            ReDim g_aryPrograms(0)
            g_aryPrograms(0) = strSubKeyName
        Else
            'Check if this program already exists in the array
            If ProgramExists(strSubKeyName) Then
                Exit Sub
            Else
                ' ReDim to the old Length adds one slot. For example, Length 2 becomes indexes
                ' 0 to 2, and the new name goes into index 2.
                ReDim Preserve g_aryPrograms(g_aryPrograms.Length)
                g_aryPrograms(g_aryPrograms.Length - 1) = strSubKeyName
            End If

        End If

    End Sub

    ''' <summary>
    ''' Adds "Outlook" as a program when no Outlook Addins key was found but client extensions
    ''' exist. This lets ECE-only setups still get an Outlook group. Enabled extensions are
    ''' checked first; the Disabled key is checked only when no enabled ones are found.
    ''' </summary>
    Private Sub FindECE(ByVal strRoot As String, ByVal strSid As String)

        Dim objSubRegKey As RegistryKey = Nothing

        'If there is any Outlook add-in the next one is surely fired
        If Not ProgramExists("Outlook") Then
            'Is ECE available?
            Select Case strRoot
                Case "CU"
                    Try
                        objSubRegKey = Registry.CurrentUser.OpenSubKey(ECEENABLED)
                    Catch ex As Exception
                    End Try
                Case "LM"
                    Try
                        objSubRegKey = Registry.LocalMachine.OpenSubKey(ECEENABLED)
                    Catch ex As Exception
                    End Try
                ' Covers the "Users" root, where the hive is under HKEY_USERS\<strSid>.
                Case Else
                    Try
                        objSubRegKey = Registry.Users.OpenSubKey(strSid & "\" & ECEENABLED)
                    Catch ex As Exception
                    End Try
            End Select

            'Add entry only if values exist
            If Not objSubRegKey Is Nothing Then
                If objSubRegKey.GetValueNames.Length > 0 Then
                    AddOfficeProgram("Outlook")
                    objSubRegKey.Close()
                    objSubRegKey = Nothing
                    Exit Sub
                End If
                objSubRegKey.Close()
                objSubRegKey = Nothing
            End If

            'If not we have to look if ECE is disabled
            Select Case strRoot
                Case "CU"
                    Try
                        objSubRegKey = Registry.CurrentUser.OpenSubKey(ECEDISABLED)
                    Catch ex As Exception
                    End Try
                Case "LM"
                    Try
                        objSubRegKey = Registry.LocalMachine.OpenSubKey(ECEDISABLED)
                    Catch ex As Exception
                    End Try
                Case Else
                    Try
                        objSubRegKey = Registry.Users.OpenSubKey(strSid & "\" & ECEDISABLED)
                    Catch ex As Exception
                    End Try
            End Select

            If Not objSubRegKey Is Nothing Then
                If objSubRegKey.GetValueNames.Length > 0 Then
                    AddOfficeProgram("Outlook")
                    objSubRegKey.Close()
                    objSubRegKey = Nothing
                    Exit Sub
                End If
                objSubRegKey.Close()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Linear scan with an exact string comparison. Returns False when the array is empty.
    ''' </summary>
    Public Function ProgramExists(ByVal strProgram As String) As Boolean

        Dim intT1 As Integer

        ProgramExists = False

        If g_aryPrograms Is Nothing Then
            Exit Function
        Else
            For intT1 = 0 To g_aryPrograms.Length - 1
                If strProgram = g_aryPrograms(intT1) Then ProgramExists = True
            Next
        End If

    End Function

    ''' <summary>
    ''' Clears and refills the list view for the current Program setting. "Office" lists every
    ''' program in g_aryPrograms; any other value lists only that program. The counts and button
    ''' states are updated afterwards.
    ''' </summary>
    Public Sub ListAddIns()

        Dim i As Integer = 0
        Dim l As ColumnHeader

        With frmMain
            'Remove all items and columns from List View
            .ListView.Items.Clear()
            .ListView.Columns.Clear()

            ' Groups are keyed by program name, and ListAddIn and EnumerateExtension look them
            ' up by that key.
            If g_blnIsXPOrLater = True And Not g_aryPrograms Is Nothing Then
                'Add group for each program
                For i = 0 To g_aryPrograms.Length - 1
                    'Groups must always be added before the items
                    .ListView.Groups.Add(g_aryPrograms(i), g_aryPrograms(i))
                Next
            End If

            'List all Add-Ins
            'First column
            l = New ColumnHeader
            .ListView.Columns.Add(l)

            'Get Settings
            Select Case GetSetting("Program", "Outlook")
                Case "Office"
                    'This is for all users
                    'Enumerating XP Addins key
                    If g_aryPrograms Is Nothing Then
                        'Nothing to do
                    Else
                        For i = 0 To g_aryPrograms.Length - 1
                            ListAddIns("Software\Microsoft\Office\" & g_aryPrograms(i) & "\Addins", g_aryPrograms(i))
                        Next
                    End If

                Case Else
                    'This is for all users
                    'Enumerating XP Addins key
                    ListAddIns("Software\Microsoft\Office\" & GetSetting("Program", "Outlook") & "\Addins", GetSetting("Program", "Outlook"))

            End Select

            'This is for all users
            CheckAddIns()

            'Adjust column widths
            If .ListView.Items.Count > 8 Then
                ' Items beyond 8 bring in the vertical scrollbar, which takes up width.
                l.Width = 425 'Adjust size if both scrollbars are visible
            Else
                l.Width = 440 'Adjust size if only horizontal scrollbar are visible
            End If

            ' Sorting happens only when the SortOrder setting is 0. Otherwise items stay in
            ' insertion order: HKLM first, then the user.
            If CInt(GetSetting("SettingsDialogSortOrder", "0")) = 0 Then

                'Sort ListView
                Call SortListView()

            End If
            Call CountAddIns()

        End With

    End Sub

    ''' <summary>
    ''' Rebuilds the list in sorted order. Each item's group is captured before Items.Clear and
    ''' set again after the item is re-added, so the grouping survives the rebuild.
    ''' </summary>
    Private Sub SortListView()

        Dim i As Integer
        Dim ItemsCount As Integer
        Dim intIndex As Integer
        Dim arrlst As System.Collections.ArrayList
        Dim lv As clsListView.ListView

        ItemsCount = frmMain.ListView.Items.Count

        ' Stops event handlers from reacting while items are cleared and re-added.
        g_blnDisableEvents = True

        lv = frmMain.ListView
        lv.BeginUpdate()
        arrlst = New System.Collections.ArrayList

        For i = 0 To ItemsCount - 1
            arrlst.Add(New SortWrapper(lv.Items(i), lv.Items(i).Group))
        Next

        arrlst.Sort(0, arrlst.Count, New SortWrapper.SortComparer)

        lv.Items.Clear()

        For intIndex = 0 To ItemsCount - 1

            lv.Items.Add(DirectCast(arrlst(intIndex), SortWrapper).sortItem)
            lv.Items.Item(intIndex).Group = DirectCast(arrlst(intIndex), SortWrapper).sortGroup

        Next

        lv.EndUpdate()
        lv = Nothing

        g_blnDisableEvents = False

    End Sub

    ''' <summary>
    ''' Lists one program's Addins key from HKLM and/or the user hive. Installation 0 lists
    ''' both, 1 lists only HKLM, 2 lists only the user. Items from HKLM are inserted before the
    ''' user's.
    ''' </summary>
    Public Sub ListAddIns(ByVal strKeyName As String, ByVal strGroupName As String)

        Dim objRegKey As RegistryKey = Nothing

        g_blnDisableEvents = True

        'List either all users, me only, or everyone else
        If CInt(GetSetting("Installation", "0")) = 0 Or CInt(GetSetting("Installation", "0")) = 1 Then
            'Select All users or Office All users
            'List all add-ins (disabled, enabled, ECE.....)

            'All users (HKLM)
            Try
                objRegKey = Registry.LocalMachine.OpenSubKey(strKeyName)
            Catch ex As Exception
            End Try

            If Not objRegKey Is Nothing Then
                ListAddIn(objRegKey, strGroupName)
                objRegKey.Close()
                objRegKey = Nothing
            End If

            ' ECE entries belong only to the Outlook group, and only when Type is 0 (all) or 2
            ' (extensions only).
            If strGroupName = "Outlook" And (CInt(GetSetting("Type", "0")) = 0 Or CInt(GetSetting("Type", "0")) = 2) Then
                'But only if all shall be displayed or outlook normal addins, except outlook extension shall be displayed

                Try
                    objRegKey = Registry.LocalMachine.OpenSubKey(ECEENABLED)
                Catch ex As Exception
                End Try

                If Not objRegKey Is Nothing Then
                    ' True because entries under Extensions are active. The Disabled key below
                    ' passes False.
                    EnumerateExtension(objRegKey, True)
                    objRegKey.Close()
                    objRegKey = Nothing
                End If

                Try
                    objRegKey = Registry.LocalMachine.OpenSubKey(ECEDISABLED)
                Catch ex As Exception
                End Try

                If Not objRegKey Is Nothing Then
                    EnumerateExtension(objRegKey, False)
                    objRegKey.Close()
                    objRegKey = Nothing
                End If

            End If

        End If
        'List all
        'List all add-ins (disabled, enabled, ECE.....)

        'Actual user (HKCU or available user) - should be first for "DeleteKey"

        If CInt(GetSetting("Installation", "0")) = 0 Or CInt(GetSetting("Installation", "0")) = 2 Then
            'Select All users or Office Current User

            'Current user or other user
            Try
                ' Uses HKCU for the current user, otherwise the loaded hive under HKEY_USERS
                ' for g_strUserSID.
                If g_blnCurrentUser = True Then
                    objRegKey = Registry.CurrentUser.OpenSubKey(strKeyName, False)
                Else
                    objRegKey = Registry.Users.OpenSubKey(g_strUserSID & "\" & strKeyName, False)
                End If
            Catch ex As Exception
            End Try

            If Not objRegKey Is Nothing Then
                ListAddIn(objRegKey, strGroupName)
                objRegKey.Close()
                objRegKey = Nothing
            End If

            If strGroupName = "Outlook" And (CInt(GetSetting("Type", "0")) = 0 Or CInt(GetSetting("Type", "0")) = 2) Then
                'But only if all shall be displayed or outlook normal addins, except outlook extension shall be displayed

                Try
                    If g_blnCurrentUser = True Then
                        objRegKey = Registry.CurrentUser.OpenSubKey(ECEENABLED, False)
                    Else
                        objRegKey = Registry.Users.OpenSubKey(g_strUserSID & "\" & ECEENABLED, False)
                    End If
                Catch ex As Exception
                End Try

                If Not objRegKey Is Nothing Then
                    EnumerateExtension(objRegKey, True)
                    objRegKey.Close()
                    objRegKey = Nothing
                End If

                Try
                    If g_blnCurrentUser = True Then
                        objRegKey = Registry.CurrentUser.OpenSubKey(ECEDISABLED)
                    Else
                        objRegKey = Registry.Users.OpenSubKey(g_strUserSID & "\" & ECEDISABLED)
                    End If
                Catch ex As Exception
                End Try

                If Not objRegKey Is Nothing Then
                    EnumerateExtension(objRegKey, False)
                    objRegKey.Close()
                    objRegKey = Nothing
                End If

            End If
        End If

        g_blnDisableEvents = False

    End Sub

    ''' <summary>
    ''' Looks up the group before enumerating, so all items from this key share one group. For
    ''' Outlook, Type 2 suppresses normal add-ins.
    ''' </summary>
    Public Sub ListAddIn(ByRef objRegKey As RegistryKey, ByVal strGroupName As String)

        Dim blnDo As Boolean
        Dim objGroup As ListViewGroup = Nothing

        'Select group if neccessary (must be here (eg. not with eachkey))
        blnDo = False
        'populate group
        If g_blnIsXPOrLater = True Then
            objGroup = frmMain.ListView.Groups.Item(strGroupName)
        End If

        If strGroupName = "Outlook" Then
            If CInt(GetSetting("Type", "0")) <> 2 Then
                'Outlook is only listed if not(Outlook extensions only)
                blnDo = True
            End If
        Else
            ' Everything is listed
            blnDo = True
        End If

        If blnDo = True Then EnumerateKey(objRegKey, objGroup)

    End Sub

    ''' <summary>
    ''' Adds one list item per subkey of an Addins key, applying the State and Type filters. The
    ''' sub items always follow the same order: name, root, path, key name, value. RefreshList
    ''' reads index 1 and CountAddIns reads ForeColor, so keep both stable.
    ''' </summary>
    Private Sub EnumerateKey(ByRef objRegKey As RegistryKey, ByVal objGroup As ListViewGroup)

        Dim objLvi As ListViewItem = Nothing
        Dim objSubRegKey As RegistryKey = Nothing
        Dim strFix As String
        Dim strDescription As String
        Dim strName As String
        Dim strLoadBehaviour As String
        Dim strSubKey As String

        'List all subkeys
        'Why does this work?
        'If I just use "Dim objRegValueName As String" at the beginning, it does not
        Try
            ' If the key can't be read, nothing is listed for it.
            objRegKey.GetValueNames()
        Catch ex As Exception
            Exit Sub
        End Try
        For Each strSubKey In objRegKey.GetSubKeyNames()
            strFix = ""

            Try
                ' objSubRegKey is always Nothing at the top of each pass because it is cleared
                ' after Close. A failed open therefore skips the subkey instead of reusing the
                ' previous one.
                objSubRegKey = objRegKey.OpenSubKey(strSubKey)
            Catch ex As Exception
            End Try

            If Not objSubRegKey Is Nothing Then

                'FriendlyName
                Try
                    ' A missing value makes GetValue return Nothing, and ToString then throws.
                    ' The catch block is the fallback for an absent FriendlyName.
                    strName = objSubRegKey.GetValue("FriendlyName").ToString
                Catch ex As Exception
                    strName = strSubKey.Replace(".ComAddIn", "")
                    'This is a bug in Microsoft Office XP
                    If strName = "ZZZFixMyBars" Then strName = "FixMyBars"
                End Try
                If strName = "LicenseESMTools" Then
                    If g_blnGerman = True Then
                        strName = "Lizenzierung für ESM-Tools"
                    Else
                        strName = "Licensing for ESM-Tools"
                    End If
                End If

                'LoadBehaviour
                Try
                    ' A missing LoadBehavior counts as "0", so the add-in is treated as
                    ' disabled.
                    strLoadBehaviour = objSubRegKey.GetValue("LoadBehavior").ToString
                Catch ex As Exception
                    strLoadBehaviour = "0"
                End Try

                'Description
                Try
                    strDescription = objSubRegKey.GetValue("Description").ToString
                Catch ex As Exception
                    If g_blnGerman = True Then
                        strDescription = "Keine Beschreibung verfügbar"
                    Else
                        strDescription = "No description available"
                    End If
                End Try

                'Fix Office XP incompatibility with Microosoft Windows XP
                Try
                    ' Any value present here, even 0, marks the add-in with the fix suffix.
                    ' Type 3 keeps only such add-ins.
                    strFix = objSubRegKey.GetValue("RequireShutdownNotification").ToString
                Catch ex As Exception
                    'Not found
                End Try

                If Not objSubRegKey Is Nothing Then
                    objSubRegKey.Close()
                    objSubRegKey = Nothing
                End If
                If strFix <> "" Then
                    strFix = " (2010 Fix)"
                End If
                'Depending on Add-In State or if outlook extensions only, we skip subkeys
                If CInt(GetSetting("State", "0")) = 1 And strLoadBehaviour <> "0" Then
                    'Not disabled only
                ElseIf CInt(GetSetting("State", "0")) = 2 And strLoadBehaviour = "0" Then
                    'Not enabled only
                Else
                    'Check settings
                    If CInt(GetSetting("Type", "0")) = 2 Then
                        'Outlook extensions only, ECE are not to be listed
                    ElseIf CInt(GetSetting("Type", "0")) = 3 And strFix = "" Then
                        'Office add-ins only and it is not an Office add-in - just skip
                    ElseIf CInt(GetSetting("Type", "0")) = 4 And IsStuffTool(strName) = False Then
                        'StuffTools add-ins only and it is not a StuffTool add-in - just skip
                    Else
                        objLvi = frmMain.ListView.Items.Insert(frmMain.ListView.Items.Count, strName & strFix)
                        ' Only LoadBehavior "3" shows as checked. Other nonzero values are
                        ' listed unchecked.
                        If strLoadBehaviour = "3" Then 'enabled
                            objLvi.Checked = True
                        Else
                            objLvi.Checked = False
                        End If 'loadbehavior
                        objLvi.SubItems.Add(strName)                  'Name
                        objLvi.SubItems.Add(GetRoot(objRegKey.Name))  'Root
                        objLvi.SubItems.Add(GetPath(objRegKey.Name))  'Path
                        objLvi.SubItems.Add(strSubKey)  'Keyname
                        objLvi.SubItems.Add("")  'Value is added elsewhere
                        'This is for all users
                        If g_blnIsXPOrLater = True Then
                            'Group must always be set as last
                            objLvi.Group = objGroup
                        End If
                        'Assign description
                        objLvi.ToolTipText = strDescription
                        ' Red marks HKEY_LOCAL_MACHINE entries and green marks user entries.
                        ' CountAddIns splits its totals by this colour.
                        If InStr(objRegKey.Name, "HKEY_LOCAL_MACHINE") Then
                            'Set ForeColor to red
                            objLvi.ForeColor = Color.Red
                        Else
                            objLvi.ForeColor = Color.Green
                        End If
                    End If 'Type
                End If 'State

            Else
                'sub key is empty - don't show it
            End If

        Next strSubKey

    End Sub

    ''' <summary>
    ''' Lists Outlook client extensions, which are registry values rather than subkeys. Each
    ''' value name is one extension and its data goes in the Value column. Checked tells whether
    ''' the key holds enabled extensions (Extensions) or disabled ones (Extensions\Disabled).
    ''' </summary>
    Private Sub EnumerateExtension(ByRef objRegKey As RegistryKey, ByVal Checked As Boolean)

        Dim strValueName As String
        Dim strValue As String
        Dim objLvi As ListViewItem

        'List all values
        'Why does this work?
        'If I just use "Dim objRegValueName As String" at the beginning, it does not
        Try
            objRegKey.GetValueNames()
        Catch ex As Exception
            Exit Sub
        End Try
        ' The catch above turns a value whose GetValue is Nothing into an empty string, which
        ' then gets the default text.
        For Each strValueName In objRegKey.GetValueNames()
            Try
                strValue = objRegKey.GetValue(strValueName).ToString
            Catch ex As Exception
                strValue = ""
            End Try

            'Assign default description if none found
            If g_blnGerman = True Then
                If strValue = "" Then
                    strValue = "Nicht verfügbar"
                End If
            ElseIf strValue = "" Then
                strValue = "Not available"
            End If

            ' "Disabled only" drops entries from the Extensions key, and "enabled only" drops
            ' entries from Disabled.
            If CInt(GetSetting("State", "0")) = 1 And Checked = True Then
                'Disabled only - skip key
            ElseIf CInt(GetSetting("State", "0")) = 2 And Checked = False Then
                'Enabled only - skip key
            Else
                objLvi = frmMain.ListView.Items.Insert(frmMain.ListView.Items.Count, strValueName & " (ECE)")
                objLvi.Checked = Checked
                objLvi.SubItems.Add(strValueName)                 'Name
                objLvi.SubItems.Add(GetRoot(objRegKey.Name))      'Root
                objLvi.SubItems.Add(GetPath(objRegKey.Name))      'Path
                objLvi.SubItems.Add(strValueName)                 'ValueName
                objLvi.SubItems.Add(strValue)                     'Value
                'This is for all users
                If g_blnIsXPOrLater = True Then
                    'Add ECE (only Outlook) - Group must always be set as last
                    objLvi.Group = frmMain.ListView.Groups.Item("Outlook")
                End If
                'Assign description
                If g_blnGerman = True Then
                    objLvi.ToolTipText = "Keine Beschreibung verfügbar"
                Else
                    objLvi.ToolTipText = "No description available"
                End If
                If InStr(objRegKey.Name, "HKEY_LOCAL_MACHINE") Then
                    'Set ForeColor to red
                    objLvi.ForeColor = Color.Red
                Else
                    objLvi.ForeColor = Color.Green
                End If

            End If 'State

        Next strValueName

    End Sub

    ''' <summary>
    ''' Rebuilds the list and reselects items by their name sub item. If a name is in both HKLM
    ''' and the user hive, both copies get selected.
    ''' </summary>
    Public Sub RefreshList()
        'Get actual objects
        Dim strItems(0 To frmMain.ListView.SelectedItems.Count - 1) As String
        Dim intT1 As Integer
        Dim objItem As ListViewItem

        'Remember all selected items
        For intT1 = 0 To strItems.Length - 1
            strItems(intT1) = frmMain.ListView.SelectedItems(intT1).SubItems(1).Text
        Next

        'Create new listed items
        ListAddIns()

        'Reselect selected items
        If strItems.Length > 0 Then
            For Each objItem In frmMain.ListView.Items
                For intT1 = 0 To strItems.Length - 1
                    If objItem.SubItems(1).Text = strItems(intT1) Then objItem.Selected = True
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Puts all four filters back to index 0 and saves matching settings. It then refreshes
    ''' once, after events are re-enabled.
    ''' </summary>
    Public Sub ResetFilter()

        'Prevent from infinite loop
        g_blnDisableEvents = True

        With frmMain
            .ToolStripComboBoxProgram.SelectedIndex = 0
            .ToolStripComboBoxInstallation.SelectedIndex = 0
            .ToolStripComboBoxState.SelectedIndex = 0
            .ToolStripComboBoxType.SelectedIndex = 0
        End With

        ' These values must match what index 0 of each combo box stands for, or the saved
        ' settings and the shown filter will differ.
        SaveSetting("Program", "Office")
        SaveSetting("Installation", "0")
        SaveSetting("State", "0")
        SaveSetting("Type", "0")

        g_blnDisableEvents = False

        RefreshList()

    End Sub

    ''' <summary>
    ''' Enables the toolbar buttons only when at least one item is listed, and otherwise shows
    ''' the "no add-ins" label.
    ''' </summary>
    Public Sub CheckAddIns()

        With frmMain
            If .ListView.Items.Count = 0 Then
                .LabelNoAddIns.Visible = True
                If g_blnGerman = True Then
                    .LabelNoAddIns.Text = "Keine " & .ToolStripComboBoxProgram.Text & " Add-Ins für Benutzer " & g_strUserName & " mit den aktuellen Einstellungen gefunden"
                Else
                    .LabelNoAddIns.Text = "No " & .ToolStripComboBoxProgram.Text & " Add-Ins found for user " & g_strUserName & " with the actual settings"
                End If
                .ToolStripButtonSaveState.Enabled = False
                .ToolStripButtonRestoreState.Enabled = False
                .ToolStripButtonDisableAll.Enabled = False
                .ToolStripButtonEnableAll.Enabled = False
                .ToolStripButtonInstallation.Enabled = False
                .ToolStripButtonProperties.Enabled = False
                .ToolStripButtonRegistry.Enabled = False
                .ToolStripButtonDeleteKey.Enabled = False
                .ToolStripButton2010Fix.Enabled = False
                .ToolStripButtonCopy.Enabled = False
                .ToolStripButtonList.Enabled = False
                .ToolStripButtonCleanUp.Enabled = False
            Else
                .LabelNoAddIns.Visible = False
                .ToolStripButtonSaveState.Enabled = True
                .ToolStripButtonRestoreState.Enabled = True
                .ToolStripButtonDisableAll.Enabled = True
                .ToolStripButtonEnableAll.Enabled = True
                .ToolStripButtonInstallation.Enabled = True
                .ToolStripButtonProperties.Enabled = True
                .ToolStripButtonRegistry.Enabled = True
                .ToolStripButtonDeleteKey.Enabled = True
                .ToolStripButton2010Fix.Enabled = True
                .ToolStripButtonCopy.Enabled = True
                .ToolStripButtonList.Enabled = True
                .ToolStripButtonCleanUp.Enabled = True
            End If
        End With

    End Sub

    ''' <summary>
    ''' Counts items by colour, so red means HKLM and anything else counts as the selected user.
    ''' Each label shows checked/total; for example, 3 red items with 2 checked show "(2/3)".
    ''' </summary>
    Public Sub CountAddIns()

        Dim intACheck As Integer
        Dim intATotal As Integer
        Dim intMCheck As Integer
        Dim intMTotal As Integer
        Dim intT1 As Integer

        With frmMain

            'Get values
            For intT1 = 0 To .ListView.Items.Count - 1
                If .ListView.Items(intT1).ForeColor = Color.Red Then
                    'Count only is installation = 0 or 1
                    intATotal += 1
                    If .ListView.Items(intT1).Checked = True Then
                        intACheck += 1
                    End If
                Else
                    intMTotal += 1
                    If .ListView.Items(intT1).Checked = True Then
                        intMCheck += 1
                    End If
                End If
            Next
            'Assign values
            If g_blnGerman = True Then
                .LabelAll.Text = "Rot = Für alle Benutzer installiert (" & intACheck & "/" & intATotal & ")"
                .LabelMe.Text = "Grün = Für ausgewählten Benutzer installiert (" & intMCheck & "/" & intMTotal & ")"
            Else
                .LabelAll.Text = "Red = Installed for all users (" & intACheck & "/" & intATotal & ")"
                .LabelMe.Text = "Green = Installed for selected user (" & intMCheck & "/" & intMTotal & ")"
            End If
        End With

    End Sub

End Module
