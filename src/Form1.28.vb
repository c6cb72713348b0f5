' Saves, reopens, lists and deletes named copies of the lvMarkedForExport list under a registry
' key in HKEY_CURRENT_USER, with one subkey per list and numbered values holding
' "imagekey|text|tag". The context menu rebuilds its open, delete and save submenus from those
' subkey names each time it opens, and each click handler reads the list name back from the
' clicked item's text. A marked search item can be unpacked into the browse tab's search controls.
' The rest prepares a CSV import: the chosen file's first row becomes rows in
' lvCSVImportFieldMappings, and a menu built from captions maps each row to a target field. Option
' Compare Text makes every = and Select Case string test here case-insensitive, while
' String.Contains stays case-sensitive.
Option Compare Text

Imports iwhost
Imports System.Data.OleDb
Imports System.Xml.XPath
Imports System.IO
Imports System.Web.HttpUtility
Imports SharpCompress.Archive
Imports SharpCompress.Common
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography
Imports iw= IWInterfaces

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Asks for a name and stores every current item as a numbered value under a subkey of that
    ''' name, so three items give values "1", "2" and "3". An existing list of the same name is
    ''' replaced, and any error is swallowed.
    ''' </summary>
    Private Sub SaveNewList()
        Dim themarkedList As String = InputBox("Save Export List as : ")
        Dim markedExportKey As Microsoft.Win32.RegistryKey
        Dim Counter As Integer = 0

        Try
            ' InputBox returns an empty string on Cancel or with no input, so nothing is written
            ' in that case.
            If themarkedList <> "" Then
                markedExportKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export")
                ' Creates the parent key the first time any list is saved.
                If markedExportKey Is Nothing Then
                    markedExportKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\TorneFen\MisaTor\Marked for Export")
                End If
                markedExportKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export\" & themarkedList)
                ' Deleting before recreating drops old values; without it, saving three items over
                ' a five-item list would leave values "4" and "5" to reappear on load.
                If Not markedExportKey Is Nothing Then My.Computer.Registry.CurrentUser.DeleteSubKey("Software\TorneFen\MisaTor\Marked for Export\" & themarkedList)
                markedExportKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\TorneFen\MisaTor\Marked for Export\" & themarkedList)

                For Each li As ListViewItem In lvMarkedForExport.Items
                    Counter = Counter + 1
                    ' OpenMarkedList_Click splits this on "|" and reads the parts back by
                    ' position, so image "search", text "db=D1~x=F" and tag "17" are stored as
                    ' "search|db=D1~x=F|17".
                    markedExportKey.SetValue(Counter.ToString, li.ImageKey & "|" & li.Text & "|" & li.Tag)
                Next

                markedExportKey.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds all three submenus on every opening so they show lists saved or deleted since the
    ''' menu was last shown. The item text is the subkey name, which the handlers use as the list
    ''' name.
    ''' </summary>
    Private Sub ctmMarkedforExport_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ctmMarkedforExport.Opening
        Dim handler As EventHandler = AddressOf OpenMarkedList_Click
        Dim handlerSave As EventHandler = AddressOf SaveMarkedList_Click
        Dim handlerDelete As EventHandler = AddressOf DeleteMarkedList_Click
        Dim theReg As Microsoft.Win32.RegistryKey
        Dim theKeys() As String
        Dim theKey As String
        Dim aMenuItem As ToolStripItem

        Try
            OpenSavedListToolStripMenuItem.DropDownItems.Clear()
            theReg = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export")
            If Not theReg Is Nothing Then
                theKeys = theReg.GetSubKeyNames
                For Each theKey In theKeys
                    aMenuItem = OpenSavedListToolStripMenuItem.DropDown.Items.Add(theKey, Nothing, handler)
                Next
                theReg.Close()
            End If

            DeleteSavedListToolStripMenuItem.DropDownItems.Clear()
            theReg = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export")
            If Not theReg Is Nothing Then
                theKeys = theReg.GetSubKeyNames
                For Each theKey In theKeys
                    aMenuItem = DeleteSavedListToolStripMenuItem.DropDown.Items.Add(theKey, Nothing, handlerDelete)
                Next
                theReg.Close()
            End If

            SaveListToolStripMenuItem.DropDownItems.Clear()
            ' SaveMarkedList_Click tells this entry apart from a saved list only by comparing its
            ' text with this caption.
            SaveListToolStripMenuItem.DropDownItems.Add("Save as new list", Nothing, handlerSave)
            theReg = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export")
            If Not theReg Is Nothing Then
                theKeys = theReg.GetSubKeyNames
                For Each theKey In theKeys
                    aMenuItem = SaveListToolStripMenuItem.DropDown.Items.Add(theKey, Nothing, handlerSave)
                Next
            End If

            theReg.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Deletes the saved list named by the clicked item's text. The parent key is opened writable
    ''' because DeleteSubKey needs write access, and errors are swallowed.
    ''' </summary>
    Private Sub DeleteMarkedList_Click(sender As Object, e As EventArgs)
        Dim theReg As Microsoft.Win32.RegistryKey

        Try
            theReg = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export", True)
            If Not theReg Is Nothing Then
                theReg.DeleteSubKey(sender.text)
                theReg.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Replaces the current marked items with a saved list, in the order GetValueNames returns
    ''' them. The list is cleared only when the named subkey exists, and empty values are skipped.
    ''' </summary>
    Private Sub OpenMarkedList_Click(sender As Object, e As EventArgs)
        Dim theReg As Microsoft.Win32.RegistryKey
        Dim theKeys() As String
        Dim theKey As String
        Dim theListItem As ListViewItem
        Dim theData As String
        Dim theImage As String
        Dim theText As String
        Dim theFolderID As String

        Try
            theReg = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export\" + sender.text)
            If Not theReg Is Nothing Then
                lvMarkedForExport.Items.Clear()
                theKeys = theReg.GetValueNames
                For Each theKey In theKeys
                    theData = theReg.GetValue(theKey)
                    If theData <> "" Then
                        ' Part 0 is the image key, part 1 the item text and part 2 the folder id
                        ' stored in the Tag, matching the order in which SaveNewList joins them.
                        theImage = theData.Split("|")(0)
                        theText = theData.Split("|")(1)
                        theFolderID = theData.Split("|")(2)
                        theListItem = lvMarkedForExport.Items.Add(theText)
                        theListItem.Tag = theFolderID
                        theListItem.ImageKey = theImage
                    End If
                Next

                theReg.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The "Save as new list" entry goes to the name prompt. Any other entry overwrites that list
    ''' by name after a Yes answer, using the same delete-then-recreate steps as SaveNewList.
    ''' </summary>
    Private Sub SaveMarkedList_Click(sender As Object, e As EventArgs)
        Dim markedExportKey As Microsoft.Win32.RegistryKey
        Dim Counter As Integer = 0

        Try
            If sender.text = "Save as new list" Then
                SaveNewList()
            Else
                If MessageBox.Show("Overwrite existing saved list " + sender.text + "?", "Save export list", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                    markedExportKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export\" + sender.text)
                    If Not markedExportKey Is Nothing Then My.Computer.Registry.CurrentUser.DeleteSubKey("Software\TorneFen\MisaTor\Marked for Export\" + sender.text)
                    markedExportKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\TorneFen\MisaTor\Marked for Export\" + sender.text)

                    For Each li As ListViewItem In lvMarkedForExport.Items
                        Counter = Counter + 1
                        markedExportKey.SetValue(Counter.ToString, li.ImageKey & "|" & li.Text & "|" & li.Tag)
                    Next

                    markedExportKey.Close()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' A right-click selects the item under the pointer, so the Edit Search command acts on that
    ''' item. The command is enabled only for items whose image key is "search", compared without
    ''' regard to case.
    ''' </summary>
    Private Sub lvMarkedForExport_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lvMarkedForExport.MouseClick
        Dim markedListItem As ListViewItem

        If e.Button = Windows.Forms.MouseButtons.Right Then 'is it right mouse button
            markedListItem = lvMarkedForExport.GetItemAt(e.X, e.Y)
            If Not markedListItem Is Nothing Then
                markedListItem.Selected = True
                If markedListItem.ImageKey = "search" Then
                    EditSearchToolStripMenuItem.Enabled = True
                Else
                    EditSearchToolStripMenuItem.Enabled = False
                End If
            End If
        Else
            ' The item under the pointer is looked up on other clicks too, but nothing is done
            ' with it.
            markedListItem = lvMarkedForExport.GetItemAt(e.X, e.Y)
            If Not markedListItem Is Nothing Then

            End If
        End If
    End Sub
    ''' <summary>
    ''' Loads the selected search item back into the browse tab controls and then switches to that
    ''' tab.
    ''' </summary>
    Private Sub EditSearchToolStripMenuItem_Click(sender As Object, e As System.EventArgs) Handles EditSearchToolStripMenuItem.Click
        Dim markedListItem As ListViewItem
        Dim theSearch As String
        Dim theFields() As String
        Dim theSearchField As String
        Dim i As Integer
        Dim theIndex As Integer
        Dim aField As String
        Dim aSearchText As String

        theIndex = 0
        markedListItem = Nothing
        If lvMarkedForExport.SelectedItems.Count > 0 Then markedListItem = lvMarkedForExport.SelectedItems.Item(0)
        If Not markedListItem Is Nothing Then
            If markedListItem.ImageKey = "search" Then 'it's a search
                ' The controls are cleared first so values from an earlier search don't mix with
                ' the loaded one. Text without "~" leaves them cleared and the tab unchanged.
                cbxDatabases.Text = ""
                txtSearch.Text = ""
                cboSearchField1.Text = ""
                cboSearchField2.Text = ""
                cboSearchField3.Text = ""
                txtSearchField1.Text = ""
                txtSearchField2.Text = ""
                txtSearchField3.Text = ""
                txtCSVFile.Text = ""
                theSearch = markedListItem.Text
                ' Search text has the form key=value~key=value~... The first pair gives the
                ' database and the second fills txtCSVFile. Each later pair fills a search slot.
                ' For example, "db=D1~x=F~name_or_description=*memo*~custom1=A" gives database D1,
                ' file F, search text "memo", and slot 1 with the caption containing "(custom1)"
                ' and the value A. Text is only taken up to the next "=" in a pair, and a "~"
                ' inside a value starts a new pair.
                If theSearch.Contains("~") Then
                    theFields = theSearch.Split("~")
                    cbxDatabases.Text = theFields(0).Split("=")(1)
                    theSearchField = theFields(1).Split("=")(1)
                    txtCSVFile.Text = theSearchField
                    ' The first two pairs have already been used, and pairs without "=" are
                    ' skipped. Only the first three other fields fill slots; a fourth or later one
                    ' raises theIndex past 3 and is ignored.
                    For i = 2 To theFields.Length - 1
                        If Not theFields(i).Contains("=") Then Continue For
                        aField = theFields(i).Split("=")(0)
                        aSearchText = theFields(i).Split("=")(1)
                        Select Case aField
                            Case "name_or_description"
                                ' Asterisks are removed, so "*memo*" becomes "memo".
                                txtSearch.Text = aSearchText.Replace("*", "")
                            Case Else
                                theIndex = theIndex + 1
                                Select Case theIndex
                                    Case 1
                                        cboSearchField1.Text = GetCaption(cboSearchField1, aField)
                                        txtSearchField1.Text = aSearchText
                                    Case 2
                                        cboSearchField2.Text = GetCaption(cboSearchField2, aField)
                                        txtSearchField2.Text = aSearchText
                                    Case 3
                                        cboSearchField3.Text = GetCaption(cboSearchField3, aField)
                                        txtSearchField3.Text = aSearchText
                                End Select

                        End Select
                    Next
                    TabControl1.SelectedTab = TabBrowse
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the first combo item whose text contains the field id in parentheses, or "" if none
    ''' matches. For example, "custom1" matches "Client (custom1)", and the closing parenthesis
    ''' keeps it from matching "(custom10)". This match is case-sensitive.
    ''' </summary>
    Private Function GetCaption(ByVal cbx As ComboBox, ByVal searchfieldtext As String) As String
        GetCaption = ""

        For Each item In cbx.Items
            If item.ToString.Contains("(" & searchfieldtext & ")") Then
                GetCaption = item.ToString
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' Lets the user pick the import file, stores its path and reads its first row at once to build
    ''' the mapping rows.
    ''' </summary>
    Private Sub btnSelectCSVImportFile_Click(sender As Object, e As System.EventArgs) Handles btnSelectCSVImportFile.Click
        Dim dlg As OpenFileDialog

        dlg = New OpenFileDialog
        Try
            dlg.Title = "Select csv file with data to import"
            dlg.Filter = "All files (*.*)|*.*|All files (*.*)|*.*"
            dlg.FilterIndex = 2
            dlg.RestoreDirectory = True

            If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
                txtCSVImportFile.Text = dlg.FileName
                ReadCSVImportFile()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Reads only the first record of the file, which gives one mapping row per column. With
    ''' first-row field names checked, the header "Name,Date" gives rows "Name" and "Date";
    ''' unchecked, it gives rows "1" and "2".
    ''' </summary>
    Private Sub ReadCSVImportFile()
        Dim theParser As Microsoft.VisualBasic.FileIO.TextFieldParser
        Dim theFields() As String
        Dim aField As String
        Dim theDelimiter As String = ","

        Dim i As Integer = 0
        Dim theList As ListViewItem


        ' A missing file leaves the existing mapping rows and field choices as they were.
        If System.IO.File.Exists(txtCSVImportFile.Text) Then
            lvCSVImportFieldMappings.Items.Clear()
            cboFolderMetadataField.Items.Clear()
            WriteLog(bolLog, "Importing using CSV File " & txtCSVImportFile.Text)
            theParser = OpenCSVParser(txtCSVImportFile.Text)
            ' The delimiter is a comma unless cboDelimiterImport holds some text.
            If Not cboDelimiterImport.Text = "" Then
                theDelimiter = cboDelimiterImport.Text
            End If
            theParser.Delimiters = New String() {theDelimiter}
            theParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
            Try
                theFields = theParser.ReadFields()
            Finally
                ' Finally closes the parser even when ReadFields throws on a malformed line.
                theParser.Close()
            End Try
            ' ReadFields returns Nothing for an empty file, and the empty array then produces no
            ' rows.
            If theFields Is Nothing Then theFields = New String() {}
            If chkFirstRowFieldNames.Checked = True Then
                For Each aField In theFields
                    theList = lvCSVImportFieldMappings.Items.Add(aField)
                    ' Each row gets three empty columns, so SubItems(1) to SubItems(3) exist for
                    ' AssigniManageField_Click and the clear command.
                    theList.SubItems.Add("")
                    theList.SubItems.Add("")
                    theList.SubItems.Add("")
                    cboFolderMetadataField.Items.Add(aField)
                Next
            Else
                For Each aField In theFields
                    i = i + 1
                    theList = lvCSVImportFieldMappings.Items.Add(i.ToString)
                    theList.SubItems.Add("")
                    theList.SubItems.Add("")
                    theList.SubItems.Add("")
                    cboFolderMetadataField.Items.Add(i.ToString)
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Re-reading the file switches row labels between header names and column numbers.
    ''' </summary>
    Private Sub chkFirstRowFieldNames_CheckStateChanged(sender As Object, e As System.EventArgs) Handles chkFirstRowFieldNames.CheckStateChanged
        ReadCSVImportFile()
    End Sub
    ''' <summary>
    ''' Builds the field-mapping menu. Each item's text is the shown label and its Tag is the field
    ''' id, which AssigniManageField_Click copies into the row.
    ''' </summary>
    Private Sub GetiManageFieldNamesForImportCSVMenu()
        Dim handler As System.EventHandler = AddressOf AssigniManageField_Click
        Dim item As ToolStripItem

        Try
            IManageFieldToolStripMenuItem.DropDownItems.Clear()

            '<PATHANDFILENAME>, <PATH>, <FILENAME>

            item = IManageFieldToolStripMenuItem.DropDown.Items.Add("<SKIP>", Nothing, handler)
            item.Tag = "<SKIP>"

            item = IManageFieldToolStripMenuItem.DropDown.Items.Add("<PATHANDFILENAME>", Nothing, handler)
            item.Tag = "<PATHANDFILENAME>"

            item = IManageFieldToolStripMenuItem.DropDown.Items.Add("<FILENAME>", Nothing, handler)
            item.Tag = "<FILENAME>"

            item = IManageFieldToolStripMenuItem.DropDown.Items.Add("<PATH>", Nothing, handler)
            item.Tag = "<PATH>"

            For Each aField In captions
                ' Only captions for the current locale are offered, and each entry is read by its
                ' "locale", "id" and "label" keys.
                If aField("locale") = locale Then
                    Dim isOK As Boolean
                    Dim theID As Object = aField("id")

                    ' Option Compare Text makes these id comparisons case-insensitive.
                    isOK = theID = "name" OrElse theID = "database" OrElse theID = "author" OrElse theID = "operator" OrElse theID = "last_user" OrElse theID = "type" OrElse theID = "class" OrElse theID = "subclass" OrElse _
                                theID = "custom1" OrElse theID = "custom2" OrElse theID = "custom3" OrElse theID = "custom4" OrElse theID = "custom5" OrElse theID = "custom6" OrElse theID = "custom7" OrElse theID = "custom8" OrElse theID = "custom9" OrElse theID = "custom10" OrElse _
                                theID = "custom11" OrElse theID = "custom12" OrElse theID = "custom13" OrElse theID = "custom14" OrElse theID = "custom15" OrElse theID = "custom16" OrElse theID = "custom17" OrElse theID = "custom18" OrElse theID = "custom19" OrElse theID = "custom20" OrElse _
                                theID = "custom21" OrElse theID = "custom22" OrElse theID = "custom23" OrElse theID = "custom24" OrElse theID = "custom25" OrElse theID = "custom26" OrElse theID = "custom27" OrElse theID = "custom28" OrElse theID = "custom29" OrElse theID = "custom30" OrElse theID = "comments"

                    If isOK Then
                        item = IManageFieldToolStripMenuItem.DropDown.Items.Add(aField("label"), Nothing, handler)
                        item.Tag = aField("id")
                    Else
                        ' The two date fields are offered only while a supervised import is
                        ' checked.
                        isOK = theID = "editdate" OrElse theID = "createdate"
                        If isOK Then
                            If chkSupervisedImport.Checked Then
                                item = IManageFieldToolStripMenuItem.DropDown.Items.Add(CStr(aField("label")), Nothing, handler)
                                item.Tag = aField("id")
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Maps the selected row to the clicked field: column 1 gets the label, the Tag gets the field
    ''' id, and columns 2 and 3 are blanked. It relies on the four columns that ReadCSVImportFile
    ''' creates, and errors are swallowed.
    ''' </summary>
    Private Sub AssigniManageField_Click(sender As Object, e As EventArgs)
        Dim markedListItem As ListViewItem
        Dim aSubItem As ListViewItem.ListViewSubItem
        Dim theField As String = ""

        Try
            If lvCSVImportFieldMappings.SelectedItems.Count > 0 Then
                markedListItem = lvCSVImportFieldMappings.SelectedItems.Item(0)
                theField = markedListItem.Text
                aSubItem = markedListItem.SubItems(1)
                aSubItem.Text = sender.text
                markedListItem.Tag = sender.tag
                aSubItem = markedListItem.SubItems(2)
                aSubItem.Text = ""
                aSubItem = markedListItem.SubItems(3)
                aSubItem.Text = ""
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Removes the mapping from the selected row. The branch taken depends on how many columns the
    ''' row has, and each branch blanks the mapping text and resets the Tag; rows built by
    ''' ReadCSVImportFile have four.
    ''' </summary>
    Private Sub ClearMappingToolStripMenuItem_Click(sender As Object, e As System.EventArgs) Handles ClearMappingToolStripMenuItem.Click
        Dim markedListItem As ListViewItem
        Dim aSubItem As ListViewItem.ListViewSubItem

        Try
            If lvCSVImportFieldMappings.SelectedItems.Count > 0 Then
                markedListItem = lvCSVImportFieldMappings.SelectedItems.Item(0)
                Select Case markedListItem.SubItems.Count
                    Case 1, 2
                        aSubItem = markedListItem.SubItems(1)
                        aSubItem.Text = ""
                        markedListItem.Tag = sender.tag
                        aSubItem = markedListItem.SubItems.Add("")
                    Case 3
                        aSubItem = markedListItem.SubItems(1)
                        aSubItem.Text = ""
                        markedListItem.Tag = ""
                        aSubItem = markedListItem.SubItems(2)
                        aSubItem.Text = ""
                    Case 4
                        aSubItem = markedListItem.SubItems(1)
                        aSubItem.Text = ""
                        markedListItem.Tag = ""
                        aSubItem = markedListItem.SubItems(2)
                        aSubItem.Text = ""
                        aSubItem = markedListItem.SubItems(3)
                        aSubItem.Text = ""
                End Select
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The menu is rebuilt on every opening so the date fields follow the current supervised-import
    ''' setting. Version importing is enabled only when that setting is checked.
    ''' </summary>
    Private Sub ctmImportCSVFieldMappings_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ctmImportCSVFieldMappings.Opening
        GetiManageFieldNamesForImportCSVMenu()
        If chkSupervisedImport.Checked = True Then
            VersionImportingToolStripMenuItem.Enabled = True
        Else
            VersionImportingToolStripMenuItem.Enabled = False
        End If
    End Sub

End Class
