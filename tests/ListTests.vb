''' <summary>Filters, one check box, all at once, kind of installation, menus, double click, Escape.</summary>
Public Class ListTests
    Inherits ProgramTest

    ''' <summary>
    ''' Key path of the Excel add-ins, ending in a backslash so that a ProgID can be appended.
    ''' SeedAddIn builds the same path when the program is "Excel", so Value(hive, EXCEL &amp;
    ''' progId, ...) reads back what was seeded under HKCU, HKLM, or a SID under Registry.Users.
    ''' </summary>
    Private Const EXCEL As String = "Software\Microsoft\Office\Excel\Addins\"

    ''' <summary>
    ''' Returns the item texts in list view order. Tests compare whole arrays, so the expected order
    ''' must match what the list shows.
    ''' </summary>
    Private Shared Function Names(ByVal main As frmMain) As String()
        Return main.ListView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray()
    End Function

    ''' <summary>
    ''' Returns "no key" when the key is missing and "none" when only the value is missing. This
    ''' lets asserts tell a deleted key from a moved value. With name "" it reads the default value,
    ''' so "no key" there proves the whole key is gone.
    ''' </summary>
    Private Shared Function Value(ByVal hive As RegistryKey, ByVal key As String, ByVal name As String) As Object
        Using k As RegistryKey = hive.OpenSubKey(key)
            Return If(k Is Nothing, "no key", k.GetValue(name, "none"))
        End Using
    End Function

    ''' <summary>Moves the mouse to a point of the control and clicks there (xdotool arguments).</summary>
    Private Shared Sub Mouse(ByVal c As Control, ByVal p As Point, ByVal clicks As String)
        ' xdotool moves the real pointer in screen coordinates, so the control-relative point is
        ' converted first.
        Dim s As Point = c.PointToScreen(p)
        ' With --sync, xdotool waits until the pointer has arrived before it clicks. WaitForExit
        ' and Pump then let the form handle the resulting mouse messages before the caller
        ' asserts.
        Process.Start("xdotool", "mousemove --sync " & s.X & " " & s.Y & " " & clicks).WaitForExit()
        Pump()
    End Sub

    Private Shared Sub ClickEntry(ByVal menu As ContextMenuStrip, ByVal index As Integer)
        ' The menu item's bounds are relative to the menu. Clicking 20 px in from the left, at
        ' half the height, keeps the point inside that entry.
        Dim b As Rectangle = menu.Items(index).Bounds
        Mouse(menu, New Point(b.X + 20, b.Y + b.Height \ 2), "click 1")
    End Sub

    ''' <summary>The Escape key as a window gets it: its dialog keys (CancelButton), else its KeyDown.</summary>
    Private Shared Sub PressEscape(ByVal f As Form)
        ' Both methods are protected, so they are called by reflection. ProcessDialogKey returns
        ' True when the form used the key, for example through its CancelButton. Only otherwise
        ' does the key go on to OnKeyDown, which is the order a real key press takes.
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        If Not CBool(GetType(Form).GetMethod("ProcessDialogKey", flags).Invoke(f, {Keys.Escape})) Then
            GetType(Control).GetMethod("OnKeyDown", flags).Invoke(f, {New KeyEventArgs(Keys.Escape)})
        End If
    End Sub

    ''' <summary>Presses Escape in a window that is not modal; True when that closed it.</summary>
    Private Shared Function Escape(ByVal f As Form) As Boolean
        ' Pump gives Close time to finish. A form opened with Show is disposed when it closes, so
        ' IsDisposed reports whether Escape closed it.
        PressEscape(f)
        Pump()
        Return f.IsDisposed
    End Function

    ''' <summary>Answers a modal dialog with Escape; the dialog's name is recorded when that closed it.</summary>
    Private Shared Function EscapeIn(ByVal closed As List(Of String)) As Action(Of Form)
        ' The returned action is run by the harness on the dialog after its tick. The one-second
        ' timer is a fallback: if Escape does not close the dialog, the tick stops the timer and
        ' cancels the dialog, so the test is not blocked.
        Return Sub(f)
                   Dim late As New Timer With {.Interval = 1000, .Enabled = True}
                   ' The name is recorded only while the timer is still running, that is, only
                   ' when Escape itself closed the dialog. After a fallback cancel the timer is
                   ' already stopped. Stopping it here keeps the fallback from firing after a real
                   ' close.
                   AddHandler f.FormClosed, Sub()
                                                If late.Enabled Then closed.Add(f.Name)
                                                late.Stop()
                                            End Sub
                   AddHandler late.Tick, Sub()
                                             late.Stop()
                                             f.DialogResult = DialogResult.Cancel
                                         End Sub
                   ' The key is pressed last, so both handlers are already attached when the
                   ' dialog closes.
                   PressEscape(f)
               End Sub
    End Function

    <Test>
    Public Sub FilterChoicesComeBackAtNextStartResetAndRefreshKeepSelection()
        ' Two machine-wide add-ins (Excel active, Word inactive) and two in daemon's hive (one
        ' off, one on). After the filters below, only D Off passes: user daemon, program excel,
        ' installation index 2, state index 1, type index 1.
        SeedAddIn(Registry.LocalMachine, "Excel", "All.On", "All On", 3)
        SeedAddIn(Registry.LocalMachine, "Word", "All.Word", "All Word", 0)
        SeedUser("daemon", Sub(h)
                               SeedAddIn(h, "Excel", "D.Off", "D Off", 0)
                               SeedAddIn(h, "Excel", "D.On", "D On", 3)
                           End Sub)
        Dim main As frmMain = StartMain()
        main.ToolStripComboBoxUsers.SelectedItem = "daemon"
        main.ToolStripComboBoxProgram.SelectedItem = "excel"
        main.ToolStripComboBoxInstallation.SelectedIndex = 2
        main.ToolStripComboBoxState.SelectedIndex = 1
        main.ToolStripComboBoxType.SelectedIndex = 1
        Assert.That(Names(main), [Is].EqualTo({"D Off"}))

        ' Save and Reload copy the filter choices through user.config, as between two runs.
        ' My.Forms gives a new frmMain after the old one was closed.
        main.Close()
        Global.AddInManager.My.MySettings.Default.Save() ' as the program's end does
        Global.AddInManager.My.MySettings.Default.Reload() ' as the next start does
        main = Global.AddInManager.My.MyProject.Forms.frmMain
        main.Show()
        Pump()

        Assert.That({main.ToolStripComboBoxUsers.Text, main.ToolStripComboBoxProgram.Text, main.ToolStripComboBoxInstallation.Text, main.ToolStripComboBoxState.Text, main.ToolStripComboBoxType.Text},
                    [Is].EqualTo({"daemon", "excel", "Green", "Deactivated", "Add-In"}))
        Assert.That(Names(main), [Is].EqualTo({"D Off"}))
        Item(main, "D Off").Selected = True
        ' Refresh rebuilds the list and must reselect the item that was selected before.
        main.ToolStripButtonRefresh.PerformClick()
        Assert.That(Item(main, "D Off").Selected, [Is].True)
        ' Reset restores the program, installation, state and type filters but keeps the user.
        ' That is why daemon's two entries still appear next to the two machine-wide ones, and the
        ' selection survives.
        main.ToolStripButtonReset.PerformClick()
        Assert.That({main.ToolStripComboBoxProgram.Text, main.ToolStripComboBoxInstallation.Text, main.ToolStripComboBoxState.Text, main.ToolStripComboBoxType.Text},
                    [Is].EqualTo({"Office", "Red + Green", "All", "All"}))
        Assert.That(Names(main), [Is].EqualTo({"All On", "All Word", "D Off", "D On"}))
        Assert.That(main.ListView.SelectedItems.Cast(Of ListViewItem).Single().Text, [Is].EqualTo("D Off"))
        ' Reset also writes the defaults back to the settings: Program as "Office", and the other
        ' filters as index "0".
        Assert.That({GetSetting("Program", ""), GetSetting("Installation", ""), GetSetting("State", ""), GetSetting("Type", "")}, [Is].EqualTo({"Office", "0", "0", "0"}))
    End Sub

    <Test>
    Public Sub StateAndTypeFiltersFollowLoadBehaviorEceKeyFixAndOwnTools()
        ' LoadBehavior 0, 2 and 3 in HKCU, plus ContactMaker at 3 in HKLM. A.Two also gets a
        ' RequireShutdownNotification value, which makes the list tag it "(2010 Fix)".
        SeedAddIn(Registry.CurrentUser, "Excel", "A.Off", "Off", 0)
        SeedAddIn(Registry.CurrentUser, "Excel", "A.Two", "Two", 2)
        SeedAddIn(Registry.CurrentUser, "Excel", "A.On", "On", 3)
        SeedAddIn(Registry.LocalMachine, "Excel", "Cm", "ContactMaker", 3)
        Registry.CurrentUser.CreateSubKey(EXCEL & "A.Two").SetValue("RequireShutdownNotification", 0)
        SeedEce(Registry.CurrentUser, "EceOn", "on.dll", True)
        SeedEce(Registry.LocalMachine, "EceOff", "off.dll", False)
        SaveSetting("Program", "Office") ' with ECE the stored default "Outlook" shows only them
        Dim main As frmMain = StartMain()
        ' Sets one filter and returns what is then listed. The filters stack, so a choice stays in
        ' force until it is set again.
        Dim shown = Function(combo As ToolStripComboBox, index As Integer) As String()
                        combo.SelectedIndex = index
                        Return Names(main)
                    End Function

        Assert.That(shown(main.ToolStripComboBoxState, 1), [Is].EqualTo({"EceOff (ECE)", "Off"}))
        ' Two, with LoadBehavior 2 and the RequireShutdownNotification value, counts as activated
        ' here.
        Assert.That(shown(main.ToolStripComboBoxState, 2), [Is].EqualTo({"ContactMaker", "EceOn (ECE)", "On", "Two (2010 Fix)"}))
        ' The state filter goes back to All, so the type checks below are not narrowed by it.
        main.ToolStripComboBoxState.SelectedIndex = 0
        Assert.That(shown(main.ToolStripComboBoxType, 1), [Is].EqualTo({"ContactMaker", "Off", "On", "Two (2010 Fix)"}))
        Assert.That(shown(main.ToolStripComboBoxType, 2), [Is].EqualTo({"EceOff (ECE)", "EceOn (ECE)"}))
        Assert.That(shown(main.ToolStripComboBoxType, 3), [Is].EqualTo({"Two (2010 Fix)"}))
        Assert.That(shown(main.ToolStripComboBoxType, 4), [Is].EqualTo({"ContactMaker"}))
        ' The type filter is still at index 4 (only ContactMaker). Installation 1 keeps the HKLM
        ' entry, and installation 2 therefore leaves nothing, which shows LabelNoAddIns.
        Assert.That(shown(main.ToolStripComboBoxInstallation, 1), [Is].EqualTo({"ContactMaker"}))
        Assert.That(shown(main.ToolStripComboBoxInstallation, 2), [Is].Empty)
        Assert.That(main.LabelNoAddIns.Visible, [Is].True)
    End Sub

    <Test>
    Public Sub CheckBoxSwitchesAddInAndEceAndAFailedChangePutsTheBoxBack()
        SeedAddIn(Registry.CurrentUser, "Excel", "A.On", "A On", 3)
        SeedEce(Registry.CurrentUser, "Ece", "ece.dll", True)
        SaveSetting("Program", "Office") ' with ECE the stored default "Outlook" shows only them
        Dim main As frmMain = StartMain()

        Item(main, "A On").Checked = False
        ' Unchecking writes LoadBehavior 0 at once. It also shows the warning icon, whose tooltip
        ' names every program that needs a restart.
        Assert.That(Value(Registry.CurrentUser, EXCEL & "A.On", "LoadBehavior"), [Is].EqualTo(0))
        Assert.That(main.PictureWarning.Visible, [Is].True)
        Assert.That(main.ToolTip1.GetToolTip(main.PictureWarning), [Is].EqualTo("To take effect of the adjustment you have to restart excel."))
        ' For an ECE entry, unchecking moves its value from the enabled key to the disabled key.
        ' Outlook is then added to the restart tooltip.
        Item(main, "Ece (ECE)").Checked = False
        Assert.That(Value(Registry.CurrentUser, ECEDISABLED, "Ece"), [Is].EqualTo("ece.dll"))
        Assert.That(Value(Registry.CurrentUser, ECEENABLED, "Ece"), [Is].EqualTo("none"))
        Assert.That(main.ToolTip1.GetToolTip(main.PictureWarning), [Is].EqualTo("To take effect of the adjustments you have to restart excel and Outlook."))
        Item(main, "A On").Checked = True
        Assert.That(Value(Registry.CurrentUser, EXCEL & "A.On", "LoadBehavior"), [Is].EqualTo(3))
        ' LabelMe counts active entries out of all the current user's entries: A On is on and Ece
        ' is off, giving 1/2.
        Assert.That(main.LabelMe.Text, [Does].EndWith("(1/2)"))

        ' With its key gone, the change fails. The error dialog is cancelled by the harness
        ' because no reply is queued, and the check box must return to checked.
        Registry.CurrentUser.DeleteSubKeyTree(EXCEL & "A.On")
        Item(main, "A On").Checked = False
        Assert.That(Seen.Last(), [Is].EqualTo("Dectivate Add-In: Cannot deactivate a.on (problem with registry)."))
        Assert.That(Item(main, "A On").Checked, [Is].True)
    End Sub

    <Test>
    Public Sub SetStateMovesEceValuesDropsAnEmptyDisabledKeyAndSwitchesRedAddIns()
        SeedEce(Registry.LocalMachine, "E1", "1.dll", True)
        SeedEce(Registry.LocalMachine, "E2", "2.dll", False)
        SeedEce(Registry.LocalMachine, "E3", "3.dll", False)
        SeedAddIn(Registry.LocalMachine, "Excel", "Red", "Red", 2)
        SaveSetting("Program", "Office") ' with ECE the stored default "Outlook" shows only them
        Dim main As frmMain = StartMain()

        ' Enabling E2 moves only E2. The disabled key keeps E3, so it must not be removed yet.
        Item(main, "E2 (ECE)").Checked = True
        Assert.That({Value(Registry.LocalMachine, ECEENABLED, "E2"), Value(Registry.LocalMachine, ECEDISABLED, "E2"), Value(Registry.LocalMachine, ECEDISABLED, "E3")}, [Is].EqualTo({"2.dll", "none", "3.dll"}))
        ' E3 was the last value in the disabled key, so the key itself is deleted ("no key").
        Item(main, "E3 (ECE)").Checked = True
        Assert.That(Value(Registry.LocalMachine, ECEENABLED, "E3"), [Is].EqualTo("3.dll"))
        Assert.That(Value(Registry.LocalMachine, ECEDISABLED, "E3"), [Is].EqualTo("no key"))
        ' Disabling E1 creates the disabled key again. Column 3 of the item then shows that key's
        ' path.
        Item(main, "E1 (ECE)").Checked = False
        Assert.That({Value(Registry.LocalMachine, ECEENABLED, "E1"), Value(Registry.LocalMachine, ECEDISABLED, "E1")}, [Is].EqualTo({"none", "1.dll"}))
        Assert.That(Item(main, "E1 (ECE)").SubItems(3).Text, [Is].EqualTo(ECEDISABLED))

        ' LoadBehavior 2 counts as unchecked here. Checking sets it to 3, and unchecking sets it
        ' to 0.
        Item(main, "Red").Checked = True
        Assert.That(Value(Registry.LocalMachine, EXCEL & "Red", "LoadBehavior"), [Is].EqualTo(3))
        Item(main, "Red").Checked = False
        Assert.That(Value(Registry.LocalMachine, EXCEL & "Red", "LoadBehavior"), [Is].EqualTo(0))
        ' The single dialog is the terms of use from StartMain, so none of the changes opened a
        ' dialog.
        Assert.That(Seen.Count, [Is].EqualTo(1))
    End Sub

    <Test>
    Public Sub ActivateAllAndDeactivateAll()
        SeedAddIn(Registry.LocalMachine, "Excel", "A", "A", 0)
        SeedAddIn(Registry.CurrentUser, "Excel", "B", "B", 3)
        SeedEce(Registry.CurrentUser, "C", "c.dll", False)
        SaveSetting("Program", "Office") ' with ECE the stored default "Outlook" shows only them
        Dim main As frmMain = StartMain()

        ' EnableAll switches add-ins in both HKLM and HKCU and moves the ECE value to the enabled
        ' key.
        main.ToolStripButtonEnableAll.PerformClick()
        Assert.That(main.ListView.Items.Cast(Of ListViewItem).All(Function(i) i.Checked), [Is].True)
        Assert.That({Value(Registry.LocalMachine, EXCEL & "A", "LoadBehavior"), Value(Registry.CurrentUser, EXCEL & "B", "LoadBehavior"), Value(Registry.CurrentUser, ECEENABLED, "C")}, [Is].EqualTo({3, 3, "c.dll"}))
        main.ToolStripButtonDisableAll.PerformClick()
        Assert.That(main.ListView.CheckedItems.Count, [Is].EqualTo(0))
        Assert.That({Value(Registry.LocalMachine, EXCEL & "A", "LoadBehavior"), Value(Registry.CurrentUser, EXCEL & "B", "LoadBehavior"), Value(Registry.CurrentUser, ECEDISABLED, "C")}, [Is].EqualTo({0, 0, "c.dll"}))
        ' LabelAll counts the machine-wide entries (A) and LabelMe the user's entries (B and C),
        ' each as active/total.
        Assert.That({main.LabelAll.Text.EndsWith("(0/1)"), main.LabelMe.Text.EndsWith("(0/2)")}, [Is].EqualTo({True, True}))
    End Sub

    <Test>
    Public Sub CtrlChangesHalfOfThoseThatDifferShiftSkipsOwnToolsAlsoWithThe2010Fix()
        For Each name As String In {"A", "B", "C", "CopyFolder", "D"}
            SeedAddIn(Registry.CurrentUser, "Excel", name, name, 3)
        Next
        ' CopyFolder gets the 2010 Fix marker. The shift steps below check that it is still left
        ' out.
        Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\Excel\Addins\CopyFolder", True).SetValue("RequireShutdownNotification", 1)
        Dim main As frmMain = StartMain()
        Dim checkedNames = Function() main.ListView.CheckedItems.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray()

        ' With ctrl held, only half of the entries whose state differs from the target are
        ' changed, rounded up and taken from the top of the list. The first press changes 3 of the
        ' 5 checked entries (A, B, C), and the second changes 1 of the remaining 2 (CopyFolder).
        Holding(main, "ctrl", Sub() main.ToolStripButtonDisableAll.PerformClick())
        Assert.That(checkedNames(), [Is].EqualTo({"CopyFolder (2010 Fix)", "D"}))
        Holding(main, "ctrl", Sub() main.ToolStripButtonDisableAll.PerformClick())
        Assert.That(checkedNames(), [Is].EqualTo({"D"}))
        ' Shift leaves CopyFolder out, so its LoadBehavior stays 0 while A, B, C and D are
        ' switched on.
        Holding(main, "shift", Sub() main.ToolStripButtonEnableAll.PerformClick())
        Assert.That(checkedNames(), [Is].EqualTo({"A", "B", "C", "D"}))
        Assert.That(Value(Registry.CurrentUser, EXCEL & "CopyFolder", "LoadBehavior"), [Is].EqualTo(0))
        Holding(main, "shift", Sub() main.ToolStripButtonDisableAll.PerformClick())
        Assert.That(Value(Registry.CurrentUser, EXCEL & "C", "LoadBehavior"), [Is].EqualTo(0))
        Assert.That(checkedNames(), [Is].Empty)
    End Sub

    <Test>
    Public Sub MovesTheSelectedAddInBetweenAllUsersAndTheSelectedUsersHive()
        SeedAddIn(Registry.LocalMachine, "Excel", "Move.Me", "Move Me", 3)
        Dim main As frmMain = StartMain()
        main.ToolStripComboBoxUsers.SelectedItem = "daemon"
        ' While daemon is selected, the test reads daemon's hive under Registry.Users by SID. The
        ' path joins the SID with the usual Excel path.
        Dim key As String = SidOf("daemon") & "\" & EXCEL & "Move.Me"
        Item(main, "Move Me").Selected = True

        ' The first click moves the add-in from HKLM into daemon's hive and colours it green. The
        ' second click moves it back and colours it red.
        main.ToolStripButtonInstallation.PerformClick()
        Assert.That(Value(Registry.Users, key, "FriendlyName"), [Is].EqualTo("Move Me"))
        Assert.That(Value(Registry.LocalMachine, EXCEL & "Move.Me", "LoadBehavior"), [Is].EqualTo("no key"))
        Assert.That(Item(main, "Move Me").ForeColor, [Is].EqualTo(Color.Green))
        main.ToolStripButtonInstallation.PerformClick()
        Assert.That(Value(Registry.LocalMachine, EXCEL & "Move.Me", "LoadBehavior"), [Is].EqualTo(3))
        Assert.That(Value(Registry.Users, key, "FriendlyName"), [Is].EqualTo("no key"))
        Assert.That(Item(main, "Move Me").ForeColor, [Is].EqualTo(Color.Red))
        ' Only the terms dialog was seen, so neither move asked anything.
        Assert.That(Seen.Count, [Is].EqualTo(1))
    End Sub

    <Test>
    Public Sub InstallationChangeCopiesValuesRemovesSourceAndUpdatesColourAndRoot()
        SeedAddIn(Registry.LocalMachine, "Excel", "Add", "Add", 3)
        SeedEce(Registry.LocalMachine, "Ece", "ece.dll", False)
        SaveSetting("Program", "Office") ' with ECE the stored default "Outlook" shows only them
        Dim main As frmMain = StartMain()
        Dim add As ListViewItem = Item(main, "Add")
        Dim ece As ListViewItem = Item(main, "Ece (ECE)")
        ' Both items are selected, so one click moves the add-in and the ECE entry together.
        add.Selected = True
        ece.Selected = True

        main.ToolStripButtonInstallation.PerformClick()
        Assert.That({Value(Registry.CurrentUser, EXCEL & "Add", "Description"), Value(Registry.CurrentUser, EXCEL & "Add", "LoadBehavior")}, [Is].EqualTo({"Add description", 3}))
        ' The copy must keep the value kinds, not just the data: LoadBehavior stays a DWord.
        Assert.That(Registry.CurrentUser.OpenSubKey(EXCEL & "Add").GetValueKind("LoadBehavior"), [Is].EqualTo(RegistryValueKind.DWord))
        Assert.That(Value(Registry.CurrentUser, ECEDISABLED, "Ece"), [Is].EqualTo("ece.dll"))
        ' A default-value read of "no key" shows that the source keys were removed, not merely
        ' emptied.
        Assert.That({Value(Registry.LocalMachine, EXCEL & "Add", ""), Value(Registry.LocalMachine, ECEDISABLED, "")}, [Is].EqualTo({"no key", "no key"}))
        Assert.That({add.ForeColor, ece.ForeColor}, [Is].EqualTo({Color.Green, Color.Green}))
        Assert.That({add.SubItems(2).Text, ece.SubItems(2).Text}, [Is].EqualTo({"HKEY_CURRENT_USER", "HKEY_CURRENT_USER"}))
        ' After the move, no entry is machine-wide (0/0). The user has Add active and Ece disabled
        ' (1/2).
        Assert.That({main.LabelAll.Text.EndsWith("(0/0)"), main.LabelMe.Text.EndsWith("(1/2)")}, [Is].EqualTo({True, True}))

        main.ToolStripButtonInstallation.PerformClick()
        Assert.That({Value(Registry.LocalMachine, EXCEL & "Add", "FriendlyName"), Value(Registry.LocalMachine, ECEDISABLED, "Ece")}, [Is].EqualTo({"Add", "ece.dll"}))
        Assert.That({Value(Registry.CurrentUser, EXCEL & "Add", ""), Value(Registry.CurrentUser, ECEDISABLED, "")}, [Is].EqualTo({"no key", "no key"}))
        Assert.That({add.ForeColor, ece.ForeColor}, [Is].EqualTo({Color.Red, Color.Red}))
        Assert.That({add.SubItems(2).Text, ece.SubItems(2).Text}, [Is].EqualTo({"HKEY_LOCAL_MACHINE", "HKEY_LOCAL_MACHINE"}))
    End Sub

    <Test>
    Public Sub RightClickMenusAndDoubleClickRunTheirActions()
        SeedAddIn(Registry.CurrentUser, "Excel", "A.On", "A On", 3)
        ' This stored double-click action makes a double click open the properties dialog. The
        ' harness records it as title and form name, since that form has no msgbox_text field.
        SaveSetting("SettingsDialogDoubleClickAction", "2")
        Dim main As frmMain = StartMain()
        ' Only activated entries are listed, and A On stays in the list after the menu action
        ' below.
        main.ToolStripComboBoxState.SelectedIndex = 2
        Dim a As ListViewItem = Item(main, "A On")
        ' A point 60 px into the row, at half its height, lies on the item's text.
        Dim row As New Point(a.Bounds.X + 60, a.Bounds.Y + a.Bounds.Height \ 2)

        Mouse(main.ListView, row, "click --repeat 2 --delay 80 1")
        Assert.That(Seen.Last(), [Is].EqualTo("Properties of A On: frmProperties"))
        ' Button 3 is the right button. On an item it opens ContextMenuStrip1, and its first entry
        ' changes the installation of A On to machine-wide, shown in red.
        Mouse(main.ListView, row, "click 3")
        Assert.That(main.ContextMenuStrip1.Visible, [Is].True)
        ClickEntry(main.ContextMenuStrip1, 0)
        Assert.That({a.ForeColor, main.ContextMenuStrip1.Visible}, [Is].EqualTo({Color.Red, False}))
        ' Right-clicking empty space near the bottom opens the other menu. Its second entry sets
        ' the state filter back to All.
        Mouse(main.ListView, New Point(100, main.ListView.Height - 10), "click 3")
        Assert.That({main.ContextMenuStrip1.Visible, main.ContextMenuStrip2.Visible}, [Is].EqualTo({False, True}))
        ClickEntry(main.ContextMenuStrip2, 1)
        Assert.That({main.ToolStripComboBoxState.SelectedIndex, main.ContextMenuStrip2.Visible}, [Is].EqualTo({0, False}))
        ' The two dialogs are the terms of use and the properties dialog.
        Assert.That(Seen.Count, [Is].EqualTo(2))
    End Sub

    <Test>
    Public Sub EscapeClosesTheMainWindowAndEveryDialog()
        SeedAddIn(Registry.CurrentUser, "Excel", "A.On", "A On", 3)
        Dim main As frmMain = StartMain()
        Item(main, "A On").Selected = True
        ' The copy window is not modal, so the harness does not answer it. Escape is pressed on it
        ' directly and must dispose it.
        main.ToolStripButtonCopy.PerformClick()
        Assert.That(Escape(Global.AddInManager.My.MyProject.Forms.frmCopyAddIns), [Is].True)

        Global.AddInManager.My.MyProject.Forms.frmInfo = Nothing ' a new one: the harness answers each form once
        Dim closed As New List(Of String)
        For Each button As ToolStripButton In {main.ToolStripButtonSettings, main.ToolStripButtonProperties, main.ToolStripButtonList, main.ToolStripButtonCleanUp, main.ToolStripButtonInfo}
            ' Each button opens a modal dialog, which the queued reply answers with Escape. A
            ' dialog that only closes through the fallback would be missing from the list.
            Answer(EscapeIn(closed))
            button.PerformClick()
        Next
        Assert.That(closed, [Is].EqualTo({"frmSettings", "frmProperties", "frmAddInList", "frmCleanUp", "frmInfo"}))
        Assert.That(GetSetting("Cancel", ""), [Is].EqualTo("True"))
        ' The main window also closes on Escape.
        Assert.That(Escape(main), [Is].True)
    End Sub

End Class
