Imports System.Security.Principal

''' <summary>Properties, open registry, delete, 2010 fix, clean up, security warning, mode label.</summary>
Public Class EntryTests
    Inherits ProgramTest

    ''' <summary>
    ''' Key prefix as the properties text and regedit's LastKey are expected to name it: full root
    ''' name, lower-case path and a trailing backslash, so the ProgId follows in lower case
    ''' (Demo.Connect gives ...\excel\addins\demo.connect).
    ''' </summary>
    Private Const EXCEL As String = "HKEY_CURRENT_USER\software\microsoft\office\excel\addins\"
    ''' <summary>
    ''' Outlook's macro security key under HKCU; the warning tests write its Level and
    ''' DontTrustInstalledFiles values, and its 14.0 matches the InstallRoot that InstallOutlook
    ''' writes.
    ''' </summary>
    Private Const SECURITY As String = "Software\Microsoft\Office\14.0\Outlook\Security"

    ''' <summary>Registers the add-in's class in HKCR with the file as its InprocServer32.</summary>
    Private Shared Sub SeedClass(ByVal progId As String, ByVal file As String)
        ' A fresh GUID on each call, so seeding one ProgId twice leaves the first CLSID key behind
        ' while the ProgId's Clsid default value names the new one.
        Dim clsid As String = "{" & Guid.NewGuid().ToString().ToUpper() & "}"
        Registry.ClassesRoot.CreateSubKey(progId & "\Clsid").SetValue("", clsid)
        Registry.ClassesRoot.CreateSubKey("CLSID\" & clsid & "\InprocServer32").SetValue("", file)
    End Sub

    Private Shared Function Value(ByVal root As RegistryKey, ByVal key As String, ByVal name As String) As Object
        Using k As RegistryKey = root.OpenSubKey(key)
            ' Gives the string "no key" when the key is missing but Nothing when only the value is
            ' missing, so an assert can tell a removed value from a removed key.
            Return If(k Is Nothing, "no key", k.GetValue(name))
        End Using
    End Function

    ''' <summary>Waits until the regedit the program started has ended, then gives its LastKey.</summary>
    Private Shared Function LastKey() As Object
        ' pgrep -P matches only children of this test process whose command line holds regedit,
        ' and exits non-zero once there are none, which ends the wait; after 100 polls LastKey is
        ' read anyway.
        Dim ps As New ProcessStartInfo("pgrep", "-P " & Process.GetCurrentProcess().Id & " -f regedit") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        For i As Integer = 1 To 100
            Dim p As Process = Process.Start(ps)
            p.WaitForExit()
            If p.ExitCode <> 0 Then Exit For
            Pump(100)
        Next
        ' If regedit never wrote its key, Value gives "no key" instead of a name, so a run that
        ' did not happen fails the compare visibly.
        Return Value(Registry.CurrentUser, "Software\Microsoft\Windows\CurrentVersion\Applets\Regedit", "LastKey")
    End Function

    ''' <summary>Outlook 2010 installed (written at once: Mono sees a key opened with a trailing backslash only on disk).</summary>
    Private Shared Sub InstallOutlook()
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Office\14.0\Outlook\InstallRoot")
            k.SetValue("Path", "C:\Office\")
        End Using
    End Sub

    ''' <summary>
    ''' The new principal stays on the thread for the rest of the test, so each test calls this only
    ''' after the steps meant to run as administrator.
    ''' </summary>
    Private Shared Sub NotAdmin()
        ' Mono takes the handle as a uid: 65534 (nobody) is no administrator.
        Threading.Thread.CurrentPrincipal = New WindowsPrincipal(New WindowsIdentity(New IntPtr(65534)))
    End Sub

    ''' <summary>
    ''' The first click has nothing selected and is expected to give only the prompt checked as
    ''' Seen(1); the second shows Demo's properties, and a later opening must keep the place the
    ''' dialog was moved to.
    ''' </summary>
    <Test>
    Public Sub PropertiesShowTheEntryCopyItAndKeepTheirPlace()
        SeedAddIn(Registry.CurrentUser, "Excel", "Demo.Connect", "Demo", 3)
        Dim dll As String = Local(GetUserPath(Environment.UserName)) & "/demo.dll"
        ' 3000 bytes, which the Filepath line is expected to show as "(3 KB)".
        File.WriteAllBytes(dll, New Byte(2999) {})
        SeedClass("Demo.Connect", dll)
        ' With these settings the dialog title is expected to say "(copied to clip board)" and the
        ' first opening to be 500 wide.
        SaveSetting("SettingsDialogCopyToClipboard", "True")
        SaveSetting("PropertiesDialogWidth", "500")
        Dim main As frmMain = StartMain()
        main.ToolStripButtonProperties.PerformClick()
        Item(main, "Demo").Selected = True
        Dim text As String = "", place As Rectangle
        ' The reply records text and place, then moves and resizes the dialog to 200,150 600x300
        ' before closing, so the second opening below can check that this place was kept.
        Answer(Sub(f)
                   text = DirectCast(f, frmProperties).TextBoxProperties.Text
                   place = f.Bounds
                   f.SetBounds(200, 150, 600, 300)
                   ' Windows raises ResizeEnd when the user ends a resize; Mono without a window manager never does.
                   f.GetType().GetMethod("OnResizeEnd", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {EventArgs.Empty})
                   f.Close()
               End Sub)
        main.ToolStripButtonProperties.PerformClick()

        Assert.That(Seen(1), [Is].EqualTo("AddInManager: Please select 1 Add-In to show its properties."))
        Assert.That(Seen(2), [Is].EqualTo("Properties of Demo (copied to clip board): frmProperties"))
        ' The CLSID is read back from HKCR because SeedClass made it up at random.
        Dim clsid As String = Registry.ClassesRoot.OpenSubKey("Demo.Connect\Clsid").GetValue("").ToString()
        Assert.That(text, [Is].EqualTo("Program: excel" & vbCrLf & "Name: Demo" & vbCrLf & "Type: Add-In" & vbCrLf & "Activated: Yes" & vbCrLf &
            "Description: Demo description" & vbCrLf & "Key: " & EXCEL & "demo.connect" & vbCrLf & "Filepath: " & dll & " (3 KB)" & vbCrLf &
            "Program version: 0.0.0.0" & vbCrLf & "CLSID: " & clsid & vbCrLf))
        Assert.That(Clipboard.GetText(), [Is].EqualTo(text))
        ' The first opening is expected 25 pixels right of and below the main form's corner, at
        ' the saved width of 500.
        Assert.That(place, [Is].EqualTo(New Rectangle(main.Left + 25, main.Top + 25, 500, 250)))
        ' Dropping the default instance makes the next click build a new frmProperties, so the
        ' place asserted below cannot come from the old form object.
        Global.AddInManager.My.MyProject.Forms.frmProperties = Nothing
        Answer(Sub(f)
                   place = f.Bounds
                   f.Close()
               End Sub)
        main.ToolStripButtonProperties.PerformClick()
        Assert.That(place, [Is].EqualTo(New Rectangle(200, 150, 600, 300)))
    End Sub

    ''' <summary>
    ''' Three runs with their expected LastKey: plain "Computer" on the first, the entry's key on
    ''' the second, and "Computer" again once the LastKey value is deleted.
    ''' </summary>
    <Test>
    Public Sub OpenRegistryPointsRegeditAtTheEntry()
        SeedAddIn(Registry.CurrentUser, "Excel", "Demo.Connect", "Demo", 3)
        Dim main As frmMain = StartMain()
        Item(main, "Demo").Selected = True

        main.ToolStripButtonRegistry.PerformClick()
        Assert.That(LastKey(), [Is].EqualTo("Computer"))
        main.ToolStripButtonRegistry.PerformClick()
        Assert.That(LastKey(), [Is].EqualTo("Computer\" & EXCEL & "demo.connect"))
        ' Only the value is deleted, so the Regedit key still exists for the third run.
        Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Applets\Regedit", True).DeleteValue("LastKey")
        main.ToolStripButtonRegistry.PerformClick()
        Assert.That(LastKey(), [Is].EqualTo("Computer"))
    End Sub

    ''' <summary>
    ''' An ECE seeded as disabled must still show its file, and opening the registry must land on
    ''' the Disabled list under Exchange\Client\Extensions.
    ''' </summary>
    <Test>
    Public Sub DisabledEceShowsItsFileAndOpensItsOwnKey()
        Dim dll As String = Local(GetUserPath(Environment.UserName)) & "/off.dll"
        File.WriteAllBytes(dll, New Byte(2999) {})
        ' The DLL path sits between the two semicolons of the value, and the Filepath line is
        ' expected to show it.
        SeedEce(Registry.CurrentUser, "On", "4.0;" & dll & ";1", True)
        SeedEce(Registry.CurrentUser, "Off", "4.0;" & dll & ";1", False)
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office") ' extensions are looked for only with it
        ' The same preset is made in CleanUpDeletesTheSelectedEntries; in
        ' OpenRegistryPointsRegeditAtTheEntry, where nothing is preset, the first run is expected
        ' to give only "Computer".
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Applets\Regedit").SetValue("LastKey", "Computer")
        Dim main As frmMain = StartMain()
        Item(main, "Off (ECE)").Selected = True
        Dim text As String = ""
        Answer(Sub(f)
                   text = DirectCast(f, frmProperties).TextBoxProperties.Text
                   f.Close()
               End Sub)
        main.ToolStripButtonProperties.PerformClick()
        Assert.That(text, [Does].Contain("Filepath: " & dll & " (3 KB)"))
        main.ToolStripButtonRegistry.PerformClick()
        Assert.That(LastKey(), [Is].EqualTo("Computer\HKEY_CURRENT_USER\Software\Microsoft\Exchange\Client\Extensions\Disabled"))
    End Sub

    <Test>
    Public Sub DeleteAfterConfirmationAndRefreshCounts()
        SeedAddIn(Registry.LocalMachine, "Excel", "Red.AddIn", "Red", 3)
        SeedAddIn(Registry.CurrentUser, "Excel", "Green.AddIn", "Green", 3)
        Dim main As frmMain = StartMain()
        Item(main, "Green").Selected = True
        Item(main, "Red").Selected = True
        ' The first delete runs with both entries selected and its dialog answered No;
        ' LoadBehavior being read below (not "no key") shows that Green's key is still there.
        Answer(Press(DialogResult.No))
        main.ToolStripButtonDeleteKey.PerformClick()
        Item(main, "Red").Selected = False
        ' Unchecking Green is expected to write LoadBehavior 0 into its key.
        Item(main, "Green").Checked = False
        Assert.That(Value(Registry.CurrentUser, "Software\Microsoft\Office\Excel\Addins\Green.AddIn", "LoadBehavior"), [Is].EqualTo(0))

        ' No keeps the key and Yes removes it; Green was the only HKCU entry, so the user label is
        ' expected to end in (0/0).
        Answer(Press(DialogResult.No))
        main.ToolStripButtonDeleteKey.PerformClick()
        Assert.That(Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\Excel\Addins\Green.AddIn"), [Is].Not.Null)
        Answer(Press(DialogResult.Yes))
        main.ToolStripButtonDeleteKey.PerformClick()
        Assert.That(Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\Excel\Addins\Green.AddIn"), [Is].Null)
        Assert.That(main.LabelMe.Text, [Does].EndWith("(0/0)"))
        Item(main, "Red").Selected = True
        Answer(Press(DialogResult.Yes))
        main.ToolStripButtonDeleteKey.PerformClick()

        ' Red is under HKLM, so its confirmation is expected to warn about ALL USER, with the
        ' German title as shown.
        Assert.That(Seen.Last(), [Is].EqualTo("Add-In löschen: Are you really sure that you want to delete the Add-In ""Red"" for ALL USER?"))
        Assert.That(Registry.LocalMachine.OpenSubKey("Software\Microsoft\Office\Excel\Addins\Red.AddIn"), [Is].Null)
        Assert.That(main.ListView.Items.Count, [Is].EqualTo(0))
        Assert.That(main.LabelAll.Text, [Does].EndWith("(0/0)"))
    End Sub

    ''' <summary>
    ''' Deleting one ECE under HKLM must remove only its value from the list (Beta stays); Red,
    ''' tried after NotAdmin, must stay and give the admin-rights message.
    ''' </summary>
    <Test>
    Public Sub DeleteKeys_EceLosesOnlyItsValueAndRedNeedsAdmin()
        SeedEce(Registry.LocalMachine, "Alpha", "4.0;C:\alpha.dll;1", True)
        SeedEce(Registry.LocalMachine, "Beta", "4.0;C:\beta.dll;1", True)
        SeedAddIn(Registry.LocalMachine, "Excel", "Red.AddIn", "Red", 3)
        SaveSetting("Program", "Office")
        Dim main As frmMain = StartMain()

        Item(main, "Alpha (ECE)").Selected = True
        Answer(Press(DialogResult.Yes))
        main.ToolStripButtonDeleteKey.PerformClick()
        NotAdmin()
        Item(main, "Red").Selected = True
        ' No reply is queued before this click, since the admin message is expected in place of a
        ' confirmation.
        main.ToolStripButtonDeleteKey.PerformClick()

        Assert.That(Registry.LocalMachine.OpenSubKey(ECEENABLED).GetValueNames(), [Is].EqualTo({"Beta"}))
        Assert.That(Seen.Last(), [Is].EqualTo("Delete Add-In: Adminrights required (see help)"))
        Assert.That(Registry.LocalMachine.OpenSubKey("Software\Microsoft\Office\Excel\Addins\Red.AddIn"), [Is].Not.Null)
    End Sub

    ''' <summary>
    ''' The button toggles: the first click sets RequireShutdownNotification 1, adds "(2010 Fix)" to
    ''' the name and shows PictureWarning; the second removes the value. Nothing (not "no key")
    ''' shows the key itself stays.
    ''' </summary>
    <Test>
    Public Sub Fix2010SetsAndRemovesRequireShutdownNotification()
        SeedAddIn(Registry.CurrentUser, "Excel", "Demo.Connect", "Demo", 3)
        Dim main As frmMain = StartMain()
        Item(main, "Demo").Selected = True
        Const KEY As String = "Software\Microsoft\Office\Excel\Addins\Demo.Connect"

        main.ToolStripButton2010Fix.PerformClick()
        Assert.That(Value(Registry.CurrentUser, KEY, "RequireShutdownNotification"), [Is].EqualTo(1))
        Assert.That(main.ListView.SelectedItems(0).Text, [Is].EqualTo("Demo (2010 Fix)"))
        Assert.That(main.PictureWarning.Visible, [Is].True)
        main.ToolStripButton2010Fix.PerformClick()
        Assert.That(Value(Registry.CurrentUser, KEY, "RequireShutdownNotification"), [Is].Null)
        Assert.That(main.ListView.SelectedItems(0).Text, [Is].EqualTo("Demo"))
    End Sub

    ''' <summary>
    ''' With only Alpha selected the fix is refused with one message; with Demo selected too, Alpha
    ''' is passed over silently and only Demo gets the value.
    ''' </summary>
    <Test>
    Public Sub Fix2010_RefusedForOneEceAndSkipsEceAmongOthers()
        SeedEce(Registry.CurrentUser, "Alpha", "4.0;C:\alpha.dll;1", True)
        SeedAddIn(Registry.CurrentUser, "Excel", "Demo.Connect", "Demo", 3)
        SaveSetting("Program", "Office")
        Dim main As frmMain = StartMain()

        Item(main, "Alpha (ECE)").Selected = True
        main.ToolStripButton2010Fix.PerformClick()
        Item(main, "Demo").Selected = True
        main.ToolStripButton2010Fix.PerformClick()

        ' Exactly one entry after the first means the second click, with both items selected,
        ' raised no message; Alpha's ECE value is left as it was.
        Assert.That(Seen.Skip(1), [Is].EqualTo({"2010 Fix: For Exchange Client Extensions the 2010 fix is not required."}))
        Assert.That(Registry.CurrentUser.OpenSubKey(ECEENABLED).GetValueNames(), [Is].EqualTo({"Alpha"}))
        Assert.That(Value(Registry.CurrentUser, "Software\Microsoft\Office\Excel\Addins\Demo.Connect", "RequireShutdownNotification"), [Is].EqualTo(1))
    End Sub

    ''' <summary>
    ''' NoPath gets no class and so no file path, while Fine's class points at an existing file;
    ''' only NoPath is expected in the cleanup list.
    ''' </summary>
    <Test>
    Public Sub CleanUpDeletesTheSelectedEntries()
        SeedAddIn(Registry.CurrentUser, "Excel", "NoPath.AddIn", "NoPath", 3)
        SeedAddIn(Registry.CurrentUser, "Excel", "Fine.AddIn", "Fine", 3)
        Dim dll As String = Local(GetUserPath(Environment.UserName)) & "/fine.dll"
        File.WriteAllBytes(dll, {1})
        SeedClass("Fine.AddIn", dll)
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Applets\Regedit").SetValue("LastKey", "Computer")
        Dim main As frmMain = StartMain()
        Dim rows As String = "", properties As String = "", shown As Object = Nothing
        ' The dialog's own dialogs are answered only after this reply has returned.
        Answer(Sub(f) f.BeginInvoke(Sub()
                                        Dim c As frmCleanUp = DirectCast(f, frmCleanUp)
                                        rows = String.Join(",", c.ListView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                                        ' Selects every row, then opens properties and regedit for
                                        ' them before deleting. The three replies given to Answer
                                        ' meet the cleanup dialog, the properties dialog and the
                                        ' confirmation, in the order Seen records them below.
                                        c.ToolStripButtonAll.PerformClick()
                                        c.ToolStripButtonProperties.PerformClick()
                                        c.ToolStripButtonRegistry.PerformClick()
                                        ' Read inside the dialog so regedit has finished and
                                        ' LastKey names the entry before its key is deleted.
                                        shown = LastKey()
                                        c.ButtonDelete.PerformClick()
                                    End Sub), Sub(f)
                                                  properties = DirectCast(f, frmProperties).TextBoxProperties.Text
                                                  f.Close()
                                              End Sub, Press(DialogResult.Yes))
        main.ToolStripButtonCleanUp.PerformClick()

        Assert.That(rows, [Is].EqualTo("NoPath"))
        Assert.That(Seen.Skip(1), [Is].EqualTo({"Clean up registry: frmCleanUp", "Properties of NoPath: frmProperties",
            "Confirm deleting: Do you really want to delete the selected Add-In now?"}))
        Assert.That(properties, [Does].Contain("Activated: Yes" & vbCrLf & "Description: NoPath description"))
        Assert.That(shown, [Is].EqualTo("Computer\" & EXCEL & "nopath.addin"))
        Assert.That(Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\Excel\Addins\NoPath.AddIn"), [Is].Null)
        Assert.That(main.ListView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text), [Is].EqualTo({"Fine"}))
        ' A second clean-up is expected to find nothing, since the only faulty entry was deleted.
        main.ToolStripButtonCleanUp.PerformClick()
        Assert.That(Seen.Last(), [Is].EqualTo("Clean up registry: Nothing found to clean up."))
    End Sub

    ''' <summary>
    ''' Four HKCU entries: NoPath with no class, Gone whose file does not exist, Twice also seeded
    ''' under HKLM, and Fine with an existing file. Only Fine is expected to stay off the list.
    ''' </summary>
    <Test>
    Public Sub CleanUp_FindsNoPathMissingFileAndEnteredTwice()
        Dim dll As String = Local(GetUserPath(Environment.UserName)) & "/fine.dll"
        File.WriteAllBytes(dll, {1})
        For Each a As String() In {({"NoPath", ""}), ({"Gone", "C:\Programs\gone.dll"}), ({"Twice", dll}), ({"Fine", dll})}
            SeedAddIn(Registry.CurrentUser, "Excel", a(0) & ".AddIn", a(0), 3)
            If a(1) <> "" Then SeedClass(a(0) & ".AddIn", a(1))
        Next
        SeedAddIn(Registry.LocalMachine, "Excel", "Twice.AddIn", "Twice", 3)
        Dim main As frmMain = StartMain()
        Dim rows As String() = Nothing
        Answer(Sub(f)
                   ' SubItems(6) holds the reason. The expected order Gone, NoPath, Twice is by
                   ' name, not the seeding order, and Twice is listed once for its two entries.
                   rows = DirectCast(f, frmCleanUp).ListView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & ": " & i.SubItems(6).Text).ToArray()
                   f.Close()
               End Sub)

        main.ToolStripButtonCleanUp.PerformClick()

        Assert.That(rows, [Is].EqualTo({"Gone: Program file not found", "NoPath: Program path not found", "Twice: Multiple entry"}))
    End Sub

    ''' <summary>
    ''' Level 1 with DontTrustInstalledFiles 1 must show the warning icon; a double click on it,
    ''' answered Yes and then OK, is expected to set Level 3 and DontTrustInstalledFiles 0 and hide
    ''' the icon.
    ''' </summary>
    <Test>
    Public Sub WarningIconAndDoubleClickResetSecurity()
        InstallOutlook()
        Using k As RegistryKey = Registry.CurrentUser.CreateSubKey(SECURITY)
            k.SetValue("Level", 1, RegistryValueKind.DWord)
            k.SetValue("DontTrustInstalledFiles", 1, RegistryValueKind.DWord)
        End Using
        Dim main As frmMain = StartMain()
        Assert.That(main.PictureBoxWarning.Visible, [Is].True)
        Assert.That(main.ToolTip1.GetToolTip(main.PictureBoxWarning), [Does].StartWith("The macro secuirty settings are set to the lowest level 1!"))

        Answer(Press(DialogResult.Yes), Press(DialogResult.OK))
        Dim p As Point = main.PictureBoxWarning.PointToScreen(New Point(8, 8))
        ' xdotool sends two real clicks 100 ms apart at point 8,8 inside the icon, so the double
        ' click comes through the X server, not from a raised event.
        Process.Start("xdotool", "mousemove " & p.X & " " & p.Y & " click --repeat 2 --delay 100 1").WaitForExit()
        Pump(600)

        Assert.That(Seen.Skip(1), [Is].EqualTo({"Reset security settings: Reset security settings to the default value now (recommended)?",
            "Reset security settings: The security settings are now resetted to the default value." & vbCrLf & "Note: The changes take effect after a restart of Outlook"}))
        Assert.That({Value(Registry.CurrentUser, SECURITY, "Level"), Value(Registry.CurrentUser, SECURITY, "DontTrustInstalledFiles")}, [Is].EqualTo({3, 0}))
        Assert.That(main.PictureBoxWarning.Visible, [Is].False)
    End Sub

    <Test>
    Public Sub CheckAddInSettings_WarnsForLevel1AndForDontTrustInstalledFiles()
        InstallOutlook()
        Dim main As frmMain = StartMain()
        ' Check writes both values and clears the tooltip before calling CheckAddInSettings, so
        ' each result and tooltip belong to that case alone.
        Dim Check As Func(Of Integer, Integer, String) =
            Function(level, dontTrust)
                Using k As RegistryKey = Registry.CurrentUser.CreateSubKey(SECURITY)
                    k.SetValue("Level", level, RegistryValueKind.DWord)
                    k.SetValue("DontTrustInstalledFiles", dontTrust, RegistryValueKind.DWord)
                End Using
                main.ToolTip1.SetToolTip(main.PictureBoxWarning, "")
                ' Splitting at vbCr keeps the tooltip's first line; for 1,1 that is the level-1
                ' warning, and the next assert finds the second warning after a blank line.
                Return CheckAddInSettings() & ": " & main.ToolTip1.GetToolTip(main.PictureBoxWarning).Split({vbCr}, StringSplitOptions.None)(0)
            End Function

        ' No security values have been written yet in this test, so the icon is expected hidden at
        ' start.
        Assert.That(main.PictureBoxWarning.Visible, [Is].False)
        Assert.That(Check(1, 0), [Is].EqualTo("True: The macro secuirty settings are set to the lowest level 1!"))
        Assert.That(Check(3, 1), [Is].EqualTo("True: The option to take over the macro security settings for installed Add-Ins! This may result"))
        Assert.That(Check(1, 1), [Is].EqualTo("True: The macro secuirty settings are set to the lowest level 1!"))
        Assert.That(main.ToolTip1.GetToolTip(main.PictureBoxWarning), [Does].Contain(vbCrLf & vbCrLf & "The option to take over"))
        ' Level 3 with trust 0 gives False, and the tooltip keeps the empty text set inside Check.
        Assert.That(Check(3, 0), [Is].EqualTo("False: "))
    End Sub

    ''' <summary>
    ''' The same label is clicked before and after NotAdmin; the messages are expected to switch
    ''' from admin mode to user mode.
    ''' </summary>
    <Test>
    Public Sub ModeLabelExplainsAdminOrUserMode()
        Dim main As frmMain = StartMain()
        main.ToolStripLabelMode.PerformClick()
        NotAdmin()
        main.ToolStripLabelMode.PerformClick()

        Assert.That(Seen.Skip(1), [Is].EqualTo({"Admin mode: You are working as administrator and can use all functions.",
                                                "User mode: You are working as user and can not use all functions."}))
    End Sub

End Class
