<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAddInList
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAddInList))
        Me.RadioButtonTextFile = New System.Windows.Forms.RadioButton()
        Me.RadioButtonEmailAttachment = New System.Windows.Forms.RadioButton()
        Me.RadioButtonEmailText = New System.Windows.Forms.RadioButton()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.CheckBoxOpen = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()

        '
        'RadioButtonTextFile
        '
        Me.RadioButtonTextFile.Location = New System.Drawing.Point(12, 61)
        Me.RadioButtonTextFile.Name = "RadioButtonTextFile"
        Me.RadioButtonTextFile.Size = New System.Drawing.Size(180, 17)
        Me.RadioButtonTextFile.TabIndex = 3
        Me.RadioButtonTextFile.TabStop = True
        Me.RadioButtonTextFile.Text = "Als Textdatei auf dem Desktop"
        Me.RadioButtonTextFile.UseVisualStyleBackColor = True
        '
        'RadioButtonEmailAttachment
        '
        Me.RadioButtonEmailAttachment.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.RadioButtonEmailAttachment.Location = New System.Drawing.Point(12, 15)
        Me.RadioButtonEmailAttachment.Name = "RadioButtonEmailAttachment"
        Me.RadioButtonEmailAttachment.Size = New System.Drawing.Size(180, 17)
        Me.RadioButtonEmailAttachment.TabIndex = 1
        Me.RadioButtonEmailAttachment.TabStop = True
        Me.RadioButtonEmailAttachment.Text = "Als E-Mail mit Anlage"
        Me.RadioButtonEmailAttachment.UseVisualStyleBackColor = True
        '
        'RadioButtonEmailText
        '
        Me.RadioButtonEmailText.Location = New System.Drawing.Point(12, 38)
        Me.RadioButtonEmailText.Name = "RadioButtonEmailText"
        Me.RadioButtonEmailText.Size = New System.Drawing.Size(180, 17)
        Me.RadioButtonEmailText.TabIndex = 2
        Me.RadioButtonEmailText.TabStop = True
        Me.RadioButtonEmailText.Text = "Als E-Mail mit Text"
        Me.RadioButtonEmailText.UseVisualStyleBackColor = True
        '
        'ButtonOK
        '
        Me.ButtonOK.Location = New System.Drawing.Point(212, 12)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(75, 23)
        Me.ButtonOK.TabIndex = 5
        Me.ButtonOK.Text = "OK"
        Me.ButtonOK.UseVisualStyleBackColor = True
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(212, 46)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(75, 23)
        Me.ButtonCancel.TabIndex = 6
        Me.ButtonCancel.Text = "Abbrechen"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'CheckBoxOpen
        '
        Me.CheckBoxOpen.AutoSize = True
        Me.CheckBoxOpen.Location = New System.Drawing.Point(31, 84)
        Me.CheckBoxOpen.Name = "CheckBoxOpen"
        Me.CheckBoxOpen.Size = New System.Drawing.Size(151, 17)
        Me.CheckBoxOpen.TabIndex = 4
        Me.CheckBoxOpen.Text = "Nach dem Erstellen öffnen"
        Me.CheckBoxOpen.UseVisualStyleBackColor = True
        '
        'frmAddInList
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(308, 111)
        Me.Controls.Add(Me.CheckBoxOpen)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.RadioButtonEmailText)
        Me.Controls.Add(Me.RadioButtonEmailAttachment)
        Me.Controls.Add(Me.RadioButtonTextFile)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAddInList"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Add-In-Liste erstellen"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents RadioButtonTextFile As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonEmailAttachment As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonEmailText As System.Windows.Forms.RadioButton
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents CheckBoxOpen As System.Windows.Forms.CheckBox
End Class
