<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCleanUp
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCleanUp))
        Me.ListView = New System.Windows.Forms.ListView
        Me.LabelCleanUp = New System.Windows.Forms.Label
        Me.ButtonCancel = New System.Windows.Forms.Button
        Me.ButtonDelete = New System.Windows.Forms.Button
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.ToolStripButtonProperties = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonRegistry = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonAll = New System.Windows.Forms.ToolStripButton
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ListView
        '
        Me.ListView.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.ListView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListView.FullRowSelect = True
        Me.ListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.ListView.Location = New System.Drawing.Point(12, 51)
        Me.ListView.Name = "ListView"
        Me.ListView.ShowItemToolTips = True
        Me.ListView.Size = New System.Drawing.Size(480, 231)
        Me.ListView.TabIndex = 0
        Me.ListView.UseCompatibleStateImageBehavior = False
        Me.ListView.View = System.Windows.Forms.View.Details
        '
        'LabelCleanUp
        '
        Me.LabelCleanUp.Location = New System.Drawing.Point(13, 32)
        Me.LabelCleanUp.Name = "LabelCleanUp"
        Me.LabelCleanUp.Size = New System.Drawing.Size(303, 17)
        Me.LabelCleanUp.TabIndex = 1
        Me.LabelCleanUp.Text = "Folgende Add-Ins werden zum Löschen vorgeschlagen:"
        '
        'ButtonCancel
        '
        Me.ButtonCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(106, 288)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(75, 23)
        Me.ButtonCancel.TabIndex = 8
        Me.ButtonCancel.Text = "Abbrechen"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'ButtonDelete
        '
        Me.ButtonDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonDelete.ForeColor = System.Drawing.Color.Red
        Me.ButtonDelete.Location = New System.Drawing.Point(12, 288)
        Me.ButtonDelete.Name = "ButtonDelete"
        Me.ButtonDelete.Size = New System.Drawing.Size(75, 23)
        Me.ButtonDelete.TabIndex = 7
        Me.ButtonDelete.Text = "Löschen"
        Me.ButtonDelete.UseVisualStyleBackColor = True
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButtonProperties, Me.ToolStripButtonRegistry, Me.ToolStripButtonAll})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(504, 25)
        Me.ToolStrip1.TabIndex = 9
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ToolStripButtonProperties
        '
        Me.ToolStripButtonProperties.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonProperties.Image = CType(resources.GetObject("ToolStripButtonProperties.Image"), System.Drawing.Image)
        Me.ToolStripButtonProperties.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonProperties.Name = "ToolStripButtonProperties"
        Me.ToolStripButtonProperties.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButtonProperties.Text = "ToolStripButton1"
        '
        'ToolStripButtonRegistry
        '
        Me.ToolStripButtonRegistry.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonRegistry.Image = CType(resources.GetObject("ToolStripButtonRegistry.Image"), System.Drawing.Image)
        Me.ToolStripButtonRegistry.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonRegistry.Name = "ToolStripButtonRegistry"
        Me.ToolStripButtonRegistry.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButtonRegistry.Text = "ToolStripButton2"
        '
        'ToolStripButtonAll
        '
        Me.ToolStripButtonAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonAll.Image = CType(resources.GetObject("ToolStripButtonAll.Image"), System.Drawing.Image)
        Me.ToolStripButtonAll.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonAll.Name = "ToolStripButtonAll"
        Me.ToolStripButtonAll.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButtonAll.Text = "ToolStripButton1"
        '
        'frmCleanUp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(504, 322)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonDelete)
        Me.Controls.Add(Me.LabelCleanUp)
        Me.Controls.Add(Me.ListView)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmCleanUp"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "frmCleanUp"
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ListView As System.Windows.Forms.ListView
    Friend WithEvents LabelCleanUp As System.Windows.Forms.Label
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents ButtonDelete As System.Windows.Forms.Button
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripButtonProperties As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonRegistry As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonAll As System.Windows.Forms.ToolStripButton
End Class
