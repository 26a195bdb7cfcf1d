' Stand-in for the Windows Registry Editor (regedit.exe), started by the program as
' Process.Start("regedit", "/m"). Like regedit it opens at the key named by LastKey in
' HKCU\Software\Microsoft\Windows\CurrentVersion\Applets\Regedit: it prints that key's full name,
' its values (name = data) and its subkey names from the registry as Mono keeps it, then exits.
' A key that does not exist is reported and the nearest existing parent is shown instead.
' On exit LastKey is kept as regedit keeps it: "Computer" when there was none (the Regedit key is
' created then), otherwise "Computer\" and the key that was shown.
Module Regedit

    Private Const AppletKey As String = "Software\Microsoft\Windows\CurrentVersion\Applets\Regedit"

    Function Main(args As String()) As Integer
        Try
            Dim lastKey As String = Nothing
            Using k As RegistryKey = Registry.CurrentUser.OpenSubKey(AppletKey)
                If k IsNot Nothing Then lastKey = TryCast(k.GetValue("LastKey"), String)
            End Using
            Dim shown As String = ShowKey(lastKey)
            Using k As RegistryKey = Registry.CurrentUser.CreateSubKey(AppletKey)
                k.SetValue("LastKey", shown, RegistryValueKind.String)
            End Using
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine("regedit: " & ex.Message)
            Return 1
        End Try
    End Function

    ' Prints the key named by lastKey (or its nearest existing parent) and returns the LastKey
    ' value that names what was shown.
    Private Function ShowKey(lastKey As String) As String
        Dim parts As String() = If(lastKey, "").Split(New Char() {"\"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim computer As String = "Computer"
        Dim i As Integer = 0
        ' The first part is the name of the tree's top ("Computer") unless it already is a root key.
        If parts.Length > 0 AndAlso RootKey(parts(0), Nothing) Is Nothing Then
            computer = parts(0)
            i = 1
        End If
        If i >= parts.Length Then
            ShowComputer(computer)
            Return computer
        End If

        Dim rootName As String = Nothing
        Dim root As RegistryKey = RootKey(parts(i), rootName)
        If root Is Nothing Then
            Console.WriteLine("regedit: key not found: " & lastKey)
            ShowComputer(computer)
            Return computer
        End If

        Dim path As String() = parts.Skip(i + 1).ToArray()
        For n As Integer = path.Length To 0 Step -1
            Dim subPath As String = String.Join("\", path, 0, n)
            Using k As RegistryKey = If(n = 0, root, root.OpenSubKey(subPath))
                If k IsNot Nothing Then
                    If n < path.Length Then Console.WriteLine("regedit: key not found: " & lastKey)
                    Dim shown As String = computer & "\" & rootName & If(n = 0, "", "\" & subPath)
                    Print(computer & "\" & k.Name, k.GetValueNames(), k, k.GetSubKeyNames())
                    Return shown
                End If
            End Using
        Next
        Return computer
    End Function

    Private Function RootKey(name As String, ByRef fullName As String) As RegistryKey
        Select Case name.ToUpperInvariant()
            Case "HKEY_LOCAL_MACHINE", "HKLM" : fullName = "HKEY_LOCAL_MACHINE" : Return Registry.LocalMachine
            Case "HKEY_CURRENT_USER", "HKCU" : fullName = "HKEY_CURRENT_USER" : Return Registry.CurrentUser
            Case "HKEY_USERS", "HKU" : fullName = "HKEY_USERS" : Return Registry.Users
            Case "HKEY_CLASSES_ROOT", "HKCR" : fullName = "HKEY_CLASSES_ROOT" : Return Registry.ClassesRoot
            Case "HKEY_CURRENT_CONFIG", "HKCC" : fullName = "HKEY_CURRENT_CONFIG" : Return Registry.CurrentConfig
        End Select
        Return Nothing
    End Function

    Private Sub ShowComputer(computer As String)
        Print(computer, New String() {}, Nothing, New String() {"HKEY_CLASSES_ROOT", "HKEY_CURRENT_USER", "HKEY_LOCAL_MACHINE", "HKEY_USERS", "HKEY_CURRENT_CONFIG"})
    End Sub

    Private Sub Print(fullName As String, valueNames As String(), key As RegistryKey, subKeys As String())
        Console.WriteLine("regedit: " & fullName)
        Console.WriteLine("  values:" & If(valueNames.Length = 0, " (none)", ""))
        For Each name As String In valueNames.OrderBy(Function(s) s, StringComparer.OrdinalIgnoreCase)
            Console.WriteLine("    " & If(name = "", "(Default)", name) & " = " & Data(key, name))
        Next
        Console.WriteLine("  subkeys:" & If(subKeys.Length = 0, " (none)", ""))
        For Each name As String In subKeys.OrderBy(Function(s) s, StringComparer.OrdinalIgnoreCase)
            Console.WriteLine("    " & name)
        Next
    End Sub

    ' Value data as regedit lists it: numbers in hex and decimal, binary data as hex bytes.
    Private Function Data(key As RegistryKey, name As String) As String
        Dim value As Object = key.GetValue(name, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames)
        Select Case True
            Case value Is Nothing : Return ""
            Case TypeOf value Is Integer
                Dim u As UInteger = BitConverter.ToUInt32(BitConverter.GetBytes(CInt(value)), 0)
                Return "0x" & u.ToString("x8") & " (" & u & ")"
            Case TypeOf value Is Long
                Dim u As ULong = BitConverter.ToUInt64(BitConverter.GetBytes(CLng(value)), 0)
                Return "0x" & u.ToString("x16") & " (" & u & ")"
            Case TypeOf value Is Byte()
                Return String.Join(" ", CType(value, Byte()).Select(Function(b) b.ToString("x2")))
            Case TypeOf value Is String()
                Return String.Join(" ", CType(value, String()))
            Case Else
                Return value.ToString()
        End Select
    End Function

End Module
