''' <summary>
''' Moves Office Add-Ins and Exchange client extensions between the all-users hive
''' (HKEY_LOCAL_MACHINE) and one user's hive, then updates the list item to match.
''' </summary>
Module modInstallation

#Region "Installationsart ändern"

''' <summary>
''' Works on every selected list item. A red item is installed for all users. An empty column 5
''' marks an Add-In; a non-empty one marks an Extension.
''' </summary>
Public Sub InstallationChange()
    'change kind of Installation of selected items

    Dim itmListItems As ListView.SelectedListViewItemCollection
    itmListItems = frmMain.ListView.SelectedItems

    ' All-users entries live under HKEY_LOCAL_MACHINE, so nothing is attempted without admin
    ' rights.
    If IsAdmin() = False Then
        If g_blnGerman Then
            MsgBox("Adminrechte erforderlich (siehe Hilfe)", MsgBoxStyle.Critical, "Installationsart wechseln")
        Else
            MsgBox("Admin rights required (see help)", MsgBoxStyle.Critical, "Change kind of installation")
        End If
        Exit Sub
    End If

    ' An empty selection only shows a hint; nothing is changed.
    If itmListItems.Count = 0 Then
        'no item selected
        If g_blnGerman Then
            MsgBox("Bitte markieren Sie zum Ändern der Installationsart mindestens 1 Add-In.", MsgBoxStyle.Exclamation)
        Else
            MsgBox("Please select at least 1 Add-In to change the kind of installation.", MsgBoxStyle.Exclamation)
        End If
        Exit Sub
    End If

    Dim i As Integer
    ' Each item is handled on its own. A failure reports its own message and does not stop the
    ' remaining items, and the restart hint is shown only for items that succeeded.
    For i = 0 To itmListItems.Count - 1
        'change installation
        If itmListItems(i).ForeColor = Color.Red Then
            'currently installed for all users -> install for current user
            If itmListItems(i).SubItems(5).Text = "" Then
                'Add-In
                If ChangeAddInToCurrentUser(itmListItems(i)) = True Then
                    ShowRestartHint(itmListItems(i))
                End If
            Else
                'Extension
                If ChangeExtensionToCurrentUser(itmListItems(i)) = True Then
                    ShowRestartHint(itmListItems(i))
                End If
            End If
        Else
            'currently installed for current user -> install for all users
            If itmListItems(i).SubItems(5).Text = "" Then
                'Add-In
                If ChangeAddInToAllUsers(itmListItems(i)) = True Then
                    ShowRestartHint(itmListItems(i))
                End If
            Else
                'Extension
                If ChangeExtensionToAllUsers(itmListItems(i)) = True Then
                    ShowRestartHint(itmListItems(i))
                End If
            End If
        End If
    Next i

    ' Recount once after all items, because colours and roots may have changed.
    CountAddIns()

End Sub

