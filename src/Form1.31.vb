' Turns one row of a batch CSV into an import: it resolves a target workspace, works out a folder
' path inside it, and then imports a whole directory, an extracted zip, or a single file with
' profile metadata built from the row. The workspace comes from one of three radio-button modes.
' The folder path comes from one of three folder modes, and the row's type column picks the kind
' of import. Shared form state carries the outcome: csvRowFailed and csvRowFailReason are reset
' for each row and set through MarkCSVRowFailed, while lvProgress, the log and the exception tree
' receive messages as the row is handled. Only the single-file branch assigns the returned
' response, and no folder creation or import call is made when boltest is set. Option Compare Text
' makes every = and <> string comparison in this file case-insensitive.
Option Compare Text

Imports System.IO
Imports Newtonsoft.Json
Imports MisaTor.ExportSearchLists
Imports IWManage.Interop
Imports System.Text.Encoding
Imports System.Web
Imports System.Runtime.CompilerServices
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Microsoft.WindowsAPICodePack.Dialogs.Controls
Imports Microsoft.WindowsAPICodePack.Shell
Imports System.Drawing
Imports SharpCompress

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' csvfilenamefieldnumber, csvfoldermapfieldnumber and typefield are zero-based column indexes
    ''' into csvfields. versionimporttype, docnum and version are not read here and are only passed
    ''' on to CSVImportDoc. boltest turns the row into a dry run that reports locations and
    ''' validates values without calling the create or import routines. The result is the
    ''' CSVImportDoc response, or Nothing for directories, zips, test runs, failures and early
    ''' returns.
    ''' </summary>
    Private Function ProcessCSVRow(csvfields() As String, csvfilenamefieldnumber As Integer, csvfoldermapfieldnumber As Integer, boltest As Boolean, versionimporttype As Integer, docnum As Integer, version As Integer, typefield As Integer) As Object

        Dim lviDocProgress As ListViewItem
        Dim Workspace As Object = Nothing
        Dim starterfolderid As String = ""
        Dim workspaceid As String = ""
        Dim sesstoken As String
        Dim objMetadata As New Dictionary(Of String, String)
        Dim Comment As String = ""
        Dim response As Object = Nothing
        Dim tnResponse As TreeNode
        Dim docname As String = ""
        ' These are shared form fields, so they are cleared first; otherwise a failure recorded
        ' for an earlier row would still be visible to the caller after this row.
        csvRowFailed = False
        csvRowFailReason = ""
        Try
            Debug.Print(String.Join(",", csvfields))
            ' The raw row is echoed as a progress line, and lviDocProgress is then reused for each
            ' later message so that the final EnsureVisible scrolls to whatever was added last.
            lviDocProgress = lvProgress.Items.Add(String.Join(",", csvfields))
            lviDocProgress.EnsureVisible()

            'identify the workspace from the csv file
            Dim lds As Integer
            Dim lvsi As ListViewItem

            ' Workspace mode: match a workspace from the row's own values, load the workspace
            ' chosen on the form, or (the final Else) use none.
            If rbCSVImportIntoMetadataWorkspaces.Checked = True Then
                'find the workspace from the row contents (by)
                Workspace = FindWorkspace(csvfields, lds)
                ' lds is read after FindWorkspace as the number of matches. Only exactly 1 keeps
                ' the workspace; -1, 0 and two or more all clear it, so the row is marked failed
                ' in the check below.
                Select Case lds 'lds = number of Workspaces located
                    Case -1
                        Workspace = Nothing
                        lviDocProgress = lvProgress.Items.Add("Error locating Workspace")
                        lviDocProgress.ForeColor = Color.Red
                        WriteLog(bolLog, "ERROR: locating Workspace " & String.Join(",", csvfields))
                        WriteException("ERROR: locating Workspace " & String.Join(",", csvfields), Nothing, Nothing)
                    Case 0
                        Workspace = Nothing
                        lviDocProgress = lvProgress.Items.Add("No Workspace found")
                        lviDocProgress.ForeColor = Color.Red
                        WriteLog(bolLog, "ERROR: No Workspaces found " & String.Join(",", csvfields))
                        WriteException("ERROR: No Workspaces found " & String.Join(",", csvfields), Nothing, Nothing)
                    Case 1
                        ' Workspace is used as a keyed object from here on; "name", "id", "wstype"
                        ' and "database" are read from it later.
                        WriteLog(bolLog, "Workspace found " + Workspace("name") + " " + String.Join(",", csvfields))
                    Case Else
                        Workspace = Nothing
                        lviDocProgress = lvProgress.Items.Add("Multiple Workspace found")
                        lviDocProgress.ForeColor = Color.Red
                        WriteLog(bolLog, "ERROR: Multiple Workspaces found " & String.Join(",", csvfields))
                        WriteException("ERROR: Multiple Workspaces found " & String.Join(",", csvfields), Nothing, Nothing)
                End Select
            ElseIf rbCSVImportIntoWorkspace.Checked Then
                If IsNothing(Workspace) Then
                    'find the workspace from the dropdown

                    If lblWorkspaceID.Text <> "" And lblWorkspaceID.Text.Contains("!") Then
                        Dim arrWsDetails As String() = lblWorkspaceID.Text.Split("!")
                        Dim libraryid As String = arrWsDetails(0)
                        Dim apipath As String = "/libraries/" & libraryid & "/workspaces/" & lblWorkspaceID.Text
                        Workspace = RestCall(apipath, "GET", bolAborted, "", 1, False, "ProcessCSVRow")
                        ' An abort returns at once. This skips the final EnsureVisible and
                        ' DoEvents, leaves the response as Nothing and clears bolProcessing, which
                        ' is shared with the rest of the form.
                        If bolAborted Then
                            MarkCSVRowFailed("Aborted by user while loading workspace")
                            bolProcessing = False
                            Return Nothing
                        End If
                        If Not Workspace Is Nothing Then
                            ' The REST result wraps the workspace under "data". It is unwrapped so
                            ' that later lookups such as Workspace("name") and
                            ' Workspace("database") hit the workspace itself. If RestCall returns
                            ' Nothing, Workspace stays Nothing with no progress message, and the
                            ' row fails below.
                            If Workspace.containskey("data") Then
                                Workspace = Workspace("data")
                            Else
                                lviDocProgress = lvProgress.Items.Add("Error locating workspace using Workspace ID")
                                lviDocProgress.ForeColor = Color.Red
                                WriteLog(bolLog, "ERROR: locating Workspace using Workspace ID " & lblWorkspaceID.Text)
                                WriteException("ERROR: locating Workspace using Workspace ID " & lblWorkspaceID.Text, Nothing, Nothing)
                                Workspace = Nothing
                            End If
                        End If
                    Else
                        ' With no selection, Workspace stays Nothing, so after this prompt and tab
                        ' switch the row is still marked failed below. The prompt appears once for
                        ' every row processed in this state.
                        MessageBox.Show("Please select a workspace for the CSV import")
                        TabControl1.SelectedTab = TabMyMatters
                    End If
                End If
            Else
                'else we are going to use the imported row from existing metadata
                Workspace = Nothing
            End If

            ' The failure reason depends on the mode. Any mode other than metadata matching,
            ' including the third mode where Workspace is deliberately left Nothing, gets the
            ' "Could not load selected workspace" reason.
            If Workspace Is Nothing Then
                If rbCSVImportIntoMetadataWorkspaces.Checked = True Then
                    Select Case lds
                        Case -1
                            MarkCSVRowFailed("Error locating workspace")
                        Case 0
                            MarkCSVRowFailed("No workspace found for row metadata")
                        Case Else
                            MarkCSVRowFailed("Multiple workspaces found (" & lds.ToString & ")")
                    End Select
                Else
                    MarkCSVRowFailed("Could not load selected workspace " & lblWorkspaceID.Text)
                End If
            Else

                ' The default folder is resolved for each row because
                ' CheckForVariablesInFolderPath is given this row's workspace, so the same text
                ' can give a different path for each workspace.
                Dim defaultimportworkspacefolder As String = ""
                If txtWorkspaceFolder.Text.Trim <> "" Then
                    defaultimportworkspacefolder = NormaliseFolderPath(CheckForVariablesInFolderPath(txtWorkspaceFolder.Text, Workspace))
                End If

                Dim importfolder As String = ""
                Dim foldervalue As String = ""
                ' A negative or out-of-range mapping column leaves foldervalue empty instead of
                ' throwing. That empty value then falls through to the default-folder handling
                ' below.
                If csvfoldermapfieldnumber >= 0 AndAlso Not csvfoldermapfieldnumber > csvfields.GetUpperBound(0) Then
                    foldervalue = csvfields(csvfoldermapfieldnumber)
                End If
                If rbAddDocsToSameFolder.Checked Then
                    'Add docs to Same Folder - no need to do anything
                ElseIf rbAddDocsToFilepathFolders.Checked Then
                    'Add docs to folders based on file path - replicate and add to existing folder structure in CSV

                    Dim arrFilePath() As String = foldervalue.Split("\")
                    'dropped the last element of the array
                    Dim intstart As Integer = 1
                    ' The start number counts path segments from 1, and a non-numeric or smaller
                    ' value means 1. CInt rounds a fractional entry, so "2.5" becomes 2.
                    If IsNumeric(txtFolderPathStartNumber.Text) Then intstart = Math.Max(1, CInt(txtFolderPathStartNumber.Text))

                    Dim intleave As Integer = intstart - 1
                    ' The loop runs from segment intstart-1 up to the second-to-last segment,
                    ' which drops the file name. For "C:\Data\Client\Matter\doc.docx" the upper
                    ' bound is 4 and intFPLength is 3: a start of 1 gives "C:\Data\Client\Matter",
                    ' and a start of 3 gives "Client\Matter". A start past the end, or a value
                    ' with no backslash, runs no iterations and leaves importfolder empty.
                    Dim intFPLength As Integer = arrFilePath.GetUpperBound(0) - 1

                    For index As Integer = intleave To intFPLength
                        If importfolder = "" Then
                            importfolder = arrFilePath(index)
                        Else
                            importfolder = importfolder & "\" & arrFilePath(index)
                        End If
                    Next
                ElseIf rbAddDocsBasedonMetadataMap.Checked Then
                    'Add Docs to folders based on Metadata Map

                    For Each lvi In lvCSVFolderMappings.Items
                        ' The first mapping whose key equals the column value wins, ignoring case.
                        ' With no match importfolder stays empty and the default-folder rules
                        ' apply.
                        If lvi.Text.ToUpper = foldervalue.ToUpper Then
                            importfolder = CheckForVariablesInFolderPath(lvi.SubItems(1).Text, Workspace)
                            Exit For
                        End If
                    Next
                End If

                ' A non-empty row folder is appended to the default folder when one is set, so
                ' "Matters\Open" plus "Corr" gives "Matters\Open\Corr". Without a default folder
                ' the row folder is used on its own.
                importfolder = NormaliseFolderPath(importfolder)
                If importfolder <> "" Then
                    If defaultimportworkspacefolder <> "" Then
                        'relative folder
                        workspaceid = defaultimportworkspacefolder & "\" & importfolder
                    Else
                        'absolute folder
                        workspaceid = importfolder
                    End If
                Else
                    'no value specified in the csv field or variable not found in metadata
                    If defaultimportworkspacefolder <> "" Then
                        ' An empty row folder falls back to the default folder. The orange warning
                        ' is skipped in same-folder mode, because there an empty row folder is
                        ' expected.
                        workspaceid = defaultimportworkspacefolder
                        If Not rbAddDocsToSameFolder.Checked Then
                            lviDocProgress = lvProgress.Items.Add("No folder extracted from row, defaulting to Workspace Folder " & defaultimportworkspacefolder)
                            lviDocProgress.ForeColor = Color.DarkOrange
                            lviDocProgress.EnsureVisible()
                            WriteLog(bolLog, "No folder extracted from row (" & foldervalue & "), defaulting to Workspace Folder " & defaultimportworkspacefolder)
                        End If
                    Else
                        ' With neither a row folder nor a default folder there is nowhere to put
                        ' the document. The row fails and returns early, skipping the final
                        ' EnsureVisible and DoEvents.
                        lviDocProgress = lvProgress.Items.Add("No folder extracted from row and no Workspace Folder set - row not imported")
                        lviDocProgress.ForeColor = Color.Red
                        lviDocProgress.EnsureVisible()
                        WriteLog(bolLog, "ERROR: No folder extracted from row (" & foldervalue & ") and no Workspace Folder set " & String.Join(",", csvfields))
                        WriteException("ERROR: No folder extracted and no Workspace Folder set " & String.Join(",", csvfields), Nothing, Nothing)
                        MarkCSVRowFailed("No folder extracted from row and no Workspace Folder set")
                        Return Nothing
                    End If
                End If
                ' Despite its name, workspaceid now holds a backslash-separated folder path inside
                ' the workspace, not an id. That path is split into folder names when folders are
                ' created below.
                WriteLog(bolLog, "Doc will be imported into " & workspaceid)


                'add the workspaces name to the folder to create the target folder
                'remove a leading back slash (\) and add again
                If workspaceid.StartsWith("\") Then
                    ' The workspace name is prefixed so that exactly one backslash separates it
                    ' from the path: name "Acme" with "Corr\In" or "\Corr\In" both give
                    ' "Acme\Corr\In".
                    starterfolderid = Workspace("name") + workspaceid
                Else
                    starterfolderid = Workspace("name") + "\" + workspaceid
                End If

                'check if this batchrun was for a test
                If boltest = True Then
                    ' In a test run this line is the main visible result. The create and import
                    ' calls further down are all skipped while boltest is set.
                    lviDocProgress = lvProgress.Items.Add("Import location will be " & starterfolderid)
                    lviDocProgress.ForeColor = Color.Green
                End If

                'update filepath to be compatible with iManage API

                Dim docfilepath As String = csvfields(csvfilenamefieldnumber)
                ' The extended form is used for the file system checks and the import calls, while
                ' the plain docfilepath is kept for messages and for the zip file name.
                Dim extendeddocfilepath As String = ToExtendedPath(docfilepath)

                'checks if the line is a definition of a folder to be imported
                'if so imports that folder
                If validBatchCSVImportDirectories.Contains(csvfields(typefield).ToLower) Then
                    'Directory.Exists requires extended path format

                    If Directory.Exists(extendeddocfilepath) Then

                        'extract the folder - estimate size and add to progress bar
                        Dim gdsresults As Tuple(Of Long, Integer) = GetDirectoryStats(extendeddocfilepath)
                        ' The Integer item of the directory stats is added to the progress bar
                        ' maximum before import, so the bar's range covers this directory's
                        ' contents as well as the rows.
                        pbarImport.Maximum += gdsresults.Item2

                        lviDocProgress = lvProgress.Items.Add("Directory defined in CSV file will be imported: " & docfilepath)
                        lviDocProgress.ForeColor = Color.Green

                        If Not boltest Then
                            'create the folder path where necessary
                            Dim subfolders() As String = workspaceid.Split("\")
                            ' Each segment of the folder path is created or found in turn. The
                            ' first is placed under the workspace, using its "id" and "wstype",
                            ' and each later one under the folder just returned, using that
                            ' folder's "folder_type". For "Corr\In" this makes two calls, and
                            ' lastfolderid ends as the id of "In".
                            Dim intz As Integer = 0
                            Dim lastresponse = Workspace
                            ' After the loop, lastfolderid and lastresponse describe the deepest
                            ' folder, which receives the directory's files through ImportFolder
                            ' together with that folder's name.
                            Dim lastfolderid As String = ""
                            For Each strfolder As String In subfolders
                                intz += 1
                                If intz = 1 Then
                                    lastresponse = CreateOrFindFolder(lastresponse("id"), strfolder, lastresponse("wstype"), True, False)
                                    lastfolderid = lastresponse("id")
                                Else
                                    lastresponse = CreateOrFindFolder(lastfolderid, strfolder, lastresponse("folder_type"), True, False)
                                    lastfolderid = lastresponse("id")
                                End If
                            Next

                            'add the files in the directory to the newly create folder
                            Me.ImportFolder(extendeddocfilepath, lastfolderid, "folder", lastresponse("name"))

                        End If
                    Else
                        ' A row typed as a directory whose path does not exist is reported and
                        ' marked failed, and nothing is imported.
                        lviDocProgress = lvProgress.Items.Add("Directory not found " & docfilepath)
                        lviDocProgress.ForeColor = Color.Red
                        WriteLog(bolLog, "ERROR: Directory not found " & docfilepath)

                        MarkCSVRowFailed("Directory not found")
                    End If
                Else

                    'check if folder exists or is a zip file
                    If File.Exists(extendeddocfilepath) = True Then

                        ' FileInfo is kept for its Extension, which later chooses between the
                        ' email and the general default document class.
                        Dim fsdocfilepath As New System.IO.FileInfo(extendeddocfilepath)

                        'check if user wants the zip file extracting
                        'if so extract the zip file - the root level objects of the zip file are to be inserted into the root folder
                        If chkExtractZipFiles.Checked And validBatchCSVImportZipTypes.Contains(csvfields(typefield).ToLower) Then
                            ' Extraction needs both the checkbox and a zip type in the row. A zip
                            ' row without the checkbox falls through to the else branch and is
                            ' imported as a single document.
                            lviDocProgress = lvProgress.Items.Add("Zip file will be extracted and imported: " & docfilepath)
                            lviDocProgress.ForeColor = Color.Green


                            'putting a file import in here - should end up with:
                            'Workspace -> workspace id folder -> output folder -> filename folder -> DOC1.n.docx
                            If Not boltest Then
                                'create the subfolder structure if required

                                'create the folder path where necessary
                                Dim subfolders() As String = workspaceid.Split("\")
                                ' This builds the same folder chain as the directory branch.
                                ' ImportNestedZip then receives the deepest folder id and the file
                                ' name taken from the plain path.
                                Dim intz As Integer = 0
                                Dim lastresponse = Workspace
                                Dim lastfolderid As String = ""
                                For Each strfolder As String In subfolders
                                    intz += 1
                                    If intz = 1 Then
                                        lastresponse = CreateOrFindFolder(lastresponse("id"), strfolder, lastresponse("wstype"), True, False)
                                        lastfolderid = lastresponse("id")
                                    Else
                                        lastresponse = CreateOrFindFolder(lastfolderid, strfolder, lastresponse("folder_type"), True, False)
                                        lastfolderid = lastresponse("id")
                                    End If
                                Next

                                'extract the files in the zip to a temp folder
                                ImportNestedZip(lastfolderid, extendeddocfilepath, System.IO.Path.GetFileName(docfilepath), False)

                            End If
                        Else

                            Dim strMetadataYML As String = ""
                            'check the csv column mappings and add these into the objMetadata ready to import
                            Dim rowmetadata As New Dictionary(Of String, String)
                            Dim rowmetadatadefaults As New Dictionary(Of String, String)
                            strMetadataYML = ""
                            ' Mapping item i describes CSV column i, so the row must have at least
                            ' as many fields as there are mappings, or the index throws and the
                            ' Catch marks the row failed. Items whose text is "<NONE>", or whose
                            ' target is empty or "<SKIP>", are ignored, and "Comments" targets are
                            ' collected as text. Every other target is keyed by the item's Tag, so
                            ' two mappings with the same Tag make Dictionary.Add throw, and the
                            ' row fails.
                            For index As Integer = 0 To lvCSVImportFieldMappings.Items.Count - 1
                                lvsi = lvCSVImportFieldMappings.Items(index)
                                If lvsi.Text <> "<NONE>" Then
                                    If lvsi.SubItems(1).Text <> "" And lvsi.SubItems(1).Text <> "<SKIP>" Then
                                        If lvsi.SubItems(1).Text = "Comments" Then
                                            If strMetadataYML = "" Then
                                                ' Each comment column becomes a "header: value" line
                                                ' joined with new lines, so columns Ref=A1 and
                                                ' Note=hi give "Ref: A1" and "Note: hi" on two
                                                ' lines.
                                                strMetadataYML = lvsi.SubItems(0).Text & ": " & csvfields(index)
                                            Else
                                                strMetadataYML = strMetadataYML & vbNewLine & lvsi.SubItems(0).Text & ": " & csvfields(index)
                                            End If
                                        Else
                                            ' The value and its default from column 2 are added
                                            ' together, so rowmetadatadefaults holds every key
                                            ' that rowmetadata does, and the default lookups below
                                            ' never miss for a key present in the row.
                                            rowmetadata.Add(lvsi.Tag, csvfields(index))
                                            rowmetadatadefaults.Add(lvsi.Tag, lvsi.SubItems(2).Text)
                                        End If
                                    End If
                                End If
                            Next
                            ' A fresh dictionary is made for each row so that profile values from
                            ' an earlier row cannot leak into this one.
                            objMetadata = New Dictionary(Of String, String)

                            If strMetadataYML <> "" Then
                                objMetadata.Add("comment", strMetadataYML)
                            End If

                            'add the item to the response object for error checking - don't check if yaml metadata is supplied
                            If rowmetadata.ContainsKey("name") Then
                                ' Names longer than 254 characters are cut to their first 254; a
                                ' 300-character name keeps characters 0 to 253.
                                If rowmetadata("name").ToString.Length > 254 Then
                                    docname = rowmetadata("name").ToString.Substring(0, 254)
                                Else
                                    docname = rowmetadata("name")
                                End If
                                objMetadata.Add("name", docname)
                            End If

                            'add the doc type from the csv row
                            If rowmetadata.ContainsKey("type") Then
                                ' The type, class, author and operator each follow the same
                                ' pattern. The row value is checked against the workspace
                                ' database, an invalid value falls back to the mapped default if
                                ' that default is non-empty and also valid, and otherwise the
                                ' field is left out and only logged.
                                If ValidateMetadata(boltest, "types", rowmetadata("type"), Workspace("database")) Then
                                    objMetadata.Add("type", rowmetadata("type"))
                                Else
                                    WriteLog(bolLog, "Invalid Doc Type in csv row")
                                    'row cannot be added - 
                                    If chkDebug.Checked Then
                                        lviDocProgress = lvProgress.Items.Add("Invalid Doc Type in csv row")
                                        lviDocProgress.ForeColor = Color.Red
                                        lviDocProgress.EnsureVisible()
                                    End If
                                    'check here for a default type set
                                    If rowmetadatadefaults("type") <> "" Then
                                        If ValidateMetadata(boltest, "types", rowmetadatadefaults("type"), Workspace("database")) Then
                                            objMetadata.Add("type", rowmetadatadefaults("type"))
                                        Else
                                            WriteLog(bolLog, "Invalid Default Doc Type " & rowmetadatadefaults("type"))
                                            If chkDebug.Checked Then
                                                lviDocProgress = lvProgress.Items.Add("Invalid Default Doc Type " & rowmetadatadefaults("type"))
                                                lviDocProgress.ForeColor = Color.Red
                                                lviDocProgress.EnsureVisible()
                                            End If
                                        End If
                                    Else
                                        ' An invalid row type with no default leaves "type" out of
                                        ' the profile, and the row is still imported.
                                        WriteLog(bolLog, "Default Doc Type not defined in row " & docfilepath)
                                    End If
                                End If
                            Else
                                WriteLog(bolLog, "Doc Type not defined in row " & docfilepath)
                            End If

                            'add the doc class from the csv row
                            If rowmetadata.ContainsKey("class") Then
                                ' Classes are validated against the same database as types. A
                                ' missing or invalid class is filled from the form defaults just
                                ' below.
                                If ValidateMetadata(boltest, "classes", rowmetadata("class"), Workspace("database")) Then
                                    objMetadata.Add("class", rowmetadata("class"))
                                Else
                                    WriteLog(bolLog, "Invalid Doc Class in csv row")
                                    'row cannot be added - 
                                    If chkDebug.Checked Then
                                        lviDocProgress = lvProgress.Items.Add("Invalid Doc Class in csv row")
                                        lviDocProgress.ForeColor = Color.Red
                                        lviDocProgress.EnsureVisible()
                                    End If
                                    'check if valid default doc class set
                                    If rowmetadatadefaults("class") <> "" Then
                                        If ValidateMetadata(boltest, "classes", rowmetadatadefaults("class"), Workspace("database")) Then
                                            objMetadata.Add("class", rowmetadatadefaults("class"))
                                        Else
                                            WriteLog(bolLog, "Invalid Default Doc Class " & rowmetadatadefaults("class"))
                                            If chkDebug.Checked Then
                                                lviDocProgress = lvProgress.Items.Add("Invalid Default Doc Class " & rowmetadatadefaults("class"))
                                                lviDocProgress.ForeColor = Color.Red
                                                lviDocProgress.EnsureVisible()
                                            End If
                                        End If
                                    Else
                                        WriteLog(bolLog, "Default Doc Class not defined in row " & docfilepath)
                                    End If
                                End If
                            Else
                                WriteLog(bolLog, "Doc Class not defined in row " & docfilepath)
                            End If

                            'add the sublooks from the csv row
                            If rowmetadata.ContainsKey("subclass") Then objMetadata.Add("subclass", rowmetadata("subclass"))

                            ' A class still missing here comes from the form, the email class for
                            ' .MSG files and the general class for everything else. If the chosen
                            ' box is empty, no class is sent.
                            If Not objMetadata.ContainsKey("class") Then
                                If fsdocfilepath.Extension.ToUpper = ".MSG" Then
                                    If cbEmailDocClass.Text <> "" Then objMetadata.Add("class", cbEmailDocClass.Text)
                                Else
                                    If cbDocClass.Text <> "" Then objMetadata.Add("class", cbDocClass.Text)
                                End If
                            End If

                            'add the author
                            If rowmetadata.ContainsKey("author") Then
                                ' Authors and operators are both validated against the "users"
                                ' list of the workspace database.
                                If ValidateMetadata(boltest, "users", rowmetadata("author"), Workspace("database")) Then
                                    objMetadata.Add("author", rowmetadata("author"))
                                Else
                                    WriteLog(bolLog, "Invalid Author in csv row")
                                    'row cannot be added - 
                                    If chkDebug.Checked Then
                                        lviDocProgress = lvProgress.Items.Add("Invalid Author in csv row")
                                        lviDocProgress.ForeColor = Color.Red
                                        lviDocProgress.EnsureVisible()
                                    End If
                                    'check tjat a valid default author is set
                                    If rowmetadatadefaults("author") <> "" Then
                                        If ValidateMetadata(boltest, "users", rowmetadatadefaults("author"), Workspace("database")) Then
                                            objMetadata.Add("author", rowmetadatadefaults("author"))
                                        Else
                                            WriteLog(bolLog, "Invalid Default Author " & rowmetadatadefaults("author"))
                                            If chkDebug.Checked Then
                                                lviDocProgress = lvProgress.Items.Add("Invalid Author " & rowmetadatadefaults("author"))
                                                lviDocProgress.ForeColor = Color.Red
                                                lviDocProgress.EnsureVisible()
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                WriteLog(bolLog, "Author not defined in row " & docfilepath)
                            End If
                            ' A missing or invalid author falls back to the form's default author.
                            ' If that is empty too, the profile goes without an author and a
                            ' message is shown in debug mode.
                            If Not objMetadata.ContainsKey("author") Then
                                If cbAuthor.Text <> "" Then
                                    objMetadata.Add("author", cbAuthor.Text)
                                Else
                                    WriteLog(bolLog, "No Default Author specified in Import Options")
                                    If chkDebug.Checked Then
                                        lviDocProgress = lvProgress.Items.Add("No Default Author specified in Import Options")
                                        lviDocProgress.ForeColor = Color.Red
                                        lviDocProgress.EnsureVisible()
                                    End If
                                End If
                            End If

                            'add if an operator is defined in the csv row
                            If rowmetadata.ContainsKey("operator") Then
                                ' Unlike the author, an operator that is not resolved from the row
                                ' or its default has no form-level fallback and is simply omitted.
                                If ValidateMetadata(boltest, "users", rowmetadata("operator"), Workspace("database")) Then
                                    objMetadata.Add("operator", rowmetadata("operator"))
                                Else
                                    WriteLog(bolLog, "Invalid Operator in csv row")
                                    'row cannot be added - 
                                    If chkDebug.Checked Then
                                        lviDocProgress = lvProgress.Items.Add("Invalid Operator in csv row")
                                        lviDocProgress.ForeColor = Color.Red
                                        lviDocProgress.EnsureVisible()
                                    End If
                                    'check tjat a valid default operator is set
                                    If rowmetadatadefaults("operator") <> "" Then
                                        If ValidateMetadata(boltest, "users", rowmetadatadefaults("operator"), Workspace("database")) Then
                                            objMetadata.Add("operator", rowmetadatadefaults("operator"))
                                        Else
                                            WriteLog(bolLog, "Invalid Default Operator " & rowmetadatadefaults("operator"))
                                            If chkDebug.Checked Then
                                                lviDocProgress = lvProgress.Items.Add("Invalid Default Operator " & rowmetadatadefaults("operator"))
                                                lviDocProgress.ForeColor = Color.Red
                                                lviDocProgress.EnsureVisible()
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            'add the file create and edit dates if provided
                            If rowmetadata.ContainsKey("createdate") Then
                                ' Only text that IsDate accepts is converted. It is written as a
                                ' round-trip style timestamp with seven fractional digits and the
                                ' local UTC offset, and unparseable text is reported in red but
                                ' does not fail the row.
                                If IsDate(rowmetadata("createdate")) Then
                                    objMetadata.Add("file_create_date", System.Convert.ToDateTime(rowmetadata("createdate")).ToString("yyyy-MM-ddTHH:mm:ss.fffffffzzz"))
                                    ' A supervised import also sets the profile's own create date
                                    ' to the same value, not just the file's create date.
                                    If chkSupervisedImport.Checked Then objMetadata.Add("create_date", System.Convert.ToDateTime(rowmetadata("createdate")).ToString("yyyy-MM-ddTHH:mm:ss.fffffffzzz"))
                                Else
                                    lviDocProgress = lvProgress.Items.Add("Invalid create date format detected " & rowmetadata("createdate"))
                                    lviDocProgress.ForeColor = Color.Red
                                    WriteLog(bolLog, "Invalid create date format " & rowmetadata("createdate") & " " & docfilepath)
                                End If
                            End If

                            If rowmetadata.ContainsKey("editdate") Then
                                ' Edit dates are handled the same way as create dates, with
                                ' edit_date added only for supervised imports.
                                If IsDate(rowmetadata("editdate")) Then
                                    objMetadata.Add("file_edit_date", System.Convert.ToDateTime(rowmetadata("editdate")).ToString("yyyy-MM-ddTHH:mm:ss.fffffffzzz"))
                                    If chkSupervisedImport.Checked Then objMetadata.Add("edit_date", System.Convert.ToDateTime(rowmetadata("editdate")).ToString("yyyy-MM-ddTHH:mm:ss.fffffffzzz"))
                                Else
                                    lviDocProgress = lvProgress.Items.Add("Invalid edit date format detected " & rowmetadata("editdate"))
                                    lviDocProgress.ForeColor = Color.Red
                                    WriteLog(bolLog, "Invalid edit date format " & rowmetadata("editdate") & " " & docfilepath)
                                End If
                            End If

                            'add custom fields existing in csv row
                            If rowmetadata.ContainsKey("custom1") Then AddCSVToProfile(boltest, "custom1", rowmetadata("custom1"), rowmetadatadefaults("custom1"), objMetadata, Workspace("database"))
                            ' custom2 is validated as a child of custom1, so custom1 must also be
                            ' mapped whenever custom2 is. Otherwise the custom1 lookup throws and
                            ' the Catch marks the row failed.
                            If rowmetadata.ContainsKey("custom2") Then AddCSVToProfileParentChild(boltest, "custom2", rowmetadata("custom2"), rowmetadatadefaults("custom2"), rowmetadata("custom1"), rowmetadatadefaults("custom1"), objMetadata, Workspace("database"))
                            If rowmetadata.ContainsKey("custom3") Then AddCSVToProfile(boltest, "custom3", rowmetadata("custom3"), rowmetadatadefaults("custom3"), objMetadata, Workspace("database"))
                            If rowmetadata.ContainsKey("custom4") Then AddCSVToProfile(boltest, "custom4", rowmetadata("custom4"), rowmetadatadefaults("custom4"), objMetadata, Workspace("database"))
                            If rowmetadata.ContainsKey("custom5") Then AddCSVToProfile(boltest, "custom5", rowmetadata("custom5"), rowmetadatadefaults("custom5"), objMetadata, Workspace("database"))
                            If rowmetadata.ContainsKey("custom6") Then AddCSVToProfile(boltest, "custom6", rowmetadata("custom6"), rowmetadatadefaults("custom6"), objMetadata, Workspace("database"))
                            If rowmetadata.ContainsKey("custom7") Then AddCSVToProfile(boltest, "custom7", rowmetadata("custom7"), rowmetadatadefaults("custom7"), objMetadata, Workspace("database"))
                            If rowmetadata.ContainsKey("custom8") Then AddCSVToProfile(boltest, "custom8", rowmetadata("custom8"), rowmetadatadefaults("custom8"), objMetadata, Workspace("database"))
                            If rowmetadata.ContainsKey("custom9") Then AddCSVToProfile(boltest, "custom9", rowmetadata("custom9"), rowmetadatadefaults("custom9"), objMetadata, Workspace("database"))
                            If rowmetadata.ContainsKey("custom10") Then AddCSVToProfile(boltest, "custom10", rowmetadata("custom10"), rowmetadatadefaults("custom10"), objMetadata, Workspace("database"))
                            If rowmetadata.ContainsKey("custom11") Then AddCSVToProfile(boltest, "custom11", rowmetadata("custom11"), rowmetadatadefaults("custom11"), objMetadata, Workspace("database"))
                            If rowmetadata.ContainsKey("custom12") Then AddCSVToProfile(boltest, "custom12", rowmetadata("custom12"), rowmetadatadefaults("custom12"), objMetadata, Workspace("database"))
                            ' Only custom1 to custom12 and custom29/custom30 are read from the
                            ' row; other custom tags in the mappings are ignored. custom30 pairs
                            ' with custom29 in the same way that custom2 pairs with custom1.
                            If rowmetadata.ContainsKey("custom29") Then AddCSVToProfile(boltest, "custom29", rowmetadata("custom29"), rowmetadatadefaults("custom29"), objMetadata, Workspace("database"))
                            If rowmetadata.ContainsKey("custom30") Then AddCSVToProfileParentChild(boltest, "custom30", rowmetadata("custom30"), rowmetadatadefaults("custom30"), rowmetadata("custom29"), rowmetadatadefaults("custom29"), objMetadata, Workspace("database"))

                            ' Only a real run imports the file, and its result becomes the return
                            ' value. A test run returns Nothing after the metadata checks.
                            If Not boltest Then response = CSVImportDoc(starterfolderid, Workspace, workspaceid, extendeddocfilepath, objMetadata, versionimporttype, docnum, version)
                        End If

                    Else
                        lviDocProgress = lvProgress.Items.Add("File not found")
                        lviDocProgress.ForeColor = Color.Red
                        WriteLog(bolLog, "ERROR: File not found " & String.Join(",", csvfields))
                        WriteException("ERROR: File not found " & String.Join(",", csvfields), Nothing, Nothing)
                        MarkCSVRowFailed("File not found")
                    End If
                End If

            End If

        Catch ex As Exception
            ' Any exception in the row ends up here, including index, key and duplicate-key errors
            ' from the mapping code. The row is marked failed, and the error is logged with the
            ' line reported by GetErrorLine.
            Dim ErrorLine = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ProcessCSVRow: Line number " & ErrorLine & " : " & ex.Message)

            MarkCSVRowFailed("Error: " & ex.Message)
            lviDocProgress = lvProgress.Items.Add(ex.Message)
            lviDocProgress.ForeColor = Color.Red
            lviDocProgress.EnsureVisible()
            ' The node returned for the routine-level entry is passed with the exception message
            ' in the second WriteException call.
            tnResponse = WriteException("Error in ProcessCSVRow routine", Nothing, Nothing)
            WriteException(ex.Message, tnResponse, Nothing)
        End Try

        ' Processing the UI message queue after each row keeps the form responsive during a long
        ' batch, since rows are handled on the UI thread.
        lviDocProgress.EnsureVisible()
        Application.DoEvents()

        ' The return value is Nothing unless CSVImportDoc was called, so a caller cannot tell
        ' success from failure by it alone and has to read csvRowFailed.
        Return response
    End Function

End Class
