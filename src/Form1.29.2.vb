' Manages the form's saved export lists, restores a saved search into the search fields, and
' builds the column mapping used for CSV import. Saved lists are per-user registry subkeys whose
' values are "imageKey|text|tag" strings: opening a list rebuilds the marked-for-export list view,
' and saving writes the items back under counters starting at 1. A saved search's text is a
' comma-separated set of name=value terms, which is parsed back into the database, CSV file and up
' to three field boxes. CSV import reads only the file's first row and makes one mapping row per
' column with three empty subitems: target field, default value, and identifier marker.
' Context-menu handlers fill those subitems, and the field menu is rebuilt each time it opens.
Option Compare Text

Imports System.ComponentModel
Imports iwhost
Imports IWInterfaces
Imports Microsoft.VisualBasic.FileIO
Imports iwto.Module1

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The clicked menu item's text is the list name and the subkey under the marked-for-export
    ''' key. A missing subkey leaves the list view untouched. Each non-empty value is split on "|"
    ''' into image key, display text and tag, so "search|database=DB1|7" gives item text
    ''' "database=DB1", ImageKey "search" and Tag "7". A value with fewer than three parts throws,
    ''' and the empty Catch then stops loading with only the earlier items added.
    ''' </summary>
    Private Sub OpenMarkedList_Click(sender As Object, e As EventArgs)
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            Dim regvalname As String
            Dim regvalue As String
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export\" + sender.text)
            If Not regKey Is Nothing Then

                lvMarkedForExport.Items.Clear()
                Dim idTypeLibID As String
                Dim idType As String
                Dim idLibID As String
                Dim item As ListViewItem
                For Each regvalname In regKey.GetValueNames
                    regvalue = regKey.GetValue(regvalname)
                    If regvalue <> "" Then
                        idTypeLibID = regvalue.Split("|")(0)
                        idType = regvalue.Split("|")(1)
                        idLibID = regvalue.Split("|")(2)
                        item = lvMarkedForExport.Items.Add(idType)
                        item.Tag = idLibID
                        item.ImageKey = idTypeLibID
                    End If
                Next
                regKey.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SaveMarkedList_Click(sender As Object, e As EventArgs)
        Try
            ' Under Option Compare Text this match ignores case. Any other item text is taken as
            ' an existing list name.
            If sender.text = "Save as new list" Then
                SaveNewList()
            Else
                If MessageBox.Show("Overwrite existing saved list " + sender.text + "?", "Save export list", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then

                    Dim regKey As Microsoft.Win32.RegistryKey
                    regKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export\" + sender.text)
                    ' The key is closed before it is deleted. Deleting the whole subkey ensures
                    ' that saving a shorter list leaves no stale higher-numbered values behind.
                    If Not regKey Is Nothing Then
                        regKey.Close()
                        'delete existing key
                        My.Computer.Registry.CurrentUser.DeleteSubKey("Software\TorneFen\MisaTor\Marked for Export\" + sender.text)
                    End If
                    regKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\TorneFen\MisaTor\Marked for Export\" + sender.text)
                    Dim clickeditem As ListViewItem
                    Dim itemcount As Integer = 0
                    For Each clickeditem In Me.lvMarkedForExport.Items
                        ' Value names are counters "1", "2" and so on. The data uses the same
                        ' ImageKey|Text|Tag order that OpenMarkedList_Click splits. The & operator
                        ' turns a Nothing Tag into an empty string.
                        itemcount = itemcount + 1
                        regKey.SetValue(itemcount.ToString, clickeditem.ImageKey + "|" + clickeditem.Text + "|" & clickeditem.Tag)
                    Next
                    regKey.Close()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A right-click selects the item under the pointer so the context menu acts on it. It also
    ''' enables search editing only for items whose image key is "search". A left click has no
    ''' effect.
    ''' </summary>
    Private Sub lvMarkedForExport_MouseClick(sender As Object, e As MouseEventArgs) Handles lvMarkedForExport.MouseClick
        Dim item As ListViewItem
        If e.Button = Windows.Forms.MouseButtons.Right Then
            item = lvMarkedForExport.GetItemAt(e.X, e.Y)
            If Not item Is Nothing Then
                item.Selected = True
                If item.ImageKey = "search" Then
                    EditSearchToolStripMenuItem.Enabled = True
                Else
                    EditSearchToolStripMenuItem.Enabled = False
                End If
            End If
        Else
            item = lvMarkedForExport.GetItemAt(e.X, e.Y)
            If Not item Is Nothing Then
            End If
        End If
    End Sub

    Private Sub EditSearchToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EditSearchToolStripMenuItem.Click
        'repopulate the search fields
        Dim item As ListViewItem
        ' When nothing is selected, item stays Nothing and the whole method does nothing.
        If lvMarkedForExport.SelectedItems.Count > 0 Then item = lvMarkedForExport.SelectedItems(0)
        Dim idx As Integer = 0
        Dim termIndex As Integer
        If Not item Is Nothing Then
            If item.ImageKey = "search" Then
                'initiliase
                cbxDatabases.Text = ""
                txtSearch.Text = "" 'search all fields
                cboSearchField1.Text = ""
                cboSearchField2.Text = ""
                cboSearchField3.Text = ""
                txtSearchField1.Text = ""
                txtSearchField2.Text = ""
                txtSearchField3.Text = ""
                txtCSVFile.Text = ""

                Dim search As String = item.Text
                ' Text without a comma is ignored. The first term holds the database, the second
                ' the CSV file, and the rest are fieldname=value pairs. For example,
                ' "database=DB1,file=out.csv,name_or_description=*abc*,author=JS" sets the
                ' database to DB1, the file to out.csv, the general search to "abc" (asterisks
                ' stripped), and field 1 to the "(author)" caption with the value JS.
                If search.Contains(",") Then
                    Dim terms() As String = search.Split(",")
                    cbxDatabases.Text = TermValue(terms(0))
                    Dim savedFileName As String = TermValue(terms(1))
                    txtCSVFile.Text = savedFileName

                    Dim fieldname As String
                    Dim fieldvalue As String

                    ' idx counts only the specific-field terms. A fourth or later such term
                    ' matches no Case and is dropped.
                    For termIndex = 2 To terms.Length - 1
                        fieldname = terms(termIndex).Split("=")(0)
                        fieldvalue = TermValue(terms(termIndex))

                        Select Case fieldname
                            Case "name_or_description"
                                Me.txtSearch.Text = fieldvalue.Replace("*", "")
                            Case Else
                                idx = idx + 1
                                Select Case idx
                                    Case 1
                                        Me.cboSearchField1.Text = GetCaption(Me.cboSearchField1, fieldname)
                                        Me.txtSearchField1.Text = fieldvalue
                                    Case 2
                                        Me.cboSearchField2.Text = GetCaption(Me.cboSearchField2, fieldname)
                                        Me.txtSearchField2.Text = fieldvalue
                                    Case 3
                                        Me.cboSearchField3.Text = GetCaption(Me.cboSearchField3, fieldname)
                                        Me.txtSearchField3.Text = fieldvalue
                                End Select
                        End Select
                    Next
                    ' Switches to the browse tab so the restored search is visible.
                    Me.TabControl1.SelectedTab = TabBrowse
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns the first combo entry whose text contains "(fieldname)", for example "Author
    ''' (author)" for "author". It returns "" when no entry matches, which blanks the combo.
    ''' String.Contains stays case-sensitive even under Option Compare Text.
    ''' </summary>
    Private Function GetCaption(cbx As ComboBox, searchfieldtext As String) As String
        Dim caption As String = ""
        For Each thing In cbx.Items
            If thing.ToString.Contains("(" & searchfieldtext & ")") Then
                caption = thing.ToString
                Exit For
            End If
        Next
        Return caption
    End Function

    ''' <summary>
    ''' Returns the text between the first and second "=". For example, "a=b=c" gives "b", and a
    ''' term with no "=" gives "".
    ''' </summary>
    Private Function TermValue(term As String) As String
        Dim parts() As String = term.Split("=")
        If parts.Length > 1 Then Return parts(1)
        Return ""
    End Function

    Private Sub btnSelectCSVImportFile_Click(sender As Object, e As EventArgs) Handles btnSelectCSVImportFile.Click
        Dim openFileDialog1 As New OpenFileDialog()
        Try
            openFileDialog1.Title = "Select csv file with data to import"
            ' FilterIndex is 1-based, so index 2 selects the second of the two identical filter
            ' entries. Any exception from the dialog or the file read is silently ignored.
            openFileDialog1.Filter = "All files (*.*)|*.*|All files (*.*)|*.*"
            openFileDialog1.FilterIndex = 2
            openFileDialog1.RestoreDirectory = True

            If openFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then


                Me.txtCSVImportFile.Text = openFileDialog1.FileName 'path to file name
                ReadCSVImportFile()

            End If
        Catch Ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing if the path does not exist. Otherwise it clears both the mapping list and the
    ''' folder metadata combo before reading.
    ''' </summary>
    Private Sub ReadCSVImportFile()
        Dim itemx As ListViewItem
        Dim index As Integer = 0
        Dim fieldDelimiter As String = ","

        If System.IO.File.Exists(Me.txtCSVImportFile.Text) Then
            Me.lvCSVImportFieldMappings.Items.Clear()
            Me.cboFolderMetadataField.Items.Clear()
            WriteLog(bolLog, "Importing using CSV File " + Me.txtCSVImportFile.Text)
            Using saveList As New Microsoft.VisualBasic.FileIO.TextFieldParser(Me.txtCSVImportFile.Text, System.Text.Encoding.UTF8)
            Dim currentRow As String()
            ' A non-empty delimiter box overrides the default comma, so ";" splits on semicolons.
            If Not Me.cboDelimiterImport.Text = "" Then
                fieldDelimiter = Me.cboDelimiterImport.Text
            End If
            saveList.Delimiters = New String() {fieldDelimiter}
            saveList.TextFieldType = FieldType.Delimited
            currentRow = saveList.ReadFields
            ' When the file is empty, ReadFields returns Nothing, and both lists stay cleared.
            ' Exit Sub inside Using still disposes the parser.
            If currentRow Is Nothing Then Exit Sub
            ' Row labels are either the header names or 1-based column numbers. For example, three
            ' columns with the box unchecked give "1", "2" and "3". The three empty subitems hold
            ' the target field, the default value and the identifier marker, in the positions the
            ' menu handlers below write to.
            If Me.chkFirstRowFieldNames.Checked Then
                'use fieldnames from first line in itemx
                For Each itemz In currentRow
                    itemx = Me.lvCSVImportFieldMappings.Items.Add(itemz)

                    itemx.SubItems.Add("")
                    itemx.SubItems.Add("")
                    itemx.SubItems.Add("")

                    Me.cboFolderMetadataField.Items.Add(itemz)
                Next
            Else
                'use field index value 1, 2, 3 ...
                For Each itemz In currentRow
                    index = index + 1
                    itemx = Me.lvCSVImportFieldMappings.Items.Add(index.ToString)

                    itemx.SubItems.Add("")
                    itemx.SubItems.Add("")
                    itemx.SubItems.Add("")

                    Me.cboFolderMetadataField.Items.Add(index.ToString)
                Next
            End If
            End Using
        End If
    End Sub

    Private Sub chkFirstRowFieldNames_CheckStateChanged(sender As Object, e As EventArgs) Handles chkFirstRowFieldNames.CheckStateChanged
        ' Re-reading swaps the labels between header names and numbers. It also discards any
        ' mappings already assigned.
        ReadCSVImportFile()
    End Sub

    ''' <summary>
    ''' The drop-down is cleared first so that rebuilding it on each menu opening does not duplicate
    ''' entries. Four bracketed pseudo-fields come first, then labels for the current locale. Each
    ''' entry's Tag carries the field id that the click handler stores on the mapping row.
    ''' </summary>
    Private Sub GetiManageFieldNamesForImportCSVMenu()
        Dim handler As EventHandler
        handler = New EventHandler(AddressOf AssigniManageField_Click)
        Dim item As ToolStripItem
        Try
            IManageFieldToolStripMenuItem.DropDownItems.Clear()

            item = IManageFieldToolStripMenuItem.DropDown.Items.Add("<SKIP>", Nothing, handler)
            item.Tag = "<SKIP>"

            item = IManageFieldToolStripMenuItem.DropDown.Items.Add("<PATHANDFILENAME>", Nothing, handler)
            item.Tag = "<PATHANDFILENAME>"

            item = IManageFieldToolStripMenuItem.DropDown.Items.Add("<FILENAME>", Nothing, handler)
            item.Tag = "<FILENAME>"

            item = IManageFieldToolStripMenuItem.DropDown.Items.Add("<PATH>", Nothing, handler)
            item.Tag = "<PATH>"

            For Each itemx In captions
                If itemx("locale") = Me.locale Then
                    Dim fieldId = itemx("id")
                    ' Only this fixed set of field ids is offered for ordinary import.
                    Dim bolx As Boolean = fieldId = "name" OrElse fieldId = "database" OrElse fieldId = "author" OrElse fieldId = "operator" OrElse fieldId = "last_user" OrElse fieldId = "type" OrElse fieldId = "class" OrElse fieldId = "subclass" OrElse
                fieldId = "custom1" OrElse fieldId = "custom2" OrElse fieldId = "custom3" OrElse fieldId = "custom4" OrElse fieldId = "custom5" OrElse fieldId = "custom6" OrElse
                fieldId = "custom7" OrElse fieldId = "custom8" OrElse fieldId = "custom9" OrElse fieldId = "custom10" OrElse fieldId = "custom11" OrElse fieldId = "custom12" OrElse
                fieldId = "custom13" OrElse fieldId = "custom14" OrElse fieldId = "custom15" OrElse fieldId = "custom16" OrElse fieldId = "custom17" OrElse fieldId = "custom18" OrElse
                fieldId = "custom19" OrElse fieldId = "custom20" OrElse fieldId = "custom21" OrElse fieldId = "custom22" OrElse fieldId = "custom23" OrElse fieldId = "custom24" OrElse
                fieldId = "custom25" OrElse fieldId = "custom26" OrElse fieldId = "custom27" OrElse fieldId = "custom28" OrElse fieldId = "custom29" OrElse fieldId = "custom30" OrElse fieldId = "comments"

                    If bolx Then
                        item = IManageFieldToolStripMenuItem.DropDown.Items.Add(itemx("label"), Nothing, handler)
                        item.Tag = itemx("id")
                    Else 'restrict createdate and editdate fields to supervised import
                        ' The edit and create date fields are offered only when supervised import
                        ' is checked at the moment the menu opens.
                        bolx = fieldId = "editdate" OrElse fieldId = "createdate"
                        If bolx Then
                            If Me.chkSupervisedImport.Checked Then
                                item = IManageFieldToolStripMenuItem.DropDown.Items.Add(itemx("label"), Nothing, handler)
                                item.Tag = itemx("id")
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copies the clicked menu entry's label into subitem 1 and its tag into the row's Tag. The
    ''' default value and identifier marker are then reset because they belonged to the previous
    ''' mapping. This needs a row with four subitems, as ReadCSVImportFile creates.
    ''' </summary>
    Private Sub AssigniManageField_Click(sender As Object, e As EventArgs)
        Dim item As ListViewItem
        Dim itemfield As String = ""
        Try
            Dim subitem As System.Windows.Forms.ListViewItem.ListViewSubItem
            If Me.lvCSVImportFieldMappings.SelectedItems.Count > 0 Then
                item = Me.lvCSVImportFieldMappings.SelectedItems(0)
                itemfield = item.Text
                subitem = item.SubItems(1)
                subitem.Text = sender.text
                item.Tag = sender.tag

                'clear any default value
                subitem = item.SubItems(2)
                subitem.Text = ""

                'clear unique and version identifiers
                subitem = item.SubItems(3)
                subitem.Text = ""
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub ClearMappingToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClearMappingToolStripMenuItem.Click
        Try
            Dim item As ListViewItem
            Dim subitem As System.Windows.Forms.ListViewItem.ListViewSubItem

            If Me.lvCSVImportFieldMappings.SelectedItems.Count > 0 Then
                item = Me.lvCSVImportFieldMappings.SelectedItems(0)
                ' Rows with two subitems have their mapping text cleared, take their Tag from the
                ' clicked menu item, and gain a third column. Rows with three or four subitems
                ' have every mapping column blanked and the Tag emptied.
                Select Case item.SubItems.Count
                    Case 1, 2
                        subitem = item.SubItems(1)
                        subitem.Text = ""
                        item.Tag = sender.tag
                        subitem = item.SubItems.Add("")
                    Case 3
                        'clear the iManage field mapping
                        subitem = item.SubItems(1)
                        subitem.Text = ""
                        item.Tag = ""
                        'clear any default value
                        subitem = item.SubItems(2)
                        subitem.Text = ""
                    Case 4
                        'clear the iManage field mapping
                        subitem = item.SubItems(1)
                        subitem.Text = ""
                        item.Tag = ""
                        'clear any default value
                        subitem = item.SubItems(2)
                        subitem.Text = ""
                        'clear unique and version identifiers
                        subitem = item.SubItems(3)
                        subitem.Text = ""
                End Select
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ctmImportCSVFieldMappings_Opening(sender As Object, e As CancelEventArgs) Handles ctmImportCSVFieldMappings.Opening
        GetiManageFieldNamesForImportCSVMenu()
        ' Version import markers are offered only for supervised import. The field menu is rebuilt
        ' first so that it reflects the checkbox state at opening time.
        If Me.chkSupervisedImport.Checked Then
            VersionImportingToolStripMenuItem.Enabled = True
        Else
            VersionImportingToolStripMenuItem.Enabled = False
        End If
    End Sub

    Private Sub SetUniqueIdentifierFieldToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetUniqueIdentifierFieldToolStripMenuItem.Click
        Try
            Dim item As ListViewItem
            If Me.lvCSVImportFieldMappings.SelectedItems.Count > 0 Then
                ' Every row is padded to four subitems so that index 3 exists. Any existing "ID"
                ' marker is then removed, so at most one row carries it. For example, if row A has
                ' "ID" and row B is selected, A is blanked and B becomes "ID". Marking a row that
                ' holds "Version" replaces that marker.
                For Each item In Me.lvCSVImportFieldMappings.Items
                    Do While item.SubItems.Count < 4
                        item.SubItems.Add("")
                    Loop
                    If item.SubItems(3).Text = "ID" Then
                        item.SubItems(3).Text = ""
                    End If
                Next
                item = Me.lvCSVImportFieldMappings.SelectedItems(0)
                item.SubItems(3).Text = "ID"
                item.SubItems(3).Tag = "ID"
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SetVersionFieldToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetVersionFieldToolStripMenuItem.Click
        Try
            Dim item As ListViewItem
            If Me.lvCSVImportFieldMappings.SelectedItems.Count > 0 Then
                ' Works like the unique identifier setter: at most one row keeps the "Version"
                ' marker, and it can overwrite an "ID" marker on the selected row.
                For Each item In Me.lvCSVImportFieldMappings.Items
                    Do While item.SubItems.Count < 4
                        item.SubItems.Add("")
                    Loop
                    If item.SubItems(3).Text = "Version" Then
                        item.SubItems(3).Text = ""
                    End If
                Next
                item = Me.lvCSVImportFieldMappings.SelectedItems(0)
                item.SubItems(3).Text = "Version"
                item.SubItems(3).Tag = "Version"
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SetDefaultValueToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetDefaultValueToolStripMenuItem.Click
        Try
            Dim itemz As ListViewItem
            Dim defValue As String = ""
            Dim subitem As System.Windows.Forms.ListViewItem.ListViewSubItem

            If Me.lvCSVImportFieldMappings.SelectedItems.Count > 0 Then
                itemz = Me.lvCSVImportFieldMappings.SelectedItems(0)
                subitem = itemz.SubItems(2)
                ' The prompt is prefilled with the current default. Cancel returns an empty
                ' string, which clears the default. The value is kept in both Text and Tag.
                defValue = InputBox("Enter default value: ", ,
                    subitem.Text)
                subitem.Text = defValue
                subitem.Tag = defValue

            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
