' Stand-in for My.Computer.FileSystem, compiled into the program when it is not built on
' Windows: under Mono DeleteFile(..., RecycleOption.SendToRecycleBin) throws for a file that
' exists, so that one member moves the file into the desktop trash (~/.local/share/Trash, as
' freedesktop.org keeps it). Every other member the program calls is handed on unchanged.
Imports Microsoft.VisualBasic.FileIO

Namespace My

    Partial Friend Class MyComputer

        Public Shadows ReadOnly Property FileSystem As RecycleBinFileSystem
            Get
                Return New RecycleBinFileSystem
            End Get
        End Property

    End Class

    Friend Class RecycleBinFileSystem

        Public Sub DeleteFile(ByVal file As String, ByVal showUI As UIOption, ByVal recycle As RecycleOption)
            If recycle = RecycleOption.DeletePermanently Then
                FileIO.FileSystem.DeleteFile(file, showUI, recycle)
                Return
            End If
            ' showUI is ignored on this path, so no dialog appears; the public DeleteFile with
            ' UIOption.AllDialogs and SendToRecycleBin shows the shell's confirmation and progress
            ' dialogs.
            Dim source As String = IO.Path.GetFullPath(file.Replace("\"c, "/"c))
            If Not IO.File.Exists(source) Then Throw New IO.FileNotFoundException(file)
            Dim trash As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Trash")
            Dim name As String = IO.Path.GetFileName(source)
            Dim number As Integer = 1
            While IO.File.Exists(IO.Path.Combine(trash, "files", name))
                number += 1
                name = IO.Path.GetFileNameWithoutExtension(source) & "." & number & IO.Path.GetExtension(source)
            End While
            IO.Directory.CreateDirectory(IO.Path.Combine(trash, "files"))
            IO.Directory.CreateDirectory(IO.Path.Combine(trash, "info"))
            IO.File.WriteAllText(IO.Path.Combine(trash, "info", name & ".trashinfo"), "[Trash Info]" & vbLf & "Path=" & Uri.EscapeUriString(source) & vbLf & "DeletionDate=" & Date.Now.ToString("yyyy-MM-ddTHH:mm:ss") & vbLf)
            IO.File.Move(source, IO.Path.Combine(trash, "files", name))
        End Sub

        Public Sub DeleteFile(ByVal file As String)
            FileIO.FileSystem.DeleteFile(file)
        End Sub

        Public Function FileExists(ByVal file As String) As Boolean
            Return FileIO.FileSystem.FileExists(file)
        End Function

        Public Sub CopyFile(ByVal sourceFileName As String, ByVal destinationFileName As String)
            FileIO.FileSystem.CopyFile(sourceFileName, destinationFileName)
        End Sub

        Public Sub RenameFile(ByVal file As String, ByVal newName As String)
            FileIO.FileSystem.RenameFile(file, newName)
        End Sub

        Public Function GetName(ByVal path As String) As String
            Return FileIO.FileSystem.GetName(path)
        End Function

        Public Function GetParentPath(ByVal path As String) As String
            Return FileIO.FileSystem.GetParentPath(path)
        End Function

        Public Function ReadAllText(ByVal file As String) As String
            Return FileIO.FileSystem.ReadAllText(file)
        End Function

        Public Sub WriteAllText(ByVal file As String, ByVal text As String, ByVal append As Boolean)
            FileIO.FileSystem.WriteAllText(file, text, append)
        End Sub

    End Class

End Namespace
