' Stand-in for Outlook's automation object (ProgId Outlook.Application), compiled into the
' program when it is not built on Windows. It has only the members the program calls, and
' Display shows the mail plainly: it prints subject, body and attachments.
Imports System.Runtime.InteropServices

<ComVisible(True), ProgId("Outlook.Application")>
Public Class OutlookApplication

    Public Function CreateItem(ByVal ItemType As Integer) As OutlookMailItem
        Return New OutlookMailItem
    End Function

End Class

Public Class OutlookMailItem

    Public Subject As String = ""
    Public Body As String = ""
    Public ReadOnly Attachments As New OutlookAttachments

    Public Sub Display()
        Console.WriteLine("Outlook mail" & vbNewLine & "Subject: " & Subject & vbNewLine & "Attachments: " & String.Join("; ", Attachments.Files) & vbNewLine & Body)
    End Sub

End Class

Public Class OutlookAttachments

    Public ReadOnly Files As New List(Of String)

    Public Sub Add(ByVal Source As String)
        ' Outlook copies the file into the mail at once, so a later change of the file is not seen.
        If Not My.Computer.FileSystem.FileExists(Source) Then Throw New IO.FileNotFoundException(Source)
        Files.Add(Source)
    End Sub

End Class
