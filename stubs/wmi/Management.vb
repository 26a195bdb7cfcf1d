' Stand-in for WMI's System.Management on Linux (Mono), with only the members the program calls.
' Win32_UserAccount rows come from /etc/passwd, Win32_Process rows from /proc.
' Queries: "Select * From <Class> [Where Prop='value' [AND Prop='value' ...]]".
Namespace System.Management

    Public Class ObjectQuery
        Friend ReadOnly ClassName As String
        Friend ReadOnly Conditions As New List(Of KeyValuePair(Of String, String))

        Public Sub New(queryString As String)
            ' WMI's ObjectQuery keeps any query text and checks it only when the query runs. This
            ' one throws ArgumentException at once for any text outside the supported Select form.
            Dim m As Match = Regex.Match(queryString, "^\s*select\s+\*\s+from\s+(\w+)(?:\s+where\s+(.*?))?\s*$",
                                         RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Throw New ArgumentException("Unsupported query: " & queryString)
            ClassName = m.Groups(1).Value
            If m.Groups(2).Success Then
                ' Prop='value', optionally AND-joined; names and values are captured pairwise.
                Dim w As Match = Regex.Match(m.Groups(2).Value,
                    "^(?<p>\w+)\s*=\s*'(?<v>[^']*)'(?:\s+and\s+(?<p>\w+)\s*=\s*'(?<v>[^']*)')*$", RegexOptions.IgnoreCase)
                If Not w.Success Then Throw New ArgumentException("Unsupported condition: " & m.Groups(2).Value)
                For i As Integer = 0 To w.Groups("p").Captures.Count - 1
                    Conditions.Add(New KeyValuePair(Of String, String)(w.Groups("p").Captures(i).Value, w.Groups("v").Captures(i).Value))
                Next
            End If
        End Sub

        Friend Function Matches(row As ManagementObject) As Boolean
            Dim value As Object = Nothing
            For Each c In Conditions
                ' Values are compared as exact, case-sensitive strings, while WQL's = on strings
                ' ignores case. A property the row lacks just makes the row fail to match instead
                ' of raising an error.
                If Not row.Properties.TryGetValue(c.Key, value) OrElse value Is Nothing OrElse value.ToString() <> c.Value Then Return False
            Next
            Return True
        End Function
    End Class

    Public Class SelectQuery
        Inherits ObjectQuery

        Public Sub New(className As String, condition As String)
            MyBase.New("select * from " & className & If(String.IsNullOrEmpty(condition), "", " where " & condition))
        End Sub
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly query As ObjectQuery

        Public Sub New(query As ObjectQuery)
            Me.query = query
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim rows As IEnumerable(Of ManagementObject)
            Select Case query.ClassName.ToLowerInvariant()
                Case "win32_useraccount" : rows = Linux.UserAccounts()
                Case "win32_process" : rows = Linux.Processes()
                ' An unknown class gives an empty collection here, where WMI reports the class as
                ' invalid.
                Case Else : rows = New ManagementObject() {}
            End Select
            Return New ManagementObjectCollection(rows.Where(Function(r) query.Matches(r)).ToList())
        End Function
    End Class

    Public Class ManagementObjectCollection
        Inherits ObjectModel.ReadOnlyCollection(Of ManagementObject)

        Friend Sub New(rows As IList(Of ManagementObject))
            MyBase.New(rows)
        End Sub
    End Class

    Public Class ManagementObject
        Friend ReadOnly ClassName As String
        Friend ReadOnly Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ' nameValues: name1, value1, name2, value2, ...
        Friend Sub New(className As String, ParamArray nameValues() As Object)
            Me.ClassName = className
            For i As Integer = 0 To nameValues.Length - 2 Step 2
                Properties(CStr(nameValues(i))) = nameValues(i + 1)
            Next
        End Sub

        Public Function GetPropertyValue(propertyName As String) As Object
            Dim value As Object = Nothing
            ' WMI throws ManagementException for an unknown property; this stub throws
            ' ArgumentException.
            If Not Properties.TryGetValue(propertyName, value) Then Throw New ArgumentException("Not found: " & ClassName & "." & propertyName)
            Return value
        End Function

        ' Only Win32_Process.GetOwner: args(0) = user name, args(1) = domain; returns 0 like WMI,
        ' or 9 ("path not found") when the process has gone, leaving args alone.
        Public Function InvokeMethod(methodName As String, args As Object()) As Object
            If Not (ClassName.Equals("Win32_Process", StringComparison.OrdinalIgnoreCase) AndAlso
                    methodName.Equals("GetOwner", StringComparison.OrdinalIgnoreCase)) Then
                Throw New NotSupportedException(ClassName & "." & methodName)
            End If
            Dim uid As UInteger? = Linux.ProcessUid(CStr(Properties("Handle")))
            If uid Is Nothing Then Return 9UI
            args(0) = Linux.UserName(uid.Value)
            args(1) = Environment.UserDomainName
            Return 0UI
        End Function
    End Class

    Friend Module Linux
        Private machineSid As String

        ' (name, uid) of every account in /etc/passwd, in file order.
        Function Accounts() As List(Of KeyValuePair(Of String, UInteger))
            Dim list As New List(Of KeyValuePair(Of String, UInteger))
            Try
                For Each line As String In File.ReadAllLines("/etc/passwd")
                    Dim f() As String = line.Split(":"c)
                    Dim uid As UInteger
                    If Not line.StartsWith("#") AndAlso f.Length > 2 AndAlso UInteger.TryParse(f(2), uid) Then
                        list.Add(New KeyValuePair(Of String, UInteger)(f(0), uid))
                    End If
                Next
            Catch ex As Exception
                ' no readable /etc/passwd: no accounts
            End Try
            Return list
        End Function

        Function UserAccounts() As IEnumerable(Of ManagementObject)
            ' Only Name, Domain and SID are set, and Domain is the current user's domain for every
            ' account.
            Return From a In Accounts()
                   Select New ManagementObject("Win32_UserAccount", "Name", a.Key, "Domain", Environment.UserDomainName, "SID", Sid(a.Value))
        End Function

        Function Processes() As IEnumerable(Of ManagementObject)
            Dim rows As New List(Of ManagementObject)
            For Each dir As String In Directory.GetDirectories("/proc")
                Dim pid As UInteger
                If UInteger.TryParse(Path.GetFileName(dir), pid) Then
                    ' Process rows carry only Handle and ProcessId, far fewer properties than
                    ' WMI's Win32_Process has.
                    rows.Add(New ManagementObject("Win32_Process", "Handle", pid.ToString(), "ProcessId", pid))
                End If
            Next
            Return rows
        End Function

        ' Real uid of a process (first number on the "Uid:" line of /proc/<pid>/status); Nothing if it has gone.
        Function ProcessUid(pid As String) As UInteger?
            Try
                For Each line As String In File.ReadAllLines("/proc/" & pid & "/status")
                    If line.StartsWith("Uid:") Then Return UInteger.Parse(line.Split({ControlChars.Tab, " "c}, StringSplitOptions.RemoveEmptyEntries)(1))
                Next
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ' Account name for a uid; the uid itself when /etc/passwd has no entry for it.
        Function UserName(uid As UInteger) As String
            For Each a In Accounts()
                If a.Value = uid Then Return a.Key
            Next
            Return uid.ToString()
        End Function

        ' S-1-5-21-<a>-<b>-<c>-<1000 + uid>, where a, b, c are the first 12 bytes of MD5(machine id),
        ' read as three little-endian UInt32; the machine id is /etc/machine-id (or /var/lib/dbus/machine-id),
        ' falling back to the host name.
        Function Sid(uid As UInteger) As String
            If machineSid Is Nothing Then
                Dim seed As String = (From p In {"/etc/machine-id", "/var/lib/dbus/machine-id"}
                                      Where File.Exists(p) Select File.ReadAllText(p).Trim()).FirstOrDefault(Function(s) s <> "")
                If String.IsNullOrEmpty(seed) Then seed = Environment.MachineName
                Dim h() As Byte = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(seed))
                machineSid = String.Format("S-1-5-21-{0}-{1}-{2}", BitConverter.ToUInt32(h, 0), BitConverter.ToUInt32(h, 4), BitConverter.ToUInt32(h, 8))
            End If
            Return machineSid & "-" & (1000UL + uid).ToString()
        End Function
    End Module

End Namespace
