' Builds the list of users whose registry can be edited and offers helpers to check a user's
' state. ListUser asks WMI for accounts in the current user's domain, keeps those whose profile
' folder (from UserRegistry.GetUserPath) holds an NTUSER.DAT, stores name and SID in g_UserList
' and copies the names into frmMain's user combo box. RegistryIsLoaded tells whether a SID's hive
' is already mounted under HKEY_USERS, and UserLoggedOn matches a name against the owners of
' running Explorer processes.
Imports System.Diagnostics
Imports System.Management
Imports Microsoft.Win32
Public Module modUsers
    ''' <summary>
    ''' Neither g_UserList nor the combo box is cleared here, so each call appends. Any WMI failure
    ''' is swallowed and treated like an empty result.
    ''' </summary>
    Public Sub ListUser()
        Try
            Dim query As New SelectQuery("Win32_UserAccount", "Domain='" + Environment.UserDomainName + "'")

            Dim search As New ManagementObjectSearcher(query)
            Dim info As ManagementObject
            Dim User As UserInfo

            For Each info In search.Get()
                Dim UserName As String = info.GetPropertyValue("Name").ToString
                If NoRegistry(UserName) Then Continue For
                Dim SIDNumber As String = info.GetPropertyValue("SID").ToString
                User = New UserInfo
                User.Name = UserName
                User.SID = SIDNumber
                g_UserList.Add(User)
            Next
        Catch ex As Exception
        End Try
        ' When no account qualifies, one entry for the current user with an empty SID is added,
        ' which Load_User_Registry and Unload_User_Registry reject.
        If g_UserList.Count = 0 Then
            Try
                g_strUserName = Environment.UserName
            Catch ex As Exception
            End Try
            If g_strUserName = "" Then
                If g_blnGerman Then
                    g_strUserName = "Aktueller Benutzer"
                Else
                    g_strUserName = "Current user"
                End If
            End If
            Dim User As New UserInfo
            User.Name = g_strUserName
            User.SID = ""
            g_UserList.Add(User)
        End If
        For intI As Integer = 0 To g_UserList.Count - 1
            frmMain.ToolStripComboBoxUsers.Items.Add(g_UserList(intI).Name)
        Next
    End Sub
    Private Function NoRegistry(ByVal strUserName As String) As Boolean
        NoRegistry = False
        Dim strUserPath As String = UserRegistry.GetUserPath(strUserName)
        Dim strNTUserDat = strUserPath & "\NTUSER.DAT"
        If Not My.Computer.FileSystem.FileExists(strNTUserDat) Then
            NoRegistry = True
        End If
    End Function
    ''' <summary>
    ''' OpenSubKey returns Nothing for a missing key, so Close throws and the Catch gives False; a
    ''' key that exists but cannot be opened for writing also gives False.
    ''' </summary>
    Public Function RegistryIsLoaded(ByVal strSID As String) As Boolean
        RegistryIsLoaded = True
        Dim subKey As RegistryKey
        Try
            subKey = Registry.Users.OpenSubKey(strSID, True)
            subKey.Close()
        Catch ex As Exception
            RegistryIsLoaded = False
        End Try
    End Function
    Public Function UserLoggedOn(ByVal strUserName As String) As Boolean
        UserLoggedOn = False
        ' Matching uses the bare account name returned by GetOwner, without its domain.
        Dim aProcess As Process() = Process.GetProcessesByName("Explorer")
        For Each aPrc As Process In aProcess
            If GetProcessOwner(aPrc.Id) = strUserName Then
                Return True
            End If
        Next
    End Function
    Private Function GetProcessOwner(ByVal pid As Integer) As String
        Dim query As System.Management.ObjectQuery = Nothing
        Dim search As System.Management.ManagementObjectSearcher = Nothing
        Dim info As System.Management.ManagementObject = Nothing
        Dim strOwner = ""
        Try
            ' Win32_Process's Handle property holds the process ID as a string, hence the quoted
            ' pid.
            query = New System.Management.ObjectQuery("Select * From Win32_Process where Handle='" & pid & "'")
            search = New System.Management.ManagementObjectSearcher(query)

            For Each info In search.Get()
                ' GetOwner fills a two-element array with user then domain, and only the user is
                ' read. Any failure or a missing process yields an empty string.
                Dim args(1) As String
                info.InvokeMethod("GetOwner", args)
                strOwner = args(0).ToString()
                Exit For
            Next
        Catch ex As Exception
        End Try
        Return strOwner
    End Function
End Module
