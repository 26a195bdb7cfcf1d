' Restores the dialog's saved size and position on load, falling back to an offset from the main
' form when no position was saved, then saves the size after each resize and the position on
' close, and closes the form on Esc.
Option Explicit On
Option Strict On
Option Infer Off

Public Class frmProperties

    Private Sub Properties_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Lets the form's KeyDown handler see Esc before the focused control does.
        Me.KeyPreview = True

        ' Set the window size and position
        Me.Height = CType(GetSetting("PropertiesDialogHeight", "250"), Integer)
        Me.Width = CType(GetSetting("PropertiesDialogWidth", "400"), Integer)
        ' A default of -1 means no saved position, which the negative checks below catch; with the
        ' main form at Top 100, the dialog opens at 125.
        Me.Left = CType(GetSetting("PropertiesDialogLeft", "-1"), Integer)
        Me.Top = CType(GetSetting("PropertiesDialogTop", "-1"), Integer)
        If Me.Top < 0 Then
            ' If the main form's coordinate is negative, the dialog uses 0 instead of an offset.
            If frmMain.Top >= 0 Then
                Me.Top = frmMain.Top + 25
            Else
                Me.Top = 0
            End If
        End If
        If Me.Left < 0 Then
            If frmMain.Left >= 0 Then
                Me.Left = frmMain.Left + 25
            Else
                Me.Left = 0
            End If
        End If

    End Sub

    Private Sub Properties_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        ' Close if the user presses Esc
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Only the size is saved here, so a move without a resize is saved by FormClosed.
    ''' </summary>
    Private Sub Properties_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd

        ' Save the size
        SaveSetting("PropertiesDialogHeight", CType(Me.Height, String))
        SaveSetting("PropertiesDialogWidth", CType(Me.Width, String))

    End Sub

    Private Sub Properties_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        ' Save the positon
        SaveSetting("PropertiesDialogTop", CType(Me.Top, String))
        SaveSetting("PropertiesDialogLeft", CType(Me.Left, String))

    End Sub

End Class