''' <summary>
''' Column 3 holds the key path and column 4 the Add-In key name. The same relative path is used
''' under HKEY_LOCAL_MACHINE and under the user hive. Returns True once all values are copied and
''' the all-users key is deleted.
''' </summary>
Private Function ChangeAddInToCurrentUser(ByVal objListItem As ListViewItem) As Boolean
    'change kind of installation from all users to current user for Add-In

    Dim objKeyAll As Microsoft.Win32.RegistryKey = Nothing
    Dim objKeyCurrent As Microsoft.Win32.RegistryKey = Nothing

    ' Stays False on every early exit, so the caller shows no restart hint.
    ChangeAddInToCurrentUser = False

    Dim strRoot, strPath As String
    strRoot = objListItem.SubItems(3).Text
    strPath = objListItem.SubItems(4).Text
    ' For example, root "A\B" and path "C" give "A\B\C".
    Dim strPathAll As String = strRoot & "\" & strPath

    Try
        ' Opened writable because the key is deleted later. An exception is swallowed and shows up
        ' as Nothing below.
        objKeyAll = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strPathAll, True)
    Catch ex As Exception
    End Try
    If objKeyAll Is Nothing Then
        'insufficient access rights
        If g_blnDisableEvents = False Then
            ' Messages appear only while g_blnDisableEvents is False; the failure is returned
            ' either way.
            If g_blnGerman Then
                MsgBox("Ändern der Installationsart von " & strPath & " nicht möglich (Problem mit Registrierung).", MsgBoxStyle.Critical, "Add-In ändern")
            Else
                MsgBox("Cannot change kind of installation fór " & strPath & " (problem with registry).", MsgBoxStyle.Critical, "Change Add-In")
            End If
        End If
        Exit Function
    End If

    'open Add-In key for current user
    Try
        ' g_blnCurrentUser picks HKEY_CURRENT_USER. Otherwise the hive of g_strUserSID under
        ' HKEY_USERS is used.
        If g_blnCurrentUser Then
            objKeyCurrent = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strPathAll, True)
        Else
            objKeyCurrent = Microsoft.Win32.Registry.Users.OpenSubKey(g_strUserSID & "\" & strPathAll, True)
        End If
    Catch ex As Exception
    End Try
    ' A missing user key is created, since CreateSubKey returns the existing key or a new writable
    ' one.
    If objKeyCurrent Is Nothing Then
        'kein Zugriff auf Add-In Key
        Try
            If g_blnCurrentUser Then
                objKeyCurrent = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(strPathAll)
            Else
                objKeyCurrent = Microsoft.Win32.Registry.Users.CreateSubKey(g_strUserSID & "\" & strPathAll)
            End If
        Catch ex As Exception
        End Try
    End If
    If objKeyCurrent Is Nothing Then
        'no access rights
        If g_blnDisableEvents = False Then
            If g_blnGerman Then
                MsgBox("Ändern der Installationsart von " & strPath & " nicht möglich (Problem mit Registrierung).", MsgBoxStyle.Critical, "Add-In ändern")
            Else
                MsgBox("Cannot change kind of installation fór " & strPath & " (problem with registry).", MsgBoxStyle.Critical, "Change Add-In")
            End If
        End If
        ' Jumps to closekeys, not Exit Function, so the open all-users key is still closed.
        GoTo closekeys
    End If


    Dim strName As String

    'copy values from all users key to current user key
    Dim strNames() As String = objKeyAll.GetValueNames
    Dim j As Integer
    ' Only the values of the key itself are copied; subkeys are not.
    For j = 0 To strNames.Length - 1
        strName = strNames(j)
        Try
            objKeyCurrent.SetValue(strName, objKeyAll.GetValue(strName, Nothing, Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames), objKeyAll.GetValueKind(strName))
        Catch ex As Exception
            ' Stops at the first value that cannot be written. The all-users key is kept and the
            ' result stays False; values already written remain in the user key.
            GoTo closekeys
        End Try
    Next j

    'delete items
    Try
        ' The key is closed before deleting it and set to Nothing so closekeys does not close it
        ' again. A failed delete leaves the add-in in both hives and the result False.
        objKeyAll.Close()
        objKeyAll = Nothing
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKey(strPathAll)
    Catch ex As Exception
        GoTo closekeys
    End Try

    ChangeAddInToCurrentUser = True

    'change colour to green
    objListItem.ForeColor = Color.Green

    'change root to HKEY_CURRENT_USER
    If g_blnCurrentUser Then
        ' Column 2 shows the hive.
        objListItem.SubItems(2).Text = "HKEY_CURRENT_USER"
    Else
        objListItem.SubItems(2).Text = "HKEY_USERS"
        ' Under HKEY_USERS, column 3 gets the SID prefix, so "A\B" becomes "SID\A\B".
        ' ChangeAddInToAllUsers relies on this prefix to strip it again.
        objListItem.SubItems(3).Text = g_strUserSID & "\" & objListItem.SubItems(3).Text
    End If

closekeys:
    Try
        If objKeyAll Is Nothing = False Then
            objKeyAll.Close()
        End If
    Catch ex As Exception
    End Try

    Try
        If objKeyCurrent Is Nothing = False Then
            objKeyCurrent.Close()
        End If
    Catch ex As Exception
    End Try

End Function

''' <summary>
''' Reverse of ChangeAddInToCurrentUser. The user key must already exist, while the all-users key is
''' created when missing.
''' </summary>
Private Function ChangeAddInToAllUsers(ByVal objListItem As ListViewItem) As Boolean
    'change kind of installation from current user to all users for Add-In

    Dim objKeyAll As Microsoft.Win32.RegistryKey = Nothing
    Dim objKeyCurrent As Microsoft.Win32.RegistryKey = Nothing

    ChangeAddInToAllUsers = False

    Dim strRoot, strPath As String
    strRoot = objListItem.SubItems(3).Text
    strPath = objListItem.SubItems(4).Text
    Dim strPathAll As String = strRoot & "\" & strPath

    'open Add-In key for current user
    Try
        If g_blnCurrentUser Then
            objKeyCurrent = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strPathAll, True)
        Else
            ' Column 3 starts with "SID\" here, so the first segment is dropped. "SID\A\B\C"
            ' becomes "A\B\C", which is then used for HKEY_LOCAL_MACHINE as well.
            strPathAll = strPathAll.Substring(strPathAll.IndexOf("\") + 1)
            objKeyCurrent = Microsoft.Win32.Registry.Users.OpenSubKey(g_strUserSID & "\" & strPathAll, True)
        End If
    Catch ex As Exception
    End Try
    'kein Zugriff auf Add-In Key -> Fehler
    If objKeyCurrent Is Nothing Then
        'no access rights
        If g_blnDisableEvents = False Then
            If g_blnGerman Then
                MsgBox("Ändern der Installationsart von " & strPath & " nicht möglich (Problem mit Registrierung).", MsgBoxStyle.Critical, "Add-In ändern")
            Else
                MsgBox("Cannot change kind of installation fór " & strPath & " (problem with registry).", MsgBoxStyle.Critical, "Change Add-In")
            End If
        End If
        Exit Function
    End If


    'open Add-In key for all users
    Try
        ' Opened writable, or created below if it does not exist yet.
        objKeyAll = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strPathAll, True)
    Catch ex As Exception
    End Try
    Try
        If objKeyAll Is Nothing Then
            objKeyAll = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(strPathAll)
        End If
    Catch ex As Exception
    End Try
    If objKeyAll Is Nothing Then
        'fehlende Rechte
        If g_blnDisableEvents = False Then
            If g_blnGerman Then
                MsgBox("Ändern der Installationsart von " & strPath & " nicht möglich (Problem mit Registrierung).", MsgBoxStyle.Critical, "Add-In ändern")
            Else
                MsgBox("Cannot change kind of installation fór " & strPath & " (problem with registry).", MsgBoxStyle.Critical, "Change Add-In")
            End If
        End If
        ' Jumps to closekeys so the open user key is closed.
        GoTo closekeys
    End If


    Dim strName As String

    'copy values from current user key to all users key
    Dim strNames() As String = objKeyCurrent.GetValueNames
    Dim j As Integer
    For j = 0 To strNames.Length - 1
        strName = strNames(j)
        Try
            objKeyAll.SetValue(strName, objKeyCurrent.GetValue(strName, Nothing, Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames), objKeyCurrent.GetValueKind(strName))
        Catch ex As Exception
            ' Stops at the first value that cannot be written. The user key is kept and the result
            ' stays False.
            GoTo closekeys
        End Try
    Next j

    'delete key
    Try
        ' The user key is deleted only after all values were copied. A failed delete leaves the
        ' add-in in both hives and the result False.
        If g_blnCurrentUser Then
            objKeyCurrent.Close()
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKey(strPathAll)
        Else
            objKeyCurrent.Close()
            objKeyCurrent = Nothing
            Microsoft.Win32.Registry.Users.DeleteSubKey(g_strUserSID & "\" & strPathAll)
        End If
    Catch ex As Exception
        GoTo closekeys
    End Try

    ' The all-users key is still open here and is needed for its Name on the root column.
    ChangeAddInToAllUsers = True

    'change colour to red
    objListItem.ForeColor = Color.Red

    'change root to HKEY_LOCAL_MACHINE
    objListItem.SubItems(2).Text = GetRoot(objKeyAll.Name)

    'change Name: delete HKEY_USERS\SID
    objListItem.SubItems(3).Text = Replace(objListItem.SubItems(3).Text, g_strUserSID & "\", "")

closekeys:
    Try
        If objKeyCurrent Is Nothing = False Then
            objKeyCurrent.Close()
        End If
    Catch ex As Exception
    End Try

    Try
        If objKeyAll Is Nothing = False Then
            objKeyAll.Close()
        End If
    Catch ex As Exception
    End Try

End Function

''' <summary>
''' Extensions are values, not keys: column 4 is the value name and column 5 its data. They all
''' share one key per hive, and unchecked items sit in its "Disabled" subkey.
''' </summary>
Private Function ChangeExtensionToCurrentUser(ByVal objListItem As ListViewItem) As Boolean
    'change kind of installation from all users to current user for Extension

    Dim objKeyAll As Microsoft.Win32.RegistryKey = Nothing
    Dim objKeyCurrent As Microsoft.Win32.RegistryKey = Nothing

    ChangeExtensionToCurrentUser = False

    'determine paths
    Dim strValue, strPath As String
    strPath = objListItem.SubItems(4).Text
    strValue = objListItem.SubItems(5).Text

    Dim strPathAll As String
    ' The unchecked state selects the "Disabled" key, in both hives alike.
    If objListItem.Checked = False Then
        strPathAll = ECEDISABLED
    Else
        strPathAll = ECEENABLED
    End If

    'open all users Extension key: writable -> deleting later possible
    Try
        objKeyAll = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strPathAll, True)
    Catch ex As Exception
    End Try
    'fehlende Rechte -> Fehler
    If objKeyAll Is Nothing Then
        'no access rights
        If g_blnDisableEvents = False Then
            If g_blnGerman Then
                MsgBox("Ändern der Installationsart von " & strPath.Replace(" (ECE)", "") & " nicht möglich (Problem mit Registrierung).", MsgBoxStyle.Critical, "Exchange Client Erweiterung ändern")
            Else
                MsgBox("Cannot change kind of installation for " & strPath.Replace(" (ECE)", "") & " (problem with registry).", MsgBoxStyle.Critical, "Change Exchange Client Extension")
            End If
        End If
        ' The user side is not touched unless the all-users key opens.
        Exit Function
    End If

    'open current user Extension key: write permission
    Try
        If g_blnCurrentUser Then
            objKeyCurrent = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strPathAll, True)
        Else
            objKeyCurrent = Microsoft.Win32.Registry.Users.OpenSubKey(g_strUserSID & "\" & strPathAll, True)
        End If
    Catch ex As Exception
    End Try
    If objKeyCurrent Is Nothing Then
        'kein Zugriff auf Extension Key
        Try
            If g_blnCurrentUser Then
                objKeyCurrent = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(strPathAll)
            Else
                objKeyCurrent = Microsoft.Win32.Registry.Users.CreateSubKey(g_strUserSID & "\" & strPathAll)
            End If
        Catch ex As Exception
        End Try
    End If
    If objKeyCurrent Is Nothing Then
        'fehlende Rechte
        If g_blnDisableEvents = False Then
            If g_blnGerman Then
                MsgBox("Ändern der Installationsart von " & strPath.Replace(" (ECE)", "") & " nicht möglich (Problem mit Registrierung).", MsgBoxStyle.Critical, "Exchange Client Erweiterung ändern")
            Else
                MsgBox("Cannot change kind of installation for " & strPath.Replace(" (ECE)", "") & " (problem with registry).", MsgBoxStyle.Critical, "Change Exchange Client Extension")
            End If
        End If
        GoTo closekeys
    End If

    'create Extension value under current user
    Try
        ' The value is written to the user hive before it is removed from all users. A failed
        ' write leaves the original in place.
        objKeyCurrent.SetValue(strPath, strValue)
    Catch ex As Exception
        GoTo closekeys
    End Try

    'delete value from all users
    Try
        ' If the delete fails, the value exists in both hives and the result stays False.
        objKeyAll.DeleteValue(strPath)
    Catch ex As Exception
        GoTo closekeys
    End Try

    ' Only reached after both the write and the delete have succeeded.
    ChangeExtensionToCurrentUser = True

    'change colour to green
    objListItem.ForeColor = Color.Green

    'change root to HKEY_CURRENT_USER
    If g_blnCurrentUser Then
        objListItem.SubItems(2).Text = "HKEY_CURRENT_USER"
    Else
        objListItem.SubItems(2).Text = "HKEY_USERS"
        objListItem.SubItems(3).Text = g_strUserSID & "\" & objListItem.SubItems(3).Text
    End If

    'delete "Disabled" key, wenn it is empty
    If objListItem.Checked = False And objKeyAll.ValueCount = 0 Then
        If objListItem.ForeColor = Color.Green Then
            Try
                Microsoft.Win32.Registry.LocalMachine.DeleteSubKey(ECEDISABLED)
            Catch ex As Exception
            End Try
        Else
            Try
                If g_blnCurrentUser Then
                    Microsoft.Win32.Registry.CurrentUser.DeleteSubKey(ECEDISABLED)
                Else
                    Microsoft.Win32.Registry.Users.DeleteSubKey(g_strUserSID & "\" & ECEDISABLED)
                End If
            Catch ex As Exception
            End Try
        End If
    End If

closekeys:
    Try
        If objKeyAll Is Nothing = False Then
            objKeyAll.Close()
        End If
    Catch ex As Exception
    End Try

    Try
        If objKeyCurrent Is Nothing = False Then
            objKeyCurrent.Close()
        End If
    Catch ex As Exception
    End Try

End Function

''' <summary>
''' Reverse of ChangeExtensionToCurrentUser. The user key must exist, while the all-users key is
''' created when missing.
''' </summary>
Private Function ChangeExtensionToAllUsers(ByVal objListItem As ListViewItem) As Boolean
    'change kind of installation from current user to all users for Extension

    Dim objKeyAll As Microsoft.Win32.RegistryKey = Nothing
    Dim objKeyCurrent As Microsoft.Win32.RegistryKey = Nothing

    ChangeExtensionToAllUsers = False

    'determine paths
    Dim strValue, strPath As String
    strPath = objListItem.SubItems(4).Text
    strValue = objListItem.SubItems(5).Text

    Dim strPathAll As String
    If objListItem.Checked = False Then
        strPathAll = ECEDISABLED
    Else
        strPathAll = ECEENABLED
    End If

    'open current user Extension key: writable -> deleting later possible
    Try
        If g_blnCurrentUser Then
            objKeyCurrent = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strPathAll, True)
        Else
            objKeyCurrent = Microsoft.Win32.Registry.Users.OpenSubKey(g_strUserSID & "\" & strPathAll, True)
        End If
    Catch ex As Exception
    End Try
    If objKeyCurrent Is Nothing Then
        'fehlende Rechte
        If g_blnDisableEvents = False Then
            If g_blnGerman Then
                MsgBox("Ändern der Installationsart von " & strPath.Replace(" (ECE)", "") & " nicht möglich (Problem mit Registrierung).", MsgBoxStyle.Critical, "Exchange Client Erweiterung ändern")
            Else
                MsgBox("Cannot change kind of installation for " & strPath.Replace(" (ECE)", "") & " (problem with registry).", MsgBoxStyle.Critical, "Change Exchange Client Extension")
            End If
        End If
        Exit Function
    End If


    'open all users Extension key: write permission
    Try
        objKeyAll = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strPathAll, True)
    Catch ex As Exception
    End Try
    Try
        If objKeyAll Is Nothing Then
            objKeyAll = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(strPathAll)
        End If
    Catch ex As Exception
    End Try
    If objKeyAll Is Nothing Then
        'fehlende Rechte
        If g_blnDisableEvents = False Then
            If g_blnGerman Then
                MsgBox("Ändern der Installationsart von " & strPath.Replace(" (ECE)", "") & " nicht möglich (Problem mit Registrierung).", MsgBoxStyle.Critical, "Exchange Client Erweiterung ändern")
            Else
                MsgBox("Cannot change kind of installation for " & strPath.Replace(" (ECE)", "") & " (problem with registry).", MsgBoxStyle.Critical, "Change Exchange Client Extension")
            End If
        End If
        GoTo closekeys
    End If


    'create Extension value under all users
    Try
        ' The value is written under all users first, so a failure leaves the user value
        ' untouched.
        objKeyAll.SetValue(strPath, strValue)
    Catch ex As Exception
        GoTo closekeys
    End Try

    'Wert löschen
    Try
        ' If the delete fails, the value exists in both hives and the result stays False.
        objKeyCurrent.DeleteValue(strPath)
    Catch ex As Exception
        GoTo closekeys
    End Try

    ' Only reached after both the write and the delete have succeeded.
    ChangeExtensionToAllUsers = True

    'change colour to red
    objListItem.ForeColor = Color.Red

    'change root HKEY_LOCAL_MACHINE
    objListItem.SubItems(2).Text = GetRoot(objKeyAll.Name)

    'change Name: delete HKEY_USERS\SID
    objListItem.SubItems(3).Text = Replace(objListItem.SubItems(3).Text, g_strUserSID & "\", "")

    'delete "Disabled" key, wenn it is empty
    If objListItem.Checked = False And objKeyCurrent.ValueCount = 0 Then
        If objListItem.ForeColor = Color.Green Then
            Try
                Microsoft.Win32.Registry.LocalMachine.DeleteSubKey(ECEDISABLED)
            Catch ex As Exception
            End Try
        Else
            Try
                If g_blnCurrentUser Then
                    Microsoft.Win32.Registry.CurrentUser.DeleteSubKey(ECEDISABLED)
                Else
                    Microsoft.Win32.Registry.Users.DeleteSubKey(g_strUserSID & "\" & ECEDISABLED)
                End If
            Catch ex As Exception
            End Try
        End If
    End If

closekeys:
    Try
        If objKeyCurrent Is Nothing = False Then
            objKeyCurrent.Close()
        End If
    Catch ex As Exception
    End Try

    Try
        If objKeyAll Is Nothing = False Then
            objKeyAll.Close()
        End If
    Catch ex As Exception
    End Try

End Function

#End Region

End Module
