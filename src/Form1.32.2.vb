' Imports rows of a delimited (CSV) file into workspaces and folders on a document server through
' REST calls, and drives the CSV import tab that configures this. The AddCSVToProfile pair
' validates per-row metadata into a profile dictionary. FindWorkspace queries for a workspace
' matching the checked field mappings. CSVImportDoc resolves or creates the destination folder
' chain, then imports the file with up to ten attempts, caching the last resolved folder in
' csvimportwsid, csvimportfolderpath and csvimportfolder so that rows sharing a destination reuse
' it. Option Compare Text makes every =, <> and Select Case string comparison here
' case-insensitive, while String and List methods such as Contains and Replace keep their own
' case-sensitive comparison.
Option Compare Text

Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Security
Imports System.Security.Permissions
Imports Microsoft.VisualBasic.FileIO
Imports System.Web.Script.Serialization
Imports System.Math
Imports Microsoft.WindowsAPICodePack.Shell
Imports System.Threading
Imports System.IO
Imports System.Web
Imports System.Text
Imports System.Runtime.Serialization.Formatters.Binary
Imports IManage
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Data.Odbc
Imports System.IO.Compression
Imports IWInterfaces
Imports System.Diagnostics.Eventing

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each ListOfFolderVariables entry pairs a placeholder token (element 0) with a key into ws
    ''' (element 1), and every occurrence of the token is replaced by CStr of that ws value. For
    ''' example, with an entry of {"%01", "custom1"} and ws("custom1") = "ABC", the path
    ''' "Clients\%01" becomes "Clients\ABC". Contains and Replace are case-sensitive despite Option
    ''' Compare Text, and later entries see the text produced by earlier replacements.
    ''' </summary>
    Private Function CheckForVariablesInFolderPath(sFolderPath As String, ws As Object) As String
        Dim sNewFolderPath As String = sFolderPath
        For Each ListOfVars As List(Of String) In ListOfFolderVariables
            If sNewFolderPath.Contains(ListOfVars(0)) Then
                sNewFolderPath = sNewFolderPath.Replace(ListOfVars(0), CStr(ws(ListOfVars(1))))
            End If
        Next
        Return sNewFolderPath
    End Function
    ''' <summary>
    ''' Adds the CSV value for a custom field only when ValidateCustom accepts it in db. Otherwise
    ''' it falls back to defaultvalue, but only if that default also validates. An empty value adds
    ''' nothing, even when a default exists. The invalid-value warning appears only in test mode
    ''' (bolTest), but the "Using default value" line is shown in every mode. Dictionary.Add throws
    ''' on a key already present; that lands in the Catch, which reports it and leaves the profile
    ''' unchanged.
    ''' </summary>
    Private Sub AddCSVToProfile(ByVal bolTest As Boolean, ByVal customfield As String, ByVal value As String, ByVal defaultvalue As String, ByRef newdocprofile As Dictionary(Of String, String), ByVal db As String)
        Try
            If value <> "" Then
                If ValidateCustom(customfield, value, db, "") Then
                    newdocprofile.Add(customfield, value)
                Else
                    If bolTest Then
                        Dim lvItem As System.Windows.Forms.ListViewItem
                        lvItem = lvProgress.Items.Add(customfield & " value " & value & " is invalid in database " & db)
                        lvItem.ForeColor = Color.Red
                        WriteLog(bolLog, "METADATA WARNING: " & customfield & " value " & value & " is invalid in database " & db)
                    End If

                    If defaultvalue <> "" Then
                        If ValidateCustom(customfield, defaultvalue, db, "") Then
                            Dim lvItem As System.Windows.Forms.ListViewItem
                            lvItem = lvProgress.Items.Add("Using default value " & defaultvalue)
                            lvItem.ForeColor = Color.Red
                            newdocprofile.Add(customfield, defaultvalue)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Dim ErrLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in AddCSVToProfile: Line number " & ErrLine & " : " & ex.Message)
            Dim item As System.Windows.Forms.ListViewItem
            item = lvProgress.Items.Add(ex.Message)
            item.ForeColor = Color.Red
            item.EnsureVisible()
            Dim mynode As TreeNode = WriteException("Error in AddCSVToProfile routine")
            WriteException(ex.Message, mynode)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as AddCSVToProfile, except that validation is checked against a parent value: the
    ''' CSV value is checked with parentvalue and the default with parentdefaultvalue. No list
    ''' message is shown when the default is used.
    ''' </summary>
    Private Sub AddCSVToProfileParentChild(ByVal bolTest As Boolean, ByVal customfield As String, ByVal value As String, ByVal defaultvalue As String, ByVal parentvalue As String, ByVal parentdefaultvalue As String, ByRef newdocprofile As Dictionary(Of String, String), ByVal db As String)
        Try
            If value <> "" Then
                If ValidateCustom(customfield, value, db, parentvalue) Then
                    newdocprofile.Add(customfield, value)
                Else
                    If bolTest Then
                        Dim lvItem As System.Windows.Forms.ListViewItem
                        lvItem = lvProgress.Items.Add(customfield & " value " & value & ", parent " & parentvalue & " is invalid in database " & db)
                        lvItem.ForeColor = Color.Red
                        WriteLog(bolLog, "METADATA WARNING: " & customfield & " value " & value & ", parent " & parentvalue & " is invalid in database " & db)
                    End If
                    If defaultvalue <> "" Then
                        If ValidateCustom(customfield, defaultvalue, db, parentdefaultvalue) Then
                            newdocprofile.Add(customfield, defaultvalue)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Dim ErrLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in AddCSVToProfileParentChild: Line number " & ErrLine & " : " & ex.Message)
            Dim item As System.Windows.Forms.ListViewItem
            item = lvProgress.Items.Add(ex.Message)
            item.ForeColor = Color.Red
            item.EnsureVisible()
            Dim mynode As TreeNode = WriteException("Error in AddCSVToProfileParentChild routine")
            WriteException(ex.Message, mynode)
        End Try
    End Sub

    ''' <summary>
    ''' Declared without an As clause, so it returns Object: whatever ImportFile left in output, or
    ''' Nothing when no import was attempted or an exception was caught. The destination folder is
    ''' only rebuilt when the workspace id or folder path differs from the previous call's.
    ''' </summary>
    Private Function CSVImportDoc(importfullpath As String, parentfolder As Object, folderpath As String, importfilename As String, ByVal newdocprofile As Dictionary(Of String, String), versionimporttype As Integer, docnum As Integer, version As Integer)
        Dim exitloop As Boolean = False
        Dim foldercount As Integer = 0
        Dim newfolder As Boolean = False
        Dim parentfolderid As String = parentfolder("id")
        Dim logfolder As Object = Nothing
        Dim status As String = ""
        Dim statusmessage As String = ""
        Dim output As Object = Nothing
        Dim importedfilename As String = FromExtendedPath(importfilename)
        Try
            ' The folderpath comparison is case-insensitive under Option Compare Text, so "A\B"
            ' and "a\b" count as the same cached destination.
            If parentfolder("id") <> csvimportwsid Or folderpath <> csvimportfolderpath Then
                'this path should be created under the parent folder workspace
                Dim lvItem As System.Windows.Forms.ListViewItem
                lvItem = lvProgress.Items.Add("Importing into " & importfullpath)
                lvItem.ForeColor = Color.Green
                Dim folders() As String
                'create this destination folder, under the parent workspace (or folder)
                folders = folderpath.Split("\")
                For Each folder As String In folders
                    foldercount = foldercount + 1
                    'creating folder under the parent workspace
                    If foldercount = 1 Then
                        ' The first level takes its type from the workspace's wstype; deeper
                        ' levels take the folder_type of the folder just resolved.
                        logfolder = CreateOrFindFolder(parentfolderid, folder, parentfolder("wstype"), True, newfolder)
                        ' Moving parentfolderid to the folder just resolved is what nests the next
                        ' segment beneath it.
                        parentfolderid = logfolder("id")
                    Else
                        logfolder = CreateOrFindFolder(parentfolderid, folder, logfolder("folder_type"), True, newfolder)
                        parentfolderid = logfolder("id")
                    End If
                Next
                'save the parentworkspace we are importing into and the import folder reso we only create the folders once
                'this logfolder is where we will be importing into
                csvimportwsid = parentfolder("id")
                ' These cache fields are written only after every level resolved, so an exception
                ' mid-chain leaves the previous cache in place and the next row tries again.
                csvimportfolderpath = folderpath
                csvimportfolder = logfolder
            Else
                ' Cache hit: the same workspace and path as the last call reuse the resolved
                ' folder without any folder REST calls.
                logfolder = csvimportfolder
            End If
            ' Imports are attempted only into folders whose type is "regular" (case-insensitive);
            ' any other type is reported below and skipped.
            If logfolder("folder_type") = "regular" Then
                Dim sRetryoutput As String = ""
                Dim iRetry As Integer = 0
                ' The loop relies on ImportFile writing a status code into sRetryoutput; 200 or
                ' 201 ends it, and at most ten ImportFile calls are made. For example, codes 500,
                ' 500, 201 give three calls with two one-second pauses between them.
                While (sRetryoutput <> "201" And sRetryoutput <> "200") And (iRetry < 10)
                    Select Case sRetryoutput
                        ' An empty status means this is the first attempt, so there is no delay or
                        ' retry message.
                        Case ""
                        Case Else
                            'retry the import
                            Thread.Sleep(1000)
                            Dim lvItem As System.Windows.Forms.ListViewItem
                            lvItem = lvProgress.Items.Add("Retrying import " & importedfilename)
                            lvItem.EnsureVisible()
                            lvItem.ForeColor = Color.Red
                            WriteLog(bolLog, "Status Code: " & sRetryoutput & "...Retrying import " & importedfilename)
                    End Select
                    iRetry = iRetry + 1
                    ImportFile(importfilename, logfolder("id"), logfolder("wstype"), logfolder("name"), sRetryoutput, "csv", output, versionimporttype, docnum, version, newdocprofile, "")   'the csv folder value is in bare path format, no need to parse out the metadata
                End While
                ' Only after all ten attempts fail is the row added to totalfailedimportededdocs;
                ' the non-regular folder branch below does not add to that count.
                If sRetryoutput <> "201" And sRetryoutput <> "200" Then
                    totalfailedimportededdocs += 1
                    WriteLog(bolLog, "ERROR: Import failed after retries: " & importedfilename)
                    WriteException("ERROR: Import failed after retries: " & importedfilename)
                End If
            Else
                Dim lvItem As System.Windows.Forms.ListViewItem
                lvItem = lvProgress.Items.Add("Unable to import to a " + logfolder("folder_type") + "folder, please check the import folder location")
                lvItem.ForeColor = Color.Red
                WriteLog(bolLog, "ERROR: Unable to import to a " + logfolder("folder_type") + "folder, please check the import folder location")
                WriteException("Unable to import to a " + logfolder("folder_type") + "folder, please check the import folder location")
            End If
            Return output
        Catch ex As Exception
            Dim ErrLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in CSVImportDoc: Line number " & ErrLine & " : " & ex.Message)
            Dim lvItem As System.Windows.Forms.ListViewItem
            lvItem = lvProgress.Items.Add("Import failed: " & ex.Message)
            lvItem.ForeColor = Color.Red
            WriteLog(bolLog, "ERROR: Import failed: " & importedfilename)
            Dim mynode As TreeNode = WriteException("Import failed: " & ex.Message)
            WriteException("ERROR: in CSVImportDoc: Line number " & ErrLine & " : " & ex.Message, mynode)
            WriteException(ex.Message, mynode)
        End Try
    End Function

    ''' <summary>
    ''' Returns the matching workspace object only when exactly one result comes back. retval
    ''' reports the outcome: 0 means none, 1 means one, 2 means two or more (the query limit is 10),
    ''' and -1 means an abort, an error, or a response without data/results.
    ''' </summary>
    Private Function FindWorkspace(csvfields() As String, ByRef retval As Integer)
        Try
            Dim csvfieldsearchstring As String = ""
            Dim itemcount As Integer
            Dim lvItem As System.Windows.Forms.ListViewItem
            Dim callstring As String = ""
            Dim WSResults As Object
            Dim databasename As String = ""
            retval = -1
            'for each item in the Other Fields Map, add criteria to the criteriastring
            For itemcount = 0 To lvCSVImportFieldMappings.Items.Count - 1
                lvItem = lvCSVImportFieldMappings.Items.Item(itemcount)
                If lvItem.Checked Then
                    ' A checked Database row supplies a fixed library name from its third column
                    ' instead of a CSV value; if several are checked, the last one wins.
                    If lvItem.SubItems(1).Text = "Database" Then
                        databasename = lvItem.SubItems(2).Text
                    Else
                        'MATTER_NO=%02
                        If csvfieldsearchstring = "" Then
                            ' The row's Tag is used as the query parameter name. For example, Tag
                            ' custom1 with CSV value "A B" gives "custom1=A%20B", and later
                            ' criteria are joined with "&".
                            csvfieldsearchstring = lvItem.Tag + "=" + Uri.EscapeDataString(csvfields(itemcount))
                        Else
                            csvfieldsearchstring = csvfieldsearchstring + ("&" + lvItem.Tag + "=" + Uri.EscapeDataString(csvfields(itemcount)))
                        End If
                    End If
                End If
            Next
            ' With no library named, the unscoped /workspaces query is used; otherwise the query
            ' is scoped to that library and adds paging and total options.
            If databasename = "" Then
                callstring = "/" & "workspaces?" & "limit=10&" & csvfieldsearchstring
                WSResults = RestCall(callstring, "GET", Not bolAborted, "", 1, False, "FindWorkspace")
                ' On abort, retval stays -1 and bolProcessing is cleared so the caller's
                ' processing flag reflects the stop.
                If bolAborted = True Then
                    bolProcessing = False
                    Return Nothing
                End If
            Else
                callstring = "/libraries/" & Uri.EscapeDataString(databasename) & "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=10&" & csvfieldsearchstring
                WSResults = RestCall(callstring, "GET", Not bolAborted, "", 1, False, "FindWorkspace")
                If bolAborted = True Then
                    bolProcessing = False
                    Return Nothing
                End If
            End If
            If Not WSResults Is Nothing Then
                If WSResults.containskey("data") Then
                    WSResults = WSResults("data")
                    If WSResults.containskey("results") Then
                        Select Case WSResults("results").length
                            Case 0
                                'workspace or folder hasn't been created yet, return null
                                retval = 0
                                Return Nothing
                            Case 1
                                retval = 1
                                'workspace or folder has been found, return it
                                Return WSResults("results")(0)
                            Case Else
                                'too many workspaces with this tag set
                                retval = 2
                                Return Nothing
                        End Select
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Exceptions map to -1, the same code as a missing or malformed response.
            retval = -1
            Dim ErrLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in FindWorkspace: Line number " & ErrLine & " : " & ex.Message)
            WriteException("ERROR: in FindWorkspace: Line number " & ErrLine & " : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Only digits and Backspace get through from typing; the test-import button separately checks
    ''' IsNumeric on this box.
    ''' </summary>
    Private Sub txtFolderPathStartNumber_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtFolderPathStartNumber.KeyPress
        Select Case e.KeyChar
            Case "0"c To "9"c
            Case ChrW(Keys.Back)
            Case Else
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Edits only the first selected folder mapping, storing the entered name in both the second
    ''' column's Text and Tag. InputBox returns an empty string on Cancel, so cancelling sets the
    ''' name to empty.
    ''' </summary>
    Private Sub AssignToFolderToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AssignToFolderToolStripMenuItem.Click
        Try
            Dim FolderName As String = ""
            If lvCSVFolderMappings.SelectedItems.Count > 0 Then
                Dim item = lvCSVFolderMappings.SelectedItems(0)
                Dim SubItem = item.SubItems(1)
                FolderName = InputBox("Custom profile fields can be used, e.g. %01, %02, %03, etc", "Enter Folder name:", SubItem.Text)
                SubItem.Text = FolderName
                SubItem.Tag = FolderName
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Collects the distinct values of one CSV column and appends them as folder-mapping rows. The
    ''' column is picked by header name (case-insensitive via ToUpper) when the first row holds
    ''' names, otherwise by a 1-based number. If the header name is not found, folderfindcolumnnum
    ''' stays -1, every row throws inside the inner Try and is logged, and no rows are added.
    ''' </summary>
    Private Sub btnGetCSVMetadata_Click(sender As Object, e As EventArgs) Handles btnGetCSVMetadata.Click
        Try
            Dim folderfindcolumnnum As Integer = -1
            Dim currentFields() As String
            Dim newfolderlist As New List(Of String)
            Dim lvItem As System.Windows.Forms.ListViewItem
            Dim delim As String = ","
            If cboFolderMetadataField.Text <> "" Then
                If IO.File.Exists(txtCSVImportFile.Text) Then
                    ' Answering No keeps the existing rows; new values are still checked against
                    ' them below, so existing rows are not duplicated.
                    If MessageBox.Show("Clear existing rows ?", "Folder Mappings", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                        lvCSVFolderMappings.Items.Clear()
                    End If
                    WriteLog(bolLog, "Extracting unique metadata values " & cboFolderMetadataField.Text & " from CSV file " & txtCSVImportFile.Text)
                    Using st As New Microsoft.VisualBasic.FileIO.TextFieldParser(txtCSVImportFile.Text, System.Text.Encoding.UTF8)
                    ' The combo text is used verbatim as the single delimiter; a comma is used
                    ' when it is empty.
                    If cboDelimiterImport.Text <> "" Then
                        delim = cboDelimiterImport.Text
                    End If
                    st.Delimiters = New String() {delim}
                    st.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                    If chkFirstRowFieldNames.Checked Then
                        'the first row has the field names, find the column number for the folder field name
                        currentFields = st.ReadFields()
                        For i As Integer = 0 To currentFields.GetUpperBound(0)
                            If currentFields(i).ToUpper = cboFolderMetadataField.Text.ToUpper Then
                                folderfindcolumnnum = i
                                Exit For
                            End If
                        Next
                    Else
                        ' For example, "3" selects index 2. Non-numeric text makes CInt throw,
                        ' which the outer Catch shows as a message box.
                        folderfindcolumnnum = CInt(cboFolderMetadataField.Text)
                        folderfindcolumnnum = folderfindcolumnnum - 1
                    End If
                    While Not st.EndOfData
                        Try
                            currentFields = st.ReadFields()
                            Debug.Print(String.Join(",", currentFields))
                            'only add unqiue folder names
                            If Not newfolderlist.Contains(currentFields(folderfindcolumnnum)) Then
                                newfolderlist.Add(currentFields(folderfindcolumnnum))
                            End If

                        Catch ex As Exception
                            ' A row that fails to parse or index is logged with the parser's
                            ' ErrorLine, and the loop carries on with the next read.
                            WriteLog(bolLog, "ERROR: parsing row :" & st.ErrorLine)
                            WriteExceptionLog("ERROR: parsing row :" & st.ErrorLine)
                        End Try
                    End While
                    End Using
                    'add new folder names to folder listview, check for existing folder names
                    For i As Integer = 0 To newfolderlist.Count - 1
                        Dim existingfolder As Boolean = False
                        For Each item As ListViewItem In lvCSVFolderMappings.Items
                            If item.Text = newfolderlist(i) Then
                                existingfolder = True
                                Exit For
                            End If
                        Next
                        'only add here if the folder name doesn't already exist
                        If Not existingfolder Then
                            lvItem = lvCSVFolderMappings.Items.Add(newfolderlist(i))
                            ' The first column holds the metadata value to match; the second is
                            ' the folder name, which starts equal to the value and can be changed
                            ' through AssignToFolder.
                            lvItem.SubItems.Add(newfolderlist(i))
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in btnGetCSVMetadata_Click: " & ex.Message)
            MessageBox.Show("Unable to extract folder values: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a checked mapping row whose second column is "Database" and whose third column (Text
    ''' and Tag) holds the library name that FindWorkspace reads. The row is added before the
    ''' prompt, so cancelling still leaves a checked Database row with an empty name; if that row is
    ''' the last Database row, FindWorkspace runs the unscoped query.
    ''' </summary>
    Private Sub AddDatabaseNameToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddDatabaseNameToolStripMenuItem.Click
        Try
            Dim lvItem As ListViewItem
            Dim SubItem As ListViewItem.ListViewSubItem
            lvItem = lvCSVImportFieldMappings.Items.Add("<NONE>")
            lvItem.SubItems.Add("Database")
            lvItem.Checked = True
            Dim databasename As String = InputBox("Enter Database name : ", "")
            SubItem = lvItem.SubItems.Add(databasename)
            SubItem.Tag = databasename
        Catch ex As Exception

        End Try
    End Sub
    Private Sub btnTestCSVImport_Click(sender As Object, e As EventArgs) Handles btnTestCSVImport.Click
        ' Settings are saved before any check, so they persist even when a check below stops the
        ' test.
        SaveSettings()
        ' Each check shows a message, moves focus or the tab to the field at fault, and exits;
        ' only when all of them pass is CSVImport called with True.
        If rbAddDocsToSameFolder.Checked And txtWorkspaceFolder.Text = "" Then
            Windows.Forms.MessageBox.Show("Please enter a starting folder for this type of import")
            txtWorkspaceFolder.Focus()
            Exit Sub
        End If
        If rbAddDocsToFilepathFolders.Checked And IsNumeric(txtFolderPathStartNumber.Text) = False Then
            Windows.Forms.MessageBox.Show("Please enter a number for the starting directory")
            txtFolderPathStartNumber.Focus()
            Exit Sub
        End If
        If rbAddDocsBasedonMetadataMap.Checked And lvCSVFolderMappings.Items.Count = 0 Then
            Windows.Forms.MessageBox.Show("Please assign the folders based on the metadata mappings")
            cboFolderMetadataField.Show()
            Exit Sub
        End If
        If FileNameSelected() = False Then
            Windows.Forms.MessageBox.Show("At least one of the CSV fields must be mapped to <PATHANDFILENAME>")
            TabControl2.SelectedTab = tabCSVFieldMappings
            Exit Sub
        End If
        If cbDocClass.Text = "" Then
            Windows.Forms.MessageBox.Show("Please enter a default doc class in the import options")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If
        If cbAuthor.Text = "" Then
            Windows.Forms.MessageBox.Show("Please enter a default author in the import options")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If
        CSVImport(True)
        Exit Sub
    End Sub
    ''' <summary>
    ''' Looks for a &lt;PATHANDFILENAME&gt; mapping in any row, checked or not, comparing
    ''' case-insensitively.
    ''' </summary>
    Private Function FileNameSelected() As Boolean
        For Each item As ListViewItem In lvCSVImportFieldMappings.Items
            If item.SubItems(1).Text = "<PATHANDFILENAME>" Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Sets which settings menu items are enabled, based on the selected tab's caption text.
    ''' Assigning SelectedTab inside this handler raises it again for the new tab; that nested call
    ''' finishes first, and then the remaining lines of the outer call still run.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabControl1.SelectedIndexChanged
        Debug.Print(TabControl1.SelectedTab.Text)
        Select Case TabControl1.SelectedTab.Text
            Case "My Workspaces"
                OpenCSVImportSettingsToolStripMenuItem.Enabled = True
                SaveCSVImportSettingsToolStripMenuItem.Enabled = False
                OpenZIPImportSettingsToolStripMenuItem.Enabled = True
                SaveZIPImportSettingsToolStripMenuItem.Enabled = False
                SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Enabled = False
                SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Enabled = False
            Case Else
                ' A red server status label is taken to mean not connected, so the user is sent
                ' back to TabMyMatters with all import menu items disabled.
                If tsslServer.ForeColor = Color.Red Then
                    MessageBox.Show("Please connect to an iManage system first")
                    TabControl1.SelectedTab = TabMyMatters
                    OpenCSVImportSettingsToolStripMenuItem.Enabled = False
                    SaveCSVImportSettingsToolStripMenuItem.Enabled = False
                    OpenZIPImportSettingsToolStripMenuItem.Enabled = False
                    SaveZIPImportSettingsToolStripMenuItem.Enabled = False
                    SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Enabled = False
                    SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Enabled = False
                Else
                    ' The ZIP and PST tabs both need a root import id; without one the user is
                    ' sent to TabMyMatters, and the menu items for this branch are still set
                    ' afterwards.
                    If TabControl1.SelectedTab.Text = "*ZIP Import" Then
                        If txtZipRootImportID.Text = "" Then
                            MessageBox.Show("Please select the Workspace/Folder to import into")
                            TabControl1.SelectedTab = TabMyMatters
                        End If
                        OpenCSVImportSettingsToolStripMenuItem.Enabled = False
                        SaveCSVImportSettingsToolStripMenuItem.Enabled = False
                        OpenZIPImportSettingsToolStripMenuItem.Enabled = True
                        SaveZIPImportSettingsToolStripMenuItem.Enabled = True
                        SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Enabled = False
                        SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Enabled = True
                    ElseIf TabControl1.SelectedTab.Text = "*CSV Import" Then
                        OpenCSVImportSettingsToolStripMenuItem.Enabled = True
                        SaveCSVImportSettingsToolStripMenuItem.Enabled = True
                        OpenZIPImportSettingsToolStripMenuItem.Enabled = False
                        SaveZIPImportSettingsToolStripMenuItem.Enabled = False
                        SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Enabled = True
                        SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Enabled = False
                    ElseIf TabControl1.SelectedTab.Text = "*Import From PST" Then
                        If txtPSTRootImportID.Text = "" Then
                            MessageBox.Show("Please select the Workspace/Folder to import into")
                            TabControl1.SelectedTab = TabMyMatters
                        End If
                        OpenCSVImportSettingsToolStripMenuItem.Enabled = False
                        SaveCSVImportSettingsToolStripMenuItem.Enabled = False
                        OpenZIPImportSettingsToolStripMenuItem.Enabled = False
                        SaveZIPImportSettingsToolStripMenuItem.Enabled = False
                        SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Enabled = False
                        SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Enabled = False
                    Else
                        OpenCSVImportSettingsToolStripMenuItem.Enabled = True
                        SaveCSVImportSettingsToolStripMenuItem.Enabled = False
                        OpenZIPImportSettingsToolStripMenuItem.Enabled = True
                        SaveZIPImportSettingsToolStripMenuItem.Enabled = False
                        SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Enabled = False
                        SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Enabled = False
                    End If
                End If
        End Select
    End Sub
End Class
