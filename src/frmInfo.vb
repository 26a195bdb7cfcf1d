''' <summary>
''' Terms of use. ShowInfoDialog fills the texts and ends the program unless the License setting
''' holds True after this dialog closed.
''' </summary>
Public Class frmInfo

    Private Sub frmInfo_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Lets the form see Escape before the focused text box.
        Me.KeyPreview = True
    End Sub

    Private Sub frmInfo_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub ButtonAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAccept.Click
        SaveSetting("License", "True")
        Me.Close()
    End Sub

    Private Sub ButtonDecline_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonDecline.Click
        SaveSetting("License", "False")
        Me.Close()
    End Sub

End Class
