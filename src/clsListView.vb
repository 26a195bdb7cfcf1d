' Holds a ListView subclass that raises its DoubleClick event from the double-click notification
' and swallows that message. All other messages go to the base handler unchanged.
Imports System.Runtime.InteropServices

Public Class clsListView
    Public Class ListView
        Inherits System.Windows.Forms.ListView

        ''' <summary>
        ''' WM_NOTIFY (&amp;H4E) offset by &amp;H2000, the form in which Windows Forms reflects a
        ''' notification back to the control that sent it.
        ''' </summary>
        Private Const WM_REFLECTNOTIFY As Integer = &H2000 + &H4E
        Private Const NM_FIRST As Integer = 0

        Private Const NM_DBLCLK As Integer = (NM_FIRST - 3)

        Private Structure NMHDR
            Public hwndFrom As IntPtr
            Public idfrom As IntPtr
            Public code As Integer
        End Structure

        Private Declare Sub CopyMemory Lib "kernel32.dll" Alias "RtlMoveMemory" ( _
        ByRef Destination As NMHDR, ByVal Source As IntPtr, ByVal Length As Integer)

        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            Dim hdr As NMHDR

            Select Case m.Msg
                Case WM_REFLECTNOTIFY
                    ' Copies the NMHDR header that LParam points to, so its notification code can
                    ' be compared.
                    CopyMemory(hdr, m.LParam, Marshal.SizeOf(hdr))
                    If hdr.code = NM_DBLCLK Then
                        ' The Double Click awaited is obtained
                        MyBase.OnDoubleClick(New System.EventArgs)
                        Exit Sub
                    End If
            End Select
            MyBase.WndProc(m)
        End Sub
    End Class
End Class
