''' <summary>Start and list, terms of use.</summary>
Public Class StartTests
    Inherits ProgramTest

    <Test>
    Public Sub ListsAllUsersRedAndSelectedUserGreenByProgram()
        ' LoadBehavior 3 is seeded in the machine hive and 2 in the user hive. The checks below
        ' show that 3 lists as checked and 2 as unchecked, with machine entries red and user
        ' entries green.
        SeedAddIn(Registry.LocalMachine, "Outlook", "Demo.Connect", "Demo", 3)
        SeedAddIn(Registry.CurrentUser, "Excel", "Calc.Tools", "Calc Tools", 2)

        Dim main As frmMain = StartMain()

        Assert.That(main.Text, [Is].EqualTo("Add-In-Manager for Office"))
        Assert.That(main.ToolStripLabelMode.Text, [Is].EqualTo("Admin mode"))
        Dim red As ListViewItem = Item(main, "Demo")
        Dim green As ListViewItem = Item(main, "Calc Tools")
        Assert.That({red.ForeColor, green.ForeColor}, [Is].EqualTo({Color.Red, Color.Green}))
        Assert.That({red.Checked, green.Checked}, [Is].EqualTo({True, False}))
        ' Group headers are the program name in lower case, so the seeded "Outlook" appears as
        ' "outlook".
        Assert.That({red.Group.Header, green.Group.Header}, [Is].EqualTo({"outlook", "excel"}))
        ' Each label ends in checked/total for its hive: one checked machine add-in gives (1/1),
        ' and one unchecked user add-in gives (0/1).
        Assert.That(main.LabelAll.Text, [Does].EndWith("(1/1)"))
        Assert.That(main.LabelMe.Text, [Does].EndWith("(0/1)"))
        Assert.That(main.LabelNoAddIns.Visible, [Is].False)
    End Sub

    <Test>
    Public Sub AcceptStoresLicenseAndTheProgramGoesOn()
        Dim text As String = ""
        ' The answer runs when the terms dialog appears and reads its text before accepting, so
        ' the asserts can check both what was shown and what accepting stores.
        Answer(Sub(f)
                   text = DirectCast(f, frmInfo).TextBoxInfo.Text
                   DirectCast(f, frmInfo).ButtonAccept.PerformClick()
               End Sub)
        Dim main As frmMain = Global.AddInManager.My.MyProject.Forms.frmMain
        main.Show()
        Pump()

        Assert.That(Seen, [Is].EqualTo({"Terms of use: frmInfo"}))
        Assert.That(text, [Is].EqualTo(Global.AddInManager.My.Resources.English))
        ' The default "False" means this passes only if accepting actually wrote the setting.
        Assert.That(GetSetting("License", "False"), [Is].EqualTo("True"))
        Assert.That(main.Visible, [Is].True)
    End Sub

    <Test>
    Public Sub DeclineEndsTheProgram()
        Answer(Sub(f) DirectCast(f, frmInfo).ButtonDecline.PerformClick())
        Dim main As frmMain = Global.AddInManager.My.MyProject.Forms.frmMain
        main.Show()
        Pump()

        ' The default "True" makes this check depend on declining having written "False".
        Assert.That(GetSetting("License", "True"), [Is].EqualTo("False"))
        Assert.That(main.IsDisposed, [Is].True)
    End Sub

    <Test>
    Public Sub InfoButtonShowsTheTermsAgainAndWithCtrlComputerAndUser()
        Dim main As frmMain = StartMain()
        Answer(Sub(f) DirectCast(f, frmInfo).ButtonAccept.PerformClick())
        main.ToolStripButtonInfo.PerformClick()
        ' With ctrl held, the same button shows the computer and user name instead of the terms,
        ' as the third Seen entry shows.
        Holding(main, "ctrl", Sub() main.ToolStripButtonInfo.PerformClick())

        Assert.That(Seen, [Is].EqualTo({"Terms of use: frmInfo", "Terms of use: frmInfo",
            "Systeminformation: Computername: " & Environment.MachineName & vbCrLf & "Angemeldeter Benutzer: " & Environment.UserName}))
        Assert.That(main.Visible, [Is].True)
    End Sub

End Class
