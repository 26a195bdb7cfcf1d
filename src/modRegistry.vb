' Reads and changes the registry entries behind the add-in and client-extension rows of a
' ListView. Each row carries its registry location in its subitems. A red ForeColor marks a
' machine-wide entry under HKEY_LOCAL_MACHINE, and a non-empty sixth subitem marks a client
' extension, which is stored as a value rather than as a key of its own. GetKey turns a row into a
' path, and Open_Registry writes that path into Regedit's LastKey setting before starting regedit.
' DeleteKeys and Fix2010 open the row's key under LocalMachine, CurrentUser or Users, chosen by
' the same colour and by g_blnCurrentUser, and then remove or toggle it.
Option Explicit On
Imports System.Windows.Forms
Imports Microsoft.Win32
Module modRegistry
    ''' <summary>
    ''' Points Regedit at the first selected row before launching it, by rewriting the LastKey value
    ''' in Regedit's own settings key. With nothing selected, or when that settings key cannot be
    ''' opened, regedit is still started, just without the preset path.
    ''' </summary>
    Friend Sub Open_Registry(ByVal objListView As System.Windows.Forms.ListView)
        Dim regKey As RegistryKey = Nothing
        If objListView.SelectedItems.Count > 0 Then
            Try
                regKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Applets\Regedit", True)
            Catch excError As Exception
            End Try
            If Not regKey Is Nothing Then
                Dim strResult As String
                ' The empty-string default covers a missing LastKey value, in which case the value
                ' is left as it is.
                Dim strLastKey As String = regKey.GetValue("LastKey", "").ToString
                If strLastKey <> "" Then
                    Try
                        ' Keeps only the part before the first backslash, so the new path starts
                        ' with the same first segment Regedit wrote. Example:
                        ' "Top\HKEY_CURRENT_USER\Software" becomes "Top". With no backslash,
                        ' IndexOf gives -1, Substring throws, and the whole stored value is kept.
                        strLastKey = strLastKey.Substring(0, strLastKey.IndexOf("\"))
                    Catch excError As Exception
                    End Try
                    If strLastKey <> "" Then
                        ' blnRoot True makes GetKey put the hive name in front, so the stored path
                        ' is complete below the kept first segment.
                        strResult = GetKey(objListView.SelectedItems.Item(0), True)
                        regKey.SetValue("LastKey", strLastKey & "\" & strResult)
                    End If
                End If
                regKey.Close()
            End If
        End If
        ' Runs on every call, whether or not a row was selected or LastKey was written.
        Process.Start("regedit", "/m")
    End Sub
    ''' <summary>
    ''' Builds a row's registry path from its subitems. Add-in rows give the full key path of the
    ''' add-in, and blnRoot has no effect on them. Client-extension rows give a hive prefix followed
    ''' by ECEENABLED or ECEDISABLED. Another user's SID is always part of that prefix, and
    ''' HKEY_USERS is added only when blnRoot is True.
    ''' </summary>
    Friend Function GetKey(ByVal objListItem As System.Windows.Forms.ListViewItem, ByVal blnRoot As Boolean) As String
        Dim strResult As String = ""
        Dim blnClientExtension As Boolean = False
        Dim blnMachine As Boolean = False

        ' Red text is the marker for machine-wide rows throughout this module; DeleteKeys and
        ' Fix2010 test the same colour to pick LocalMachine.
        If objListItem.ForeColor = System.Drawing.Color.Red Then blnMachine = True
        If objListItem.SubItems(5).Text <> "" Then blnClientExtension = True

        If blnClientExtension Then
            'Client Extension
            If blnMachine = True Then
                If blnRoot Then strResult = objListItem.SubItems(2).Text & "\"
            Else
                If g_blnCurrentUser Then
                    If blnRoot Then strResult = objListItem.SubItems(2).Text & "\"
                Else
                    ' For another user's profile, the prefix comes from g_strUserSID rather than
                    ' from the row. Without the hive name, the path is relative to HKEY_USERS.
                    If blnRoot Then strResult = "HKEY_USERS\" & g_strUserSID & "\" Else strResult = g_strUserSID & "\"
                End If
            End If
            ' Extensions listed from the Disabled subkey carry "Disabled", in any case, in the fourth
            ' column. InStr returns 0 when it is absent.
            If InStr(1, objListItem.SubItems(3).Text, "Disabled", CompareMethod.Text) = 0 Then
                ' For machine or current-user rows with blnRoot False, strResult is still empty
                ' here, so the result is this constant alone.
                strResult &= ECEENABLED
            Else
                strResult &= ECEDISABLED
            End If
        Else
            'Add-In
            If blnMachine = True Then
                ' Example: subitems 2, 3 and 4 holding "HKEY_CURRENT_USER",
                ' "Software\Vendor\Addins" and "Sample.Connect" give
                ' "HKEY_CURRENT_USER\Software\Vendor\Addins\Sample.Connect".
                strResult = objListItem.SubItems(2).Text & "\" & objListItem.SubItems(3).Text & "\" & objListItem.SubItems(4).Text
            Else
                If g_blnCurrentUser Then
                    strResult = objListItem.SubItems(2).Text & "\" & objListItem.SubItems(3).Text & "\" & objListItem.SubItems(4).Text
                Else
                    ' Subitem 2 is not used here; the hive name is fixed to HKEY_USERS, and
                    ' subitem 3 supplies the rest of the path below it.
                    strResult = "HKEY_USERS\" & objListItem.SubItems(3).Text & "\" & objListItem.SubItems(4).Text
                End If
            End If
        End If
        Return strResult
    End Function
    ''' <summary>
    ''' Removes the registry entries of the selected rows, then the rows themselves, and asks for
    ''' confirmation only when blnCleanUp is False. The first entry that cannot be deleted stops the
    ''' loop and leaves the remaining rows untouched. The add-in count and checks still run
    ''' afterwards. A missing key with a single selection is the exception: it shows a message and
    ''' returns before them.
    ''' </summary>
    Friend Sub DeleteKeys(ByVal colSelectedListItems As System.Windows.Forms.ListView.SelectedListViewItemCollection, ByVal blnCleanUp As Boolean)
        'Delete Keys from Registry and delete them from the List
        Dim lngLoop As Integer
        Dim strRegFolder As String
        Dim strValueName As String
        Dim regDeleteKey As RegistryKey = Nothing
        Dim strKey As String

        If colSelectedListItems.Count = 0 Then
            If g_blnGerman = True Then
                MsgBox("Bitte markieren Sie zum Löschen von Add-Ins mindestens 1 Add-In.", MsgBoxStyle.Exclamation)
            Else
                MsgBox("Please select at least 1 Add-In to delete Add-Ins.", MsgBoxStyle.Exclamation)
            End If
            Exit Sub
        ElseIf colSelectedListItems.Count > 1 Then
            ' With several items selected, a key that cannot be opened ends the loop silently
            ' instead of showing a message.
            g_blnDisableEvents = True
        End If

        'If not Cleanup-process -> ask user
        If blnCleanUp = False Then
            If g_blnGerman = True Then
                If colSelectedListItems.Count = 1 Then
                    ' Admin rights are checked only for a single machine-wide row. With several
                    ' rows, the colour of the first row alone chooses the prompt's wording.
                    If colSelectedListItems(0).ForeColor = System.Drawing.Color.Red Then
                        If Not IsAdmin() Then
                            MsgBox("Adminrechte erforderlich (siehe Hilfe)", MsgBoxStyle.Critical, "Add-In löschen")
                            Exit Sub
                        End If
                        If MsgBox("Sind Sie wirklich sicher, dass Sie das Add-In """ & frmMain.ListView.SelectedItems(0).Text & """ für ALLE BENUTZER löschen möchten?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "Add-In löschen") = MsgBoxResult.No Then Exit Sub
                    Else
                        If MsgBox("Sind Sie wirklich sicher, dass Sie das Add-In """ & frmMain.ListView.SelectedItems(0).Text & """ löschen möchten?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "Add-In löschen") = MsgBoxResult.No Then Exit Sub
                    End If
                Else
                    If colSelectedListItems(0).ForeColor = System.Drawing.Color.Red Then
                        ' Declining resets g_blnDisableEvents, which was set above because more
                        ' than one row is selected.
                        If MsgBox("Sind Sie wirklich sicher, dass Sie alle markierten Add-Ins für ALLE BENUTZER löschen möchten?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "Add-In löschen") = MsgBoxResult.No Then g_blnDisableEvents = False : Exit Sub
                    Else
                        If MsgBox("Sind Sie wirklich sicher, dass Sie alle markierten Add-Ins löschen möchten?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "Add-In löschen") = MsgBoxResult.No Then g_blnDisableEvents = False : Exit Sub
                    End If
                End If
            Else
                If colSelectedListItems.Count = 1 Then
                    If colSelectedListItems(0).ForeColor = System.Drawing.Color.Red Then
                        If Not IsAdmin() Then
                            MsgBox("Adminrights required (see help)", MsgBoxStyle.Critical, "Delete Add-In")
                            Exit Sub
                        End If
                        If MsgBox("Are you really sure that you want to delete the Add-In """ & frmMain.ListView.SelectedItems(0).Text & """ for ALL USER?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "Add-In löschen") = MsgBoxResult.No Then Exit Sub
                    Else
                        If MsgBox("Are you really sure that you want to delete the Add-In """ & frmMain.ListView.SelectedItems(0).Text & """?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "Add-In löschen") = MsgBoxResult.No Then Exit Sub
                    End If
                Else
                    If colSelectedListItems(0).ForeColor = System.Drawing.Color.Red Then
                        If MsgBox("Are you really sure that you want to delete all selected Add-Ins for ALL USER?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "Add-In löschen") = MsgBoxResult.No Then g_blnDisableEvents = False : Exit Sub
                    Else
                        If MsgBox("Are you really sure that you want to delete all selected Add-Ins?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "Add-In löschen") = MsgBoxResult.No Then g_blnDisableEvents = False : Exit Sub
                    End If
                End If
            End If
        End If
        'Delete Keys
        For lngLoop = colSelectedListItems.Count - 1 To 0 Step -1
            'Get the Path of the Reg-Key to delete
            strRegFolder = colSelectedListItems.Item(lngLoop).SubItems(3).Text
            strValueName = colSelectedListItems.Item(lngLoop).SubItems(4).Text
            ' An add-in is its own key named by subitem 4, so the path includes that name. A
            ' client extension is a value named by subitem 4 inside the subitem 3 key.
            If colSelectedListItems.Item(lngLoop).SubItems(5).Text = "" Then
                strKey = strRegFolder & "\" & strValueName
            Else
                strKey = strRegFolder
            End If
            'Delete Key
            If colSelectedListItems.Item(lngLoop).ForeColor = System.Drawing.Color.Red Then
                Try
                    ' Write access is requested because the client-extension branch deletes a
                    ' value through this handle.
                    regDeleteKey = Registry.LocalMachine.OpenSubKey(strKey, True)
                Catch excError As Exception
                End Try
            Else
                Try
                    If g_blnCurrentUser Then
                        regDeleteKey = Registry.CurrentUser.OpenSubKey(strKey, True)
                    Else
                        regDeleteKey = Registry.Users.OpenSubKey(strKey, True)
                    End If
                Catch excError As Exception
                End Try
            End If
            If regDeleteKey Is Nothing Then
                ' With several rows selected, the loop ends without a message, and the rows
                ' already processed stay removed.
                If g_blnDisableEvents = True Then Exit For
                If g_blnGerman = True Then
                    MsgBox("Löschen von " & strValueName & " nicht möglich (Problem mit Registrierung).", MsgBoxStyle.Critical, "Add-In löschen")
                Else
                    MsgBox("Cannot delete " & strValueName & " (problem with registry).", MsgBoxStyle.Critical, "Delete Add-In")
                End If
                Exit Sub
            Else
                If colSelectedListItems.Item(lngLoop).SubItems(5).Text = "" Then
                    ' For an add-in, the handle only confirmed that the key opens for writing. It
                    ' is closed before DeleteSubKey removes the key through the hive root.
                    ' DeleteSubKey throws when the key has subkeys, and that ends the loop.
                    If Not regDeleteKey Is Nothing Then regDeleteKey.Close()
                    If colSelectedListItems.Item(lngLoop).ForeColor = System.Drawing.Color.Red Then
                        Try
                            Registry.LocalMachine.DeleteSubKey(strKey)
                        Catch excError As Exception
                            Exit For
                        End Try
                    Else
                        Try
                            If g_blnCurrentUser Then
                                Registry.CurrentUser.DeleteSubKey(strKey)
                            Else
                                Registry.Users.DeleteSubKey(strKey)
                            End If
                        Catch excError As Exception
                            Exit For
                        End Try
                    End If
                Else
                    Try
                        ' Removes only the extension's value; the parent key in subitem 3 stays.
                        regDeleteKey.DeleteValue(strValueName)
                    Catch excError As Exception
                        regDeleteKey.Close()
                        Exit For
                    End Try
                    If Not regDeleteKey Is Nothing Then regDeleteKey.Close()
                End If
            End If
            'The key is sucessfully deleted
            ShowRestartHint(colSelectedListItems.Item(lngLoop))
            ' The loop runs from the last index down because Remove takes each row out of the
            ' selection; counting upward would shift later rows onto indices already passed.
            colSelectedListItems.Item(lngLoop).Remove()
        Next
        'Update the Add-In Count
        CountAddIns()
        CheckAddIns()
        ' Cleared here so the flag set for a multiple selection does not outlast this call.
        g_blnDisableEvents = False

    End Sub
    ''' <summary>
    ''' Toggles the RequireShutdownNotification value on each selected add-in key, and keeps " (2010
    ''' Fix)" on the row's caption while the value is set. Client-extension rows are skipped in the
    ''' loop. The single-row checks above for client extensions and admin rights do not apply when
    ''' several rows are selected.
    ''' </summary>
    Friend Sub Fix2010()
        'Show 2010 Fix
        Dim regFix2010 As RegistryKey = Nothing
        'Get the Selected Items
        Dim colSelectedItems As ListView.SelectedListViewItemCollection
        colSelectedItems = frmMain.ListView.SelectedItems
        'Check if items are selected
        If colSelectedItems.Count = 0 Then
            If g_blnGerman Then
                MsgBox("Bitte markieren Sie zur Anwendung des 2010-Fixes mindestens 1 Add-In.", MsgBoxStyle.Exclamation, "2010 Fix")
            Else
                MsgBox("Please select at least 1 Add-In to use the 2010 fix.", MsgBoxStyle.Exclamation, "2010 Fix")
            End If
            Exit Sub
        End If
        If colSelectedItems.Count = 1 Then
            If colSelectedItems(0).SubItems(5).Text <> "" Then
                If g_blnGerman Then
                    MsgBox("Für Exchange Clienterweiteurngen ist der 2010 Fix nicht erforderlich.", MsgBoxStyle.Information, "2010 Fix")
                Else
                    MsgBox("For Exchange Client Extensions the 2010 fix is not required.", MsgBoxStyle.Information, "2010 Fix")
                End If
                Exit Sub
            End If
        End If
        If colSelectedItems.Count = 1 Then
            If colSelectedItems(0).ForeColor = System.Drawing.Color.Red And Not IsAdmin() Then
                If g_blnGerman Then
                    MsgBox("Adminrechte erforderlich (siehe Hilfe)", MsgBoxStyle.Critical, "2010 Fix")
                Else
                    MsgBox("Admin rights required (see help)", MsgBoxStyle.Critical, "2010 Fix")
                End If
                Exit Sub
            End If
        End If

        'Fix all items
        For lngLoop As Integer = 0 To colSelectedItems.Count - 1
            If colSelectedItems.Item(lngLoop).SubItems(5).Text <> "" Then
                'Client Extensions must be fixed manually
            Else

                Dim strValueName As String
                Dim strKeyPath As String
                Dim strRegFolder As String
                strRegFolder = colSelectedItems.Item(lngLoop).SubItems(3).Text
                strValueName = colSelectedItems.Item(lngLoop).SubItems(4).Text
                ' Example: "Software\Vendor\Addins" and "Sample.Connect" give
                ' "Software\Vendor\Addins\Sample.Connect", which is opened below the hive chosen
                ' next.
                strKeyPath = strRegFolder & "\" & strValueName 'get the path of the reg key
                If colSelectedItems.Item(lngLoop).ForeColor = System.Drawing.Color.Red Then
                    Try
                        regFix2010 = Registry.LocalMachine.OpenSubKey(strKeyPath, True)
                    Catch excError As Exception
                    End Try
                Else
                    Try
                        If g_blnCurrentUser Then
                            regFix2010 = Registry.CurrentUser.OpenSubKey(strKeyPath, True)
                        Else
                            regFix2010 = Registry.Users.OpenSubKey(strKeyPath, True)
                        End If
                    Catch excError As Exception
                    End Try
                End If
                If regFix2010 Is Nothing Then
                    ' Only a single selection gets a message. With several rows, the first key
                    ' that cannot be opened ends the loop and leaves later rows unchanged.
                    If colSelectedItems.Count = 1 Then
                        If g_blnGerman Then
                            MsgBox("Fix für " & strValueName & " nicht möglich (Problem mit Registrierung).", MsgBoxStyle.Critical, "2010 Fix")
                        Else
                            MsgBox("Fix for " & strValueName & " not possible (problem with registry.)", MsgBoxStyle.Critical, "2010 Fix")
                        End If
                        Exit Sub
                    Else
                        Exit For
                    End If
                Else
                    Try
                        'set 2010 fix
                        If InStr(colSelectedItems(lngLoop).Text, "2010 Fix") Then
                            regFix2010.DeleteValue("RequireShutdownNotification")
                            colSelectedItems(lngLoop).Text = colSelectedItems(lngLoop).SubItems(1).Text
                        Else
                            ' SetValue with an Integer stores a REG_DWORD of 1.
                            regFix2010.SetValue("RequireShutdownNotification", 1)
                            colSelectedItems(lngLoop).Text = colSelectedItems(lngLoop).SubItems(1).Text & " (2010 Fix)"
                        End If
                    Catch excError As Exception
                        If Not regFix2010 Is Nothing Then regFix2010.Close()
                        ' A failed write closes the key and moves on to the next row, so that row
                        ' gets no restart hint.
                        Continue For
                    End Try
                End If
                ShowRestartHint(colSelectedItems(lngLoop))
                If Not regFix2010 Is Nothing Then regFix2010.Close()
            End If
        Next
    End Sub
End Module
