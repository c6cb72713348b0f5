' Turns one parsed CSV row into a folder, zip or single-document import into a workspace, and
' reports each outcome in the progress list, the log and the exception tree. ProcessCSVRow first
' finds the target workspace, using one of three sources chosen by radio buttons. It then builds a
' folder path inside that workspace and picks directory, zip or single-file handling from the
' row's type column. For single files it maps CSV columns to profile fields through the
' field-mapping list, validating values and falling back to per-field defaults and form combo
' boxes before calling CSVImportDoc. When boltest is set the row is only checked and its planned
' location shown, and apart from the abort return every call ends in FinishCSVRow. Option Compare
' Text makes the = and <> string tests below ignore case.
Option Compare Text

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Handles one CSV row. csvfields holds the row's values in column order, and the three
    ''' field-number arguments are zero-based indexes into it for the file path, the folder-mapping
    ''' value and the type value. versionimporttype, docnum and version are passed unchanged to
    ''' CSVImportDoc. With no As clause the return type is Object: CSVImportDoc's result for a real
    ''' single-file import, otherwise Nothing.
    ''' </summary>
    Private Function ProcessCSVRow(csvfields() As String, csvfilenamefieldnumber As Integer, csvfoldermapfieldnumber As Integer, boltest As Boolean, versionimporttype As Integer, docnum As Integer, version As Integer, typefield As Integer)

        ' Reassigned each time a progress message is added, so at the end it refers to the latest
        ' message, which FinishCSVRow scrolls into view.
        Dim lviCSV As ListViewItem
        Try
            Debug.Print(String.Join(",", csvfields))
            ' The raw row is echoed first so that every later status line appears directly under
            ' the row it belongs to.
            lviCSV = lvProgress.Items.Add(String.Join(",", csvfields))
            lviCSV.EnsureVisible()
            ' workspace is late-bound and read with string keys such as "name", "id", "database"
            ' and "wstype", so it must be a dictionary-like object from FindWorkspace or RestCall.
            Dim workspace As Object = Nothing
            Dim workspacenumber As Integer
            Dim wsname As String = ""
            Dim designatedworkspaceid As String = ""
            Dim uploadpath As String
            Dim csvimportfieldlvi As ListViewItem
            Dim metadatahash As New Dictionary(Of String, String)
            Dim commentvalue As String = ""
            Dim returnvalue As Object = Nothing
            Dim namevalue As String = ""
            Dim errormessage As String

            If rbCSVImportIntoMetadataWorkspaces.Checked = True Then
                ' FindWorkspace sets workspacenumber to a match count, which the Select below
                ' reads. Only exactly one match keeps the workspace; -1, 0 and several matches all
                ' clear it, so the row is reported and skipped.
                workspace = FindWorkspace(csvfields, workspacenumber)

                ' Example: lookup values that match two workspaces give workspacenumber 2, which
                ' falls to Case Else and is reported as "Multiple Workspace found".
                Select Case workspacenumber
                    Case -1
                        workspace = Nothing
                        ' Each failed lookup is shown in red and written to both the log and the
                        ' exception tree with the full row text, so it can be traced back to its
                        ' CSV line.
                        lviCSV = lvProgress.Items.Add("Error locating Workspace")
                        lviCSV.ForeColor = Color.Red
                        WriteLog(bolLog, "ERROR: locating Workspace " & String.Join(",", csvfields))
                        WriteException("ERROR: locating Workspace " & String.Join(",", csvfields))
                    Case 0
                        workspace = Nothing
                        lviCSV = lvProgress.Items.Add("No Workspace found")
                        lviCSV.ForeColor = Color.Red
                        WriteLog(bolLog, "ERROR: No Workspaces found " & String.Join(",", csvfields))
                        WriteException("ERROR: No Workspaces found " & String.Join(",", csvfields))
                    Case 1
                        ' Only this case leaves workspace set, so only a uniquely matched
                        ' workspace lets the row go on.
                        WriteLog(bolLog, "Workspace found " + workspace("name") + " " + String.Join(",", csvfields))
                    Case Else
                        workspace = Nothing
                        lviCSV = lvProgress.Items.Add("Multiple Workspace found")
                        lviCSV.ForeColor = Color.Red
                        WriteLog(bolLog, "ERROR: Multiple Workspaces found " & String.Join(",", csvfields))
                        WriteException("ERROR: Multiple Workspaces found " & String.Join(",", csvfields))
                End Select

            ElseIf rbCSVImportIntoWorkspace.Checked = True Then
                'the workspace will be defined in the Import Workspace, check to see if one is selected

                'check to see if the workspace has already been defined by calling this routine previously
                If IsNothing(workspace) = True Then

                    ' The ID must contain "!" because the part before the first "!" becomes the
                    ' library name in the request URL. Example: an ID of "LIB!42" gives
                    ' databasename "LIB" and the URL "/libraries/LIB/workspaces/LIB!42". An empty
                    ' label, or one without "!", goes to the message box branch.
                    If lblWorkspaceID.Text <> "" And lblWorkspaceID.Text.Contains("!") Then
                        designatedworkspaceid = lblWorkspaceID.Text
                        Dim databasename As String
                        Dim workspaceidsplitchar() As Char = {"!"c}
                        Dim temp() As String = designatedworkspaceid.Split(workspaceidsplitchar)
                        databasename = temp(0)
                        Dim requestURL As String = "/libraries/" & databasename & "/workspaces/" & designatedworkspaceid

                        'get the workspace and folder information
                        workspace = RestCall(requestURL, "GET", Not bolAborted, , , , "ProcessCSVRow")
                        ' bolAborted is checked right after the call. If it is set, processing is
                        ' flagged as stopped and the method returns Nothing at once, without a
                        ' progress message and without FinishCSVRow.
                        If bolAborted = True Then

                            bolProcessing = False
                            Return Nothing
                        End If

                        ' A Nothing response leaves workspace Nothing and adds no message here, so
                        ' the check below skips the row without comment.
                        If workspace IsNot Nothing Then
                            ' The workspace record sits under the response's "data" key. It is
                            ' unwrapped so that later code can read "name", "id" and "database"
                            ' directly.
                            If workspace.containskey("data") Then
                                workspace = workspace("data")
                            Else
                                lviCSV = lvProgress.Items.Add("Error locating workspace using Workspace ID")
                                lviCSV.ForeColor = Color.Red
                                WriteLog(bolLog, "ERROR: locating Workspace using Workspace ID " & lblWorkspaceID.Text)
                                WriteException("ERROR: locating Workspace using Workspace ID " & lblWorkspaceID.Text)
                                workspace = Nothing
                            End If
                        End If
                    Else
                        ' With no workspace selected the user is sent to the workspace tab, and
                        ' workspace stays Nothing, so this row imports nothing.
                        MessageBox.Show("Please select a workspace for the CSV import")
                        TabControl1.SelectedTab = TabMyMatters
                    End If

                End If

            Else
                'no workspace was defined in the CSV row or defined in the Import Options, break out

                workspace = Nothing
            End If

            ' Everything below needs a workspace. When it is Nothing the method goes straight to
            ' FinishCSVRow with returnvalue still Nothing.
            If workspace IsNot Nothing Then
                ' wsname is the folder path inside the workspace, without the workspace name. A
                ' non-empty base folder is expanded by CheckForVariablesInFolderPath against this
                ' workspace before any per-row part is appended.
                If txtWorkspaceFolder.Text <> "" Then
                    wsname = CheckForVariablesInFolderPath(txtWorkspaceFolder.Text, workspace)
                    WriteLog(bolLog, "Doc will be imported into " & wsname)
                Else
                    wsname = ""
                End If
                If rbAddDocsToSameFolder.Checked = True Then
                    'nothing additional needs to be appended
                ElseIf rbAddDocsToFilepathFolders.Checked = True Then
                    ' The folder-map column is split on backslashes, and the segments from the
                    ' 1-based start number up to, but not including, the last one are appended.
                    ' Example: "C:\Data\Client\Matter\a.pdf" with start number 2 splits into five
                    ' parts; the loop covers indexes 1 to 3 and appends "Data\Client\Matter".
                    Dim filepath As String() = csvfields(csvfoldermapfieldnumber).Split("\"c)
                    ' If the start number is not numeric or exceeds the segment count, this line
                    ' throws and the Catch reports the row.
                    Debug.Print(filepath(CInt(txtFolderPathStartNumber.Text) - 1))
                    ' When the start index is past the second-to-last segment, the loop runs zero
                    ' times and wsname keeps only the base folder.
                    For partnumber As Integer = CInt(txtFolderPathStartNumber.Text) - 1 To filepath.GetUpperBound(0) - 1
                        If wsname = "" Then
                            wsname = filepath(partnumber)
                        Else
                            wsname = wsname & "\" & filepath(partnumber)
                        End If
                    Next 'partnumber
                ElseIf rbAddDocsBasedonMetadataMap.Checked = True Then
                    'loop through the folder list
                    For Each lviFolder As Object In lvCSVFolderMappings.Items
                        ' The first mapping whose key matches the row's folder value wins, and
                        ' Exit For stops the search there. With no match, wsname keeps only the
                        ' base folder.
                        If lviFolder.Text.ToUpper = csvfields(csvfoldermapfieldnumber).ToUpper Then
                            If wsname = "" Then
                                wsname = CheckForVariablesInFolderPath(lviFolder.SubItems(1).Text, workspace)
                            Else
                                wsname = wsname & "\" & CheckForVariablesInFolderPath(lviFolder.SubItems(1).Text, workspace)
                            End If
                            Exit For
                        End If
                    Next

                End If
                ' Joins the workspace name and folder path with exactly one backslash. Example:
                ' name "Acme" and wsname "Docs\Tax" give "Acme\Docs\Tax", while an empty wsname
                ' gives "Acme\".
                If wsname.StartsWith("\") Then
                    uploadpath = workspace("name") + wsname
                Else
                    uploadpath = workspace("name") + "\" + wsname
                End If

                ' In test mode the computed location is shown so the folder mapping can be checked
                ' before a real run.
                If boltest = True Then
                    lviCSV = lvProgress.Items.Add("Import location will be " & uploadpath)
                    lviCSV.ForeColor = Color.Green
                End If

                Dim path As String = csvfields(csvfilenamefieldnumber)
                'handle long paths
                Dim newpath As String
                ' The extended form is used for existence checks and imports, while the original
                ' path is kept for messages and file names.
                newpath = ToExtendedPath(path)

                'check to see if the directory type is specified.  If so, then import as a directory
                If validBatchCSVImportDirectories.Contains(csvfields(typefield).ToLower) Then
                    ' Rows get here because their lowercased type value is listed in
                    ' validBatchCSVImportDirectories. A directory that does not exist is skipped
                    ' without any progress message.
                    If IO.Directory.Exists(newpath) = True Then
                        ' The second item of the tuple from GetDirectoryStats is added to the
                        ' progress bar maximum, so the bar's range grows by that amount before the
                        ' import starts.
                        Dim totals = GetDirectoryStats(newpath)

                        pbarImport.Maximum = pbarImport.Maximum + totals.Item2
                        lviCSV = lvProgress.Items.Add("Directory defined in CSV file will be imported: " & path)
                        lviCSV.ForeColor = Color.Green
                        ' Folders are created and content uploaded only outside test mode.
                        If Not boltest Then
                            Dim destinationfolders() As String
                            Dim i As Integer = 0
                            Dim foldername As Object
                            Dim tempfoldername As String = ""
                            ' Walks wsname one segment at a time, finding or creating each folder
                            ' under the previous one. The first level is made under the workspace
                            ' with its "wstype"; deeper levels use the parent's "id" and
                            ' "folder_type". An empty wsname still splits into one empty segment,
                            ' so the loop always runs at least once and tempfoldername always ends
                            ' up holding an id.
                            destinationfolders = wsname.Split("\"c)
                            foldername = workspace
                            For Each foldertoexamine As String In destinationfolders
                                i = i + 1
                                If i = 1 Then
                                    foldername = CreateOrFindFolder(foldername("id"), foldertoexamine, foldername("wstype"), True)
                                    tempfoldername = foldername("id")
                                Else
                                    foldername = CreateOrFindFolder(tempfoldername, foldertoexamine, foldername("folder_type"), True)
                                    tempfoldername = foldername("id")
                                End If
                            Next
                            ' The directory is imported into the deepest folder reached,
                            ' identified by tempfoldername and named from that folder's record.
                            ImportFolder(newpath, tempfoldername, "folder", foldername("name"))
                        End If
                    End If
                Else
                    ' File rows are handled either as a zip extraction or as a single document; in
                    ' both cases the file must exist at the extended path.
                    If IO.File.Exists(newpath) = True Then
                        Dim filenameinfo As IO.FileInfo = New IO.FileInfo(newpath)

                        ' Both conditions are needed: zip extraction must be enabled on the form,
                        ' and the row's lowercased type must be a listed zip type.
                        If chkExtractZipFiles.Checked = True And validBatchCSVImportZipTypes.Contains(csvfields(typefield).ToLower) Then
                            lviCSV = lvProgress.Items.Add("Zip file will be extracted and imported: " & path)
                            lviCSV.ForeColor = Color.Green
                            If Not boltest Then
                                Dim destinationfolders() As String
                                Dim i As Integer = 0
                                Dim foldername As Object
                                Dim tempfoldername As String = ""
                                ' The same folder walk as in the directory branch, so the zip's
                                ' contents land in the folder a single file would use.
                                destinationfolders = wsname.Split("\"c)
                                foldername = workspace
                                For Each foldertoexamine As String In destinationfolders
                                    i = i + 1
                                    If i = 1 Then
                                        foldername = CreateOrFindFolder(foldername("id"), foldertoexamine, foldername("wstype"), True)
                                        tempfoldername = foldername("id")
                                    Else
                                        foldername = CreateOrFindFolder(tempfoldername, foldertoexamine, foldername("folder_type"), True)
                                        tempfoldername = foldername("id")
                                    End If
                                Next
                                ' The zip's own file name is taken from the original path, not the
                                ' extended one.
                                ImportNestedZip(tempfoldername, newpath, IO.Path.GetFileName(path))
                            End If
                        Else

                            ' imgfields maps a profile field key (the mapping row's Tag) to this
                            ' row's value, and metadefaults maps the same key to the default in
                            ' the mapping's third column. Both are filled together, so every key
                            ' in imgfields also exists in metadefaults, and the default lookups
                            ' below never miss.
                            Dim imgfields As New Dictionary(Of String, String)
                            Dim metadefaults As New Dictionary(Of String, String)
                            commentvalue = ""
                            ' Mapping row x describes CSV column x, so the mapping list and the
                            ' row must line up. A used mapping that lies beyond the end of the row
                            ' makes csvfields(x) throw, and the Catch reports the row.
                            For x As Integer = 0 To lvCSVImportFieldMappings.Items.Count - 1
                                csvimportfieldlvi = lvCSVImportFieldMappings.Items(x)
                                ' "<NONE>" in the first column, or an empty or "<SKIP>" target,
                                ' turns a column off. Under Option Compare Text these tests ignore
                                ' case.
                                If csvimportfieldlvi.Text = "<NONE>" Then
                                    'do nothing
                                Else
                                    'check to see if the import type is not specified
                                    If csvimportfieldlvi.SubItems(1).Text <> "" And csvimportfieldlvi.SubItems(1).Text <> "<SKIP>" Then
                                        ' Every column mapped to "Comments" goes into one comment,
                                        ' one "Header: value" line each. Example: "Client" =
                                        ' "Acme" and "Note" = "urgent" give "Client: Acme", a new
                                        ' line, then "Note: urgent".
                                        If csvimportfieldlvi.SubItems(1).Text = "Comments" Then
                                            If commentvalue = "" Then
                                                commentvalue = csvimportfieldlvi.SubItems(0).Text & ": " & csvfields(x)
                                            Else
                                                commentvalue = commentvalue & vbNewLine & csvimportfieldlvi.SubItems(0).Text & ": " & csvfields(x)
                                            End If
                                        Else
                                            ' Add throws if two mappings carry the same Tag, which
                                            ' ends the row in the Catch.
                                            imgfields.Add(csvimportfieldlvi.Tag, csvfields(x))
                                            metadefaults.Add(csvimportfieldlvi.Tag, csvimportfieldlvi.SubItems(2).Text)
                                        End If
                                    End If
                                End If  'csvimportfieldlvi is <NONE>

                            Next  'csvimportfieldlvi
                            ' Rebuilt for each row, so no values carry over from the previous row.
                            metadatahash = New Dictionary(Of String, String)
                            If commentvalue <> "" Then
                                metadatahash.Add("comment", commentvalue)
                            End If
                            ' Names longer than 254 characters are cut to their first 254; shorter
                            ' names pass unchanged.
                            If imgfields.ContainsKey("name") Then
                                If imgfields("name").ToString.Length > 254 Then
                                    namevalue = imgfields("name").ToString.Substring(0, 254)
                                Else
                                    namevalue = imgfields("name")
                                End If
                                metadatahash.Add("name", namevalue)
                            End If

                            ' Type, class, author and operator follow one pattern. A valid CSV
                            ' value is used; otherwise the mapping's default is tried if it is not
                            ' empty. Failures are logged and, in debug mode, listed in red.
                            ' ValidateMetadata checks a value against the named list in the
                            ' workspace's database and also receives the test flag.
                            If imgfields.ContainsKey("type") Then
                                If ValidateMetadata(boltest, "types", imgfields("type"), workspace("database")) Then
                                    metadatahash.Add("type", imgfields("type"))
                                Else
                                    WriteLog(bolLog, "Invalid Doc Type in csv row")
                                    If chkDebug.Checked = True Then
                                        lviCSV = lvProgress.Items.Add("Invalid Doc Type in csv row")
                                        lviCSV.ForeColor = Color.Red
                                        lviCSV.EnsureVisible()
                                    End If

                                    ' If neither the CSV value nor the default is valid, "type" is
                                    ' left out of the profile and the row is still imported.
                                    If metadefaults("type") <> "" Then
                                        ' The default is validated the same way as the CSV value,
                                        ' so an invalid default is not sent either.
                                        If ValidateMetadata(boltest, "types", metadefaults("type"), workspace("database")) Then
                                            metadatahash.Add("type", metadefaults("type"))
                                        Else
                                            WriteLog(bolLog, "Invalid Default Doc Type " & metadefaults("type"))
                                            If chkDebug.Checked = True Then
                                                lviCSV = lvProgress.Items.Add("Invalid Default Doc Type " & metadefaults("type"))
                                                lviCSV.ForeColor = Color.Red
                                                lviCSV.EnsureVisible()
                                            End If

                                        End If
                                    Else
                                        WriteLog(bolLog, "Default Doc Type not defined in row " & path)
                                    End If
                                End If
                            Else
                                WriteLog(bolLog, "Doc Type not defined in row " & path)
                            End If

                            If imgfields.ContainsKey("class") Then
                                If ValidateMetadata(boltest, "classes", imgfields("class"), workspace("database")) Then
                                    metadatahash.Add("class", imgfields("class"))
                                Else
                                    WriteLog(bolLog, "Invalid Doc Class in csv row")
                                    If chkDebug.Checked = True Then
                                        lviCSV = lvProgress.Items.Add("Invalid Doc Class in csv row")
                                        lviCSV.ForeColor = Color.Red
                                        lviCSV.EnsureVisible()
                                    End If

                                    If metadefaults("class") <> "" Then
                                        If ValidateMetadata(boltest, "classes", metadefaults("class"), workspace("database")) Then
                                            metadatahash.Add("class", metadefaults("class"))
                                        Else
                                            WriteLog(bolLog, "Invalid Default Doc Class " & metadefaults("class"))
                                            If chkDebug.Checked = True Then
                                                lviCSV = lvProgress.Items.Add("Invalid Default Doc Class " & metadefaults("class"))
                                                lviCSV.ForeColor = Color.Red
                                                lviCSV.EnsureVisible()
                                            End If
                                        End If
                                    Else
                                        WriteLog(bolLog, "Default Doc Class not defined in row " & path)
                                    End If
                                End If
                            Else
                                WriteLog(bolLog, "Doc Class not defined in row " & path)
                            End If


                            ' Subclass is copied as it stands, without validation.
                            If imgfields.ContainsKey("subclass") Then
                                metadatahash.Add("subclass", imgfields("subclass"))
                            End If

                            'if no class is defined in the csv and the metadefaults, use the docclass combobox
                            If Not metadatahash.ContainsKey("class") Then

                                ' When neither the CSV nor its default gave a valid class, the
                                ' form's class boxes are used: the email class for .MSG files and
                                ' the general class for everything else, with a case-insensitive
                                ' extension test. An empty box leaves class unset.
                                If filenameinfo.Extension.ToUpper = ".MSG" Then
                                    If cbEmailDocClass.Text <> "" Then
                                        metadatahash.Add("class", cbEmailDocClass.Text)
                                    End If
                                Else
                                    If cbDocClass.Text <> "" Then
                                        metadatahash.Add("class", cbDocClass.Text)
                                    End If
                                End If
                            End If

                            If imgfields.ContainsKey("author") Then
                                If ValidateMetadata(boltest, "users", imgfields("author"), workspace("database")) Then
                                    metadatahash.Add("author", imgfields("author"))
                                Else
                                    WriteLog(bolLog, "Invalid Author in csv row")
                                    If chkDebug.Checked = True Then
                                        lviCSV = lvProgress.Items.Add("Invalid Author in csv row")
                                        lviCSV.ForeColor = Color.Red
                                        lviCSV.EnsureVisible()
                                    End If
                                    ' Unlike type and class, an empty author default is not logged
                                    ' here; the cbAuthor fallback below covers that case.
                                    If metadefaults("author") <> "" Then
                                        If ValidateMetadata(boltest, "users", metadefaults("author"), workspace("database")) Then
                                            metadatahash.Add("author", metadefaults("author"))
                                        Else
                                            WriteLog(bolLog, "Invalid Default Author " & metadefaults("author"))
                                            If chkDebug.Checked = True Then
                                                lviCSV = lvProgress.Items.Add("Invalid Author " & metadefaults("author"))
                                                lviCSV.ForeColor = Color.Red
                                                lviCSV.EnsureVisible()
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                WriteLog(bolLog, "Author not defined in row " & path)
                            End If
                            ' Runs whether or not an author column is mapped, so the form's author
                            ' fills in whenever no valid CSV or default author was found. If that
                            ' box is empty too, the profile has no author.
                            If Not metadatahash.ContainsKey("author") Then
                                If cbAuthor.Text <> "" Then
                                    metadatahash.Add("author", cbAuthor.Text)
                                Else
                                    WriteLog(bolLog, "No Default Author specified in Import Options")
                                    If chkDebug.Checked = True Then
                                        lviCSV = lvProgress.Items.Add("No Default Author specified in Import Options")
                                        lviCSV.ForeColor = Color.Red
                                        lviCSV.EnsureVisible()
                                    End If

                                End If
                            End If

                            ' Operator has no form-level fallback, and nothing is logged when its
                            ' column is not mapped.
                            If imgfields.ContainsKey("operator") Then
                                If ValidateMetadata(boltest, "users", imgfields("operator"), workspace("database")) Then
                                    metadatahash.Add("operator", imgfields("operator"))
                                Else
                                    WriteLog(bolLog, "Invalid Operator in csv row")
                                    If chkDebug.Checked = True Then
                                        lviCSV = lvProgress.Items.Add("Invalid Operator in csv row")
                                        lviCSV.ForeColor = Color.Red
                                        lviCSV.EnsureVisible()
                                    End If

                                    If metadefaults("operator") <> "" Then
                                        If ValidateMetadata(boltest, "users", metadefaults("operator"), workspace("database")) Then
                                            metadatahash.Add("operator", metadefaults("operator"))
                                        Else
                                            WriteLog(bolLog, "Invalid Default Operator " & metadefaults("operator"))
                                            If chkDebug.Checked = True Then
                                                lviCSV = lvProgress.Items.Add("Invalid Default Operator " & metadefaults("operator"))
                                                lviCSV.ForeColor = Color.Red
                                                lviCSV.EnsureVisible()
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            ' IsDate gates the conversion so that Convert.ToDateTime is only given
                            ' parseable text. An invalid date is reported and its field left out,
                            ' while the import goes on. The format writes ISO 8601 text with seven
                            ' fractional digits and the local UTC offset.
                            If imgfields.ContainsKey("createdate") Then
                                If IsDate(imgfields("createdate")) Then
                                    metadatahash.Add("file_create_date", Convert.ToDateTime(imgfields("createdate")).ToString("yyyy-MM-ddTHH:mm:ss.fffffffzzz"))
                                    ' In a supervised import the same value also sets create_date;
                                    ' otherwise only file_create_date is sent.
                                    If chkSupervisedImport.Checked = True Then
                                        metadatahash.Add("create_date", Convert.ToDateTime(imgfields("createdate")).ToString("yyyy-MM-ddTHH:mm:ss.fffffffzzz"))
                                    End If

                                Else
                                    lviCSV = lvProgress.Items.Add("Invalid create date format detected " & imgfields("createdate"))
                                    lviCSV.ForeColor = Color.Red
                                    WriteLog(bolLog, "Invalid create date format " & imgfields("createdate") & " " & path)

                                End If
                            End If
                            If imgfields.ContainsKey("editdate") Then
                                If IsDate(imgfields("editdate")) Then
                                    metadatahash.Add("file_edit_date", Convert.ToDateTime(imgfields("editdate")).ToString("yyyy-MM-ddTHH:mm:ss.fffffffzzz"))
                                    If chkSupervisedImport.Checked = True Then
                                        metadatahash.Add("edit_date", Convert.ToDateTime(imgfields("editdate")).ToString("yyyy-MM-ddTHH:mm:ss.fffffffzzz"))
                                    End If
                                Else
                                    lviCSV = lvProgress.Items.Add("Invalid edit date format detected " & imgfields("editdate"))
                                    lviCSV.ForeColor = Color.Red
                                    WriteLog(bolLog, "Invalid edit date format " & imgfields("editdate") & " " & path)
                                End If
                            End If

                            ' Each custom field is handed to AddCSVToProfile together with its
                            ' default, the profile being built and the workspace's database, and
                            ' only when its column is mapped.
                            If imgfields.ContainsKey("custom1") = True Then
                                AddCSVToProfile(boltest, "custom1", imgfields("custom1"), metadefaults("custom1"), metadatahash, workspace("database"))
                            End If
                            If imgfields.ContainsKey("custom2") = True Then
                                ' custom2 is paired with custom1 as its parent, whose values are
                                ' read from imgfields and metadefaults. custom1 must therefore
                                ' also be mapped whenever custom2 is, or the lookup throws and the
                                ' Catch reports the row.
                                AddCSVToProfileParentChild(boltest, "custom2", imgfields("custom2"), metadefaults("custom2"), imgfields("custom1"), metadefaults("custom1"), metadatahash, workspace("database"))
                            End If
                            If imgfields.ContainsKey("custom3") = True Then
                                AddCSVToProfile(boltest, "custom3", imgfields("custom3"), metadefaults("custom3"), metadatahash, workspace("database"))
                            End If
                            If imgfields.ContainsKey("custom4") = True Then
                                AddCSVToProfile(boltest, "custom4", imgfields("custom4"), metadefaults("custom4"), metadatahash, workspace("database"))
                            End If
                            If imgfields.ContainsKey("custom5") = True Then
                                AddCSVToProfile(boltest, "custom5", imgfields("custom5"), metadefaults("custom5"), metadatahash, workspace("database"))
                            End If
                            If imgfields.ContainsKey("custom6") = True Then
                                AddCSVToProfile(boltest, "custom6", imgfields("custom6"), metadefaults("custom6"), metadatahash, workspace("database"))
                            End If
                            If imgfields.ContainsKey("custom7") = True Then
                                AddCSVToProfile(boltest, "custom7", imgfields("custom7"), metadefaults("custom7"), metadatahash, workspace("database"))
                            End If
                            If imgfields.ContainsKey("custom8") = True Then
                                AddCSVToProfile(boltest, "custom8", imgfields("custom8"), metadefaults("custom8"), metadatahash, workspace("database"))
                            End If
                            If imgfields.ContainsKey("custom9") = True Then
                                AddCSVToProfile(boltest, "custom9", imgfields("custom9"), metadefaults("custom9"), metadatahash, workspace("database"))
                            End If
                            If imgfields.ContainsKey("custom10") = True Then
                                AddCSVToProfile(boltest, "custom10", imgfields("custom10"), metadefaults("custom10"), metadatahash, workspace("database"))
                            End If
                            If imgfields.ContainsKey("custom11") = True Then
                                AddCSVToProfile(boltest, "custom11", imgfields("custom11"), metadefaults("custom11"), metadatahash, workspace("database"))
                            End If
                            If imgfields.ContainsKey("custom12") = True Then
                                AddCSVToProfile(boltest, "custom12", imgfields("custom12"), metadefaults("custom12"), metadatahash, workspace("database"))
                            End If
                            If imgfields.ContainsKey("custom29") = True Then
                                AddCSVToProfile(boltest, "custom29", imgfields("custom29"), metadefaults("custom29"), metadatahash, workspace("database"))
                            End If
                            If imgfields.ContainsKey("custom30") = True Then
                                ' Mirrors the custom2 case, with custom29 as the parent of
                                ' custom30 and the same need for custom29 to be mapped.
                                AddCSVToProfileParentChild(boltest, "custom30", imgfields("custom30"), metadefaults("custom30"), imgfields("custom29"), metadefaults("custom29"), metadatahash, workspace("database"))
                            End If

                            ' In test mode returnvalue stays Nothing. Otherwise CSVImportDoc
                            ' receives the upload path, workspace, folder path, file and collected
                            ' profile, and its result becomes the method's return value.
                            If Not boltest Then
                                returnvalue = CSVImportDoc(uploadpath, workspace, wsname, newpath, metadatahash, versionimporttype, docnum, version)
                            End If
                        End If  'import not zip
                    Else
                        ' A missing file is logged and written to the exception tree together with
                        ' the full row.
                        lviCSV = lvProgress.Items.Add("File not found")
                        lviCSV.ForeColor = Color.Red
                        WriteLog(bolLog, "ERROR: File not found " & String.Join(",", csvfields))
                        WriteException("ERROR: File not found " & String.Join(",", csvfields))
                    End If
                End If
            End If  'workspace is not nothing

            Return FinishCSVRow(lviCSV, returnvalue)
        Catch ex As Exception
            ' GetErrorLine supplies the failing line for the log. This errormessage is separate
            ' from the variable of the same name declared inside the Try.
            Dim errormessage As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ProcessCSVRow: Line number " & errormessage & " : " & ex.Message)
            lviCSV = lvProgress.Items.Add(ex.Message)
            lviCSV.ForeColor = Color.Red
            lviCSV.EnsureVisible()
            ' WriteException returns a tree node, so the exception message can be nested under the
            ' general heading.
            Dim trace As TreeNode = WriteException("Error in ProcessCSVRow routine")
            WriteException(ex.Message, trace)
        End Try
        ' Reached only after an exception and returns Nothing. lviCSV here is the red error item
        ' just added.
        Return FinishCSVRow(lviCSV, Nothing)

    End Function

    ''' <summary>
    ''' Shared ending for each row: it scrolls the last message into view, lets the window handle
    ''' pending messages and returns the value passed in unchanged.
    ''' </summary>
    Private Function FinishCSVRow(lviCSV As ListViewItem, returnvalue As Object) As Object
        lviCSV.EnsureVisible()
        ' DoEvents lets queued UI events, such as repaints and clicks, run before the caller moves
        ' on to the next row, which keeps the form responsive during a long import.
        Application.DoEvents()

        Return returnvalue
    End Function

End Class
