''' <summary>
''' Dialog that lists Add-Ins suggested for deletion, lets the user select them, view their
''' properties or registry branch, and delete them after a confirmation. Load adds seven columns,
''' hides five of them at width zero, and sets German or English texts depending on g_blnGerman. The
''' Delete button passes the current selection to DeleteKeys and sets m_blnDeleted. When the form
''' closes, ListAddIns runs only if that flag is set. Load sizes the columns from the item count at
''' that moment, so items added later do not change the widths.
''' </summary>
Public Class frmCleanUp

    'Flag, ob die Klasse gelöscht wurden
    Private m_blnDeleted As Boolean

    'Form aktiviert
    Private Sub frmCleanUp_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

    End Sub

    ''' <summary>
    ''' Only the first and last columns stay visible. The five in between are added so the list has
    ''' seven columns, but their width is set to zero.
    ''' </summary>
    Private Sub frmCleanUp_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim cLV1 As New System.Windows.Forms.ColumnHeader
        Dim cLV2 As New System.Windows.Forms.ColumnHeader
        Dim cLV4 As New System.Windows.Forms.ColumnHeader
        Dim cLV5 As New System.Windows.Forms.ColumnHeader
        Dim cLV6 As New System.Windows.Forms.ColumnHeader
        Dim cLV7 As New System.Windows.Forms.ColumnHeader
        Dim cLV8 As New System.Windows.Forms.ColumnHeader

        ' KeyPreview lets the form's KeyDown handler see Escape even while the ListView has focus.
        Me.KeyPreview = True

        'Comlumnheader setzen
        Me.ListView.Columns.Add(cLV1)
        Me.ListView.Columns.Add(cLV2)
        Me.ListView.Columns.Add(cLV4)
        Me.ListView.Columns.Add(cLV5)
        Me.ListView.Columns.Add(cLV6)
        Me.ListView.Columns.Add(cLV7)
        Me.ListView.Columns.Add(cLV8)

        'Breite der versteckten Spalten auf Null
        cLV2.Width = 0
        cLV4.Width = 0
        cLV5.Width = 0
        cLV6.Width = 0
        cLV7.Width = 0

        'Wenn mehr als 8 Einträge in der Liste Spalten verschmälern
        If Me.ListView.Items.Count > 8 Then
            ' With nine or more items the visible columns are 275 and 150 wide, 425 in total. With
            ' eight or fewer they are 290 and 165, 455 in total, so each column loses 15 pixels.
            cLV1.Width = 275
            cLV8.Width = 150
        Else
            cLV1.Width = 290
            cLV8.Width = 165
        End If

        ' g_blnGerman picks the language for the caption, label, tooltips and button texts. There
        ' is no third language branch.
        If g_blnGerman Then
            Me.Text = "Registrierung bereinigen"

            Me.LabelCleanUp.Text = "Zum Löschen vorgeschlagene Add-Ins:"

            Me.ToolStripButtonProperties.ToolTipText = "Eigenschaften anzeigen"
            Me.ToolStripButtonRegistry.ToolTipText = "Registrierungszweig öffnen"
            Me.ToolStripButtonAll.ToolTipText = "Alle auswählen"

            Me.ButtonDelete.Text = "Löschen"
            Me.ButtonCancel.Text = "Schließen"
        Else
            Me.Text = "Clean up registry"

            Me.LabelCleanUp.Text = "For deleting suggested Add-Ins:"

            Me.ToolStripButtonProperties.ToolTipText = "Show properties"
            Me.ToolStripButtonRegistry.ToolTipText = "Open registry"
            Me.ToolStripButtonAll.ToolTipText = "Select all"

            Me.ButtonDelete.Text = "Delete"
            Me.ButtonCancel.Text = "Close"
        End If
    End Sub

    Private Sub frmCleanUp_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Escape closes the form just like the Close button, so FormClosed still decides whether
        ' ListAddIns runs.
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    'Add-In Eigenschaften anzeigen
    Private Sub ToolStripButtonProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonProperties.Click
        ShowProperties(Me.ListView)
    End Sub

    'Registry anzeigen
    Private Sub ToolStripButtonRegistry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonRegistry.Click
        Open_Registry(Me.ListView)
    End Sub

    ''' <summary>
    ''' Toggles the selection. If not every item is selected, all items are selected; if every item
    ''' is selected, all are cleared. For example, with 3 of 5 selected, 3 &lt;&gt; 5 selects all
    ''' five, and a second click finds 5 = 5 and clears them. The shared g_blnDisableEvents flag
    ''' stays True for the whole loop and is reset afterwards.
    ''' </summary>
    Private Sub ToolStripButtonAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonAll.Click
        Dim i As Integer
        Dim Auswahl As ListView.SelectedListViewItemCollection = Nothing

        'Events disablen
        g_blnDisableEvents = True

        'Ausgewählte Item auflisten
        Auswahl = Me.ListView.SelectedItems

        'Focus auf ListView setzen
        Me.ListView.Focus()

        'Wenn es anzahl Markierungen  ungleich anzahl Items = Alle sind markiert Markierungen aufheben sonst markieren
        If Auswahl.Count <> Me.ListView.Items.Count Then
            'Alle ausgewählen
            For i = 0 To ListView.Items.Count - 1
                Me.ListView.Items(i).Selected = True
            Next
        Else
            'Keines Ausgewählt
            For i = 0 To ListView.Items.Count - 1
                Me.ListView.Items(i).Selected = False
            Next
        End If

        'Events wieder enablen
        g_blnDisableEvents = False
    End Sub

    'Löschen mit Kontrollstruktur
    Private Sub ButtonDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonDelete.Click
        ' Holds the MsgBox result, and only MsgBoxResult.No is tested. Any other result continues
        ' with the deletion.
        Dim Answer As Integer

        'Items in temporäres Array
        Dim Auswahl As ListView.SelectedListViewItemCollection

        'Liste der Ausgewählten In Array laden
        Auswahl = Me.ListView.SelectedItems

        'Wenn Null ausgewählt abbrechen
        If Auswahl.Count = 0 Then
            ' An empty selection shows a warning and leaves before any confirmation is asked, so
            ' DeleteKeys never gets an empty collection from this handler.
            If g_blnGerman Then
                MsgBox("Bitte markieren Sie zum Löschen von Add-Ins mindestens 1 Add-In.", MsgBoxStyle.Exclamation)
            Else
                MsgBox("Please select at least 1 Add-In to delete Add-Ins.", MsgBoxStyle.Exclamation)
            End If
            Exit Sub
        End If

        'Message-Box anzeigen
        If g_blnGerman Then
            ' The wording is singular for one selected item and plural otherwise. DefaultButton2
            ' makes No the default button, so pressing Enter cancels.
            If Auswahl.Count = 1 Then
                Answer = MsgBox("Markiertes Add-In jetzt wirklich löschen?", _
                    MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, _
                        "Löschen bestätigen")
            Else
                Answer = MsgBox("Markierte Add-Ins jetzt wirklich löschen?", _
                    MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, _
                        "Löschen bestätigen")
            End If
        Else
            If Auswahl.Count = 1 Then
                Answer = MsgBox("Do you really want to delete the selected Add-In now?", _
                    MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, _
                        "Confirm deleting")
            Else
                Answer = MsgBox("Do you really want to delete the selected Add-Ins now?", _
                    MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, _
                        "Confirm deleting")
            End If
        End If

        'Wenn nein, abbrechen
        If Answer = MsgBoxResult.No Then
            Exit Sub
        End If

        'Löschen starten
        DeleteKeys(Auswahl, True)
        ' Set after DeleteKeys returns and never reset, so one confirmed deletion is enough for
        ' the list to be refreshed when the form closes.
        m_blnDeleted = True

        'Wenn alle Klasse gelöscht wurden Dialog schliessen
        If Me.ListView.Items.Count = 0 Then
            ' The dialog closes itself only when no items are left in the ListView after
            ' DeleteKeys. Otherwise it stays open for further actions.
            Me.Close()
        End If
    End Sub

    'Abbrechen
    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        Me.Close()
    End Sub

    'Add-Ins List auflisten
    Private Sub frmCleanUp_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Closing by Escape, the Close button or the automatic close after deletion all go through
        ' here. ListAddIns is skipped when nothing was deleted.
        If m_blnDeleted Then
            ListAddIns()
        End If
    End Sub

    Private Sub frmCleanUp_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate

    End Sub

End Class
