''' <summary>
''' Stores the choices on the add-in list dialog in settings as soon as the user makes them: the
''' list kind from three radio buttons, whether to open the file, whether the dialog was cancelled,
''' and its position when it closes. Each click handler returns at once while g_blnDisableEvents is
''' True, so the controls can be filled from stored values without writing them back. The open-file
''' check box is enabled only while the text-file option is selected.
''' </summary>
Public Class frmAddInList
    Private Sub RadioButtonEmailAttachment_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonEmailAttachment.Click
        'E-Mail mit Anlage
        If g_blnDisableEvents = True Then Exit Sub
        SaveSetting("Listkind", "Attachment")
        SetRadioControlButton()

    End Sub

    Private Sub RadioButtonEmailText_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonEmailText.Click
        'Als E-Mail mit Text
        If g_blnDisableEvents = True Then Exit Sub
        SaveSetting("Listkind", "Email")
        SetRadioControlButton()

    End Sub

    Private Sub RadioButtonTextFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonTextFile.Click
        'Als Textdatei auf dem Desktop
        If g_blnDisableEvents = True Then Exit Sub
        SaveSetting("Listkind", "Text")
        SetRadioControlButton()

    End Sub

    Private Sub CheckBoxOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxOpen.Click

        If g_blnDisableEvents = True Then Exit Sub

        SaveSetting("OpenFile", CheckBoxOpen.Checked.ToString)

    End Sub
    'Stellt das Verhalten der Checkbox Open auf Formular das Liste ein. 
    Friend Sub SetRadioControlButton()

        If RadioButtonTextFile.Checked Then
            CheckBoxOpen.Enabled = True
        Else
            CheckBoxOpen.Enabled = False
        End If
    End Sub

#Region "Sets Cancel in the Register !"
    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        SaveSetting("Cancel", "True")
        Me.Close()
    End Sub

    ''' <summary>
    ''' OK and Cancel store "Cancel" as text before closing; closing the window any other way
    ''' changes neither value.
    ''' </summary>
    Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        SaveSetting("Cancel", "False")
        Me.Close()
    End Sub

    Private Sub frmAddInList_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Runs on every close, including after OK or Cancel, so the last position is always kept.
        SaveSetting("CopyDialogTop", CStr(Me.Top))
        SaveSetting("CopyDialogLeft", CStr(Me.Left))
    End Sub

#End Region


End Class
