' Turns the entries in the main form's list view into a readable report and delivers it as a
' desktop text file, a mail body or a mail attachment; it also fills a properties dialog for one
' selected entry. CreateAddInList drives the flow: it tries to attach to a running mail
' application, prepares and shows the options dialog, then calls CreateTextList or CreateEmail
' according to the stored list kind. Both reach GetList, which writes header lines and then the
' red and green entries through ListItems. Each entry becomes text in GetItem and GetProgramInfo,
' which find the entry's file through the registry. The module fields hold the mail application
' object for one CreateAddInList run and the single desktop file path used for writing, attaching,
' deleting and opening.
Imports System.Windows.Forms
Imports System.Math
Imports System.IO

Module modAddInList


  Private Const RESULTFILE As String = "Add-Ins.txt"
  ''' <summary>
  ''' Late-bound mail application object, set only inside CreateAddInList and reset to Nothing at
  ''' its end, so CreateEmail can only work while that call is running.
  ''' </summary>
  Private m_objOutlook As Object = Nothing
  ''' <summary>
  ''' Computed once, when the module initialises, from the current user's desktop folder plus
  ''' RESULTFILE; CreateTextList, CreateEmail and OpenFile all use this one path.
  ''' </summary>
  Private m_strFile As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop) & "\" & RESULTFILE

  Private ProgramInfo As New List(Of ProgramInfo)

  '################################################################################
  Public Sub ShowProperties(ByVal objListView As ListView)
    '################################################################################
    Dim objItems As ListView.SelectedListViewItemCollection = Nothing

    ' Only the first selected entry is reported, even when several are selected; with none
    ' selected a warning is shown and nothing else happens.
    objItems = objListView.SelectedItems
    Dim strText As String = ""
    If objItems.Count = 0 Then
      If g_blnGerman Then
        MsgBox("Bitte markieren Sie zum Anzeigen der Add-In-Eigenschaften 1 Add-In.", MsgBoxStyle.Exclamation)
      Else
        MsgBox("Please select 1 Add-In to show its properties.", MsgBoxStyle.Exclamation)
      End If
      Exit Sub
    End If

    With frmProperties
      ' GetItem builds the same per-entry text that the exported list uses, so the dialog shows
      ' exactly what the report would contain.
      .TextBoxProperties.Text = GetItem(objItems(0))
      ' The copy-to-clipboard setting is read again below to add the title suffix; both reads
      ' default to False.
      If CBool(GetSetting("SettingsDialogCopyToClipboard", "False")) Then Clipboard.SetText(.TextBoxProperties.Text)
      ' Moves the caret to the start so the dialog opens at the top of the text.
      .TextBoxProperties.SelectionStart = 0
      'Fenstertitel
      If g_blnGerman Then
        .Text = "Eigenschaften von " & objItems(0).Text
      Else
        .Text = "Properties of " & objItems(0).Text
      End If
      If CBool(GetSetting("SettingsDialogCopyToClipboard", "False")) Then
        If g_blnGerman Then
          .Text = .Text & " (in die Zwischenablage kopiert)"
        Else
          .Text = .Text & " (copied to clip board)"
        End If
      End If

      .TopMost = CBool(GetSetting("SettingsDialogTopMost", "False"))
      .ShowDialog()
    End With
  End Sub

  '################################################################################
  Public Sub CreateAddInList()
    '################################################################################
    Dim strListKind As String = ""

    Try
      ' GetObject with no path only attaches to an instance that is already running; if none is
      ' running it throws, the exception is swallowed and m_objOutlook stays Nothing, which
      ' disables the e-mail choices below.
      m_objOutlook = GetObject(, "Outlook.Application")
    Catch ex As Exception
    End Try

    ' Held True while the dialog's controls are set from code, and cleared just before the dialog
    ' is shown.
    g_blnDisableEvents = True
    With frmAddInList
      If g_blnGerman Then
        .Text = "Add-In-Liste erstellen"
        .RadioButtonEmailAttachment.Text = "Als E-Mail mit Anlage"
        .RadioButtonEmailText.Text = "Als E-Mail mit Text"
        .RadioButtonTextFile.Text = "Als Textdatei auf dem Desktop"
        .CheckBoxOpen.Text = "Nach dem Erstellen anzeigen"
        .ButtonOK.Text = "OK"
        .ButtonCancel.Text = "Abbrechen"
      Else
        .Text = "Create Add-In list"
        .RadioButtonEmailAttachment.Text = "As e-mail with attachment"
        .RadioButtonEmailText.Text = "As e-mail with text"
        .RadioButtonTextFile.Text = "As text file on the desktop"
        .CheckBoxOpen.Text = "Open file after it was created"
        .ButtonOK.Text = "OK"
        .ButtonCancel.Text = "Cancel"
      End If

      If m_objOutlook Is Nothing Then
        .RadioButtonEmailAttachment.Enabled = False
        .RadioButtonEmailText.Enabled = False
        ' Without a mail application, Text is saved as the list kind before the stored kind is
        ' read below.
        SaveSetting("Listkind", "Text")
      Else
        .RadioButtonEmailAttachment.Enabled = True
        .RadioButtonEmailText.Enabled = True
      End If

      ' Attachment and Email select the two mail options; any other stored value, Text included,
      ' selects the text-file option.
      strListKind = GetSetting("Listkind", "Attachment")
      If strListKind = "Attachment" Then
        .RadioButtonEmailAttachment.Checked = True
      ElseIf strListKind = "Email" Then
        .RadioButtonEmailText.Checked = True
      Else
        .RadioButtonTextFile.Checked = True
      End If

      .CheckBoxOpen.Checked = CBool(GetSetting("OpenFile", "True"))
      frmAddInList.SetRadioControlButton()
      g_blnDisableEvents = False

      frmAddInList.TopMost = CBool(GetSetting("SettingsDialogTopMost", "False"))
      frmAddInList.ShowDialog()
    End With

    ' After the modal dialog closes, the Cancel setting (default False) decides whether anything
    ' is produced; the list kind is read again here instead of reusing the value read before the
    ' dialog.
    If CBool(GetSetting("Cancel", "False")) = False Then
      strListKind = GetSetting("Listkind", "Attachment")

      If strListKind = "Attachment" Then
        CreateEmail(True)
      ElseIf strListKind = "Email" Then
        CreateEmail(False)
      Else
        CreateTextList(CBool(GetSetting("OpenFile", "True")))
      End If
    End If
    ' Drops the reference so the next run attaches again from scratch.
    m_objOutlook = Nothing
  End Sub

  '################################################################################
  Private Function CreateTextList(ByVal blnShow As Boolean) As Boolean
    '################################################################################
    Dim strList As String = GetList()

    ' An existing file is deleted first; if the delete throws, for example because the file is
    ' open elsewhere, the exception is ignored and the second existence check catches the failure.
    If My.Computer.FileSystem.FileExists(m_strFile) Then
      Try
        Kill(m_strFile)
      Catch ex As Exception
      End Try

      If My.Computer.FileSystem.FileExists(m_strFile) Then
        If g_blnGerman Then
          MsgBox("Die Datei ""Add-Ins.txt"" konnte nicht gelöscht werden." & _
                 vbNewLine & "Bitte stellen Sie sicher, dass die Datei nicht verwendet wird und versuchen Sie es erneut.", _
                 MsgBoxStyle.Critical, _
                 "Alten Bericht löschen")
        Else
          MsgBox("The file Datei ""Add-Ins.txt"" could not be deleted." & _
                 vbNewLine & "Please make sure that this file is not in use and try it again.", _
                 MsgBoxStyle.Critical, _
                 "Delete old report")
        End If
        ' Leaves without setting a result, so the function returns False and CreateEmail abandons
        ' the attachment mail.
        Exit Function
      End If
    End If

    ' Append is False, so the file contains exactly strList.
    My.Computer.FileSystem.WriteAllText(m_strFile, strList, False)
    ' True is returned only after a successful write; with blnShow the new file is also opened.
    If blnShow Then OpenFile()
    Return True
  End Function

  '################################################################################
  Private Sub CreateEmail(ByVal blnAttachment As Boolean)
    '################################################################################
    Dim strList As String = ""
    Dim strBody As String = ""
    Dim objItem As Object
    Dim blnExists As Boolean = False

    ' Records whether the file existed before this call, because the attachment path writes it; at
    ' the end, only a file this call created is deleted again.
    If My.Computer.FileSystem.FileExists(m_strFile) Then blnExists = True

    ' The item is late-bound, so Subject, Body, Attachments and Display are resolved at run time;
    ' m_objOutlook must not be Nothing here.
    objItem = m_objOutlook.CreateItem(0)

    If g_blnGerman Then
      strBody = "Hallo," & vbNewLine & vbNewLine & "anbei die Liste mit den gewünschten Add-Ins." & vbNewLine & vbNewLine & "Ich hoffe, dass Sie für die Fehlersuche eine Hilfe ist." & vbNewLine & vbNewLine & "Viele Grüße" & vbNewLine & Environment.UserName
      objItem.Subject = "Add-In-Liste von " & frmMain.ToolStripComboBoxProgram.Text
    Else
      strBody = "Hello," & vbNewLine & vbNewLine & "here you get the list with the desired Add-Ins." & vbNewLine & vbNewLine & "I hope it is a good help for you to solve my problem." & vbNewLine & vbNewLine & "Regards" & vbNewLine & Environment.UserName
      objItem.Subject = "Add-In list of " & frmMain.ToolStripComboBoxProgram.Text
    End If

    ' The list is built even in attachment mode; there the attached file gets its text from
    ' CreateTextList's own GetList call.
    strList = GetList()

    If blnAttachment Then
      ' If the old desktop file cannot be replaced, no mail is displayed.
      If Not CreateTextList(False) Then Exit Sub
      objItem.Attachments.Add(m_strFile)
      objItem.Body = strBody
    Else
      objItem.Body = strBody & vbNewLine & vbNewLine & vbNewLine & strList
    End If

    ' Display only opens the mail for the user; nothing is sent from here.
    objItem.Display()

    ' In text-body mode with no earlier file, Kill finds nothing to delete and its exception is
    ' swallowed; a file that existed beforehand is kept, and in attachment mode it now holds the
    ' new list.
    If blnExists = False Then
      Try
        Kill(m_strFile)
      Catch ex As Exception
      End Try
    End If

    objItem = Nothing
  End Sub

  '################################################################################
  Private Function GetList() As String
    '################################################################################
    Dim strList As String = ""

    ' The header records the creation time (Now, formatted by the current culture), the file path
    ' and the filter texts from the main form's toolbar combo boxes.
    If g_blnGerman Then
      strList &= "Add-In-Liste erstellt am " & Now & " von " & frmMain.Text & vbNewLine
      If m_strFile <> "" Then
        strList &= m_strFile & vbNewLine
      End If
      strList &= vbNewLine & vbNewLine
      strList &= "Ausgewählter Benutzer: " & frmMain.ToolStripComboBoxUsers.Text & vbNewLine
      strList &= "Programm: " & frmMain.ToolStripComboBoxProgram.Text & vbNewLine
      strList &= "Installationsart: " & frmMain.ToolStripComboBoxInstallation.Text & vbNewLine
      strList &= "Zustand: " & frmMain.ToolStripComboBoxState.Text & vbNewLine
      strList &= "Typ: " & frmMain.ToolStripComboBoxType.Text & vbNewLine
      strList &= vbNewLine & vbNewLine
      strList &= "Für alle Benutzer installierte Add-Ins (Rot)" & vbNewLine
      strList &= "============================================" & vbNewLine & vbNewLine
    Else
      strList &= "Add-In list created on " & Now & " by " & frmMain.Text & vbNewLine
      If m_strFile <> "" Then
        strList &= m_strFile & vbNewLine
      End If
      strList &= vbNewLine & vbNewLine
      strList &= "Current user: " & frmMain.ToolStripComboBoxUsers.Text & vbNewLine
      strList &= "Program: " & frmMain.ToolStripComboBoxProgram.Text & vbNewLine
      strList &= "Kind of installationt: " & frmMain.ToolStripComboBoxInstallation.Text & vbNewLine
      strList &= "State: " & frmMain.ToolStripComboBoxState.Text & vbNewLine
      strList &= "Type: " & frmMain.ToolStripComboBoxType.Text & vbNewLine
      strList &= vbNewLine & vbNewLine
      strList &= "Add-Ins installed for all users (red)" & vbNewLine
      strList &= "=====================================" & vbNewLine & vbNewLine
    End If

    ' ListItems appends through its ByRef parameter, so strList grows in place; red entries form
    ' the all-users section and green ones the selected-user section, and entries in any other
    ' color are not listed.
    ListItems(Color.Red, strList)
    strList &= vbNewLine & vbNewLine
    If g_blnGerman Then
      strList &= "Für ausgewählten Benutzer installierte Add-Ins (Grün)" & vbNewLine
      strList &= "=====================================================" & vbNewLine & vbNewLine
    Else
      strList &= "For selected user installed Add-Ins (green)" & vbNewLine
      strList &= "===========================================" & vbNewLine & vbNewLine
    End If
    ListItems(Color.Green, strList)

    strList &= vbNewLine & vbNewLine & "======================================================================" & vbNewLine
    If g_blnGerman Then
      strList &= "Der Add-In-Manager ist ein kostenloses Tool von www.addin-tools.example." & vbNewLine
      strList &= "Besuchen Sie die Internetseite, um weitere, interessante und nützliche" & vbNewLine
      strList &= "Tools, sowie Tipps & Tricks zu Outlook kennen zu lernen."
    Else
      strList &= "The Add-In-Manager is a free Tool from www.addin-tools.example." & vbNewLine
      strList &= "Visit this internet site to knew more interesting and useful Tools."
    End If
    ' Assigning to the function name sets the return value.
    GetList = strList
  End Function

  '################################################################################
  Private Sub ListItems(ByVal objColor As Color, ByRef strList As String)
    '################################################################################
    Dim lngItems As Long
    Dim intIndex As Integer = 0

    ' Colors are compared with Color equality, which in .NET also compares whether a color is a
    ' named one, so entries must carry the named Color.Red or Color.Green to match.
    For intIndex = 0 To frmMain.ListView.Items.Count - 1
      If frmMain.ListView.Items(intIndex).ForeColor = objColor Then
        lngItems += 1
        strList &= GetItem(frmMain.ListView.Items(intIndex)) & vbNewLine
      End If
    Next intIndex

    ' With no match the section still gets a "none found" line; for example, two red entries and
    ' no green ones give two red blocks and one such line under the green heading.
    If lngItems = 0 Then
      If g_blnGerman Then
        strList &= "Keine Add-Ins bzw. Erweiterungen gefunden" & vbNewLine
      Else
        strList &= "No Add-Ins and/or Exchange client extensions found" & vbNewLine
      End If
      Exit Sub
    End If

  End Sub

  '################################################################################
  Private Function GetItem(ByVal objListItem As ListViewItem) As String
    '################################################################################
    Dim strItem As String = ""

    ' The group line is added only when g_blnIsXPOrLater is True; Group.ToString gives the group's
    ' header text.
    If g_blnIsXPOrLater Then
      If g_blnGerman Then
        strItem &= "Programm: " & objListItem.Group.ToString & vbNewLine
      Else
        strItem &= "Program: " & objListItem.Group.ToString & vbNewLine
      End If
    End If

    ' Column layout used throughout: 1 is the name, 2 to 4 are key parts, 5 is empty for an add-in
    ' and non-empty for an extension; an item with fewer than six subitems throws here or below.
    strItem &= "Name: " & objListItem.SubItems(1).Text & vbNewLine

    If g_blnGerman Then
      If objListItem.SubItems(5).Text = "" Then
        strItem &= "Typ: Add-In" & vbNewLine
      Else
        strItem &= "Typ: Exchange Client Erweiterung" & vbNewLine
      End If
    Else
      If objListItem.SubItems(5).Text = "" Then
        strItem &= "Type: Add-In" & vbNewLine
      Else
        strItem &= "Type: Exchange Client Extension" & vbNewLine
      End If
    End If

    ' The item's check box is reported as its activation state.
    If objListItem.Checked Then
      If g_blnGerman Then
        strItem &= "Aktiviert: Ja" & vbNewLine
      Else
        strItem &= "Activated: Yes" & vbNewLine
      End If
    Else
      If g_blnGerman Then
        strItem &= "Aktiviert: Nein" & vbNewLine
      Else
        strItem &= "Activated: No" & vbNewLine
      End If
    End If
    If g_blnGerman Then
      ' The item's tooltip text serves as the description.
      strItem &= "Beschreibung: " & objListItem.ToolTipText & vbNewLine
    Else
      strItem &= "Description: " & objListItem.ToolTipText & vbNewLine
    End If
    If g_blnGerman Then
      ' Columns 2, 3 and 4 are joined with backslashes; for example, A, B and C give A\B\C.
      strItem &= "Schlüssel: " & objListItem.SubItems(2).Text & "\" & objListItem.SubItems(3).Text & "\" & objListItem.SubItems(4).Text & vbNewLine
    Else
      strItem &= "Key: " & objListItem.SubItems(2).Text & "\" & objListItem.SubItems(3).Text & "\" & objListItem.SubItems(4).Text & vbNewLine
    End If

    ' The file, version and CLSID lines are always appended last.
    strItem &= GetProgramInfo(objListItem)

    Return strItem
  End Function

  '################################################################################
  Private Function GetProgramInfo(ByVal objListItem As ListViewItem) As String
    '################################################################################
    Dim strItem As String = ""
    Dim strProgramPath As String = ""
    Dim strProgramVersion As String = ""
    Dim strCLSID As String = ""
    Dim strFileSize As String = ""

    ' GetProgramFile fills strCLSID and strFileSize through ByRef; both stay empty when nothing is
    ' found.
    strProgramPath = GetProgramFile(objListItem, strCLSID, strFileSize)

    ' With no path, both path and version are reported as not available and the version lookup is
    ' skipped.
    If strProgramPath = "" Then
      If g_blnGerman Then
        strItem &= "Dateipfad: Nicht verfügbar" & vbNewLine & "Programmversion: Nicht verfügbar" & vbNewLine
      Else
        strItem &= "Filepath: Not available" & vbNewLine & "Program version: Not available" & vbNewLine
      End If
    Else
      ' For example, path P and size S give "Filepath: P (S)"; without a size the parentheses are
      ' left out.
      If strFileSize <> "" Then
        If g_blnGerman Then
          strItem = "Dateipfad: " & strProgramPath & " (" & strFileSize & ")" & vbNewLine
        Else
          strItem = "Filepath: " & strProgramPath & " (" & strFileSize & ")" & vbNewLine
        End If
      Else
        If g_blnGerman Then
          strItem = "Dateipfad: " & strProgramPath & vbNewLine
        Else
          strItem = "Filepath: " & strProgramPath & vbNewLine
        End If
      End If

      strProgramVersion = GetFileVersion(strProgramPath)
      If strProgramVersion = "" Then
        If g_blnGerman Then
          strItem &= "Programmversion: Nicht verfügbar" & vbNewLine
        Else
          strItem &= "Program version: Not available" & vbNewLine
        End If
      Else
        If g_blnGerman Then
          strItem &= "Programmversion: " & strProgramVersion & vbNewLine
        Else
          strItem &= "Program version: " & strProgramVersion & vbNewLine
        End If
      End If
    End If

    ' The CLSID line appears only for add-ins, and it can appear even when the path is missing,
    ' because GetAddInProgramFile stores the CLSID before its second lookup.
    If objListItem.SubItems(5).Text = "" Then
      If strCLSID = "" Then
        If g_blnGerman Then
          strItem &= "CLSID: Nicht verfügbar" & vbNewLine
        Else
          strItem &= "CLSID: Not available" & vbNewLine
        End If
      Else
        strItem &= "CLSID: " & strCLSID & vbNewLine
      End If
    End If

    GetProgramInfo = strItem
  End Function

  '################################################################################
  Public Function GetProgramFile(ByVal objListItem As ListViewItem, ByRef strCLSID As String, ByRef strFileSize As String) As String
    '################################################################################
    Dim strProgramFile As String = ""
    Dim strFile As String = ""

    ' An empty column 5 marks an add-in, resolved through its class registration; otherwise the
    ' entry is resolved as an extension.
    If objListItem.SubItems(5).Text = "" Then
      strFile = GetAddInProgramFile(objListItem, strCLSID)
    Else
      strFile = GetECEProgramFile(objListItem)
    End If

    ' strFileSize is filled only when a path was found, and strCLSID only on the add-in branch;
    ' otherwise both keep the caller's values.
    If strFile <> "" Then
      strProgramFile = strFile
      strFileSize = GetFileSize(strFile)
    End If
    GetProgramFile = strProgramFile
  End Function

  '################################################################################
  Private Function GetAddInProgramFile(ByVal objListItem As ListViewItem, ByRef strCLSID As String) As String
    '################################################################################
    Dim objKey As Microsoft.Win32.RegistryKey = Nothing

    Try
      ' First lookup: the default value of the Clsid subkey under the name in column 4, in
      ' HKEY_CLASSES_ROOT, gives the class id.
      objKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(objListItem.SubItems(4).Text & "\Clsid", False)
    Catch ex As Exception
      Return ""
    End Try

    If objKey Is Nothing Then Return ""
    ' Set before the second lookup, so the caller sees the CLSID even if the path lookup fails.
    strCLSID = CStr(objKey.GetValue(""))
    objKey.Close()
    objKey = Nothing

    Try
      ' Second lookup: the default value of CLSID\<id>\InprocServer32 is returned as the file
      ' path; a failed open or a missing key returns "" at either step.
      objKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID\" & strCLSID & "\InprocServer32", False)
    Catch ex As Exception
      Return ""
    End Try

    If objKey Is Nothing Then Return ""

    GetAddInProgramFile = CStr(objKey.GetValue(""))
    objKey.Close()
    objKey = Nothing
  End Function

  '################################################################################
  Private Function GetECEProgramFile(ByVal objListItem As ListViewItem) As String
    '################################################################################
    Dim objKey As Microsoft.Win32.RegistryKey = Nothing
    Dim strValue As String = ""
    Dim strParts() As String
    Dim strRegistryKey As String = ""

    strRegistryKey = GetKey(objListItem, False)

    ' The hive follows the entry's color: red entries are read from HKEY_LOCAL_MACHINE, others
    ' from HKEY_CURRENT_USER when g_blnCurrentUser is True, and otherwise from HKEY_USERS.
    If objListItem.ForeColor = Color.Red Then
      Try
        objKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strRegistryKey, False)
      Catch ex As Exception
        Return ""
      End Try
    ElseIf g_blnCurrentUser Then
      Try
        objKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strRegistryKey, False)
      Catch ex As Exception
        Return ""
      End Try
    Else
      Try
        objKey = Microsoft.Win32.Registry.Users.OpenSubKey(strRegistryKey, False)
      Catch ex As Exception
        Return ""
      End Try
    End If

    If objKey Is Nothing Then Return ""

    ' The value named by column 4 is split on semicolons, and its second field is the file; for
    ' example, "a;C:\x.dll;b" yields C:\x.dll, while a value with no semicolon, or a missing
    ' value, gives a single field and so "".
    strParts = Split(CStr(objKey.GetValue(objListItem.SubItems(4).Text)), ";")
    objKey.Close()
    objKey = Nothing

    If strParts.Length > 1 Then
      Return strParts(1)
    Else
      Return ""
    End If
  End Function

  '################################################################################
  Private Sub OpenFile()
    '################################################################################

    If My.Computer.FileSystem.FileExists(m_strFile) Then
      Try
        ' Opens the report in Notepad; if the process cannot start, the exception message is
        ' shown.
        System.Diagnostics.Process.Start("notepad", m_strFile)
      Catch ex As Exception
        MsgBox(ex.Message, MsgBoxStyle.Critical)
      End Try
    Else
      ' Reached when the file was never written or has been deleted, for example after
      ' CreateTextList stopped early.
      If g_blnGerman Then
        MsgBox("Es wurde keine Datei ""Add-Ins.txt"" auf Ihrem Desktop gefunden", MsgBoxStyle.Critical, "Add-In-Liste öffnen")
      Else
        MsgBox("No file ""Add-Ins.txt"" was found on your desktop", MsgBoxStyle.Critical, "Open Add-In list")
      End If
    End If
  End Sub

End Module
