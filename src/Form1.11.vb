' Exports one container of a document library to disk and then recurses into its child containers,
' so one top-level call walks a whole tree. Each level works out its output folder, checks for
' emptiness over REST, creates the directory, hands the documents to ExportDocs and queries for
' children. It writes HTML report rows and log summaries along the way. State shared across the
' recursion includes bolProcessing and bolAborted for cancellation, exportedfolders for
' deduplicating workspaces, the workspace counters and the report file names and indent counts.
' Option Compare Text makes every = and Select Case string test below case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports SharpCompress
Imports SharpCompress.Archive
Imports SharpCompress.Common
Imports System.Threading.Thread
Imports Microsoft.Win32
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Exports one folder, category, tab, search folder or workspace, then calls itself for each
    ''' child. folderid must contain "!" with the library id before it. exportpath is the parent
    ''' output directory and wsrootpath is the output directory of the enclosing workspace. hasdocs
    ''' decides whether ExportDocs runs, and foldertype picks the logging, the emptiness check and
    ''' the child endpoint.
    ''' </summary>
    Private Sub ExportFolder(folderid As String, foldername As String, exportpath As String, wsrootpath As String, isworkspace As Boolean, hasdocs As Boolean, foldertype As String)
        Try
            Dim jResults As Object
            Dim resource As String
            Dim output As String = ""
            Dim longfolderpath As Boolean
            Dim lvProgressItem As ListViewItem
            Dim bolExportDocs As Boolean = True
            Dim exporteddocs As Integer = 0
            Dim faileddocs As Integer = 0
            Dim duplicatedocs As Integer = 0
            Dim searchfolder As Integer = 0
            Dim fPath As String = ""
            ' The report state is saved on entry so that a workspace nested inside another can
            ' restore the outer workspace's report target and depth when it finishes.
            Dim backupreportWSfilename As String = reportWSfilename
            Dim backupreportWSDepth As Integer = reportWSDepth
            Dim backupreportindentcount As Integer = reportindentcount
            Dim backupreportWSindentcount As Integer = reportWSindentcount

            ' The cleaned name is used both as a path segment and as the text in the logs and
            ' report, so both stay consistent.
            foldername = CheckName(ReplaceFolderNameIfMatch(foldername, folderid))

            ' By default the output mirrors the tree: each level appends its own name to the path
            ' its parent passed in.
            output = exportpath & "\" & foldername

            ' In flat mode every document lands directly in the chosen export folder. In
            ' workspace-flat mode only a workspace gets its own folder, and everything inside it
            ' goes into the workspace folder held in wsrootpath.
            If cbExportType.Text = "Flat File (No Folders)" Then
                output = txtExportTo.Text
            ElseIf cbExportType.Text = "Workspace Flat File (Folder for each workspace)" Then
                If foldertype = "workspace" Then
                    If output.EndsWith("\" & foldername) Then
                        output = output
                    Else
                        If output.EndsWith("\") Then
                            output = output & foldername
                        Else
                            output = output & "\" & foldername
                        End If
                    End If
                Else
                    output = wsrootpath
                End If
            End If


            If bolProcessing Then


                If folderid <> "" Then


                    ' This only logs and adds a coloured progress line per type. An unrecognised
                    ' type is logged and shown in a message box, and processing then continues.
                    Select Case foldertype
                        Case "category"
                            fPath = GetFolderPath(folderid)
                            WriteLog(bolLog, "--------------------------------------------------")
                            WriteLog(bolLog, "Processing category " & folderid & " - " & fPath)
                            lvProgressItem = lvProgress.Items.Add("Processing category " & fPath)
                            lvProgressItem.ForeColor = Color.DarkOrange
                            lvProgressItem.EnsureVisible()
                        Case "folder", "regular"
                            WriteLog(bolLog, "--------------------------------------------------")
                            fPath = GetFolderPath(folderid)
                            WriteLog(bolLog, "Processing folder " & folderid & " - " & fPath)
                            lvProgressItem = lvProgress.Items.Add("Processing folder " & fPath)
                            lvProgressItem.ForeColor = Color.DarkGreen
                            lvProgressItem.EnsureVisible()
                        Case "searchfolder", "search"
                            WriteLog(bolLog, "--------------------------------------------------")
                            fPath = GetFolderPath(folderid)
                            If chkSkipSearchFolders.Checked = True Then
                                WriteLog(bolLog, "Skipping search folder " & folderid & " - " & fPath)
                                lvProgressItem = lvProgress.Items.Add("Skipping search folder " & fPath)
                                lvProgressItem.ForeColor = Color.DarkGreen
                                lvProgressItem.EnsureVisible()
                            Else
                                WriteLog(bolLog, "--------------------------------------------------")
                                WriteLog(bolLog, "Processing search folder " & folderid & " - " & fPath)
                                lvProgressItem = lvProgress.Items.Add("Processing search folder " & fPath)
                                lvProgressItem.ForeColor = Color.DarkGreen
                                lvProgressItem.EnsureVisible()
                            End If
                        Case "folder_shortcut"
                            WriteLog(bolLog, "--------------------------------------------------")
                            fPath = GetFolderPath(folderid)
                            WriteLog(bolLog, "Processing my favorites folder " & folderid & " - " & fPath)
                            lvProgressItem = lvProgress.Items.Add("Processing my favorites folder " & fPath)
                            lvProgressItem.ForeColor = Color.DarkGreen
                            lvProgressItem.EnsureVisible()
                        Case "workspace"
                            ' The per-workspace counters start at zero here, so the workspace
                            ' summary further down covers only this workspace and its descendants.
                            workspaceexporteddocs = 0
                            workspacefailedexporteddocs = 0
                            workspaceduplicatedocs = 0

                            fPath = foldername

                            WriteLog(bolLog, "==================================================")
                            WriteLog(bolLog, "Processing workspace " & folderid & " - " & fPath)
                            lvProgressItem = lvProgress.Items.Add("Processing workspace " & fPath)
                            lvProgressItem.ForeColor = Color.DarkBlue
                            lvProgressItem.EnsureVisible()
                            ' This runs before the workspace id is added to exportedfolders, so
                            ' the report file is started only on the first visit. On a repeat
                            ' visit the early exit below leaves the report state untouched, which
                            ' is why no restore is needed there.
                            If chkWorkspaceReports.Checked = True AndAlso IsMetadataOnlyExport = False AndAlso Not exportedfolders.Contains(folderid) Then
                                If Directory.Exists(exportpath & "\" & fPath) = False Then Directory.CreateDirectory(exportpath & "\" & fPath)
                                ' With exportpath "C:\Out" and workspace "W1", the report is
                                ' C:\Out\W1\W1.html and reportWSDepth is 9 + 1 = 10, the length of
                                ' "C:\Out\W1" plus one for the separator.
                                reportWSfilename = exportpath & "\" & fPath & "\" & fPath & ".html"
                                reportWSDepth = (exportpath & "\" & fPath).Length + 1
                                WriteReportStart(reportWSfilename, "Workspace: " & fPath, True)
                            End If
                            ' The workspace row goes into the main report whether or not
                            ' per-workspace reports are enabled.
                            WriteReportRow(reportfilename, AllowedLevelValues.Value3, fPath, "", "workspace", "")
                        Case "workspace_shortcut"
                            ' A workspace shortcut named directly as the type is handled the same
                            ' way as a workspace.
                            workspaceexporteddocs = 0
                            workspacefailedexporteddocs = 0
                            workspaceduplicatedocs = 0

                            fPath = foldername

                            WriteLog(bolLog, "==================================================")
                            WriteLog(bolLog, "Processing workspace " & folderid & " - " & fPath)
                            lvProgressItem = lvProgress.Items.Add("Processing workspace " & fPath)
                            lvProgressItem.ForeColor = Color.DarkBlue
                            lvProgressItem.EnsureVisible()
                            If chkWorkspaceReports.Checked = True AndAlso IsMetadataOnlyExport = False AndAlso Not exportedfolders.Contains(folderid) Then
                                If Directory.Exists(exportpath & "\" & fPath) = False Then Directory.CreateDirectory(exportpath & "\" & fPath)
                                reportWSfilename = exportpath & "\" & fPath & "\" & fPath & ".html"
                                reportWSDepth = (exportpath & "\" & fPath).Length + 1
                                WriteReportStart(reportWSfilename, "Workspace: " & fPath, True)
                            End If
                            WriteReportRow(reportfilename, AllowedLevelValues.Value3, fPath, "", "workspace", "")
                        Case "tab"
                            WriteLog(bolLog, "--------------------------------------------------")
                            fPath = GetFolderPath(folderid)
                            WriteLog(bolLog, "Processing tab " & folderid & " - " & fPath)
                            lvProgressItem = lvProgress.Items.Add("Processing tab " & fPath)
                            lvProgressItem.ForeColor = Color.Blue
                            lvProgressItem.EnsureVisible()
                        Case Else
                            WriteLog(bolLog, "WARNING: Unknown folder type " & foldertype)
                            MsgBox(foldertype)
                    End Select


                    ' Lets the progress list repaint and queued UI events run before the REST
                    ' calls block again.
                    Application.DoEvents()

                    If isworkspace = True Then
                        ' A workspace reached a second time, for example through a shortcut, is
                        ' logged and skipped entirely. Its summary and report handling are skipped
                        ' with it.
                        workspacesize = 0
                        If exportedfolders.Contains(folderid) Then
                            WriteLog(bolLog, "Workspace already exported")
                            lvProgressItem = lvProgress.Items.Add("Workspace already exported")
                            lvProgressItem.ForeColor = Color.DarkBlue
                            lvProgressItem.EnsureVisible()
                            Exit Sub
                        Else
                            exportedfolders.Add(folderid)
                        End If
                    End If

                    If isworkspace = True Then
                        ' From here on, all descendants receive this workspace's output folder as
                        ' their wsrootpath, which is used for redirected long paths and for
                        ' orphans. exportedwsdocs starts empty for each workspace.
                        wsrootpath = output
                        exportedwsdocs.Clear()
                    End If


                    ' "LIB1!123" gives "LIB1". An id with no "!" makes Substring throw, and the
                    ' outer Catch logs the error and skips the folder.
                    Dim libId As String = folderid.Substring(0, folderid.IndexOf("!"))

                    ' Note that bolExportDocs guards both the document export and the child
                    ' recursion, so a skipped search folder or a folder found empty also has its
                    ' subfolders skipped.
                    If foldertype = "searchfolder" Or foldertype = "search" Then
                        If chkSkipSearchFolders.Checked = True Then
                            bolExportDocs = False
                            WriteLog(bolLog, "Skipping search folder")
                        Else
                            bolExportDocs = True
                        End If
                    Else
                        ' Categories are tested through the user's my-matters children endpoint.
                        ' Every other non-search type, including workspaces and tabs, is tested
                        ' through a documents query on its container id.
                        If chkSkipEmptyFolders.Checked = True AndAlso foldertype = "category" Then
                            'We have a category
                            resource = "/libraries/" & libId & "/users/" & userid & "/my-matters/categories/" & folderid & "/children"
                            jResults = RestCall(resource, "GET", bolAborted, "", 1, False, "ExportFolder")

                            ' After every REST call the abort flag is checked. bolProcessing is
                            ' cleared as well so that every caller up the recursion stops its
                            ' loop.
                            If bolAborted Then
                                bolProcessing = False
                                Exit Sub
                            End If

                            ' A Nothing result leaves bolExportDocs True, so a failed check does
                            ' not skip the folder.
                            If jResults IsNot Nothing Then
                                jResults = jResults("data")
                                If jResults.length = 0 Then
                                    bolExportDocs = False
                                    WriteLog(bolLog, "Skipping empty folder")
                                End If
                            End If
                        ElseIf chkSkipEmptyFolders.Checked = True Then
                            'We have a folder
                            resource = "/libraries/" & libId & "/documents?total=true&results=true&container_id=" & folderid
                            jResults = RestCall(resource, "GET", bolAborted, "", 1, False, "ExportFolder")

                            If bolAborted Then
                                bolProcessing = False
                                Exit Sub
                            End If

                            If jResults IsNot Nothing Then
                                jResults = jResults("data")
                                jResults = jResults("results")
                                If jResults.length = 0 Then
                                    bolExportDocs = False
                                    WriteLog(bolLog, "Skipping empty folder")
                                End If
                            End If
                        End If
                    End If

                    If bolExportDocs = True Then

                        ' With long paths enabled the directory is created with the \\?\ prefix
                        ' and is never redirected. Otherwise a non-zip output over 240 characters
                        ' is replaced by wsrootpath\Extra, so all such folders in one workspace
                        ' share that folder.
                        If chkUseLongFilePaths.Checked Then
                            longfolderpath = False
                        Else

                            If IsZipExport = False Then
                                If Len(output) > 240 Then
                                    WriteLog(bolLog, "Long folder name detected : " & output)
                                    WriteLog(bolLog, "Exporting docs to : " & wsrootpath & "\Extra")
                                    Try
                                        longfolderpath = True
                                        output = wsrootpath & "\Extra"
                                    Catch ex As Exception
                                        WriteLog(bolLog, "ERROR: Trying to set Extra path " & ex.Message)
                                        WriteException("ERROR: Trying to set Extra path " & ex.Message, Nothing, Nothing)
                                    End Try

                                Else
                                    longfolderpath = False
                                End If
                            End If
                        End If

                        ' No directories are created in size-only, metadata-only or zip modes. The
                        ' \\?\ prefix tells the Windows file APIs to accept paths beyond the usual
                        ' MAX_PATH limit.
                        If bolJustSize = False AndAlso IsMetadataOnlyExport = False Then
                            If IsZipExport = False Then
                                If chkUseLongFilePaths.Checked Then
                                    If Directory.Exists("\\?\" & output) = False Then
                                        Directory.CreateDirectory("\\?\" & output)
                                    End If
                                Else
                                    If Directory.Exists(output) = False Then
                                        Directory.CreateDirectory(output)
                                    End If
                                End If
                            End If
                        End If

                        ' Categories and tabs are recursed with hasdocs False, so only folders,
                        ' search folders and top-level calls made with True reach ExportDocs.
                        If hasdocs = True Then
                            ' The stopwatch times only the ExportDocs call. For example, 4500 ms
                            ' for 3 documents is logged as 4.5 s in total and 1.5 s per document.
                            Dim sw As New System.Diagnostics.Stopwatch()
                            sw.Start()

                            ' The zeroed counters are read after this call and added to the
                            ' run-wide totals and the workspace totals.
                            ExportDocs(libId, folderid, output, exporteddocs, faileddocs, duplicatedocs, searchfolder, foldertype, wsrootpath)

                            sw.Stop()

                            totalexporteddocs += exporteddocs
                            totalduplicatedocs += duplicatedocs

                            workspaceexporteddocs += exporteddocs
                            workspacefailedexporteddocs += faileddocs
                            workspaceduplicatedocs += duplicatedocs

                            If bolJustSize = False Then
                                WriteLog(bolLog, "----------------- Folder Summary -----------------")
                                ' The workspace path is shown relative to the export root. With
                                ' root "C:\Out" and wsrootpath "C:\Out\W1", the Substring from
                                ' index 7 gives "W1".
                                If isworkspace Then WriteLog(bolLog, "Workspace: " & wsrootpath.Substring(txtExportTo.Text.Length + 1))
                                WriteLog(bolLog, "Folder: " & folderid & " - " & fPath)
                                If bolJustSize = False Then
                                    WriteLog(bolLog, "Number of docs exported: " & exporteddocs.ToString)
                                    WriteLog(bolLog, "Number of failed exports: " & faileddocs.ToString)
                                    WriteLog(bolLog, "Number of duplicates: " & duplicatedocs.ToString)
                                    WriteLog(bolLog, "Time to export folder (s): " & Math.Round((sw.ElapsedMilliseconds / 1000), 3).ToString)
                                    ' The average is only written when at least one document was
                                    ' exported, so no per-document figure is logged for a folder
                                    ' whose exports all failed.
                                    If exporteddocs > 0 Then WriteLog(bolLog, "Average export time per doc (s): " & Math.Round((sw.ElapsedMilliseconds / 1000) / exporteddocs, 3).ToString)
                                Else
                                    WriteLog(bolLog, "Number of docs: " & exporteddocs.ToString)
                                End If
                                ' Failures go into the exception report as a parent node with the
                                ' folder id and counts as child entries, so they can be found
                                ' without reading the full log.
                                If faileddocs > 0 Then
                                    Dim fullFolderPath As String = GetFolderPath(libId, folderid)
                                    Dim errNode = WriteException("There are failed exports for folder " & fullFolderPath, Nothing, Nothing)
                                    WriteException("Folder ID: " & folderid, errNode, Nothing)
                                    WriteException("Number of successful exports: " & exporteddocs.ToString, errNode, Nothing)
                                    WriteException("Number of failed exports: " & faileddocs.ToString, errNode, Nothing)
                                    WriteException("Number of duplicates: " & duplicatedocs.ToString, errNode, Nothing)
                                End If
                            Else
                                ' In size-only mode exporteddocs holds the document count, which
                                ' is logged as a single line.
                                WriteLog(bolLog, "Number of documents in folder: " & folderid & " - " & fPath & " : " & exporteddocs.ToString)
                            End If

                        Else
                            ' Categories, tabs and workspaces without hasdocs produce no message
                            ' here.
                            Select Case foldertype
                                Case "folder", "regular", "searchfolder", "search", "folder_shortcut"
                                    WriteLog(bolLog, "No docs in folder to export")
                            End Select

                        End If

                        ' Folders, categories and tabs are queried through the folders endpoint,
                        ' and workspaces and shortcuts through the workspaces endpoint. Only tabs
                        ' omit the exclude_docs and exclude_emails filters. The limit is taken
                        ' from the text box unchanged. Search folders and folder shortcuts get no
                        ' query, so the recursion ends at them.
                        Select Case foldertype
                            Case "folder", "regular", "category"
                                resource = "/libraries/" & libId & "/folders/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString & "&exclude_docs=true&exclude_emails=true"
                            Case "workspace"
                                resource = "/libraries/" & libId & "/workspaces/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString & "&exclude_docs=true&exclude_emails=true"
                            Case "workspace_shortcut"
                                resource = "/libraries/" & libId & "/workspaces/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString & "&exclude_docs=true&exclude_emails=true"
                            Case "tab"
                                resource = "/libraries/" & libId & "/folders/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString
                            Case Else
                                resource = ""
                        End Select

                        If resource <> "" Then

                            jResults = RestCall(resource, "GET", bolAborted, "", 1, False, "ExportFolder")

                            If bolAborted Then
                                bolProcessing = False
                                Exit Sub
                            End If

                            If jResults IsNot Nothing Then

                                ' The first pass only logs the children: folders show their
                                ' folder_type and other items show their wstype.
                                WriteLog(bolLog, "Sub Folders found " & jResults("data").length.ToString)

                                For Each row In jResults("data")

                                    If row("wstype") = "folder" Then
                                        WriteLog(bolLog, row("folder_type") & " " & row("id") & " - " & row("name"))
                                    Else
                                        WriteLog(bolLog, row("wstype") & " " & row("id") & " - " & row("name"))
                                    End If

                                Next


                                ' Workspaces are not listed here because each writes its own
                                ' report row when it is recursed into. The first listed child gets
                                ' indent 1, which opens a nested list, and later ones get 0. With
                                ' three listed children the indents are 1, 0, 0, followed by one
                                ' closing </OL> after the loop.
                                Dim listCount As Integer = 0
                                Dim listDisplayCount As Integer = 0
                                For Each row In jResults("data")
                                    listCount += 1
                                    If (row("wstype") <> "workspace") And (row("wstype") <> "workspace_shortcut") Then
                                        Dim isSearchFolder As Boolean = False
                                        If row.containskey("folder_type") Then
                                            If row("folder_type").ToString.ToLower = "search" Then isSearchFolder = True
                                        End If
                                        ' A search folder is left out of the report only when
                                        ' search folders are being skipped, which matches the skip
                                        ' applied during its own recursion.
                                        If (Not isSearchFolder OrElse Not chkSkipSearchFolders.Checked) Then
                                            Dim childFolderType As String = If(isSearchFolder, "searchfolder", "folder")
                                            Dim listIndent As Integer = If(listDisplayCount = 0, 1, 0)
                                            ' Report
                                            If chkWorkspaceReports.Checked And reportWSfilename <> "" Then WriteReportRow(reportWSfilename, listIndent, row("name"), "", childFolderType, "")
                                            WriteReportRow(reportfilename, listIndent, row("name"), "", childFolderType, "")
                                            listDisplayCount += 1
                                        End If
                                    End If

                                    ' Each child is exported beneath this level's output.
                                    ' Categories pass output as wsrootpath and export no documents
                                    ' of their own. Regular folders follow has_documents. Search
                                    ' folders always attempt an export. Tabs export no documents
                                    ' but are still walked. Any folder_type not listed here is not
                                    ' recursed into.
                                    Select Case row("wstype")
                                        Case "folder"
                                            Select Case row("folder_type")
                                                Case "category"
                                                    ExportFolder(row("id"), row("name"), output, output, False, False, row("folder_type"))
                                                Case "regular", "folder"
                                                    ExportFolder(row("id"), row("name"), output, wsrootpath, False, row("has_documents"), row("folder_type"))
                                                Case "search"
                                                    ExportFolder(row("id"), row("name"), output, wsrootpath, False, True, row("folder_type"))
                                                Case "tab"
                                                    ExportFolder(row("id"), row("name"), output, wsrootpath, False, False, row("folder_type"))
                                            End Select
                                        Case "workspace"
                                            ' A workspace starts a new wsrootpath at its own
                                            ' folder. A workspace shortcut is followed to its
                                            ' target id as type "workspace", so the
                                            ' exportedfolders check applies to the real workspace.
                                            ExportFolder(row("id"), row("name"), output, output, True, False, "workspace")
                                        Case "workspace_shortcut"
                                            ExportFolder(row("target")("id"), row("name"), output, output, True, False, "workspace")
                                    End Select


                                    'dialog can force exit app
                                    Application.DoEvents()
                                    ' After each child, pending UI events are processed and the
                                    ' loop stops once bolProcessing has been cleared, whether by
                                    ' an abort or from the UI.
                                    If bolProcessing = False Then
                                        Exit For
                                    End If
                                Next

                                If listDisplayCount > 0 Then
                                    WriteReportRow(reportfilename, AllowedLevelValues.Value4, "</OL>", "", "", "")
                                    If chkWorkspaceReports.Checked And reportWSfilename <> "" Then WriteReportRow(reportWSfilename, AllowedLevelValues.Value4, "</OL>", "", "", "")
                                End If
                            End If

                        End If
                    End If

                    If isworkspace Then
                        If chkOrphaned.Checked And bolLicensedExportPro Then
                            ' Orphan documents are exported only when the option is checked and
                            ' the Pro licence flag is set, into the Orphan folder under the
                            ' workspace.
                            ExportOrphanDocs(folderid, foldername, wsrootpath & "\Orphan")
                        End If
                        WriteLog(bolLog, "================= Workspace Summary ==================")


                        WriteLog(bolLog, "Workspace: " & foldername)
                        If bolJustSize = False Then
                            WriteLog(bolLog, "Number of docs exported: " & workspaceexporteddocs.ToString)
                            WriteLog(bolLog, "Number of failed exports: " & workspacefailedexporteddocs.ToString)
                            WriteLog(bolLog, "Number of duplicates: " & workspaceduplicatedocs.ToString)
                        Else
                            WriteLog(bolLog, "Number of docs: " & workspaceexporteddocs.ToString)
                            ' workspacesize is in bytes and was reset to 0 when this workspace
                            ' started. Below 1000 MB it is shown in MB, otherwise in GB. For
                            ' example, 1,610,612,736 bytes is 1536 MB, which is shown as 1.5 GB.
                            If workspacesize / 1024 / 1024 < 1000 Then
                                WriteLog(bolLog, "Size of export: " & Math.Round(CDbl(workspacesize.ToString) / 1024 / 1024, 2).ToString & " MB")
                            Else
                                WriteLog(bolLog, "Size of export: " & Math.Round(CDbl(workspacesize.ToString) / 1024 / 1024 / 1024, 2).ToString & " GB")
                            End If
                        End If

                        ' Closes every main-report list level opened inside this workspace, back
                        ' to the depth saved on entry. The loop ends only because each "</OL>" row
                        ' lowers reportindentcount, so that behaviour in WriteReportRow must be
                        ' kept.
                        While reportindentcount > backupreportindentcount
                            WriteReportRow(reportfilename, AllowedLevelValues.Value4, "</OL>", "", "", "")
                        End While

                        ' The workspace report is closed down to depth 0 and then finished, except
                        ' for zip exports.
                        If chkWorkspaceReports.Checked And reportWSfilename <> "" Then
                            While reportWSindentcount > 0
                                WriteReportRow(reportWSfilename, AllowedLevelValues.Value4, "</OL>", "", "", "")
                            End While
                            If IsZipExport = False Then WriteReportEnd(reportWSfilename)
                        End If

                        ' Restoring the saved values lets an enclosing workspace keep writing to
                        ' its own report after this nested one finishes. reportindentcount is
                        ' brought back by the loop above instead.
                        reportWSfilename = backupreportWSfilename
                        reportWSDepth = backupreportWSDepth
                        reportWSindentcount = backupreportWSindentcount
                    End If

                End If

            End If


        Catch ex As Exception
            ' The error is logged with its line and not rethrown, so the parent's loop carries on
            ' with the next sibling.
            Dim errLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportFolder: Line number " & errLine & " : " & ex.Message)
            WriteException("ERROR: in ExportFolder: Line number " & errLine & " : " & ex.Message, Nothing, Nothing)
        End Try


    End Sub

End Class
