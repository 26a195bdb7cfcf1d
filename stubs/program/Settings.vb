' Stand-in for the store of the user's settings (My.Settings), compiled into the program when it
' is not built on Windows. Mono's LocalFileSettingsProvider saves every setting still at its
' default as an empty value (the next start then reads "", and CInt("") fails), and with the
' program's .exe.config beside it saves none at all. This one keeps the settings as lines
' "Name=Value" in <LocalApplicationData>\<Company>\<Product>\user.config.
Imports System.Collections.Specialized
Imports System.Configuration

Namespace My

    <SettingsProvider(GetType(UserSettingsFileProvider))>
    Partial Friend NotInheritable Class MySettings
    End Class

    Friend Class UserSettingsFileProvider
        Inherits SettingsProvider

        Private ReadOnly m_strFile As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), Windows.Forms.Application.CompanyName, Windows.Forms.Application.ProductName, "user.config")

        Public Overrides Property ApplicationName As String = Windows.Forms.Application.ProductName

        Public Overrides Sub Initialize(ByVal name As String, ByVal config As NameValueCollection)
            MyBase.Initialize(If(name, "UserSettingsFileProvider"), config)
        End Sub

        Public Overrides Function GetPropertyValues(ByVal context As SettingsContext, ByVal properties As SettingsPropertyCollection) As SettingsPropertyValueCollection
            Dim colStored As New Dictionary(Of String, String)
            If IO.File.Exists(m_strFile) Then
                For Each strLine As String In IO.File.ReadAllLines(m_strFile)
                    If strLine.Contains("=") Then colStored(strLine.Substring(0, strLine.IndexOf("="))) = strLine.Substring(strLine.IndexOf("=") + 1)
                Next
            End If
            Dim colValues As New SettingsPropertyValueCollection
            For Each objProperty As SettingsProperty In properties
                Dim objValue As New SettingsPropertyValue(objProperty)
                If colStored.ContainsKey(objProperty.Name) Then objValue.SerializedValue = colStored(objProperty.Name)
                objValue.IsDirty = False
                colValues.Add(objValue)
            Next
            Return colValues
        End Function

        Public Overrides Sub SetPropertyValues(ByVal context As SettingsContext, ByVal values As SettingsPropertyValueCollection)
            Dim strLines As New List(Of String)
            For Each objValue As SettingsPropertyValue In values
                strLines.Add(objValue.Name & "=" & CStr(objValue.PropertyValue))
            Next
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(m_strFile))
            IO.File.WriteAllLines(m_strFile, strLines)
        End Sub

    End Class

End Namespace
