<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSettings
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSettings))
        Me.CheckBoxCopyToClipboard = New System.Windows.Forms.CheckBox()
        Me.ComboBoxDoubleClickAction = New System.Windows.Forms.ComboBox()
        Me.LabelDoubleClickAction = New System.Windows.Forms.Label()
        Me.LabelLanguage = New System.Windows.Forms.Label()
        Me.ComboBoxLanguage = New System.Windows.Forms.ComboBox()
        Me.CheckBoxTopMost = New System.Windows.Forms.CheckBox()
        Me.CheckBoxDebug = New System.Windows.Forms.CheckBox()
        Me.CheckBoxBackup = New System.Windows.Forms.CheckBox()
        Me.LabelSettings = New System.Windows.Forms.Label()
        Me.ComboBoxSettings = New System.Windows.Forms.ComboBox()
        Me.LabelSortOrder = New System.Windows.Forms.Label()
        Me.ComboBoxSortOrder = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'CheckBoxCopyToClipboard
        '
        Me.CheckBoxCopyToClipboard.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBoxCopyToClipboard.Location = New System.Drawing.Point(15, 117)
        Me.CheckBoxCopyToClipboard.Name = "CheckBoxCopyToClipboard"
        Me.CheckBoxCopyToClipboard.Size = New System.Drawing.Size(323, 17)
        Me.CheckBoxCopyToClipboard.TabIndex = 1
        Me.CheckBoxCopyToClipboard.Text = "In die Zwischenablage kopieren"
        Me.CheckBoxCopyToClipboard.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBoxCopyToClipboard.UseVisualStyleBackColor = True
        '
        'ComboBoxDoubleClickAction
        '
        Me.ComboBoxDoubleClickAction.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxDoubleClickAction.FormattingEnabled = True
        Me.ComboBoxDoubleClickAction.Location = New System.Drawing.Point(143, 90)
        Me.ComboBoxDoubleClickAction.Name = "ComboBoxDoubleClickAction"
        Me.ComboBoxDoubleClickAction.Size = New System.Drawing.Size(195, 21)
        Me.ComboBoxDoubleClickAction.TabIndex = 3
        '
        'LabelDoubleClickAction
        '
        Me.LabelDoubleClickAction.AutoSize = True
        Me.LabelDoubleClickAction.Location = New System.Drawing.Point(12, 93)
        Me.LabelDoubleClickAction.Name = "LabelDoubleClickAction"
        Me.LabelDoubleClickAction.Size = New System.Drawing.Size(116, 13)
        Me.LabelDoubleClickAction.TabIndex = 4
        Me.LabelDoubleClickAction.Text = "Aktion bei Doppelklick:"
        '
        'LabelLanguage
        '
        Me.LabelLanguage.Location = New System.Drawing.Point(12, 39)
        Me.LabelLanguage.Name = "LabelLanguage"
        Me.LabelLanguage.Size = New System.Drawing.Size(67, 23)
        Me.LabelLanguage.TabIndex = 5
        Me.LabelLanguage.Text = "Sprache:"
        '
        'ComboBoxLanguage
        '
        Me.ComboBoxLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxLanguage.FormattingEnabled = True
        Me.ComboBoxLanguage.Location = New System.Drawing.Point(143, 36)
        Me.ComboBoxLanguage.Name = "ComboBoxLanguage"
        Me.ComboBoxLanguage.Size = New System.Drawing.Size(195, 21)
        Me.ComboBoxLanguage.TabIndex = 6
        '
        'CheckBoxTopMost
        '
        Me.CheckBoxTopMost.Location = New System.Drawing.Point(12, 163)
        Me.CheckBoxTopMost.Name = "CheckBoxTopMost"
        Me.CheckBoxTopMost.Size = New System.Drawing.Size(323, 17)
        Me.CheckBoxTopMost.TabIndex = 7
        Me.CheckBoxTopMost.Text = "Add-In-Manager immer im Vordergrund halten"
        Me.CheckBoxTopMost.UseVisualStyleBackColor = True
        '
        'CheckBoxDebug
        '
        Me.CheckBoxDebug.Location = New System.Drawing.Point(12, 186)
        Me.CheckBoxDebug.Name = "CheckBoxDebug"
        Me.CheckBoxDebug.Size = New System.Drawing.Size(326, 17)
        Me.CheckBoxDebug.TabIndex = 10
        Me.CheckBoxDebug.Text = "Debug-Meldungen ausgeben"
        Me.CheckBoxDebug.UseVisualStyleBackColor = True
        '
        'CheckBoxBackup
        '
        Me.CheckBoxBackup.Location = New System.Drawing.Point(12, 140)
        Me.CheckBoxBackup.Name = "CheckBoxBackup"
        Me.CheckBoxBackup.Size = New System.Drawing.Size(323, 17)
        Me.CheckBoxBackup.TabIndex = 11
        Me.CheckBoxBackup.Text = "Registrierungen anderer Benutzer bei Bedarf sichern"
        Me.CheckBoxBackup.UseVisualStyleBackColor = True
        '
        'LabelSettings
        '
        Me.LabelSettings.AutoSize = True
        Me.LabelSettings.Location = New System.Drawing.Point(12, 12)
        Me.LabelSettings.Name = "LabelSettings"
        Me.LabelSettings.Size = New System.Drawing.Size(64, 13)
        Me.LabelSettings.TabIndex = 12
        Me.LabelSettings.Text = "Speicherort:"
        '
        'ComboBoxSettings
        '
        Me.ComboBoxSettings.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxSettings.FormattingEnabled = True
        Me.ComboBoxSettings.Location = New System.Drawing.Point(143, 9)
        Me.ComboBoxSettings.Name = "ComboBoxSettings"
        Me.ComboBoxSettings.Size = New System.Drawing.Size(195, 21)
        Me.ComboBoxSettings.TabIndex = 13
        '
        'LabelSortOrder
        '
        Me.LabelSortOrder.AutoSize = True
        Me.LabelSortOrder.Location = New System.Drawing.Point(12, 66)
        Me.LabelSortOrder.Name = "LabelSortOrder"
        Me.LabelSortOrder.Size = New System.Drawing.Size(58, 13)
        Me.LabelSortOrder.TabIndex = 14
        Me.LabelSortOrder.Text = "Sortierung:"
        '
        'ComboBoxSortOrder
        '
        Me.ComboBoxSortOrder.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxSortOrder.FormattingEnabled = True
        Me.ComboBoxSortOrder.Location = New System.Drawing.Point(143, 63)
        Me.ComboBoxSortOrder.Name = "ComboBoxSortOrder"
        Me.ComboBoxSortOrder.Size = New System.Drawing.Size(195, 21)
        Me.ComboBoxSortOrder.TabIndex = 15
        '
        'frmSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(354, 215)
        Me.Controls.Add(Me.ComboBoxSortOrder)
        Me.Controls.Add(Me.LabelSortOrder)
        Me.Controls.Add(Me.ComboBoxSettings)
        Me.Controls.Add(Me.LabelSettings)
        Me.Controls.Add(Me.CheckBoxBackup)
        Me.Controls.Add(Me.CheckBoxDebug)
        Me.Controls.Add(Me.CheckBoxTopMost)
        Me.Controls.Add(Me.ComboBoxLanguage)
        Me.Controls.Add(Me.LabelLanguage)
        Me.Controls.Add(Me.LabelDoubleClickAction)
        Me.Controls.Add(Me.ComboBoxDoubleClickAction)
        Me.Controls.Add(Me.CheckBoxCopyToClipboard)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSettings"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Einstellungen"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CheckBoxCopyToClipboard As System.Windows.Forms.CheckBox
    Friend WithEvents ComboBoxDoubleClickAction As System.Windows.Forms.ComboBox
    Friend WithEvents LabelDoubleClickAction As System.Windows.Forms.Label
    Friend WithEvents LabelLanguage As System.Windows.Forms.Label
    Friend WithEvents ComboBoxLanguage As System.Windows.Forms.ComboBox
    Friend WithEvents CheckBoxTopMost As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxDebug As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxBackup As System.Windows.Forms.CheckBox
    Friend WithEvents LabelSettings As System.Windows.Forms.Label
    Friend WithEvents ComboBoxSettings As System.Windows.Forms.ComboBox
    Friend WithEvents LabelSortOrder As System.Windows.Forms.Label
    Friend WithEvents ComboBoxSortOrder As System.Windows.Forms.ComboBox
End Class
