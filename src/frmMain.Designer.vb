<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.LabelMain = New System.Windows.Forms.Label
        Me.ListView = New clsListView.ListView
        Me.ToolStripFilter = New System.Windows.Forms.ToolStrip
        Me.ToolStripComboBoxUsers = New System.Windows.Forms.ToolStripComboBox
        Me.ToolStripComboBoxProgram = New System.Windows.Forms.ToolStripComboBox
        Me.ToolStripComboBoxInstallation = New System.Windows.Forms.ToolStripComboBox
        Me.ToolStripComboBoxState = New System.Windows.Forms.ToolStripComboBox
        Me.ToolStripComboBoxType = New System.Windows.Forms.ToolStripComboBox
        Me.ToolStripSeperator = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripButtonRefresh = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonReset = New System.Windows.Forms.ToolStripButton
        Me.LabelNoAddIns = New System.Windows.Forms.Label
        Me.LabelECE = New System.Windows.Forms.Label
        Me.LabelMe = New System.Windows.Forms.Label
        Me.LabelAll = New System.Windows.Forms.Label
        Me.LinkLabel = New System.Windows.Forms.LinkLabel
        Me.ToolStripButtonDisableAll = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonEnableAll = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonRegistry = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonExtendDat = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonInstallation = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonList = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtons = New System.Windows.Forms.ToolStrip
        Me.ToolStripButtonSaveState = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonRestoreState = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripButtonProperties = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonDeleteKey = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButton2010Fix = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonCopy = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripButtonCleanUp = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripButtonRestore = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonSettings = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonHelp = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonUpdate = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripLabelMode = New System.Windows.Forms.ToolStripLabel
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripButtonExit = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonInfo = New System.Windows.Forms.ToolStripButton
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem5 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem5a = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem6 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripMenuItem7 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem8 = New System.Windows.Forms.ToolStripMenuItem
        Me.ContextMenuStrip2 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem9 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem10 = New System.Windows.Forms.ToolStripMenuItem
        Me.PictureWarning = New System.Windows.Forms.PictureBox
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.PictureBoxWarning = New System.Windows.Forms.PictureBox
        Me.ToolStripFilter.SuspendLayout()
        Me.ToolStripButtons.SuspendLayout()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.ContextMenuStrip2.SuspendLayout()
        CType(Me.PictureWarning, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBoxWarning, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LabelMain
        '
        resources.ApplyResources(Me.LabelMain, "LabelMain")
        Me.LabelMain.Name = "LabelMain"
        '
        'ListView
        '
        Me.ListView.Activation = System.Windows.Forms.ItemActivation.OneClick
        resources.ApplyResources(Me.ListView, "ListView")
        Me.ListView.CheckBoxes = True
        Me.ListView.FullRowSelect = True
        Me.ListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.ListView.Name = "ListView"
        Me.ListView.ShowItemToolTips = True
        Me.ListView.UseCompatibleStateImageBehavior = False
        Me.ListView.View = System.Windows.Forms.View.Details
        '
        'ToolStripFilter
        '
        Me.ToolStripFilter.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripComboBoxUsers, Me.ToolStripComboBoxProgram, Me.ToolStripComboBoxInstallation, Me.ToolStripComboBoxState, Me.ToolStripComboBoxType, Me.ToolStripSeperator, Me.ToolStripButtonRefresh, Me.ToolStripButtonReset})
        resources.ApplyResources(Me.ToolStripFilter, "ToolStripFilter")
        Me.ToolStripFilter.Name = "ToolStripFilter"
        '
        'ToolStripComboBoxUsers
        '
        Me.ToolStripComboBoxUsers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ToolStripComboBoxUsers.Name = "ToolStripComboBoxUsers"
        resources.ApplyResources(Me.ToolStripComboBoxUsers, "ToolStripComboBoxUsers")
        '
        'ToolStripComboBoxProgram
        '
        resources.ApplyResources(Me.ToolStripComboBoxProgram, "ToolStripComboBoxProgram")
        Me.ToolStripComboBoxProgram.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ToolStripComboBoxProgram.DropDownWidth = 100
        Me.ToolStripComboBoxProgram.Name = "ToolStripComboBoxProgram"
        '
        'ToolStripComboBoxInstallation
        '
        Me.ToolStripComboBoxInstallation.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ToolStripComboBoxInstallation.Name = "ToolStripComboBoxInstallation"
        resources.ApplyResources(Me.ToolStripComboBoxInstallation, "ToolStripComboBoxInstallation")
        '
        'ToolStripComboBoxState
        '
        Me.ToolStripComboBoxState.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ToolStripComboBoxState.Name = "ToolStripComboBoxState"
        resources.ApplyResources(Me.ToolStripComboBoxState, "ToolStripComboBoxState")
        '
        'ToolStripComboBoxType
        '
        Me.ToolStripComboBoxType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ToolStripComboBoxType.Name = "ToolStripComboBoxType"
        resources.ApplyResources(Me.ToolStripComboBoxType, "ToolStripComboBoxType")
        '
        'ToolStripSeperator
        '
        Me.ToolStripSeperator.Name = "ToolStripSeperator"
        resources.ApplyResources(Me.ToolStripSeperator, "ToolStripSeperator")
        '
        'ToolStripButtonRefresh
        '
        Me.ToolStripButtonRefresh.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonRefresh, "ToolStripButtonRefresh")
        Me.ToolStripButtonRefresh.Name = "ToolStripButtonRefresh"
        '
        'ToolStripButtonReset
        '
        Me.ToolStripButtonReset.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonReset, "ToolStripButtonReset")
        Me.ToolStripButtonReset.Name = "ToolStripButtonReset"
        '
        'LabelNoAddIns
        '
        resources.ApplyResources(Me.LabelNoAddIns, "LabelNoAddIns")
        Me.LabelNoAddIns.BackColor = System.Drawing.Color.White
        Me.LabelNoAddIns.ForeColor = System.Drawing.Color.Red
        Me.LabelNoAddIns.Name = "LabelNoAddIns"
        '
        'LabelECE
        '
        resources.ApplyResources(Me.LabelECE, "LabelECE")
        Me.LabelECE.Name = "LabelECE"
        '
        'LabelMe
        '
        resources.ApplyResources(Me.LabelMe, "LabelMe")
        Me.LabelMe.ForeColor = System.Drawing.Color.Green
        Me.LabelMe.Name = "LabelMe"
        '
        'LabelAll
        '
        resources.ApplyResources(Me.LabelAll, "LabelAll")
        Me.LabelAll.ForeColor = System.Drawing.Color.Red
        Me.LabelAll.Name = "LabelAll"
        '
        'LinkLabel
        '
        resources.ApplyResources(Me.LinkLabel, "LinkLabel")
        Me.LinkLabel.BackColor = System.Drawing.SystemColors.Control
        Me.LinkLabel.Name = "LinkLabel"
        Me.LinkLabel.TabStop = True
        '
        'ToolStripButtonDisableAll
        '
        Me.ToolStripButtonDisableAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonDisableAll, "ToolStripButtonDisableAll")
        Me.ToolStripButtonDisableAll.Name = "ToolStripButtonDisableAll"
        '
        'ToolStripButtonEnableAll
        '
        Me.ToolStripButtonEnableAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonEnableAll, "ToolStripButtonEnableAll")
        Me.ToolStripButtonEnableAll.Name = "ToolStripButtonEnableAll"
        '
        'ToolStripButtonRegistry
        '
        Me.ToolStripButtonRegistry.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonRegistry, "ToolStripButtonRegistry")
        Me.ToolStripButtonRegistry.Name = "ToolStripButtonRegistry"
        '
        'ToolStripButtonExtendDat
        '
        Me.ToolStripButtonExtendDat.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonExtendDat, "ToolStripButtonExtendDat")
        Me.ToolStripButtonExtendDat.Name = "ToolStripButtonExtendDat"
        '
        'ToolStripButtonInstallation
        '
        Me.ToolStripButtonInstallation.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonInstallation, "ToolStripButtonInstallation")
        Me.ToolStripButtonInstallation.Name = "ToolStripButtonInstallation"
        '
        'ToolStripButtonList
        '
        Me.ToolStripButtonList.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonList, "ToolStripButtonList")
        Me.ToolStripButtonList.Name = "ToolStripButtonList"
        '
        'ToolStripButtons
        '
        Me.ToolStripButtons.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButtonSaveState, Me.ToolStripButtonRestoreState, Me.ToolStripSeparator5, Me.ToolStripButtonDisableAll, Me.ToolStripButtonEnableAll, Me.ToolStripButtonInstallation, Me.ToolStripButtonProperties, Me.ToolStripButtonRegistry, Me.ToolStripButtonDeleteKey, Me.ToolStripButton2010Fix, Me.ToolStripButtonCopy, Me.ToolStripSeparator1, Me.ToolStripButtonCleanUp, Me.ToolStripButtonList, Me.ToolStripButtonExtendDat, Me.ToolStripSeparator3, Me.ToolStripButtonRestore, Me.ToolStripButtonSettings, Me.ToolStripButtonHelp, Me.ToolStripButtonUpdate, Me.ToolStripSeparator2, Me.ToolStripLabelMode, Me.ToolStripSeparator4, Me.ToolStripButtonExit, Me.ToolStripButtonInfo})
        resources.ApplyResources(Me.ToolStripButtons, "ToolStripButtons")
        Me.ToolStripButtons.Name = "ToolStripButtons"
        '
        'ToolStripButtonSaveState
        '
        Me.ToolStripButtonSaveState.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonSaveState, "ToolStripButtonSaveState")
        Me.ToolStripButtonSaveState.Name = "ToolStripButtonSaveState"
        '
        'ToolStripButtonRestoreState
        '
        Me.ToolStripButtonRestoreState.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonRestoreState, "ToolStripButtonRestoreState")
        Me.ToolStripButtonRestoreState.Name = "ToolStripButtonRestoreState"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        resources.ApplyResources(Me.ToolStripSeparator5, "ToolStripSeparator5")
        '
        'ToolStripButtonProperties
        '
        Me.ToolStripButtonProperties.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonProperties, "ToolStripButtonProperties")
        Me.ToolStripButtonProperties.Name = "ToolStripButtonProperties"
        '
        'ToolStripButtonDeleteKey
        '
        Me.ToolStripButtonDeleteKey.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonDeleteKey, "ToolStripButtonDeleteKey")
        Me.ToolStripButtonDeleteKey.Name = "ToolStripButtonDeleteKey"
        '
        'ToolStripButton2010Fix
        '
        Me.ToolStripButton2010Fix.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButton2010Fix, "ToolStripButton2010Fix")
        Me.ToolStripButton2010Fix.Name = "ToolStripButton2010Fix"
        '
        'ToolStripButtonCopy
        '
        Me.ToolStripButtonCopy.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonCopy, "ToolStripButtonCopy")
        Me.ToolStripButtonCopy.Name = "ToolStripButtonCopy"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        resources.ApplyResources(Me.ToolStripSeparator1, "ToolStripSeparator1")
        '
        'ToolStripButtonCleanUp
        '
        Me.ToolStripButtonCleanUp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonCleanUp, "ToolStripButtonCleanUp")
        Me.ToolStripButtonCleanUp.Name = "ToolStripButtonCleanUp"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        resources.ApplyResources(Me.ToolStripSeparator3, "ToolStripSeparator3")
        '
        'ToolStripButtonRestore
        '
        Me.ToolStripButtonRestore.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonRestore, "ToolStripButtonRestore")
        Me.ToolStripButtonRestore.Name = "ToolStripButtonRestore"
        '
        'ToolStripButtonSettings
        '
        Me.ToolStripButtonSettings.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonSettings, "ToolStripButtonSettings")
        Me.ToolStripButtonSettings.Name = "ToolStripButtonSettings"
        '
        'ToolStripButtonHelp
        '
        Me.ToolStripButtonHelp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonHelp, "ToolStripButtonHelp")
        Me.ToolStripButtonHelp.Name = "ToolStripButtonHelp"
        '
        'ToolStripButtonUpdate
        '
        Me.ToolStripButtonUpdate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonUpdate, "ToolStripButtonUpdate")
        Me.ToolStripButtonUpdate.Name = "ToolStripButtonUpdate"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        resources.ApplyResources(Me.ToolStripSeparator2, "ToolStripSeparator2")
        '
        'ToolStripLabelMode
        '
        resources.ApplyResources(Me.ToolStripLabelMode, "ToolStripLabelMode")
        Me.ToolStripLabelMode.Name = "ToolStripLabelMode"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        resources.ApplyResources(Me.ToolStripSeparator4, "ToolStripSeparator4")
        '
        'ToolStripButtonExit
        '
        Me.ToolStripButtonExit.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonExit, "ToolStripButtonExit")
        Me.ToolStripButtonExit.Name = "ToolStripButtonExit"
        '
        'ToolStripButtonInfo
        '
        Me.ToolStripButtonInfo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButtonInfo, "ToolStripButtonInfo")
        Me.ToolStripButtonInfo.Name = "ToolStripButtonInfo"
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.ToolStripMenuItem2, Me.ToolStripMenuItem3, Me.ToolStripMenuItem4, Me.ToolStripMenuItem5, Me.ToolStripMenuItem5a, Me.ToolStripMenuItem6, Me.ToolStripMenuItem7, Me.ToolStripMenuItem8})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        resources.ApplyResources(Me.ContextMenuStrip1, "ContextMenuStrip1")
        '
        'ToolStripMenuItem1
        '
        resources.ApplyResources(Me.ToolStripMenuItem1, "ToolStripMenuItem1")
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        '
        'ToolStripMenuItem2
        '
        resources.ApplyResources(Me.ToolStripMenuItem2, "ToolStripMenuItem2")
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        '
        'ToolStripMenuItem3
        '
        resources.ApplyResources(Me.ToolStripMenuItem3, "ToolStripMenuItem3")
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        '
        'ToolStripMenuItem4
        '
        resources.ApplyResources(Me.ToolStripMenuItem4, "ToolStripMenuItem4")
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        '
        'ToolStripMenuItem5
        '
        resources.ApplyResources(Me.ToolStripMenuItem5, "ToolStripMenuItem5")
        Me.ToolStripMenuItem5.Name = "ToolStripMenuItem5"
        '
        'ToolStripMenuItem5a
        '
        resources.ApplyResources(Me.ToolStripMenuItem5a, "ToolStripMenuItem5a")
        Me.ToolStripMenuItem5a.Name = "ToolStripMenuItem5a"
        '
        'ToolStripMenuItem6
        '
        Me.ToolStripMenuItem6.Name = "ToolStripMenuItem6"
        resources.ApplyResources(Me.ToolStripMenuItem6, "ToolStripMenuItem6")
        '
        'ToolStripMenuItem7
        '
        resources.ApplyResources(Me.ToolStripMenuItem7, "ToolStripMenuItem7")
        Me.ToolStripMenuItem7.Name = "ToolStripMenuItem7"
        '
        'ToolStripMenuItem8
        '
        resources.ApplyResources(Me.ToolStripMenuItem8, "ToolStripMenuItem8")
        Me.ToolStripMenuItem8.Name = "ToolStripMenuItem8"
        '
        'ContextMenuStrip2
        '
        Me.ContextMenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem9, Me.ToolStripMenuItem10})
        Me.ContextMenuStrip2.Name = "ContextMenuStrip2"
        resources.ApplyResources(Me.ContextMenuStrip2, "ContextMenuStrip2")
        '
        'ToolStripMenuItem9
        '
        resources.ApplyResources(Me.ToolStripMenuItem9, "ToolStripMenuItem9")
        Me.ToolStripMenuItem9.Name = "ToolStripMenuItem9"
        '
        'ToolStripMenuItem10
        '
        resources.ApplyResources(Me.ToolStripMenuItem10, "ToolStripMenuItem10")
        Me.ToolStripMenuItem10.Name = "ToolStripMenuItem10"
        '
        'PictureWarning
        '
        Me.PictureWarning.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me.PictureWarning, "PictureWarning")
        Me.PictureWarning.Name = "PictureWarning"
        Me.PictureWarning.TabStop = False
        '
        'ToolTip1
        '
        Me.ToolTip1.AutomaticDelay = 0
        Me.ToolTip1.AutoPopDelay = 30000
        Me.ToolTip1.ForeColor = System.Drawing.Color.Black
        Me.ToolTip1.InitialDelay = 0
        Me.ToolTip1.IsBalloon = True
        Me.ToolTip1.ReshowDelay = 0
        Me.ToolTip1.ShowAlways = True
        '
        'PictureBoxWarning
        '
        resources.ApplyResources(Me.PictureBoxWarning, "PictureBoxWarning")
        Me.PictureBoxWarning.Name = "PictureBoxWarning"
        Me.PictureBoxWarning.TabStop = False
        '
        'frmMain
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.PictureBoxWarning)
        Me.Controls.Add(Me.ToolStripButtons)
        Me.Controls.Add(Me.LabelECE)
        Me.Controls.Add(Me.LabelMe)
        Me.Controls.Add(Me.PictureWarning)
        Me.Controls.Add(Me.LabelAll)
        Me.Controls.Add(Me.LinkLabel)
        Me.Controls.Add(Me.LabelNoAddIns)
        Me.Controls.Add(Me.ToolStripFilter)
        Me.Controls.Add(Me.ListView)
        Me.Controls.Add(Me.LabelMain)
        Me.DoubleBuffered = True
        Me.Name = "frmMain"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.ToolStripFilter.ResumeLayout(False)
        Me.ToolStripFilter.PerformLayout()
        Me.ToolStripButtons.ResumeLayout(False)
        Me.ToolStripButtons.PerformLayout()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ContextMenuStrip2.ResumeLayout(False)
        CType(Me.PictureWarning, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBoxWarning, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LabelMain As System.Windows.Forms.Label
    Friend WithEvents ListView As clsListView.ListView
    Friend WithEvents ToolStripFilter As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripComboBoxProgram As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents ToolStripComboBoxInstallation As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents LabelNoAddIns As System.Windows.Forms.Label
    Friend WithEvents LabelECE As System.Windows.Forms.Label
    Friend WithEvents LabelMe As System.Windows.Forms.Label
    Friend WithEvents LabelAll As System.Windows.Forms.Label
    Friend WithEvents LinkLabel As System.Windows.Forms.LinkLabel
    Friend WithEvents ToolStripComboBoxUsers As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents ToolStripButtonDisableAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonEnableAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonRegistry As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonExtendDat As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonInstallation As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonList As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtons As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripButtonExit As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonDeleteKey As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton2010Fix As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonHelp As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripLabelMode As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripComboBoxState As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents ToolStripButtonCleanUp As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonRestore As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonUpdate As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonRefresh As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeperator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripComboBoxType As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ContextMenuStrip2 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem4 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem5 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem7 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem8 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem9 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem10 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripButtonProperties As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripButtonSettings As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonReset As System.Windows.Forms.ToolStripButton
    Friend WithEvents PictureWarning As System.Windows.Forms.PictureBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ToolStripButtonInfo As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonCopy As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripMenuItem5a As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PictureBoxWarning As System.Windows.Forms.PictureBox
    Friend WithEvents ToolStripButtonSaveState As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonRestoreState As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
End Class
