Imports System.Reflection
Imports System.Security.Principal

''' <summary>
''' Base of the tests: runs the program's own forms and modules in the test thread as
''' My.Application joins them, starts every test from a clean registry, settings and profiles,
''' and answers each modal dialog the program opens, as a user would.
''' </summary>
Public MustInherit Class ProgramTest

    ''' <summary>Each modal dialog shown during the test, as "title: text".</summary>
    Protected Seen As List(Of String)
    Private Replies As Queue(Of Action(Of Form))
    Private Handled As HashSet(Of Form)
    Private WithEvents Ticker As Timer

    <SetUp>
    Public Sub FreshStart()
        ' My.Application (authentication mode Windows) gives the program a WindowsPrincipal.
        Threading.Thread.CurrentPrincipal = New WindowsPrincipal(WindowsIdentity.GetCurrent())
        Threading.Thread.CurrentThread.CurrentUICulture = Globalization.CultureInfo.InvariantCulture
        For Each root As RegistryKey In {Registry.CurrentUser, Registry.LocalMachine, Registry.ClassesRoot, Registry.Users}
            For Each name As String In root.GetSubKeyNames()
                root.DeleteSubKeyTree(name)
            Next
        Next
        ' No saved settings (user.config), as on a first start.
        For Each f As String In Directory.GetFiles(Environment.GetEnvironmentVariable("HOME"), "user.config", SearchOption.AllDirectories)
            File.Delete(f)
        Next
        Global.AddInManager.My.MySettings.Default.Reload()
        File.Delete(Local(GetIniFile()))
        For Each user As String In {Environment.UserName, "daemon", "nobody"}
            Dim profile As String = Local(GetUserPath(user))
            If Directory.Exists(profile) Then Directory.Delete(profile, True)
            Directory.CreateDirectory(profile & "/Desktop")
            File.WriteAllBytes(profile & "/NTUSER.DAT", New Byte(10239) {})
        Next
        ' The values a new process of the program starts with.
        g_blnGerman = True
        g_blnLoaded = False
        g_blnDisableEvents = False
        g_strRestart = ""
        g_lngChanges = 0
        Seen = New List(Of String)
        Replies = New Queue(Of Action(Of Form))
        Handled = New HashSet(Of Form)
        Ticker = New Timer With {.Interval = 50}
        Ticker.Start()
    End Sub

    <TearDown>
    Public Sub CloseAll()
        For Each f As Form In Application.OpenForms.Cast(Of Form).Reverse().ToList()
            f.Close()
        Next
        Dim forms As Object = Global.AddInManager.My.MyProject.Forms
        For Each p As PropertyInfo In forms.GetType().GetProperties()
            p.SetValue(forms, Nothing)
        Next
        Pump(100)
        Ticker.Stop()
        Ticker.Dispose()
    End Sub

    Private Sub Ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.Modal AndAlso f.Visible AndAlso Handled.Add(f) Then
                ' A dialog hidden is answered anew when it is shown again.
                AddHandler f.VisibleChanged, Sub() If Not f.Visible Then Handled.Remove(f)
                Dim text As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Seen.Add(f.Text & ": " & If(text Is Nothing, f.Name, CStr(text.GetValue(f))))
                ' The reply runs after this tick, so that the dialogs it opens are answered too.
                If Replies.Count > 0 Then f.BeginInvoke(Replies.Dequeue(), f) Else f.DialogResult = DialogResult.Cancel
            End If
        Next
    End Sub

    ''' <summary>Queues the answers to the next modal dialogs, in the order they will appear.</summary>
    Protected Sub Answer(ByVal ParamArray replies() As Action(Of Form))
        For Each r As Action(Of Form) In replies
            Me.Replies.Enqueue(r)
        Next
    End Sub

    Protected Shared Function Press(ByVal result As DialogResult) As Action(Of Form)
        Return Sub(f) f.DialogResult = result
    End Function

    Protected Shared Sub Pump(Optional ByVal ms As Integer = 300)
        Dim until As Date = Date.Now.AddMilliseconds(ms)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While Date.Now < until
    End Sub

    ''' <summary>Starts the main window as the program does and accepts the terms of use.</summary>
    Protected Function StartMain() As frmMain
        Answer(Sub(f) DirectCast(f, frmInfo).ButtonAccept.PerformClick())
        Dim main As frmMain = Global.AddInManager.My.MyProject.Forms.frmMain
        main.Show()
        For i As Integer = 1 To 100
            If Seen.Count > 0 Then Exit For
            Pump(50)
        Next
        Pump()
        Return main
    End Function

    ''' <summary>The path as this machine names it (the program writes backslashes).</summary>
    Protected Shared Function Local(ByVal path As String) As String
        Return path.Replace("\"c, "/"c)
    End Function

    Protected Shared Function Item(ByVal main As frmMain, ByVal text As String) As ListViewItem
        Return main.ListView.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = text)
    End Function

    ''' <summary>Types a path into a file dialog and presses its Open/Save button.</summary>
    Protected Shared Function ChooseFile(ByVal path As String) As Action(Of Form)
        Return Sub(f)
                   f.Controls.OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
                   DirectCast(f.AcceptButton, Button).PerformClick()
               End Sub
    End Function

    ''' <summary>Runs the action while the user holds a key down ("ctrl", "shift") on the form.</summary>
    Protected Shared Sub Holding(ByVal form As Form, ByVal key As String, ByVal action As Action)
        Process.Start("xdotool", "windowfocus --sync " & form.Handle.ToInt64() & " keydown " & key).WaitForExit()
        Pump(200)
        Try
            action()
        Finally
            Process.Start("xdotool", "keyup " & key).WaitForExit()
            Pump(200)
        End Try
    End Sub

    Protected Shared Function SidOf(ByVal user As String) As String
        Dim query As New System.Management.SelectQuery("Win32_UserAccount", "Name='" & user & "'")
        Return New System.Management.ManagementObjectSearcher(query).Get().Cast(Of System.Management.ManagementObject).Single().GetPropertyValue("SID").ToString()
    End Function

    ''' <summary>Writes into another user's hive file (NTUSER.DAT), loaded for the time of the action.</summary>
    Protected Shared Sub SeedUser(ByVal user As String, ByVal action As Action(Of RegistryKey))
        Initialize_User_Registry()
        Assert.That(Load_User_Registry(SidOf(user), user), [Is].True)
        Using hive As RegistryKey = Registry.Users.OpenSubKey(SidOf(user), True)
            action(hive)
        End Using
        Assert.That(Unload_User_Registry(SidOf(user), user), [Is].True)
    End Sub

    Protected Shared Sub SeedAddIn(ByVal hive As RegistryKey, ByVal program As String, ByVal progId As String, ByVal name As String, ByVal loadBehavior As Integer)
        Using key As RegistryKey = hive.CreateSubKey("Software\Microsoft\Office\" & program & "\Addins\" & progId)
            key.SetValue("FriendlyName", name)
            key.SetValue("Description", name & " description")
            key.SetValue("LoadBehavior", loadBehavior, RegistryValueKind.DWord)
        End Using
    End Sub

    Protected Shared Sub SeedEce(ByVal hive As RegistryKey, ByVal name As String, ByVal data As String, ByVal enabled As Boolean)
        Using key As RegistryKey = hive.CreateSubKey(If(enabled, ECEENABLED, ECEDISABLED))
            key.SetValue(name, data)
        End Using
    End Sub

End Class
