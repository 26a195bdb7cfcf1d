' Stand-in for the Windows shell's part of Process.Start: handing a web address to the default
' browser. Mono 6.8 runs no opener for an address (after finding xdg-open it still returns the
' first attempt's failure), so Process.Start(url) fails with "Cannot find the specified file".
' Compiled into the program when it is not built on Windows; the nested Process classes below
' are found before System.Diagnostics.Process by the unchanged calls in modMain and frmMain only.
' A web address goes to xdg-open (quoted, as it may hold ? and #); every other call is handed
' to System.Diagnostics.Process.Start unchanged.
Public Class ShellProcess

    Public Shared Function Start(ByVal fileName As String) As System.Diagnostics.Process
        If fileName Like "http*://*" Then Return System.Diagnostics.Process.Start("xdg-open", """" & fileName & """")
        Return System.Diagnostics.Process.Start(fileName)
    End Function

    Public Shared Function Start(ByVal fileName As String, ByVal arguments As String) As System.Diagnostics.Process
        Return System.Diagnostics.Process.Start(fileName, arguments)
    End Function

End Class

Partial Module modMain
    Private Class Process
        Inherits ShellProcess
    End Class
End Module

Partial Class frmMain
    Private Class Process
        Inherits ShellProcess
    End Class
End Class
