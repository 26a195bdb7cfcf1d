''' <summary>
''' Pairs a name with an SID in two public string fields, each Nothing until set.
''' </summary>
Public Class UserInfo

Public Name As String
Public SID As String

End Class
