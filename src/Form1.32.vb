' Turns CSV rows into imports. It cleans folder paths and fills in their variables, checks field
' values before adding them to a profile dictionary, builds the target folder chain and imports
' each file with retries. It also finds a workspace by a metadata query and runs the folder
' mapping and test import UI handlers. CSVImportDoc keeps the last resolved folder in
' csvimportwsid, csvimportfolderpath and csvimportfolder, so rows with the same target skip the
' folder walk. Option Compare Text makes every = and <> string comparison in this file
' case-insensitive, but .NET methods such as Contains and Replace still match exact case.
Option Compare Text

Imports Microsoft.VisualBasic.FileIO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns "" for Nothing, and never returns a path with a leading, trailing or doubled
    ''' backslash. For example, " a \\ b\ " splits into " a ", "", " b", " ", trims to "a", "", "b",
    ''' "" and joins as "a\b". A UNC-style "\\server\share" therefore comes back as "server\share".
    ''' </summary>
    Private Function NormaliseFolderPath(ByVal sFolderPath As String) As String

        'Function: NormaliseFolderPath
        'Description: Removes empty parts between backslashes (e.g. double slashes),
        '  leading and trailing slashes, and trims whitespace from each part.

        If IsNothing(sFolderPath) Then Return ""

        Dim targetslash As String = "\"
        Dim sParts() As String = sFolderPath.Split("\")

        ' Select and Where are lazy, so trimming and filtering run only when String.Join
        ' enumerates the parts.
        Dim sCleanParts = sParts.Select(Function(s) s.Trim())
        Dim sNonEmpty = sCleanParts.Where(Function(s) s <> "")
        Dim sCleaned As String = String.Join(targetslash, sNonEmpty)

        Return sCleaned

    End Function

    ''' <summary>
    ''' ListOfFolderVariables holds the token and key pairs, and ws is indexed by key name. Replace
    ''' swaps every occurrence, so "%01\%01" has both tokens replaced with the same value.
    ''' </summary>
    Private Function CheckForVariablesInFolderPath(ByVal sFolderPath As String, ByVal ws As Object) As String

        'Function: CheckForVariablesInFolderPath
        'Description: Checks for any variables (%XX) in the given filepath and replaces them with values from the metadata.
        'Parameters: sFolderPath - folder path to process
        '            ws - workspace folder object (used to get metadata values)
        'Returns: Resolved folder path with variables replaced with actual metadata values

        Dim newFolderPath As String = sFolderPath

        ' Tokens are replaced as plain, case-sensitive substrings in list order, so a token
        ' contained in a later token must come after it. Item 0 is the token and item 1 the key
        ' read from ws.
        For Each ListOfFolderVariable As List(Of String) In ListOfFolderVariables
            ' The Contains test means ws is only read for keys whose token is actually in the
            ' path.
            If newFolderPath.Contains(ListOfFolderVariable(0)) Then
                newFolderPath = newFolderPath.Replace(ListOfFolderVariable(0), CStr(ws(ListOfFolderVariable(1))))
            End If
        Next
        Return newFolderPath

    End Function

    ''' <summary>
    ''' An empty value adds nothing at all. The default is tried only when a non-empty value fails
    ''' ValidateCustom, and an invalid default is silently dropped. No parent value is passed, so
    ''' this handles plain fields and AddCSVToProfileParentChild handles dependent ones.
    ''' </summary>
    Private Sub AddCSVToProfile(ByVal bolTest As Boolean, ByVal customfield As String, ByVal value As String, ByVal defaultvalue As String, ByRef newdocprofile As Dictionary(Of String, String), ByVal db As String)

        'Procedure : AddCSVToProfile
        'Description : converts a CSV row field into a custom field and adds to a profile
        'Parameters : customfield - custom field name
        '           : value - value to add
        '           : defaultvalue - value to use if value is blank 
        '           : newdocprofile  - the document profile to store the variables in, e.g. METADATA=<value>

        Dim item As ListViewItem
        Dim tn As TreeNode
        Dim strError As String

        ' Dictionary.Add throws if customfield is already in the profile. The catch below logs
        ' that and returns, so the caller carries on with the first value kept.
        Try

            If value <> "" Then
                If ValidateCustom(customfield, value, db, "") Then
                    newdocprofile.Add(customfield, value)
                Else
                    ' Validation warnings appear only in test mode, but the default value line
                    ' further down shows on every run.
                    If bolTest Then
                        item = lvProgress.Items.Add(customfield & " value " & value & " is invalid in database " & db)
                        item.ForeColor = Color.Red
                        WriteLog(bolLog, "METADATA WARNING: " & customfield & " value " & value & " is invalid in database " & db)
                    End If
                    If defaultvalue <> "" Then
                        If ValidateCustom(customfield, defaultvalue, db, "") Then
                            item = lvProgress.Items.Add("Using default value " & defaultvalue)
                            item.ForeColor = Color.Red
                            newdocprofile.Add(customfield, defaultvalue)
                        End If
                    End If

                End If
            End If

        Catch ex As Exception

            Dim errline = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in AddCSVToProfile: Line number " & errline & " : " & ex.Message)
            item = lvProgress.Items.Add(ex.Message)
            item.ForeColor = Color.Red
            item.EnsureVisible()
            ' The first WriteException call returns a node, and that node is passed into the
            ' second call along with the exception message.
            tn = WriteException("Error in AddCSVToProfile routine", Nothing, Nothing)
            WriteException(ex.Message, tn, Nothing)

        End Try

    End Sub

    ''' <summary>
    ''' Works like AddCSVToProfile, but validates the value against parentvalue and the fallback
    ''' default against parentdefaultvalue, not against the row's parent. No "Using default value"
    ''' progress line is written here.
    ''' </summary>
    Private Sub AddCSVToProfileParentChild(ByVal bolTest As Boolean, ByVal customfield As String, ByVal value As String, ByVal defaultvalue As String, ByVal parentvalue As String, ByVal parentdefaultvalue As String, ByRef newdocprofile As Dictionary(Of String, String), ByVal db As String)

        'Procedure : AddCSVToProfileParentChild
        'Description : handles parent child type custom fields
        'Parameters : customfield - custom field name
        '           : value - value to add
        '           : defaultvalue - value to use if value is blank 
        '           : newdocprofile  - the document profile to store the variables in, e.g. METADATA=<value>

        Dim item As ListViewItem
        Dim tn As TreeNode
        Dim strError As String

        Try

            If value <> "" Then
                If ValidateCustom(customfield, value, db, parentvalue) Then
                    newdocprofile.Add(customfield, value)
                Else
                    If bolTest Then
                        item = lvProgress.Items.Add(customfield & " value " & value & ", parent " & parentvalue & " is invalid in database " & db)
                        item.ForeColor = Color.Red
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

            Dim errline = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in AddCSVToProfileParentChild: Line number " & errline & " : " & ex.Message)
            item = lvProgress.Items.Add(ex.Message)
            item.ForeColor = Color.Red
            item.EnsureVisible()
            tn = WriteException("Error in AddCSVToProfileParentChild routine", Nothing, Nothing)
            WriteException(ex.Message, tn, Nothing)

        End Try

    End Sub

    ''' <summary>
    ''' Returns response after ImportFile has run. It returns Nothing on the empty-path and
    ''' folder-failure exits and after any exception, since the catch falls through without a
    ''' Return. Whether ImportFile ran or not, failures are reported through MarkCSVRowFailed.
    ''' </summary>
    Private Function CSVImportDoc(ByVal importfullpath As String, ByVal parentfolder As Object, ByVal folderpath As String, ByVal importfilename As String, ByVal newdocprofile As Dictionary(Of String, String), ByVal versionimporttype As Integer, ByVal docnum As Integer, ByVal version As Integer)

        'Function: CSVImportDoc
        'Description: Imports the given file into the given workspace.
        'Parameters: importfullpath - the file to import
        '            parentfolder - the parent folder object
        '            folderpath - directory path to create/find
        '            importfilename - the name of the file to import
        '            newdocprofile - dictionary of custom field values to assign
        '            versionimporttype - version type
        '            docnum - document number that is being imported
        '            version - versions to import
        'Returns: Result returned by the DOC\IMPORT API

        Dim errline As String
        Dim newFolder = Nothing
        Dim folder
        ' pfwsid starts at the given parent and moves down one level per path part (see pfwsid =
        ' newFolder("id") in the loop), so each folder is created or found inside the previous
        ' one.
        Dim pfwsid As String = parentfolder("id")
        Dim importstatuscode As String = ""
        Dim objItem As ListViewItem
        Dim tn As TreeNode
        Dim response = Nothing

        Dim parentfoldername() As String
        Dim i As Integer = 0
        Dim strError As String

        Dim strFilename As String = FromExtendedPath(importfilename)

        Try

            'Create folder structure

            If parentfolder("id") <> csvimportwsid Or folderpath <> csvimportfolderpath Then

                objItem = lvProgress.Items.Add("Importing into " & importfullpath)
                objItem.ForeColor = Color.Green

                ' RemoveEmptyEntries drops "" parts but keeps whitespace-only ones, so the loop
                ' skips those itself. "A\ \B" gives "A", " ", "B", and i counts only A and B.
                parentfoldername = folderpath.Split({"\"c}, StringSplitOptions.RemoveEmptyEntries)

                If parentfoldername.Length = 0 Then
                    objItem = lvProgress.Items.Add("No target folder resolved for this row - set a Workspace Folder or check the folder mapping options")
                    objItem.ForeColor = Color.Red
                    WriteLog(bolLog, "ERROR: Empty folder path for " & strFilename)
                    WriteException("ERROR: Empty folder path for " & strFilename, Nothing, Nothing)
                    MarkCSVRowFailed("No target folder resolved (empty folder path)")
                    Return Nothing
                End If

                For Each parentfolderpart In parentfoldername

                    If parentfolderpart.Trim() = "" Then Continue For

                    i = i + 1

                    ' The first level passes the parent's "wstype" as the type argument, and
                    ' deeper levels pass the previous folder's "folder_type".
                    If i = 1 Then
                        newFolder = CreateOrFindFolder(pfwsid, parentfolderpart.Trim(), parentfolder("wstype"), True, False)
                    Else
                        newFolder = CreateOrFindFolder(pfwsid, parentfolderpart.Trim(), newFolder("folder_type"), True, False)
                    End If

                    If newFolder Is Nothing Then
                        WriteLog(bolLog, "ERROR: Could not create/find folder '" & parentfolderpart.Trim() & "' for " & strFilename)
                        MarkCSVRowFailed(If(bolAborted, "Aborted by user", "Could not create/find folder '" & parentfolderpart.Trim() & "'"))
                        ' Clears the cache so the next row rebuilds its folder chain, instead of
                        ' reusing a folder from a path that only partly resolved.
                        csvimportwsid = ""
                        csvimportfolderpath = ""
                        csvimportfolder = Nothing
                        Return Nothing
                    End If

                    pfwsid = newFolder("id")

                Next

                ' The cache is written only after every part has resolved. Because of Option
                ' Compare Text, a later row with "a\b" hits the cache set by "A\B". The empty-path
                ' exit above leaves any earlier cache as it was.
                csvimportwsid = parentfolder("id")
                csvimportfolderpath = folderpath
                csvimportfolder = newFolder

            Else

                newFolder = csvimportfolder

            End If

            ' Only a "regular" folder_type (in any case) receives files. Any other type marks the
            ' row failed without calling ImportFile.
            If newFolder("folder_type") = "regular" Then

                ' Retry logic (up to 10 attempts)
                importstatuscode = ""
                Dim retry As Integer = 0
                ' The loop relies on ImportFile setting importstatuscode, and it stops on "200" or
                ' "201" or after 10 calls. The first pass sees "" and does not wait. For example,
                ' statuses 500, 500 then 201 give three ImportFile calls and two one-second
                ' sleeps.
                Do While (importstatuscode <> "201" And importstatuscode <> "200" And retry < 10)

                    Select Case importstatuscode
                        Case ""
                            ' Nothing imported yet
                        Case Else
                            System.Threading.Thread.Sleep(1000)
                            objItem = lvProgress.Items.Add("Retrying import " & strFilename)
                            objItem.EnsureVisible()
                            objItem.ForeColor = Color.Red
                            WriteLog(bolLog, "Status Code: " & importstatuscode & "...Retrying import " & strFilename)
                    End Select

                    retry = retry + 1

                    ImportFile(importfilename, newFolder("id"), newFolder("wstype"), newFolder("name"), importstatuscode, "csv", response, versionimporttype, docnum, version, newdocprofile, "")

                Loop

                ' After ten unsuccessful calls the row is marked failed with the last status code,
                ' but response is still returned.
                If importstatuscode <> "201" And importstatuscode <> "200" Then
                    WriteLog(bolLog, "ERROR: Import failed after retries: " & strFilename)
                    WriteException("ERROR: Import failed after retries: " & strFilename, Nothing, Nothing)
                    MarkCSVRowFailed("Import failed after retries (last status " & importstatuscode & ")")
                End If

            Else
                objItem = lvProgress.Items.Add("Unable to import to a " + newFolder("folder_type") + " folder, please check the import folder location")
                objItem.ForeColor = Color.Red
                WriteLog(bolLog, "ERROR: Unable to import to a " + newFolder("folder_type") + " folder, please check the import folder location")
                WriteException("Unable to import to a " + newFolder("folder_type") + " folder, please check the import folder location", Nothing, Nothing)
                MarkCSVRowFailed("Target is a " & newFolder("folder_type") & " folder, not a regular folder")
            End If

            Return response

        Catch ex As Exception

            ' The cache is reset here too, so a folder chain that was only partly walked when the
            ' error hit is not reused by the next row.
            errline = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in CSVImportDoc: Line number " & errline & " : " & ex.Message)

            MarkCSVRowFailed("Error: " & ex.Message)

            csvimportwsid = ""
            csvimportfolderpath = ""
            csvimportfolder = Nothing
            objItem = lvProgress.Items.Add("Import failed: " & ex.Message)
            objItem.ForeColor = Color.Red
            WriteLog(bolLog, "ERROR: Import failed: " & strFilename)
            tn = WriteException("Import failed: " & ex.Message, Nothing, Nothing)
            WriteException("ERROR: in CSVImportDoc: Line number " & errline & " : " & ex.Message, tn, Nothing)
            WriteException(ex.Message, tn, Nothing)

        End Try

    End Function

    ''' <summary>
    ''' retval is -1 on abort, error or a reply without data or results, 0 when nothing matches, 1
    ''' for a single match (the only case that returns a workspace) and 2 for several.
    ''' </summary>
    Private Function FindWorkspace(ByVal csvfields() As String, ByRef retval As Integer)

        'Function: FindWorkspace
        'Description: Finds a workspace in the provided library which matches the provided metadata values
        '             so import can later be done into that workspace
        'Parameters: csvfields - Metadata values array
        '            retval - value returned to check if workspace already exists, and if so how many
        'Returns: Existing workspace object if only 1 exists
        Dim sMetadataClause As String = ""
        Dim wscnt As Integer
        Dim item As ListViewItem
        Dim filterquerystring As Object
        Dim uri As String = ""
        Dim objLibID As String = ""
        Dim strError As String

        retval = -1

        Try

            ' Mapping row wscnt reads csvfields(wscnt), so the mapping list order must match the
            ' CSV column order. A Database row supplies the library id from SubItems(2) and reads
            ' no CSV column.
            For wscnt = 0 To lvCSVImportFieldMappings.Items.Count - 1
                item = lvCSVImportFieldMappings.Items(wscnt)
                If item.Checked Then
                    If item.SubItems(1).Text = "Database" Then
                        objLibID = item.SubItems(2).Text
                    Else
                        If sMetadataClause = "" Then
                            ' The key comes from the row's Tag unescaped, and only the value is
                            ' URI-escaped. A Tag "custom1" with the value "A B" gives
                            ' "custom1=A%20B".
                            sMetadataClause = item.Tag + "=" + System.Uri.EscapeDataString(csvfields(wscnt))
                        Else
                            sMetadataClause += "&" + item.Tag + "=" + System.Uri.EscapeDataString(csvfields(wscnt))
                        End If
                    End If
                End If
            Next

            ' With no Database row the search covers all workspaces. With one, it is limited to
            ' that library and asks for a total with cursor paging.
            If objLibID = "" Then
                uri = "/workspaces?limit=10&" & sMetadataClause
                filterquerystring = RestCall(uri, "GET", bolAborted, "", 1, False, "FindWorkspace")
                ' An abort during the REST call also clears bolProcessing and leaves retval at -1.
                If bolAborted Then
                    bolProcessing = False
                    Return Nothing
                End If
            Else
                uri = "/libraries/" & objLibID & "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=10&" & sMetadataClause
                filterquerystring = RestCall(uri, "GET", bolAborted, "", 1, False, "FindWorkspace")
                If bolAborted Then
                    bolProcessing = False
                    Return Nothing
                End If
            End If

            If filterquerystring IsNot Nothing Then
                If filterquerystring.containskey("data") Then
                    filterquerystring = filterquerystring("data")
                    If filterquerystring.containskey("results") Then
                        ' The request asks for at most 10 results, so any count from 2 to 10 comes
                        ' back as retval 2.
                        Select Case filterquerystring("results").length
                            Case 0
                                ' No workspaces found
                                retval = 0
                                Return Nothing
                            Case 1
                                ' Exactly one workspace found
                                retval = 1
                                Return filterquerystring("results")(0)
                            Case Else
                                ' Multiple workspaces found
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

            ' The catch reports the error and falls out of the function, which then returns
            ' Nothing.
            retval = -1
            Dim errmsg = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in FindWorkspace: Line number " & errmsg & " : " & ex.Message)
            WriteException("ERROR: in FindWorkspace: Line number " & errmsg & " : " & ex.Message, Nothing, Nothing)

        End Try

    End Function

    Private Sub txtFolderPathStartNumber_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtFolderPathStartNumber.KeyPress


        ' Verify that the pressed key isn't CTRL or any non-numeric digit
        Select Case e.KeyChar
            ' ChrW(48) to ChrW(57) are the ASCII digits 0 to 9, so only digits and Backspace get
            ' through. This filters keystrokes only, which is why btnTestCSVImport checks
            ' IsNumeric again.
            Case Is < ChrW(48), Is > ChrW(57)
                If e.KeyChar <> ControlChars.Back Then
                    e.Handled = True
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Edits only the first selected mapping, setting the folder name in both Text and Tag of
    ''' sub-item 1. InputBox returns "" on Cancel, so cancelling blanks the folder name. Errors are
    ''' swallowed.
    ''' </summary>
    Private Sub AssignToFolderToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AssignToFolderToolStripMenuItem.Click

        Dim item As ListViewItem
        Dim sitem As ListViewItem.ListViewSubItem
        Dim sinput As String = ""
        Dim strError As String

        Try

            If lvCSVFolderMappings.SelectedItems.Count > 0 Then

                item = lvCSVFolderMappings.SelectedItems(0)
                sitem = item.SubItems(1)

                sinput = InputBox("Custom profile fields can be used, e.g. %01, %02, %03, etc", "Enter Folder name:", sitem.Text)
                sitem.Text = sinput
                sitem.Tag = sinput

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Does nothing unless a metadata field is chosen and the CSV file exists. The parser is closed
    ''' in Finally on every path.
    ''' </summary>
    Private Sub btnGetCSVMetadata_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetCSVMetadata.Click

        'Event: btnGetCSVMetadata
        'Description: Gets the given metadata from the CSV file, and lists the unique values to be used for folder mappings
        Dim c As Integer
        Dim intqty As Integer
        Dim metadatafieldnumber As Integer = -1
        Dim csvfields() As String
        Dim uniquefolders As New List(Of String)
        Dim myItem As ListViewItem
        Dim CSVParser As TextFieldParser = Nothing

        Dim delimiter As String = ","
        Dim bolFound As Boolean
        Dim strError As String

        Try

            If cboFolderMetadataField.Text <> "" Then

                If System.IO.File.Exists(txtCSVImportFile.Text) Then

                    ' Answering No keeps the current rows, and the duplicate check further down
                    ' stops a value from being added twice.
                    If MessageBox.Show("Clear existing rows ?", "Folder Mappings", MessageBoxButtons.YesNo) = System.Windows.Forms.DialogResult.Yes Then
                        lvCSVFolderMappings.Items.Clear()
                    End If

                    WriteLog(bolLog, "Extracting unique metadata values " & cboFolderMetadataField.Text & " from CSV file " & txtCSVImportFile.Text)

                    'Check CSV file is valid
                    CSVParser = OpenCSVParser(txtCSVImportFile.Text)
                    If cboDelimiterImport.Text <> "" Then
                        delimiter = cboDelimiterImport.Text
                    End If
                    CSVParser.Delimiters = New String() {delimiter}
                    CSVParser.TextFieldType = FieldType.Delimited

                    ' With a header row the column is found by a case-insensitive name match, and
                    ' reading the header consumes it, so the loop sees only data rows. If no name
                    ' matches, the index stays -1, every row fails in the inner catch and no
                    ' mappings are added.
                    If chkFirstRowFieldNames.Checked Then
                        'Determine metadata field to compare duplicate values
                        csvfields = CSVParser.ReadFields()
                        intqty = csvfields.GetUpperBound(0)
                        For c = 0 To intqty
                            If csvfields(c).ToUpper = cboFolderMetadataField.Text.ToUpper Then
                                metadatafieldnumber = c
                                Exit For
                            End If
                        Next
                    Else
                        'Column header indicated as <01>
                        metadatafieldnumber = CInt(cboFolderMetadataField.Text)
                        ' Without a header row the field is a 1-based column number, so "3"
                        ' selects index 2. A non-number makes CInt throw, and the outer catch reports
                        ' the error and ends the click.
                        metadatafieldnumber = metadatafieldnumber - 1
                    End If

                    'Iterate through CSV file and create list of unique values for the metadata field
                    Do While Not CSVParser.EndOfData
                        ' Rows the parser rejects, and rows too short to have the chosen column,
                        ' are logged and skipped so the scan keeps going.
                        Try
                            csvfields = CSVParser.ReadFields()
                            Debug.Print(String.Join(",", csvfields))
                            ' List.Contains matches exact case, but the list view check below uses
                            ' Option Compare Text. So "Sales" and "sales" are both collected, and
                            ' only the first one becomes a mapping row.
                            If Not uniquefolders.Contains(csvfields(metadatafieldnumber)) Then
                                uniquefolders.Add(csvfields(metadatafieldnumber))
                            End If
                        Catch ex As Exception
                            WriteLog(bolLog, "ERROR: parsing row :" & CSVParser.ErrorLine)
                            WriteExceptionLog("ERROR: parsing row :" & CSVParser.ErrorLine)
                        End Try

                    Loop

                    For c = 0 To uniquefolders.Count - 1
                        bolFound = False
                        For Each myItem In lvCSVFolderMappings.Items
                            If myItem.Text = uniquefolders(c) Then
                                bolFound = True
                                Exit For
                            End If
                        Next
                        If Not bolFound Then
                            ' A new mapping starts with its folder name equal to the CSV value.
                            ' AssignToFolderToolStripMenuItem_Click changes it later.
                            myItem = lvCSVFolderMappings.Items.Add(uniquefolders(c))
                            myItem.SubItems.Add(uniquefolders(c))
                        End If
                    Next

                End If

            End If

        Catch ex As Exception

            WriteLog(bolLog, "ERROR: in btnGetCSVMetadata_Click: " & ex.Message)
            MessageBox.Show(ex.Message)

        Finally

            If CSVParser IsNot Nothing Then
                CSVParser.Close()
            End If

        End Try

    End Sub


    ''' <summary>
    ''' Appends a checked row whose sub-item 1 is "Database", which FindWorkspace uses as the
    ''' library id source. If the input box is cancelled the name is "", and FindWorkspace then
    ''' searches without a library.
    ''' </summary>
    Private Sub AddDatabaseNameToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddDatabaseNameToolStripMenuItem.Click

        Dim sinput As String

        Dim strError As String

        Try

            Dim item As ListViewItem = lvCSVImportFieldMappings.Items.Add("<NONE>")
            item.SubItems.Add("Database")
            item.Checked = True
            Dim lviDatabaseName As ListViewItem.ListViewSubItem
            sinput = InputBox("Enter Database name : ", "", "")
            lviDatabaseName = item.SubItems.Add(sinput)
            lviDatabaseName.Tag = sinput
            item.SubItems.Add("")

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Saves the settings, then runs the checks in order and stops at the first that fails, moving
    ''' focus or the tab to the field concerned. CSVImport is called with True only after every
    ''' check passes.
    ''' </summary>
    Private Sub btnTestCSVImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestCSVImport.Click

        SaveSettings()

        If rbAddDocsToSameFolder.Checked = True And txtWorkspaceFolder.Text.Trim = "" Then
            MessageBox.Show("Please enter a starting folder for this type of import")
            txtWorkspaceFolder.Focus()
            Exit Sub
        End If

        ' IsNumeric also catches pasted text, which the KeyPress filter does not block.
        If rbAddDocsToFilepathFolders.Checked = True And Not IsNumeric(txtFolderPathStartNumber.Text) Then
            MessageBox.Show("Please enter a number for the starting directory")
            txtFolderPathStartNumber.Focus()
            Exit Sub
        End If

        If rbAddDocsBasedonMetadataMap.Checked = True And lvCSVFolderMappings.Items.Count = 0 Then
            MessageBox.Show("Please assign the folders based on the metadata mappings")
            cboFolderMetadataField.Show()
            Exit Sub
        End If

        If FileNameSelected() = False Then
            MessageBox.Show("At least one of the CSV fields must be mapped to <PATHANDFILENAME>")
            TabControl2.SelectedTab = tabCSVFieldMappings
            Exit Sub
        End If

        If cbDocClass.Text = "" Then
            MessageBox.Show("Please enter a default doc class in the import options")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        If cbAuthor.Text = "" Then
            MessageBox.Show("Please enter a default author in the import options")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        CSVImport(True)

    End Sub

    ''' <summary>
    ''' Looks at every mapping row whether it is checked or not, and matches
    ''' "&lt;PATHANDFILENAME&gt;" in any case because of Option Compare Text.
    ''' </summary>
    Private Function FileNameSelected() As Boolean
        Dim bolFieldFound As Boolean
        FileNameSelected = False
        For Each checkedItem As ListViewItem In lvCSVImportFieldMappings.Items
            If checkedItem.SubItems(1).Text = "<PATHANDFILENAME>" Then
                FileNameSelected = True
                Exit For
            End If
        Next
    End Function


End Class
