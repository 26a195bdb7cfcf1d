' Turns a Windows error code into the system's message text by calling FormatMessageA with a
' fixed-size string buffer. It returns an empty string when no message is found or the call
' throws.
Imports System.Runtime.InteropServices

Public Module Win32Api
    ' --------------------------------------------------------------------------
    ' Diese Funktion übersetzt Fehlercodes in Fehlermeldungen.
    '
    ' --------------------------------------------------------------------------
    Private Const FORMAT_MESSAGE_FROM_SYSTEM As Integer = &H1000
    Private Const LANG_NEUTRAL As Integer = &H0

    Private Declare Function FormatMessage Lib "kernel32" Alias "FormatMessageA" ( _
      ByVal dwFlags As Integer, ByRef lpSource As IntPtr, _
      ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, _
      <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpBuffer As String, _
      ByVal nSize As Integer, ByRef Arguments As IntPtr) As Integer

    Public Function TranslateErrorCode(ByVal ErrorCode As Integer) As String
        Try
            Dim lpMsgBuffer As IntPtr
            Dim sError As String
            Dim nSize As Integer = 255
            Dim Ret As Integer
            Dim Res As Integer
            sError = Space(nSize)
            Ret = FORMAT_MESSAGE_FROM_SYSTEM Or LANG_NEUTRAL
            Dim lpSource As IntPtr = New IntPtr()


            ' FormatMessage fills the 255-space buffer and returns the number of characters
            ' written, or zero if the code has no system message.
            Res = FormatMessage(Ret, lpSource, ErrorCode, 0, sError, nSize, lpMsgBuffer)

            If Res = 0 Then
                Return ""
            Else
                ' Drops the last two characters, the line break that system messages usually end
                ' with; a result of 30 keeps the first 28 characters.
                Return sError.Substring(0, Res - 2)
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Module
