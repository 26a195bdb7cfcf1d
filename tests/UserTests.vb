Imports System.Reflection

''' <summary>Copy to other users, add-in list, states file, extend.dat, restore registry,
''' settings, switch user, web pages.</summary>
Public Class UserTests
    Inherits ProgramTest

    ''' <summary>
    ''' Typed as Object so callers reach a default form instance by name through late binding, as
    ''' Forms().frmCopyAddIns does below.
    ''' </summary>
    Private Shared Function Forms() As Object
        Return Global.AddInManager.My.MyProject.Forms
    End Function

    ''' <summary>Clicks a control as the mouse does (check box, radio button, link label).</summary>
    Private Shared Sub Click(ByVal c As Control, Optional ByVal e As EventArgs = Nothing)
        ' OnClick and OnLinkClicked are protected, so reflection with NonPublic and Instance is
        ' needed to run them. This runs the control's own click handling, so with AutoCheck on a
        ' check box toggles and a radio button becomes checked. A link label needs a
        ' LinkLabelLinkClickedEventArgs passed as e, because OnLinkClicked takes that type.
        Dim name As String = If(TypeOf c Is LinkLabel, "OnLinkClicked", "OnClick")
        c.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {If(e, EventArgs.Empty)})
    End Sub

    ''' <summary>The main window started, with the terms of use accepted and left out of Seen.</summary>
    Private Function Start() As frmMain
        Dim main As frmMain = StartMain()
        ' Clearing after StartMain means each test's asserts count only the messages and dialogs
        ' that its own steps produce.
        Seen.Clear()
        Return main
    End Function

    Private Shared Function Profile(ByVal user As String) As String
        ' Used below to build paths to a user's NTUSER.DAT, its dated backups and NTUSER-OLD.DAT.
        Return Local(GetUserPath(user))
    End Function

    <Test>
    Public Sub CopiesSelectionIntoCheckedUsersHiveAndLogsIt()
        SeedAddIn(Registry.CurrentUser, "Excel", "Calc.Tools", "Calc Tools", 3)
        ' Saving daemon's SID as the selected user makes the copy dialog open with daemon checked,
        ' which the first users() check shows.
        SaveSetting("SelectedUser", SidOf("daemon"))
        ' The log is removed first, so finding its header afterwards proves that this copy created
        ' it.
        File.Delete("/AddInManagerLogFile.txt")
        Dim main As frmMain = Start()
        Item(main, "Calc Tools").Selected = True

        main.ToolStripButtonCopy.PerformClick()
        Dim copy As frmCopyAddIns = Forms().frmCopyAddIns
        ' A lambda rather than a list, so each call re-reads the items after the buttons change
        ' them, giving text=checked for each user.
        Dim users = Function() copy.ListView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & "=" & i.Checked)
        Assert.That(users(), [Is].EqualTo({"daemon=True", "nobody=False"}))
        ' Traced here: starting from one checked user, the first press checks both users and the
        ' second press clears both.
        copy.ToolStripButtonAll.PerformClick()
        Assert.That(users(), [Is].EqualTo({"daemon=True", "nobody=True"}))
        copy.ToolStripButtonAll.PerformClick()
        Assert.That(users(), [Is].EqualTo({"daemon=False", "nobody=False"}))
        copy.ListView.Items(0).Checked = True
        copy.ToolStripButtonCopy.PerformClick()

        ' After copying, the user's item gains the result, here one of one selected add-ins
        ' copied; the unchecked nobody is left as it was.
        Assert.That(users(), [Is].EqualTo({"daemon (OK 1/1)=True", "nobody=False"}))
        ' A backup named after today's date, NTUSER-yyyy-MM-dd.DAT, sits in daemon's profile.
        Assert.That(File.Exists(Profile("daemon") & "/NTUSER-" & Date.Now.ToString("yyyy-MM-dd") & ".DAT"), [Is].True)
        ' No hive stays loaded under HKEY_USERS once copying ends.
        Assert.That(Registry.Users.GetSubKeyNames(), [Is].Empty)
        Dim behavior As Object = Nothing
        ' The copied key is read back from daemon's hive, and LoadBehavior 3 must arrive
        ' unchanged.
        SeedUser("daemon", Sub(hive)
                               Using key As RegistryKey = hive.OpenSubKey("Software\Microsoft\Office\Excel\Addins\Calc.Tools")
                                   behavior = key.GetValue("LoadBehavior")
                               End Using
                           End Sub)
        Assert.That(behavior, [Is].EqualTo(3))
        Assert.That(File.ReadAllText("/AddInManagerLogFile.txt"), [Does].Contain("daemon: (OK 1/1)").And.Contains("Logfile - created by AddInManager"))
        ' The copy reports through the item text and the log, not through a message box.
        Assert.That(Seen, [Is].Empty)
    End Sub

    <Test>
    Public Sub CopiesAnAllUsersAddInWhileAnotherUserIsSelected()
        SeedAddIn(Registry.LocalMachine, "Excel", "Shared.Tool", "Shared Tool", 3)
        ' The saved selection names nobody while the view below switches to daemon at index 1. No
        ' user is checked by hand, so nobody can receive the add-in only through the dialog's
        ' pre-check.
        SaveSetting("SelectedUser", SidOf("nobody"))
        Dim main As frmMain = Start()
        main.ToolStripComboBoxUsers.SelectedIndex = 1
        ' Shared Tool is a machine-wide add-in, so this covers copying an all-users entry even
        ' while the list shows another user's hive.
        Item(main, "Shared Tool").Selected = True
        main.ToolStripButtonCopy.PerformClick()
        DirectCast(Forms().frmCopyAddIns, frmCopyAddIns).ToolStripButtonCopy.PerformClick()
        ' Main is closed before nobody's hive is read; the switch-user test shows that closing
        ' leaves no hive loaded.
        main.Close()
        Dim copied As Boolean
        SeedUser("nobody", Sub(hive)
                               Using key As RegistryKey = hive.OpenSubKey("Software\Microsoft\Office\Excel\Addins\Shared.Tool")
                                   copied = key IsNot Nothing
                               End Using
                           End Sub)
        Assert.That(copied, [Is].True)
    End Sub

    <Test>
    Public Sub LogShownDeletedWithCtrlAndTodaysBackupRestored()
        SeedAddIn(Registry.CurrentUser, "Excel", "Calc.Tools", "Calc Tools", 3)
        ' With "_all_" saved, nobody at index 1 is already checked when the dialog opens. Daemon
        ' at index 0 is unchecked below, so only nobody is restored.
        SaveSetting("SelectedUser", "_all_")
        Dim main As frmMain = Start()
        Item(main, "Calc Tools").Selected = True
        main.ToolStripButtonCopy.PerformClick()
        Dim copy As frmCopyAddIns = Forms().frmCopyAddIns
        ' Today's dated backup holds known text, so the restore can be seen copying it over
        ' NTUSER.DAT while the former hive is kept as NTUSER-OLD.DAT.
        File.WriteAllText(Profile("nobody") & "/NTUSER-" & Date.Now.ToString("yyyy-MM-dd") & ".DAT", "backup")
        copy.ListView.Items(0).Checked = False

        ' Yes answers the restore confirmation, which is the first entry in Seen.
        Answer(Press(DialogResult.Yes))
        copy.ToolStripButtonRestore.PerformClick()
        Assert.That(File.ReadAllText(Profile("nobody") & "/NTUSER.DAT"), [Is].EqualTo("backup"))
        Assert.That(File.Exists(Profile("nobody") & "/NTUSER-OLD.DAT"), [Is].True)
        Assert.That(copy.ListView.Items(1).Text, [Is].EqualTo("nobody Suiccess (registry restored)"))

        ' The first press leaves the log in place and shows no message. Holding ctrl deletes the
        ' log instead, and the next press reports that none exists.
        copy.ToolStripButtonResult.PerformClick()
        Assert.That(File.Exists("/AddInManagerLogFile.txt"), [Is].True)
        Holding(copy, "ctrl", Sub() copy.ToolStripButtonResult.PerformClick())
        Assert.That(File.Exists("/AddInManagerLogFile.txt"), [Is].False)
        copy.ToolStripButtonResult.PerformClick()
        Assert.That(Seen, [Is].EqualTo({"Restore Registry: Do you want to restore the registries of the selected user?",
                                       "Delete log file: Log file successfully deleted.",
                                       "Open log file: No log file exists. It will be created when copying Add-Ins."}))
    End Sub

    <Test>
    Public Sub CopyNeedsUsersAndSelection()
        SeedAddIn(Registry.CurrentUser, "Excel", "Calc.Tools", "Calc Tools", 3)
        Dim main As frmMain = Start()
        ' With nothing selected in the main list, the copy is refused before any dialog opens,
        ' giving the first message.
        main.ToolStripButtonCopy.PerformClick()
        Item(main, "Calc Tools").Selected = True
        main.ToolStripButtonCopy.PerformClick()
        Dim copy As frmCopyAddIns = Forms().frmCopyAddIns
        ' No SelectedUser is saved in this test, so the dialog opens with no user checked. Both
        ' copy and restore then refuse, and the restore reuses the copy wording.
        Assert.That(copy.ListView.CheckedItems.Count, [Is].EqualTo(0))
        copy.ToolStripButtonCopy.PerformClick()
        copy.ToolStripButtonRestore.PerformClick()
        Assert.That(Seen, [Is].EqualTo({"Copy Add-Ins: Please select at least 1 Add-In to copy Add-Ins.",
                                       "Copy Add-Ins: Please select at least 1 user to copy Add-Ins.",
                                       "Restore Registry: Please select at least 1 user to copy Add-Ins."}))
    End Sub

    <Test>
    Public Sub TextListOnTheDesktopAndMailKindsOffWithoutOutlook()
        SeedAddIn(Registry.LocalMachine, "Excel", "Shared.Tool", "Shared Tool", 3)
        ' The list file lands on the desktop as Add-Ins.txt.
        Dim list As String = Local(Environment.GetFolderPath(Environment.SpecialFolder.Desktop)) & "/Add-Ins.txt"
        Dim main As frmMain = Start()
        Dim mail As Boolean() = Nothing
        ' With no Outlook process started, both mail choices are disabled and the text file choice
        ' is preset; Cancel must then write nothing.
        Answer(Sub(f)
                   Dim d As frmAddInList = DirectCast(f, frmAddInList)
                   mail = {d.RadioButtonEmailAttachment.Enabled, d.RadioButtonEmailText.Enabled, d.RadioButtonTextFile.Checked}
                   d.ButtonCancel.PerformClick()
               End Sub)
        main.ToolStripButtonList.PerformClick()
        Assert.That(mail, [Is].EqualTo({False, False, True}))
        Assert.That(File.Exists(list), [Is].False)

        ' OK with the preset text file choice writes the list, headed by the all-users section and
        ' giving the program and name of each add-in.
        Answer(Sub(f) DirectCast(f, frmAddInList).ButtonOK.PerformClick())
        main.ToolStripButtonList.PerformClick()
        Assert.That(File.ReadAllText(list), [Does].Contain("Add-Ins installed for all users (red)" & vbNewLine & "=====================================" & vbNewLine & vbNewLine & "Program: excel" & vbNewLine & "Name: Shared Tool"))
        ' Distinct folds the two openings of the same dialog into one entry.
        Assert.That(Seen.Distinct(), [Is].EqualTo({"Create Add-In list: frmAddInList"}))
    End Sub

    <Test>
    Public Sub MailsTheListThroughTheRunningOutlook()
        SeedAddIn(Registry.LocalMachine, "Excel", "Shared.Tool", "Shared Tool", 3)
        Dim list As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\Add-Ins.txt"
        Dim main As frmMain = Start()
        ' Starts an outlook process, then waits up to 100 rounds of Pump(50) for it to be listed
        ' before the mail choices are used.
        Dim outlook As Process = Process.Start("outlook")
        Dim mails As New StringWriter, out As TextWriter = Console.Out
        Try
            For i As Integer = 1 To 100
                If Process.GetProcessesByName("outlook").Length > 0 Then Exit For
                Pump(50)
            Next
            ' Console output is captured from here on. Each mail follows an "Outlook mail" line,
            ' so splitting on that line yields the text before the first mail plus one part per
            ' mail, three parts in all.
            Console.SetOut(mails)
            For Each kind As String In {"RadioButtonEmailText", "RadioButtonEmailAttachment"}
                Answer(Sub(f)
                           ' Controls.Find with True searches nested containers; Click then
                           ' selects the radio button before OK is pressed.
                           Click(DirectCast(f.Controls.Find(kind, True)(0), Control))
                           DirectCast(f, frmAddInList).ButtonOK.PerformClick()
                       End Sub)
                main.ToolStripButtonList.PerformClick()
            Next
        Finally
            ' Restoring the console and killing outlook run even if a step throws, so later tests
            ' keep their output and no process is left running.
            Console.SetOut(out)
            outlook.Kill()
        End Try
        Dim text As String() = Split(mails.ToString(), "Outlook mail" & vbNewLine)
        Assert.That(text.Length, [Is].EqualTo(3))
        ' The text mail carries the list in its body and has no attachment. The attachment mail
        ' names the desktop file and leaves the list out of its body.
        Assert.That(text(1), [Does].StartWith("Subject: Add-In list of Office" & vbNewLine & "Attachments: " & vbNewLine & "Hello,").And.Contains("Name: Shared Tool"))
        Assert.That(text(2), [Does].StartWith("Subject: Add-In list of Office" & vbNewLine & "Attachments: " & list & vbNewLine & "Hello,").And.Not.Contains("Name: Shared Tool"))
        ' The attachment file is removed once the mail is made.
        Assert.That(File.Exists(Local(list)), [Is].False)
    End Sub

    <Test>
    Public Sub SavesTheViewsStatesAndRestoresThem()
        SeedAddIn(Registry.LocalMachine, "Excel", "Shared.Tool", "Shared Tool", 3)
        SeedAddIn(Registry.CurrentUser, "Excel", "Calc.Tools", "Calc Tools", 2)
        ' The state file is a plain path in HOME so the file chooser answer can point at it;
        ' deleting it first makes the save check read only this run's output.
        Dim file As String = Environment.GetEnvironmentVariable("HOME") & "/states.txt"
        IO.File.Delete(file)
        Dim main As frmMain = Start()
        Answer(ChooseFile(file))
        main.ToolStripButtonSaveState.PerformClick()
        ' Each add-in is saved as name;checked, with entries joined by "|": the unchecked user
        ' add-in (LoadBehavior 2) as False and the checked machine one as True.
        Assert.That(IO.File.ReadAllText(file), [Is].EqualTo("Calc Tools;False|Shared Tool;True"))

        ' Restoring flips both entries: True writes LoadBehavior 3 to the user key and False
        ' writes 0 to the machine key, as the asserts below read back.
        IO.File.WriteAllText(file, "Calc Tools;True|Shared Tool;False")
        Answer(ChooseFile(file))
        main.ToolStripButtonRestoreState.PerformClick()
        Assert.That({Item(main, "Calc Tools").Checked, Item(main, "Shared Tool").Checked}, [Is].EqualTo({True, False}))
        Assert.That(Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\Excel\Addins\Calc.Tools").GetValue("LoadBehavior"), [Is].EqualTo(3))
        Assert.That(Registry.LocalMachine.OpenSubKey("Software\Microsoft\Office\Excel\Addins\Shared.Tool").GetValue("LoadBehavior"), [Is].EqualTo(0))
        ' File chooser prompts start with "Please choose" and are left out, so only the result
        ' messages are compared.
        Assert.That(Seen.Where(Function(t) Not t.StartsWith("Please choose")), [Is].EqualTo({"Save state: The current state was saved in """ & file & """.", "Restore state: The saved state was successfully restored."}))
    End Sub

    <Test>
    Public Sub RestoreReportsUnmatchedMalformedAndMissingEntriesSaveAnUnwritablePlace()
        SeedAddIn(Registry.CurrentUser, "Excel", "Calc.Tools", "Calc Tools", 2)
        Dim file As String = Environment.GetEnvironmentVariable("HOME") & "/states.txt"
        Dim main As frmMain = Start()
        ' Three contents are tried in turn: a name absent from the view, an empty file and an
        ' unreadable checked value. The first two give the no-states message and the third gives
        ' the error message.
        For Each states As String In {"Other Tool;True", "", "Calc Tools;maybe"}
            IO.File.WriteAllText(file, states)
            Answer(ChooseFile(file))
            main.ToolStripButtonRestoreState.PerformClick()
        Next
        ' A deleted file gives the no-states message as well.
        IO.File.Delete(file)
        Answer(ChooseFile(file))
        main.ToolStripButtonRestoreState.PerformClick()
        ' A path under a folder that does not exist cannot be written, so saving reports that
        ' nothing was saved.
        Answer(ChooseFile(file & ".missing/states.txt"))
        main.ToolStripButtonSaveState.PerformClick()
        ' None of the failed restores changed the add-in's check.
        Assert.That(Item(main, "Calc Tools").Checked, [Is].False)
        Dim none As String = "Restore state: No states are restored. May be you have choosen the wrong file and/or the contained Add-In information does not fit to the current view."
        Assert.That(Seen.Where(Function(t) Not t.StartsWith("Please choose")), [Is].EqualTo({none, none, "Restore state: An error occured. Please check the state of the Add-Ins.", none, "Save state: The current state was not saved´."}))
    End Sub

    <Test>
    Public Sub DeletesExtendDatOrSaysWhyNotAndOffersTheFolder()
        Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "/Microsoft/Outlook"
        ' Creates the Outlook folder and an empty extend.dat, so the first press finds the file
        ' and deletes it without asking.
        Directory.CreateDirectory(folder)
        File.WriteAllText(folder & "/extend.dat", "")
        Dim main As frmMain = Start()
        main.ToolStripButtonExtendDat.PerformClick()
        Assert.That(File.Exists(folder & "/extend.dat"), [Is].False)
        ' On the second press the file is gone, so the program asks whether to open the folder,
        ' and Yes answers it.
        Answer(Press(DialogResult.Yes))
        main.ToolStripButtonExtendDat.PerformClick()
        File.WriteAllText(folder & "/extend.dat", "")
        ' chattr +i makes the file immutable so deleting it fails. The Finally clears the flag
        ' again even if the press throws, so the file can still be removed later.
        Process.Start("chattr", "+i " & folder & "/extend.dat").WaitForExit()
        Try
            Answer(Press(DialogResult.Yes))
            main.ToolStripButtonExtendDat.PerformClick()
        Finally
            Process.Start("chattr", "-i " & folder & "/extend.dat").WaitForExit()
        End Try
        ' The messages show the folder with backslashes before its last two parts, so the expected
        ' text is built the same way.
        Dim place As String = folder.Replace("/Microsoft/Outlook", "\Microsoft\Outlook")
        Assert.That(Seen, [Is].EqualTo({"Delete Extend.dat: The File ""Extend.dat"" was successfully deleted.",
            "Delete Extend.dat: No file ""Extend.dat"" was found in the directory" & vbCrLf & vbCrLf & """" & place & """." & vbCrLf & vbCrLf & "Open directory?",
            "Delete Extend.dat: Could not delete the file ""Extend.dat""" & vbCrLf & vbCrLf & "Please close Outlook and try it again." & vbCrLf & vbCrLf & "Open directory """ & place & """?"}))
    End Sub

    <Test>
    Public Sub RestoresChosenBackupAndRefusesLiveHive()
        Dim p As String = Profile("daemon")
        ' Restoring over an existing NTUSER-OLD.DAT moves that file here; deleting it first means
        ' the later check reads only this run's result.
        Dim trash As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "/Trash/files/NTUSER-OLD.DAT"
        File.Delete(trash)
        File.WriteAllText(p & "/NTUSER.DAT", "live")
        File.WriteAllText(p & "/NTUSER-2020-01-01.DAT", "first")
        Dim main As frmMain = Start()

        ' Three answers are used in order. Choosing the live NTUSER.DAT is refused and its message
        ' is dismissed with OK. The dated backup is then chosen, becoming NTUSER.DAT while the
        ' live hive is kept as NTUSER-OLD.DAT.
        Answer(ChooseFile(p & "/NTUSER.DAT"), Press(DialogResult.OK), ChooseFile(p & "/NTUSER-2020-01-01.DAT"))
        main.ToolStripButtonRestore.PerformClick()
        Assert.That({File.ReadAllText(p & "/NTUSER.DAT"), File.ReadAllText(p & "/NTUSER-OLD.DAT")}, [Is].EqualTo({"first", "live"}))

        ' A second restore shifts each file one step: the new backup becomes NTUSER.DAT, the
        ' former one becomes NTUSER-OLD.DAT, and the earlier NTUSER-OLD.DAT goes to the trash.
        File.WriteAllText(p & "/NTUSER-2020-01-02.DAT", "second")
        Answer(ChooseFile(p & "/NTUSER-2020-01-02.DAT"))
        main.ToolStripButtonRestore.PerformClick()
        Assert.That({File.ReadAllText(p & "/NTUSER.DAT"), File.ReadAllText(p & "/NTUSER-OLD.DAT"), File.ReadAllText(trash)}, [Is].EqualTo({"second", "first", "live"}))
        Assert.That(Seen.Where(Function(s) s.StartsWith("Restore")), [Is].EqualTo({
            "Restore Registry: The choosen file is no backup file." & vbNewLine & "Backup files contains the date of the backup in their names.",
            "Restore Registry: Registry successfully restored.", "Restore Registry: Registry successfully restored."}))
    End Sub

    <Test>
    Public Sub EachChoiceIsStoredAndTheLanguageRebuildsTheTexts()
        SeedAddIn(Registry.LocalMachine, "Excel", "Zed.Tool", "Zed", 3)
        SeedAddIn(Registry.CurrentUser, "Excel", "Alpha.Tool", "Alpha", 3)
        ' TopMost starts off, so clicking its box below turns it on.
        SaveSetting("SettingsDialogTopMost", "False")
        Dim main As frmMain = Start()
        Dim seenBy As New List(Of String)
        Answer(Sub(f)
                   Dim s As frmSettings = DirectCast(f, frmSettings)
                   ' Sort order index 1 re-sorts the main list at once, putting Zed before Alpha,
                   ' as the first entry shows.
                   s.ComboBoxSortOrder.SelectedIndex = 1
                   seenBy.Add(String.Join(",", main.ListView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text)))
                   seenBy.Add(s.CheckBoxCopyToClipboard.Enabled.ToString())
                   ' The clipboard box stays disabled until double-click action 2 is chosen,
                   ' giving the False and then True entries.
                   s.ComboBoxDoubleClickAction.SelectedIndex = 2
                   seenBy.Add(s.CheckBoxCopyToClipboard.Enabled.ToString())
                   ' Each click toggles its box. The stored values below show that Backup started
                   ' on and the other three started off.
                   For Each c As CheckBox In {s.CheckBoxCopyToClipboard, s.CheckBoxBackup, s.CheckBoxTopMost, s.CheckBoxDebug}
                       Click(c)
                   Next
                   ' The main window follows the TopMost box while the dialog is still open.
                   seenBy.Add(main.TopMost.ToString())
                   ' Index 1 is English and index 0 is German. Each switch rebuilds the texts of
                   ' both forms and leaves the two add-ins listed.
                   s.ComboBoxLanguage.SelectedIndex = 1
                   seenBy.Add(s.LabelLanguage.Text & main.ToolStripLabelMode.Text & main.ListView.Items.Count)
                   s.ComboBoxLanguage.SelectedIndex = 0
                   seenBy.Add(s.LabelLanguage.Text & main.ToolStripLabelMode.Text & main.ListView.Items.Count)
                   s.Close()
               End Sub)
        main.ToolStripButtonSettings.PerformClick()
        Assert.That(seenBy, [Is].EqualTo({"Zed,Alpha", "False", "True", "True", "Language:Admin mode2", "Sprache:Adminmodus2"}))
        Dim keys As String() = {"SettingsDialogSortOrder", "SettingsDialogDoubleClickAction", "SettingsDialogCopyToClipboard", "SettingsDialogBackup", "SettingsDialogTopMost", "SettingsDialogDebug", "SettingsDialogLanguage", "Language"}
        ' The stored values are sort order 1, action 2, the toggled boxes, and language index 0
        ' with its culture de-DE.
        Assert.That(keys.Select(Function(k) GetSetting(k, "")), [Is].EqualTo({"1", "2", "True", "False", "True", "True", "0", "de-DE"}))
        Assert.That(g_blnGerman, [Is].True)
    End Sub

    <Test>
    Public Sub StoragePlaceMovesAllSettingsIntoTheIniAndBack()
        Dim ini As String = Local(GetIniFile())
        Dim main As frmMain = Start()
        Try
            SaveSetting("SelectedUser", "a;b")
            Answer(Sub(f)
                       ' Index 1 moves every setting into the ini file; settings written before,
                       ' such as SelectedUser and License, are read back from it.
                       DirectCast(f, frmSettings).ComboBoxSettings.SelectedIndex = 1
                       f.Close()
                   End Sub)
            main.ToolStripButtonSettings.PerformClick()
            Assert.That(File.Exists(ini), [Is].True)
            Assert.That({GetSetting("SettingsDialogSettings", ""), GetSetting("SelectedUser", ""), GetSetting("License", "")}, [Is].EqualTo({"1", "a;b", "True"}))
            ' Once the ini is in use, SaveSetting writes there, and the application settings keep
            ' their old Program value.
            SaveSetting("Program", "excel")
            Assert.That(File.ReadAllText(ini), [Does].Contain("Program=excel"))
            Assert.That(Global.AddInManager.My.MySettings.Default.Program, [Is].Not.EqualTo("excel"))

            Dim kept As Integer = -1
            Answer(Sub(f)
                       Dim s As frmSettings = DirectCast(f, frmSettings)
                       ' The first change back to 0 asks for confirmation, which is answered
                       ' Cancel, so the box returns to 1. The second change is confirmed with OK,
                       ' and the settings move back while the ini is removed.
                       s.ComboBoxSettings.SelectedIndex = 0
                       kept = s.ComboBoxSettings.SelectedIndex
                       s.ComboBoxSettings.SelectedIndex = 0
                       f.Close()
                   End Sub, Press(DialogResult.Cancel), Press(DialogResult.OK))
            main.ToolStripButtonSettings.PerformClick()
            Assert.That(kept, [Is].EqualTo(1))
            Assert.That(File.Exists(ini), [Is].False)
            ' Program, written only while the ini was in use, survives the move back.
            Assert.That({GetSetting("SettingsDialogSettings", ""), GetSetting("Program", ""), GetSetting("SelectedUser", "")}, [Is].EqualTo({"0", "excel", "a;b"}))
            Assert.That(Seen.Where(Function(t) t.StartsWith("Save in")).Count, [Is].EqualTo(2))
        Finally
            ' Removing the ini keeps this storage place from carrying into later tests.
            File.Delete(ini)
        End Try
    End Sub

    <Test>
    Public Sub ReopenedDialogListsEachChoiceOnce()
        Dim main As frmMain = Start()
        Dim counts As New List(Of Integer)
        For i As Integer = 1 To 2
            Answer(Sub(f)
                       Dim s As frmSettings = DirectCast(f, frmSettings)
                       ' Records the item counts of the storage place, language, sort order and
                       ' double-click action boxes on each of two openings.
                       counts.AddRange({s.ComboBoxSettings.Items.Count, s.ComboBoxLanguage.Items.Count, s.ComboBoxSortOrder.Items.Count, s.ComboBoxDoubleClickAction.Items.Count})
                       f.Close()
                   End Sub)
            main.ToolStripButtonSettings.PerformClick()
        Next
        ' Equal counts on the second opening show that reopening adds no duplicate entries: 2, 2,
        ' 2 and 7 both times.
        Assert.That(counts, [Is].EqualTo({2, 2, 2, 7, 2, 2, 2, 7}))
    End Sub

    <Test>
    Public Sub SwitchUserLoadsTheirHiveUnloadsThePreviousAndAtExit()
        SeedAddIn(Registry.LocalMachine, "Excel", "Shared.Tool", "Shared Tool", 3)
        ' Daemon's hive gets an Excel add-in with LoadBehavior 2 and a Word add-in with 3, so both
        ' programs must show.
        SeedUser("daemon", Sub(hive)
                               SeedAddIn(hive, "Excel", "Daemon.Tool", "Daemon Tool", 2)
                               SeedAddIn(hive, "Word", "Daemon.Word", "Daemon Word", 3)
                           End Sub)
        Dim main As frmMain = Start()

        ' Index 1 loads daemon's hive under HKEY_USERS, named by its lower-case SID. It lists
        ' daemon's add-ins in green beside the machine one in red and writes today's backup of the
        ' hive.
        main.ToolStripComboBoxUsers.SelectedIndex = 1
        Assert.That(Registry.Users.GetSubKeyNames(), [Is].EqualTo({SidOf("daemon").ToLower()}))
        Assert.That(main.ListView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & "=" & i.ForeColor.Name), [Is].EquivalentTo({"Shared Tool=Red", "Daemon Tool=Green", "Daemon Word=Green"}))
        Assert.That(File.Exists(Profile("daemon") & "/NTUSER-" & Date.Now.ToString("yyyy-MM-dd") & ".DAT"), [Is].True)

        ' Switching on unloads daemon's hive and loads nobody's, which holds no add-ins, leaving
        ' only the machine entry.
        main.ToolStripComboBoxUsers.SelectedIndex = 2
        Assert.That(Registry.Users.GetSubKeyNames(), [Is].EqualTo({SidOf("nobody").ToLower()}))
        Assert.That(main.ListView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text), [Is].EqualTo({"Shared Tool"}))
        ' Closing the main window unloads the hive that is still loaded.
        main.Close()
        Assert.That(Registry.Users.GetSubKeyNames(), [Is].Empty)
    End Sub

    <Test>
    Public Sub DamagedHiveShowsItCannotLoad()
        File.WriteAllText(Profile("nobody") & "/NTUSER.DAT", "damaged")
        ' With debug on, the failed load shows a message naming the user and giving the system's
        ' error text.
        SaveSetting("SettingsDialogDebug", "True")
        Dim main As frmMain = Start()
        main.ToolStripComboBoxUsers.SelectedIndex = 2
        Assert.That(Seen, [Is].EqualTo({"AddInManager: It was not possible to load the registry of user ""nobody""." & vbNewLine & vbNewLine & "Error: The configuration registry database is corrupt."}))
        ' The view shows the unable-to-load label and no list items.
        Assert.That(main.LabelNoAddIns.Visible, [Is].True)
        Assert.That(main.LabelNoAddIns.Text, [Does].StartWith("Unable to load the registry of the user."))
        Assert.That(main.ListView.Items.Count, [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub HelpUpdateAndLinkHandTheirAddressesToTheBrowser()
        ' An opener first on PATH that writes down each address it is handed.
        Dim opener As String = Path.Combine(Path.GetTempPath(), "opener" & Process.GetCurrentProcess().Id)
        Dim got As String = opener & "/got"
        Directory.CreateDirectory(opener)
        ' The script appends its arguments to got, one line per opened address.
        File.WriteAllText(opener & "/xdg-open", "#!/bin/sh" & vbLf & "echo ""$@"" >> " & got & vbLf)
        Process.Start("chmod", "+x " & opener & "/xdg-open").WaitForExit()
        Dim search As String = Environment.GetEnvironmentVariable("PATH")
        ' Prepending the folder makes this xdg-open the first one found on PATH.
        Environment.SetEnvironmentVariable("PATH", opener & ":" & search)
        Try
            ' The language setting makes the help address carry en-US.
            SaveSetting("Language", "en-US")
            Dim main As frmMain = Start()
            main.ToolStripButtonHelp.PerformClick()
            ' Both update presses show the same version message. No opens nothing and Yes opens
            ' the version page, so three addresses are opened in all.
            Answer(Press(DialogResult.No))
            main.ToolStripButtonUpdate.PerformClick()
            Answer(Press(DialogResult.Yes))
            main.ToolStripButtonUpdate.PerformClick()
            ' OnLinkClicked needs a LinkLabelLinkClickedEventArgs, here for the first link.
            Click(main.LinkLabel, New LinkLabelLinkClickedEventArgs(main.LinkLabel.Links(0)))
            Dim waited As Date = Date.Now
            ' The opener runs as separate processes, so the test polls for up to ten seconds until
            ' got holds three lines.
            Do Until (File.Exists(got) AndAlso File.ReadAllLines(got).Length >= 3) OrElse Date.Now > waited.AddSeconds(10)
                Threading.Thread.Sleep(100)
            Loop
            Assert.That(File.ReadAllLines(got), [Is].EquivalentTo({"http://www.addin-help.example/r.php?x=oam-en-US",
                "http://www.addin-help.example/r.php?x=oam-en-US-version", "http://www.addin-help.example/"}))
            Assert.That(Seen.Count, [Is].EqualTo(2))
            Assert.That(Seen(0), [Is].EqualTo(Seen(1)).And.Contains("You are currently using version " & Global.AddInManager.My.Application.Info.Version.ToString))
        Finally
            ' PATH and the opener folder are restored in the Finally even when an assert fails.
            Environment.SetEnvironmentVariable("PATH", search)
            Directory.Delete(opener, True)
        End Try
    End Sub

End Class
