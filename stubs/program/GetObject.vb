' Stand-in for Visual Basic's GetObject, which under Mono always fails for an empty path
' (error 429). Compiled into the program when it is not built on Windows; it is found before
' Interaction.GetObject by the program's unchanged calls. For an empty path it returns the
' running instance of the class whose ProgId fits, "running" meaning that a process named after
' the ProgId's first part runs (e.g. outlook for Outlook.Application); otherwise it does what
' GetObject does.
Module RunningObjects

    Private m_colRunning As New Dictionary(Of String, Object)

    Public Function GetObject(Optional ByVal PathName As String = Nothing, Optional ByVal [Class] As String = Nothing) As Object
        If PathName = "" AndAlso [Class] <> "" AndAlso Process.GetProcessesByName(Split([Class], ".")(0)).Length > 0 Then
            If Not m_colRunning.ContainsKey([Class]) Then m_colRunning([Class]) = CreateObject([Class])
            Return m_colRunning([Class])
        End If
        Return Interaction.GetObject(PathName, [Class])
    End Function

End Module
