''' <summary>
''' Groups one program's path, size, version, date and CID as strings.
''' </summary>
Public Class ProgramInfo

  Public ProgramPath As String
  Public ProgramSize As String
  Public ProgramVersion As String
  Public ProgramDate As String
  Public ProgramCID As String

End Class
