' Exports one folder-like node from a document library service, then walks its children and calls
' itself for each one, so one top-level call exports a whole workspace or matter tree. Each call
' picks a local target directory from the export mode, logs and shows its progress, optionally
' skips empty or search folders, and hands document export to ExportDocs. It then asks the REST
' service for child containers and writes rows to the main HTML report and, when enabled, to a
' per-workspace report. The calls share form-level state: run and workspace counters, the
' exportedfolders list that stops a workspace from being exported twice, and the report file name,
' depth and indent counts, which a workspace call saves on entry and restores when it finishes.
' Option Compare Text makes the = and <> tests and the Select Case string matches below
' case-insensitive, so "Workspace" and "workspace" take the same branch.
Option Compare Text

Imports System.IO

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' The text before the first "!" in folderid is used as the library id in every endpoint.
    ''' wsrootpath is the directory of the enclosing workspace, which becomes the target for flat
    ''' workspace exports and the parent of the "Extra" and "Orphan" folders. hasdocs decides
    ''' whether ExportDocs runs at all, and isworkspace turns on the duplicate check, the
    ''' per-workspace report and the workspace summary.
    ''' </summary>
    Private Sub ExportFolder(folderid As String, foldername As String, exportpath As String, wsrootpath As String, isworkspace As Boolean, hasdocs As Boolean, foldertype As String)

        ' #############################################################
        '   Procedure:  ExportFolder
        '
        '   Date:       July 2021
        '
        '   Purpose:    Exports a Folder from a Matter
        ' 
        ' 
        ' #############################################################

        Dim itm As ListViewItem

        ' Stays True unless this is a search folder with skipping on or the folder is found to be
        ' empty; when False, directory creation, document export and the walk into children are
        ' all skipped.
        Dim bolfoldercheck As Boolean = True
        ' These four counters start at zero on every call, because each recursive call has its own
        ' locals. They are handed to ExportDocs, and their values after that call feed the folder
        ' summary and the running totals.
        Dim exportdocCount As Integer = 0
        Dim faileddocCount As Integer = 0
        Dim duplicatedocCount As Integer = 0
        Dim tempfoldercount As Integer = 0
        Dim tempfolderpath As String = ""
        ' Snapshot of the shared report state. A workspace call overwrites these globals for its
        ' own report, so the values are put back at the end and the parent workspace's report
        ' continues where it left off.
        Dim orgreportwsfilename As String = reportWSfilename
        Dim orgreportwsDepth As Integer = reportWSDepth
        Dim orgreportindentcount As Integer = reportindentcount
        Dim orgreportwsindentcount As Integer = reportWSindentcount

        ' Any exception in this call is caught at the bottom and only ends this call. The parent's
        ' loop then goes on with the next sibling folder.
        Try

            ' Replace the folder name with that obtained from the object difference if applicable

            foldername = CheckName(ReplaceFolderNameIfMatch(foldername, folderid))

            ' Default nesting, for example exportpath "C:\Out\Acme" and folder "Pleadings" give
            ' "C:\Out\Acme\Pleadings". The export-type choices below can override this.
            Dim fullexportpath As String = exportpath & "\" & foldername

            ' setting where the docs go is important for some cases
            Select Case cbExportType.Text
                ' Flat mode ignores the folder hierarchy completely and puts every folder's
                ' documents straight into the export root.
                Case "Flat File (No Folders)" ' keep everything in the root directory, no subfolders
                    fullexportpath = txtExportTo.Text

                Case "Workspace Flat File (Folder for each workspace)" ' keep everything in the root directory but one folder for each workspace
                    ' Only workspaces get their own directory in this mode. Every other folder
                    ' type sends its documents into wsrootpath, the workspace directory passed
                    ' down by the caller.
                    If foldertype = "workspace" Then
                        If fullexportpath.EndsWith("\" & foldername) Then
                            fullexportpath = fullexportpath ' already there
                        Else
                            If fullexportpath.EndsWith("\") Then
                                fullexportpath = fullexportpath & foldername
                            Else
                                fullexportpath = fullexportpath & "\" & foldername
                            End If
                        End If
                    Else
                        fullexportpath = wsrootpath
                    End If

            End Select

            ' When bolProcessing is False the run has been stopped, and the call does nothing.
            If bolProcessing Then
                If folderid <> "" Then

                    ' Each branch sets tempfolderpath, which is used later in log lines and
                    ' summaries. The colour marks the node type in the progress list.
                    Select Case foldertype
                        Case "category"
                            tempfolderpath = GetFolderPath(folderid)
                            WriteLog(bolLog, "--------------------------------------------------")
                            WriteLog(bolLog, "Processing category " & folderid & " - " & tempfolderpath)
                            itm = lvProgress.Items.Add("Processing category " & tempfolderpath)
                            itm.ForeColor = Color.DarkOrange
                            itm.EnsureVisible()

                        Case "folder", "regular"
                            WriteLog(bolLog, "--------------------------------------------------")
                            tempfolderpath = GetFolderPath(folderid)
                            WriteLog(bolLog, "Processing folder " & folderid & " - " & tempfolderpath)
                            itm = lvProgress.Items.Add("Processing folder " & tempfolderpath)
                            itm.ForeColor = Color.DarkGreen
                            itm.EnsureVisible()

                        Case "searchfolder", "search"
                            WriteLog(bolLog, "--------------------------------------------------")
                            tempfolderpath = GetFolderPath(folderid)
                            If chkSkipSearchFolders.Checked Then
                                WriteLog(bolLog, "Skipping search folder " & folderid & " - " & tempfolderpath)
                                itm = lvProgress.Items.Add("Skipping search folder " & tempfolderpath)
                                itm.ForeColor = Color.DarkGreen
                                itm.EnsureVisible()

                            Else
                                WriteLog(bolLog, "--------------------------------------------------")
                                WriteLog(bolLog, "Processing search folder " & folderid & " - " & tempfolderpath)
                                itm = lvProgress.Items.Add("Processing search folder " & tempfolderpath)
                                itm.ForeColor = Color.DarkGreen
                                itm.EnsureVisible()
                            End If

                        Case "folder_shortcut"
                            WriteLog(bolLog, "--------------------------------------------------")
                            tempfolderpath = GetFolderPath(folderid)
                            WriteLog(bolLog, "Processing my favorites folder " & folderid & " - " & tempfolderpath)
                            itm = lvProgress.Items.Add("Processing my favorites folder " & tempfolderpath)
                            itm.ForeColor = Color.DarkGreen
                            itm.EnsureVisible()

                        Case "workspace"
                            ' Workspace counters are reset here and then added to by this call and
                            ' by every non-workspace descendant until the workspace summary. A
                            ' nested workspace resets them again, because they are shared globals.
                            workspaceexporteddocs = 0
                            workspacefailedexporteddocs = 0
                            workspaceduplicatedocs = 0
                            tempfolderpath = foldername
                            WriteLog(bolLog, "==================================================")
                            WriteLog(bolLog, "Processing workspace " & folderid & " - " & tempfolderpath)
                            itm = lvProgress.Items.Add("Processing workspace " & tempfolderpath)
                            itm.ForeColor = Color.DarkBlue
                            itm.EnsureVisible()

                            ' The workspace report is only set up on the first visit; a repeat
                            ' visit skips this and later exits at the duplicate check. For
                            ' example, exportpath "C:\Out" and workspace "Acme" give the report
                            ' "C:\Out\Acme\Acme.html" and reportWSDepth 12, the length of
                            ' "C:\Out\Acme" plus one for the separator.
                            If chkWorkspaceReports.Checked AndAlso Not exportedfolders.Contains(folderid) Then
                                'set up workspace report
                                If Not Directory.Exists(exportpath & "\" & tempfolderpath) Then
                                    Directory.CreateDirectory(exportpath & "\" & tempfolderpath)
                                End If
                                reportWSfilename = exportpath & "\" & tempfolderpath & "\" & tempfolderpath & ".html"
                                reportWSDepth = (exportpath & "\" & tempfolderpath).Length + 1 ' this is where the workspace part will start
                                WriteReportStart(reportWSfilename, "Workspace: " & tempfolderpath, True)
                            End If
                            ' The main-report row for the workspace is written before the
                            ' duplicate check, so it also appears when a workspace is reached a
                            ' second time.
                            WriteReportRow(reportfilename, AllowedLevelValues.Value3, tempfolderpath, "", "workspace", "")

                        ' Same steps as the workspace case. Child shortcuts are recursed below
                        ' with the target's id and the type "workspace", so this branch is reached
                        ' only when a caller passes "workspace_shortcut" directly.
                        Case "workspace_shortcut"
                            workspaceexporteddocs = 0
                            workspacefailedexporteddocs = 0
                            workspaceduplicatedocs = 0
                            tempfolderpath = foldername
                            WriteLog(bolLog, "==================================================")
                            WriteLog(bolLog, "Processing workspace " & folderid & " - " & tempfolderpath)
                            itm = lvProgress.Items.Add("Processing workspace " & tempfolderpath)
                            itm.ForeColor = Color.DarkBlue
                            itm.EnsureVisible()

                            If chkWorkspaceReports.Checked AndAlso Not exportedfolders.Contains(folderid) Then
                                'set up workspace report
                                If Not Directory.Exists(exportpath & "\" & tempfolderpath) Then
                                    Directory.CreateDirectory(exportpath & "\" & tempfolderpath)
                                End If
                                reportWSfilename = exportpath & "\" & tempfolderpath & "\" & tempfolderpath & ".html"
                                reportWSDepth = (exportpath & "\" & tempfolderpath).Length + 1 ' this is where the workspace part will start
                                WriteReportStart(reportWSfilename, "Workspace: " & tempfolderpath, True)
                            End If
                            WriteReportRow(reportfilename, AllowedLevelValues.Value3, tempfolderpath, "", "workspace", "")

                        Case "tab"
                            WriteLog(bolLog, "--------------------------------------------------")
                            tempfolderpath = GetFolderPath(folderid)
                            WriteLog(bolLog, "Processing tab " & folderid & " - " & tempfolderpath)
                            itm = lvProgress.Items.Add("Processing tab " & tempfolderpath)
                            itm.ForeColor = Color.Blue
                            itm.EnsureVisible()

                        ' An unrecognised type is logged and shown in a message box, and execution
                        ' continues once the box is closed. Such a type has no child endpoint
                        ' below, so nothing beneath it is visited.
                        Case Else
                            WriteLog(bolLog, "WARNING: Unknown folder type " & foldertype)
                            MsgBox(foldertype)

                    End Select

                    ' Lets pending window messages run, so the progress list repaints during long
                    ' recursive walks.
                    Application.DoEvents()
                    ' exportedfolders makes each workspace id export at most once per run. On a
                    ' second visit the call exits here, and because the report setup above was
                    ' also skipped, no shared report state needs restoring.
                    If isworkspace Then
                        ' Reset per workspace; it is read by the size-only summary at the end of
                        ' this call.
                        workspacesize = 0
                        If exportedfolders.Contains(folderid) Then
                            WriteLog(bolLog, "Workspace already exported")
                            itm = lvProgress.Items.Add("Workspace already exported")
                            itm.ForeColor = Color.DarkBlue
                            itm.EnsureVisible()
                            Exit Sub
                        Else
                            exportedfolders.Add(folderid)
                        End If
                    End If

                    ' From here on wsrootpath is this workspace's resolved directory. It is passed
                    ' to the child calls, so their flat-mode targets and the "Extra" and "Orphan"
                    ' folders sit under this workspace.
                    If isworkspace Then
                        ' this section is needed to cache the value of the actual workspace folder path that is exported. 
                        wsrootpath = fullexportpath
                        exportedwsdocs.Clear()
                    End If

                    ' For example, "LIB!123" gives "LIB". If folderid has no "!", IndexOf returns
                    ' -1 and Substring throws, so the Catch below logs the error and the folder is
                    ' skipped.
                    Dim idpart As String = folderid.Substring(0, folderid.IndexOf("!"))

                    Dim objFolder As Object
                    Dim localendpoint As String

                    ' Search folders are decided by the skip option alone, with no REST call. The
                    ' empty-folder test applies only to other types, and only when its option is
                    ' checked.
                    If foldertype = "searchfolder" Or foldertype = "search" Then
                        If chkSkipSearchFolders.Checked Then
                            bolfoldercheck = False
                            WriteLog(bolLog, "Skipping search folder")
                        Else
                            bolfoldercheck = True
                        End If
                    Else
                        If chkSkipEmptyFolders.Checked Then
                            ' if this option is checked, if the folder is empty there is no point in 
                            ' trying to export the docs
                            If foldertype = "category" Then
                                ' Categories are listed through the user's my-matters children
                                ' endpoint. Other types use a document query filtered by
                                ' container_id.
                                localendpoint = "/libraries/" & idpart & "/users/" & userid & "/my-matters/categories/" & folderid & "/children"
                                objFolder = RestCall(localendpoint, "GET", Not bolAborted, "", 1, False, "ExportFolder")
                                ' An abort during the call clears bolProcessing, so every parent
                                ' loop leaves at its bolProcessing check and the whole walk
                                ' unwinds.
                                If bolAborted Then
                                    bolProcessing = False
                                    Exit Sub
                                End If

                                ' parse the json result, checking the length of the results
                                If Not objFolder Is Nothing Then
                                    objFolder = objFolder("data")
                                    ' Only a zero-length data array marks the folder as empty. A
                                    ' Nothing response skips this test, so the folder is still
                                    ' processed.
                                    If objFolder.length = 0 Then
                                        bolfoldercheck = False
                                        WriteLog(bolLog, "Skipping empty folder")
                                    End If
                                End If
                            Else

                                ' The following is the older way to get the folder's children- it is missing some latest folders in v9.5
                                localendpoint = "/libraries/" & idpart & "/documents?total=true&results=true&container_id=" & folderid
                                objFolder = RestCall(localendpoint, "GET", Not bolAborted, "", 1, False, "ExportFolder")
                                If bolAborted Then
                                    bolProcessing = False
                                    Exit Sub
                                End If

                                ' parse the json result, checking the length of the results
                                If Not objFolder Is Nothing Then
                                    objFolder = objFolder("data")
                                    ' The document query nests its hits under data.results, unlike
                                    ' the category endpoint, which returns them directly under
                                    ' data.
                                    objFolder = objFolder("results")
                                    If objFolder.length = 0 Then
                                        bolfoldercheck = False
                                        WriteLog(bolLog, "Skipping empty folder")
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If bolfoldercheck Then

                        Dim bolUseLongPath As Boolean
                        If chkUseLongFilePaths.Checked Then
                            bolUseLongPath = False
                        Else
                            ' Without long-path support and outside zip export, a target longer
                            ' than 240 characters is swapped for wsrootpath & "\Extra". This new
                            ' path is also passed to the child calls below, so deeper folders nest
                            ' under Extra as well.
                            If IsZipExport = False Then
                                If Len(fullexportpath) > 240 Then
                                    WriteLog(bolLog, "Long folder name detected : " & fullexportpath)
                                    WriteLog(bolLog, "Exporting docs to : " & wsrootpath & "\Extra")
                                    Try
                                        bolUseLongPath = True
                                        fullexportpath = wsrootpath & "\Extra"
                                    Catch ex As Exception
                                        WriteLog(bolLog, "ERROR: Trying to set Extra path " & ex.Message)
                                        WriteException("ERROR: Trying to set Extra path " & ex.Message, Nothing, Nothing)
                                    End Try
                                Else
                                    bolUseLongPath = False
                                End If
                            End If
                        End If

                        ' Create the folder
                        If Not bolJustSize Then
                            ' No directories are made in size-only mode or for zip exports. With
                            ' long paths enabled, the "\\?\" prefix lets Windows file APIs accept
                            ' paths longer than the usual limit.
                            If IsZipExport = False Then
                                If chkUseLongFilePaths.Checked Then
                                    If Not Directory.Exists("\\?\" & fullexportpath) Then
                                        Directory.CreateDirectory("\\?\" & fullexportpath)
                                    End If
                                Else
                                    If Not Directory.Exists(fullexportpath) Then
                                        Directory.CreateDirectory(fullexportpath)
                                    End If
                                End If
                            End If
                        End If

                        If hasdocs Then
                            Dim t2 As New Stopwatch
                            t2.Start()
                            ' The results are added into the run totals and into the shared
                            ' workspace totals, which the workspace summary reports later.
                            ExportDocs(idpart, folderid, fullexportpath, exportdocCount, faileddocCount, duplicatedocCount, tempfoldercount, foldertype, wsrootpath)

                            t2.Stop()
                            totalexporteddocs += exportdocCount
                            totalduplicatedocs += duplicatedocCount
                            workspaceexporteddocs += exportdocCount
                            workspacefailedexporteddocs += faileddocCount
                            workspaceduplicatedocs += duplicatedocCount

                            If Not bolJustSize Then
                                WriteLog(bolLog, "----------------- Folder Summary -----------------")
                                If isworkspace Then
                                    ' Removes the export root and its separator from the path. For
                                    ' example, root "C:\Out" and wsrootpath "C:\Out\Acme" log
                                    ' "Acme".
                                    WriteLog(bolLog, "Workspace: " & wsrootpath.Substring(txtExportTo.Text.Length + 1))
                                End If
                                WriteLog(bolLog, "Folder: " + folderid & " - " & tempfolderpath)
                                If Not bolJustSize Then
                                    WriteLog(bolLog, "Number of docs exported: " & exportdocCount.ToString())
                                    WriteLog(bolLog, "Number of failed exports: " & faileddocCount.ToString)
                                    WriteLog(bolLog, "Number of duplicates: " & duplicatedocCount.ToString())
                                    ' For example, 4500 ms and 9 exported docs log 4.5 s for the
                                    ' folder and 0.5 s per doc. The per-doc line is written only
                                    ' when at least one doc was exported.
                                    WriteLog(bolLog, "Time to export folder (s): " & Math.Round(t2.ElapsedMilliseconds / 1000, 3).ToString)
                                    If exportdocCount > 0 Then
                                        WriteLog(bolLog, "Average export time per doc (s): " & Math.Round(t2.ElapsedMilliseconds / 1000 / exportdocCount, 3).ToString)
                                    End If
                                Else
                                    WriteLog(bolLog, "Number of docs: " & exportdocCount.ToString())
                                End If

                                If faileddocCount > 0 Then
                                    ' WriteException returns a tree node, and the detail lines
                                    ' below are attached under it, so each folder's failures are
                                    ' grouped together in the exception tree.
                                    Dim FolderPath = GetFolderPath(idpart, folderid)
                                    Dim enode As TreeNode = WriteException("There are failed exports for folder " & FolderPath, Nothing, Nothing)
                                    WriteException("Folder ID: " + folderid, enode, Nothing)
                                    WriteException("Number of successful exports: " & exportdocCount.ToString, enode, Nothing)
                                    WriteException("Number of failed exports: " & faileddocCount.ToString, enode, Nothing)
                                    WriteException("Number of duplicates: " & duplicatedocCount.ToString, enode, Nothing)
                                End If
                            Else
                                ' In size-only mode the document count is the only per-folder
                                ' figure logged.
                                WriteLog(bolLog, "Number of documents in folder: " + folderid & " - " & tempfolderpath & " : " & exportdocCount.ToString)
                            End If
                        Else
                            ' The "no docs" line is written only for folder-like types;
                            ' categories, workspaces and tabs stay silent.
                            Select Case foldertype
                                Case "folder", "regular", "searchfolder", "search", "folder_shortcut"
                                    WriteLog(bolLog, "No docs in folder to export")
                            End Select
                        End If

                        ' The child-listing endpoint depends on the node type. Folder and
                        ' workspace listings exclude documents and emails, so only containers come
                        ' back, but tab listings include them. Search folders, shortcuts and any
                        ' other type get an empty endpoint, so their children are never visited.
                        Select Case foldertype
                            Case "folder", "regular", "category"
                                localendpoint = "/libraries/" & idpart & "/folders/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString & "&exclude_docs=true&exclude_emails=true"

                            Case "workspace"
                                localendpoint = "/libraries/" & idpart & "/workspaces/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString & "&exclude_docs=true&exclude_emails=true"
                            Case "workspace_shortcut"
                                localendpoint = "/libraries/" & idpart & "/workspaces/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString & "&exclude_docs=true&exclude_emails=true"

                            Case "tab"
                                localendpoint = "/libraries/" & idpart & "/folders/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString
                            Case Else
                                localendpoint = ""
                                ' skip other cases of folders
                        End Select
                        If localendpoint <> "" Then

                            ' New More comprehensive api for brava cloud instances
                            objFolder = RestCall(localendpoint, "GET", Not bolAborted, "", 1, False, "ExportFolder")
                            If bolAborted Then
                                bolProcessing = False
                                Exit Sub
                            End If

                            If Not objFolder Is Nothing Then

                                ' The count covers every entry in data, including any documents or
                                ' emails returned for a tab.
                                WriteLog(bolLog, "Sub Folders found " & objFolder("data").length.ToString)

                                For Each sub_folder As Object In objFolder("data")
                                    ' Folders are logged with their folder_type, and every other
                                    ' child with its wstype.
                                    If sub_folder("wstype") = "folder" Then
                                        WriteLog(bolLog, sub_folder("folder_type") & " " & sub_folder("id") & " - " & sub_folder("name"))
                                    Else
                                        WriteLog(bolLog, sub_folder("wstype") & " " & sub_folder("id") & " - " & sub_folder("name"))
                                    End If
                                Next

                                ' parse the json result
                                ' recursively call this sub
                                ' counter
                                Dim i As Integer = 0

                                ' Counts the report rows written at this level. The first row is
                                ' written with level 1 and the rest with level 0, and if any were
                                ' written, a closing "</OL>" row with Value4 follows the loop.
                                Dim reportedxx As Integer = 0

                                For Each folder As Object In objFolder("data")

                                    i += 1
                                    ' Workspace children get no row here, because their own
                                    ' recursive call writes the workspace row to the main report.
                                    If folder("wstype") <> "workspace" And folder("wstype") <> "workspace_shortcut" Then
                                        Dim skipwrite As Boolean = False
                                        If folder.containskey("folder_type") Then
                                            If folder("folder_type").ToString.ToLower = "search" Then
                                                skipwrite = True
                                            End If
                                        End If
                                        ' A row is written unless the child is a search folder and
                                        ' the skip option is on. A search child is labelled
                                        ' "searchfolder" and every other child "folder".
                                        If Not skipwrite OrElse Not chkSkipSearchFolders.Checked Then
                                            Dim thisfoldertype As String
                                            thisfoldertype = If(skipwrite, "searchfolder", "folder")
                                            Dim rowlevel As Integer
                                            If reportedxx = 0 Then
                                                rowlevel = 1
                                            Else
                                                rowlevel = 0
                                            End If
                                            ' The workspace report gets the same row only when
                                            ' workspace reports are enabled and a workspace report
                                            ' file is active.
                                            If chkWorkspaceReports.Checked And reportWSfilename <> "" Then
                                                WriteReportRow(reportWSfilename, rowlevel, folder("name"), "", thisfoldertype, "")
                                            End If
                                            WriteReportRow(reportfilename, rowlevel, folder("name"), "", thisfoldertype, "")
                                            reportedxx = reportedxx + 1
                                        End If
                                    End If

                                    Select Case folder("wstype")
                                        Case "folder"
                                            ' Categories are called with both paths set to the
                                            ' current directory and with no document export.
                                            ' Regular folders use the server's has_documents flag,
                                            ' search folders always try to export documents, and
                                            ' tabs never export documents directly.
                                            Select Case folder("folder_type")
                                                Case "category"
                                                    ' needed to search for matter in iwmattersearch
                                                    ExportFolder(folder("id"), folder("name"), fullexportpath, fullexportpath, False, False, folder("folder_type"))
                                                Case "regular", "folder"
                                                    ExportFolder(folder("id"), folder("name"), fullexportpath, wsrootpath, False, folder("has_documents"), folder("folder_type"))
                                                Case "search"
                                                    ExportFolder(folder("id"), folder("name"), fullexportpath, wsrootpath, False, True, folder("folder_type"))
                                                Case "tab"
                                                    ExportFolder(folder("id"), folder("name"), fullexportpath, wsrootpath, False, False, folder("folder_type"))
                                            End Select

                                        Case "workspace"
                                            ' Workspaces start a new workspace scope whose root is
                                            ' the current directory. A shortcut is followed
                                            ' through its target id, so the exportedfolders check
                                            ' treats it and the real workspace as the same node.
                                            ExportFolder(folder("id"), folder("name"), fullexportpath, fullexportpath, True, False, "workspace")
                                        Case "workspace_shortcut"
                                            ExportFolder(folder("target")("id"), folder("name"), fullexportpath, fullexportpath, True, False, "workspace")
                                        Case "document", "email"
                                            ' do nothing
                                    End Select
                                    System.Windows.Forms.Application.DoEvents()
                                    ' Checked after every child, so an abort or a stop anywhere
                                    ' deeper ends this level's loop too.
                                    If bolProcessing = False Then Exit For

                                Next

                                If reportedxx > 0 Then
                                    WriteReportRow(reportfilename, AllowedLevelValues.Value4, "</OL>", "", "", "")
                                    If chkWorkspaceReports.Checked And reportWSfilename <> "" Then
                                        WriteReportRow(reportWSfilename, AllowedLevelValues.Value4, "</OL>", "", "", "")
                                    End If
                                End If

                            End If

                        End If

                    End If

                    ' Closing steps for a workspace: orphan export, summary, report cleanup and
                    ' restoring the saved report state.
                    If isworkspace Then
                        If chkOrphaned.Checked And bolLicensedExportPro Then
                            ' Orphan documents are exported only when the option is checked and
                            ' bolLicensedExportPro is set, into the workspace's "Orphan"
                            ' subfolder.
                            ExportOrphanDocs(folderid, foldername, wsrootpath & "\Orphan")
                        End If
                        WriteLog(bolLog, "================= Workspace Summary ==================")
                        WriteLog(bolLog, "Workspace: " & foldername)
                        If Not bolJustSize Then
                            WriteLog(bolLog, "Number of docs exported: " & workspaceexporteddocs.ToString())
                            WriteLog(bolLog, "Number of failed exports: " & workspacefailedexporteddocs.ToString)
                            WriteLog(bolLog, "Number of duplicates: " & workspaceduplicatedocs.ToString())
                        Else
                            WriteLog(bolLog, "Number of docs: " & workspaceexporteddocs.ToString())
                            ' Sizes under 1000 MB are shown in MB, and larger ones in GB. For
                            ' example, 524288000 bytes logs 500 MB, and 2147483648 bytes (2048 MB)
                            ' logs 2 GB.
                            If workspacesize / 1024 / 1024 < 1000 Then
                                WriteLog(bolLog, "Size of export: " & Math.Round(CDbl(workspacesize.ToString) / 1024 / 1024, 2).ToString & " MB")
                            Else
                                WriteLog(bolLog, "Size of export: " & Math.Round(CDbl(workspacesize.ToString) / 1024 / 1024 / 1024, 2).ToString & " GB")
                            End If
                        End If

                        ' Closes any main-report lists still open beneath this workspace. The loop
                        ' ends only when reportindentcount is back to its value on entry, so each
                        ' row written here has to lower it.
                        While reportindentcount > orgreportindentcount
                            WriteReportRow(reportfilename, AllowedLevelValues.Value4, "</OL>", "", "", "")
                        End While

                        If chkWorkspaceReports.Checked And reportWSfilename <> "" Then
                            ' The workspace report is closed all the way down to indent zero. Its
                            ' end is written only for non-zip exports.
                            While reportWSindentcount > 0
                                WriteReportRow(reportWSfilename, AllowedLevelValues.Value4, "</OL>", "", "", "")
                            End While
                            If Not IsZipExport Then
                                WriteReportEnd(reportWSfilename)
                            End If
                        End If
                        'reset the original workspace report details
                        reportWSfilename = orgreportwsfilename
                        reportWSDepth = orgreportwsDepth
                        reportWSindentcount = orgreportwsindentcount

                    End If
                End If

            End If

        Catch ex As Exception

            Dim sEchoMessage As String
            ' GetErrorLine supplies the line number for the message, which goes to both the log
            ' and the exception tree. The call then returns normally, so the walk continues with
            ' the caller's next child.
            Dim errorline As String = GetErrorLine(ex)
            sEchoMessage = "ERROR: in ExportFolder: Line number " & errorline & " : " & ex.Message
            WriteLog(bolLog, sEchoMessage)
            WriteException(sEchoMessage, Nothing, Nothing)

        End Try

    End Sub

End Class
