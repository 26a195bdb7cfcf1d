' Loads and unloads other users' registry hives (the NTUSER.DAT in their profile folder) as
' subkeys of HKEY_USERS named by SID, and can swap a saved hive copy back into place.
' Initialize_User_Registry opens the current process token into MyToken and enables the restore
' and backup privileges that loading a hive needs. Load_User_Registry and Unload_User_Registry are
' meant to run after it and before Deinitialize_User_Registry, which reuses the same token and
' privilege structures to drop those privileges. Load_User_Registry first makes a dated copy of
' NTUSER.DAT when the backup setting is on, and RestoreUserRegistry later puts such a copy back.
' Failures return False and show a message in German or English, for loading and unloading only
' when the debug setting is on.
Option Explicit On

Imports System.ComponentModel
Imports System.Management
Imports System.Resources
Imports System.Runtime.InteropServices

Module UserRegistry
    ''' Win32 API Constants
    Private Const TOKEN_ADJUST_PRIVILEGES As UInteger = &H20
    Private Const TOKEN_QUERY As UInteger = &H8
    Private Const SE_PRIVILEGE_ENABLED As UInteger = &H2
    Private Const HKEY_USERS As UInteger = &H80000003UI   'http://support.microsoft.com/kb/111544

    ''' Constants for privilege names
    Private Const SE_RESTORE_NAME As String = "SeRestorePrivilege"
    Private Const SE_BACKUP_NAME As String = "SeBackupPrivilege"

    ''' vars for storing current process's token and privileges
    Private MyToken As IntPtr
    ''' <summary>
    ''' Filled by Initialize_User_Registry and reused by Deinitialize_User_Registry, which clears
    ''' only the attributes and keeps the LUID and count, so Initialize must have run first.
    ''' </summary>
    Private RestorePrivilege As TOKEN_PRIVILEGES
    Private BackupPrivilege As TOKEN_PRIVILEGES

    Private hBlob As IntPtr

    ''' Win32 struct for locally unique identifier
    Private Structure LUID
        ''' <summary>
        ''' Filled only by marshaling from LookupPrivilegeValue; the code never reads either half.
        ''' </summary>
        Private lowPart As UInteger
        Private highPart As Integer
    End Structure

    ''' Win32 struct for locally unique identifier and its attributes
    Private Structure LUID_AND_ATTRIBUTES
        Public luid As LUID
        ''' <summary>
        ''' Set to SE_PRIVILEGE_ENABLED to switch the privilege on, and to 0 in
        ''' Deinitialize_User_Registry to switch it off.
        ''' </summary>
        Public attributes As UInteger
    End Structure

    ''' Win32 struct for token privileges, holding a single privilege
    Private Structure TOKEN_PRIVILEGES
        Public PrivilegeCount As UInteger ' the # of privilege structures following
        Public Privileges As LUID_AND_ATTRIBUTES  ' the privilege

        ''' <summary>
        ''' Gives the marshaled byte size of one count plus one LUID_AND_ATTRIBUTES, passed as
        ''' BufferLength to AdjustTokenPrivileges; the structure holds exactly one privilege, so
        ''' PrivilegeCount must stay 1.
        ''' </summary>
        Public Function Size() As Integer
            Return System.Runtime.InteropServices.Marshal.SizeOf(Me)
        End Function
    End Structure

    ''' Retreives a process token given a process handle.
    ''' <param name="ProcessHandle">A process handle; obtained via GetCurrentProcess.</param>
    <DllImport("advapi32", SetLastError:=True)> _
    Private Function OpenProcessToken(ByVal ProcessHandle As IntPtr, ByVal DesiredAccess As UInteger, ByRef TokenHandle As IntPtr) As Integer
    End Function

    ''' Win32 call to GetCurrentProcess.
    <DllImport("kernel32")> _
    Private Function GetCurrentProcess() As IntPtr
    End Function

    ''' Win32 call to look up the LUID of a privilege.
    <DllImport("advapi32", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Function LookupPrivilegeValue(ByVal lpSystemName As String, ByVal lpName As String, ByRef lpLuid As LUID) As Integer
    End Function

    ''' Win32 call to adjust token privileges.
    <DllImport("advapi32", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Function AdjustTokenPrivileges(ByVal TokenHandle As IntPtr, ByVal DisableAllPrivileges As Integer, ByRef NewState As TOKEN_PRIVILEGES, ByVal BufferLength As Integer, ByRef PreviousState As TOKEN_PRIVILEGES, _
      ByRef ReturnLength As Integer) As Integer
    End Function

    ''' <summary>
    ''' Returns a Win32 error code, not a Boolean: 0 means the hive file was mounted as a subkey of
    ''' hKey, and any other value is passed to Win32Api.TranslateErrorCode for the message.
    ''' </summary>
    <DllImport("advapi32", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Function RegLoadKey(ByVal hKey As UInteger, ByVal lpSubKey As String, ByVal lpFile As String) As Integer
    End Function

    ''' <summary>
    ''' Same return convention as RegLoadKey; it detaches the subkey mounted earlier under the same
    ''' name.
    ''' </summary>
    <DllImport("advapi32", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Function RegUnLoadKey(ByVal hKey As UInteger, ByVal lpSubKey As String) As Integer
    End Function

    ''' <summary>
    ''' Each step throws a Win32Exception built from the last Win32 error, which the imports record
    ''' through SetLastError, so callers see why the failing call failed. A failure part way leaves
    ''' MyToken open and any privilege already enabled still on.
    ''' </summary>
    Public Sub Initialize_User_Registry()
        Dim cProcess As IntPtr = GetCurrentProcess()
        Dim lbytReturn As Integer
        Dim lBool As Integer
        Dim RestoreLuid As LUID
        Dim BackupLuid As LUID
        Dim PreviousState As TOKEN_PRIVILEGES

        ' Open the token of the current process
        lBool = OpenProcessToken( _
          cProcess, _
          TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY, _
          MyToken)
        ' OpenProcessToken returns nonzero on success; the same zero-means-failure test follows
        ' every call in this method.
        If lBool = 0 Then
            Throw New System.ComponentModel.Win32Exception()
        End If

        ' Retrieve the current ‘restore’ security ID
        ' and assign it to the TokenPrivilege structure
        lBool = LookupPrivilegeValue(Nothing, SE_RESTORE_NAME, RestoreLuid)
        If lBool = 0 Then
            Throw New System.ComponentModel.Win32Exception()
        End If

        ' Retrieve the current 'backup' security ID
        ' and assign it to the TokenPrivilege structure
        lBool = LookupPrivilegeValue(Nothing, SE_BACKUP_NAME, BackupLuid)
        If lBool = 0 Then
            Throw New System.ComponentModel.Win32Exception()
        End If

        ' Enable the restore privilege
        RestorePrivilege.PrivilegeCount = 1
        RestorePrivilege.Privileges.attributes = SE_PRIVILEGE_ENABLED
        RestorePrivilege.Privileges.luid = RestoreLuid

        ' Apply the restore privilege to the token
        lbytReturn = 0
        ' The previous state goes into a local that is never read, and lbytReturn receives its
        ' size. Restore and backup are applied in two separate calls because each TOKEN_PRIVILEGES
        ' carries only one privilege.
        lBool = AdjustTokenPrivileges( _
          MyToken, _
          0, _
          RestorePrivilege, RestorePrivilege.Size(), _
          PreviousState, _
          lbytReturn)
        If lBool = 0 Then
            Throw New System.ComponentModel.Win32Exception()
        End If

        ' Enable the backup privilege
        BackupPrivilege.PrivilegeCount = 1
        BackupPrivilege.Privileges.attributes = SE_PRIVILEGE_ENABLED
        BackupPrivilege.Privileges.luid = BackupLuid

        ' Apply the backup privilege to the token
        lBool = AdjustTokenPrivileges( _
          MyToken, _
          0, _
          BackupPrivilege, BackupPrivilege.Size(), _
          PreviousState, _
          lbytReturn)
        If lBool = 0 Then
            Throw New System.ComponentModel.Win32Exception()
        End If
    End Sub

    ''' <summary>
    ''' strUserSID becomes the subkey name under HKEY_USERS, while strUserName only locates the
    ''' profile folder through GetUserPath and labels messages. An empty SID or name, or Nothing,
    ''' which VB compares equal to an empty string, returns False before any file is touched.
    ''' </summary>
    Public Function Load_User_Registry(ByVal strUserSID As String, ByVal strUserName As String) As Boolean
        Dim lBool As Integer
        Dim blnRC As Boolean
        Dim strUserProfilePath As String = ""
        Dim strNTUserDatBackup = ""
        Dim strBackupError As String = ""

        blnRC = False
        If strUserSID = "" Or strUserName = "" Then Exit Function

        strUserProfilePath = GetUserPath(strUserName)

        If GetSetting("SettingsDialogBackup", "True") Then
            ' The date-stamped name allows at most one backup per calendar day: a second load on
            ' the same day finds the file and keeps the earlier copy instead of overwriting it.
            strNTUserDatBackup = "NTUSER-" & Date.Now.ToString("yyyy-MM-dd") & ".DAT"
            If Not My.Computer.FileSystem.FileExists(strUserProfilePath & "\" & strNTUserDatBackup) Then
                Try
                    ' A failed copy is not fatal: its message is kept for the warning and loading
                    ' still goes ahead.
                    My.Computer.FileSystem.CopyFile(strUserProfilePath & "\NTUSER.DAT", strUserProfilePath & "\" & strNTUserDatBackup)
                Catch ex As Exception
                    strBackupError = ex.Message
                End Try
                ' Existence is checked again instead of relying on the Try, so the warning appears
                ' whenever no backup file is present after the attempt.
                If Not My.Computer.FileSystem.FileExists(strUserProfilePath & "\" & strNTUserDatBackup) Then
                    If GetSetting("SettingsDialogDebug", "False") Then
                        If g_blnGerman Then
                            MsgBox("Die Registrierung von Benutzer """ & strUserName & """ konnte nicht gesichert werden." & vbNewLine & vbNewLine & "Fehler: " & strBackupError, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
                        Else
                            MsgBox("It was not possible to backup the registry of user """ & strUserName & """." & vbNewLine & vbNewLine & "Error: " & strBackupError, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
                        End If
                    End If
                End If
            End If
        End If

        Try
            ' Mounts the profile's NTUSER.DAT as HKEY_USERS\<SID>; the caller must later pass the
            ' same SID to Unload_User_Registry to release it.
            lBool = RegLoadKey(HKEY_USERS, strUserSID, strUserProfilePath & "\NTUSER.DAT")
            If lBool = 0 Then
                blnRC = True
            Else
                If GetSetting("SettingsDialogDebug", "False") Then
                    If g_blnGerman Then
                        MsgBox("Die Registrierung von Benutzer """ & strUserName & """ konnte nicht geladen werden." & vbNewLine & vbNewLine & "Fehler: " & Win32Api.TranslateErrorCode(lBool), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
                    Else
                        MsgBox("It was not possible to load the registry of user """ & strUserName & """." & vbNewLine & vbNewLine & "Error: " & Win32Api.TranslateErrorCode(lBool), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Interop exceptions land here and are reported the same way as a nonzero code; both
            ' paths leave blnRC False.
            If GetSetting("SettingsDialogDebug", "False") Then
                If g_blnGerman Then
                    MsgBox("Die Registrierung von Benutzer """ & strUserName & """ konnte nicht geladen werden." & vbNewLine & vbNewLine & "Fehler: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
                Else
                    MsgBox("It was not possible to load the registry of user """ & strUserName & """." & vbNewLine & vbNewLine & "Error: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
                End If
            End If
        End Try
        Return blnRC
    End Function

    ''' <summary>
    ''' Unload registry of "user"
    ''' </summary>
    ''' <param name="strUserSID">User to unload</param>
    ''' <returns>True if user registry was unloaded successfully, False otherwise</returns>
    Public Function Unload_User_Registry(ByVal strUserSID As String, ByVal strUserName As String) As Boolean
        Dim lBool As Integer
        Dim blnRC As Boolean

        blnRC = False
        ' Same empty-input guard as Load_User_Registry, so an entry with an empty SID, as ListUser
        ' creates for its fallback user, never reaches RegUnLoadKey.
        If strUserSID = "" Or strUserName = "" Then Exit Function

        Try
            ' The SID must match the string given to Load_User_Registry, since it names the
            ' mounted subkey.
            lBool = RegUnLoadKey(HKEY_USERS, strUserSID)
            If lBool = 0 Then
                blnRC = True
            Else
                If GetSetting("SettingsDialogDebug", "False") Then
                    If g_blnGerman Then
                        MsgBox("Die Registrierung von Benutzer """ & strUserName & """ konnte nicht entladen werden." & vbNewLine & vbNewLine & "Fehler: " & Win32Api.TranslateErrorCode(lBool), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
                    Else
                        MsgBox("It was not possible to unload the registry of user """ & strUserName & """." & vbNewLine & vbNewLine & "Error: " & Win32Api.TranslateErrorCode(lBool), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
                    End If
                End If
            End If
        Catch ex As Exception
            If GetSetting("SettingsDialogDebug", "False") Then
                If g_blnGerman Then
                    MsgBox("Die Registrierung von Benutzer """ & strUserName & """ konnte nicht entladen werden." & vbNewLine & vbNewLine & "Fehler: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
                Else
                    MsgBox("It was not possible to unload the registry of user """ & strUserName & """." & vbNewLine & vbNewLine & "Error: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
                End If
            End If
        End Try
        Return blnRC
    End Function

    ''' <summary>
    ''' strNTUserDat is the full path of a saved hive copy, and the folder holding it is taken as
    ''' the profile folder. The swap runs delete, rename, rename; a failure at any step returns
    ''' False without undoing earlier steps, so after a failed third step the folder has
    ''' NTUSER-OLD.DAT but no NTUSER.DAT. blnShowErrors only controls the messages.
    ''' </summary>
    Public Function RestoreUserRegistry(ByVal strNTUserDat As String, ByVal blnShowErrors As Boolean) As Boolean
        Dim strUserProfilePath As String = ""
        Dim blnRC As Boolean = False

        strUserProfilePath = My.Computer.FileSystem.GetParentPath(strNTUserDat)
        If My.Computer.FileSystem.FileExists(strUserProfilePath & "\NTUSER-OLD.DAT") Then
            Try
                ' The previous NTUSER-OLD.DAT goes to the Recycle Bin instead of being removed for
                ' good, and only error dialogs are shown; this must succeed before NTUSER.DAT can
                ' take that name.
                My.Computer.FileSystem.DeleteFile(strUserProfilePath & "\NTUSER-OLD.DAT", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
            Catch ex As Exception
                If blnShowErrors Then
                    If g_blnGerman Then
                        MsgBox("Kann die Datei NTUSER-OLD.DAT nicht löschen." & vbNewLine & "Fehler: " & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Registrierung wiederherstellen")
                    Else
                        MsgBox("Cannot delete the file NTUSER-OLD.DAT." & vbNewLine & "Error: " & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Restore Registry")
                    End If
                End If
                Exit Function
            End Try
        End If
        Try
            ' RenameFile takes a bare new name, so the file stays in the same folder.
            My.Computer.FileSystem.RenameFile(strUserProfilePath & "\NTUSER.DAT", "NTUSER-OLD.DAT")
        Catch ex As Exception
            If blnShowErrors Then
                If g_blnGerman Then
                    MsgBox("Kann die Datei NTUSER.DAT nicht nach NTUSER-OLD.DAT umbenennen." & vbNewLine & "Fehler: " & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Registrierung wiederherstellen")
                Else
                    MsgBox("Cannot rename the file NTUSER.DAT to NTUSER-OLD.DAT." & vbNewLine & "Error: " & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Restore Registry")
                End If
            End If
            Exit Function
        End Try
        Try
            ' The chosen copy is renamed, not copied, so it no longer exists under its dated name
            ' afterwards.
            My.Computer.FileSystem.RenameFile(strNTUserDat, "NTUSER.DAT")
        Catch ex As Exception
            If blnShowErrors Then
                If g_blnGerman Then
                    MsgBox("Kann die Datei " & My.Computer.FileSystem.GetName(strNTUserDat) & " nicht nach NTUSER.DAT umbenennen." & vbNewLine & "Fehler: " & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Registrierung wiederherstellen")
                Else
                    MsgBox("Cannot rename the file " & My.Computer.FileSystem.GetName(strNTUserDat) & " to NTUSER.DAT." & vbNewLine & "Error: " & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Restore Registry")
                End If
            End If
            Exit Function
        End Try

        blnRC = True
        Return blnRC
    End Function

    ''' <summary>
    ''' Derives another user's profile folder from the current user's Desktop path by dropping its
    ''' last two segments and appending strUserName; for example C:\Users\Current\Desktop becomes
    ''' C:\Users\Current, then C:\Users, then C:\Users\Other. A Desktop path with fewer than two
    ''' backslashes makes LastIndexOf return -1, and Substring then throws.
    ''' </summary>
    Public Function GetUserPath(ByVal strUserName As String) As String
        Dim strUserPath As String = ""

        strUserPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)
        strUserPath = strUserPath.Substring(0, strUserPath.LastIndexOf("\"))
        strUserPath = strUserPath.Substring(0, strUserPath.LastIndexOf("\"))
        strUserPath = strUserPath & "\" & strUserName
        Return strUserPath
    End Function

    ''' <summary>
    ''' Passes RestorePrivilege and BackupPrivilege to AdjustTokenPrivileges again, with the
    ''' enabled flag cleared, so both privileges are dropped. Each call has its own Try, so a
    ''' failure in the first still runs the second.
    ''' </summary>
    Public Sub Deinitialize_User_Registry()
        Dim lBool As Integer
        Dim lbytReturn As Integer = 0

        ' Keeping the LUID and count from Initialize_User_Registry while clearing the attributes
        ' turns each call into a disable request for that privilege.
        RestorePrivilege.Privileges.attributes = 0
        BackupPrivilege.Privileges.attributes = 0

        Try
            ' The return code is stored but not checked; only exceptions are reported, and always,
            ' not just under the debug setting.
            lBool = AdjustTokenPrivileges(MyToken, 0, RestorePrivilege, RestorePrivilege.Size(), Nothing, lbytReturn)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Try
            lBool = AdjustTokenPrivileges(MyToken, 0, BackupPrivilege, BackupPrivilege.Size(), Nothing, lbytReturn)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Module
