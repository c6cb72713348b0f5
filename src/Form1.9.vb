Option Compare Text

Imports System.Net.Http
Imports System.IO
Imports System.Security.Cryptography

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Runs a whole export from the tree node the user picked: it checks the target folder, resets
    ''' the run totals, and routes the node by its SelectedImageKey either to ExportContainer (for
    ''' list views such as My Matters) or straight to ExportFolder. It then writes the same summary
    ''' to the log and to the progress list. The late-bound chain sender.owner.sourcecontrol expects
    ''' a menu item whose owner exposes the tree control that was clicked.
    ''' </summary>
    Private Sub ExportFromHere(sender As Object)


        Dim folderid As String = ""
        Dim foldername As String = ""
        Dim url As String = ""
        Dim item As ListViewItem
        Dim node As TreeNode
        Dim sw As New Stopwatch


        Try
            ' Settings are saved before the folder checks, so they persist even when the export is
            ' refused.
            ResetExceptions()
            PrepareMetadataOnlyExport()
            SaveSettings()

            If txtExportTo.Text = "" Then
                MessageBox.Show("Please select an export location first")
                Exit Sub
            End If

            If Directory.Exists(txtExportTo.Text) = False Then
                MessageBox.Show("Export directory does not exist")
                Exit Sub
            End If

            ' bolProcessing acts as the run flag; ExportContainer checks it after each item, and
            ' the code after the Select reads it to tell a stopped run from a finished one.
            bolProcessing = True
            btnStopExport.Visible = True
            exportedfolders.Clear()
            SaveMetadataSettings()
            ' The header row is written only when both the metadata and the header boxes are
            ' ticked.
            If chkMetadata.Checked = True And chkHeader.Checked = True Then
                WriteMetadataHeader()
            End If

            WriteLog(bolLog, "Timeout set to " & txtTimeout.Text)

            ' Only licensed modes take the batch size from the text box; otherwise doclimitexport
            ' keeps whatever value it already had.
            If bolLicensedExport = True Or bolLicensedExportPro = True Then
                doclimitexport = Me.txtBatchSize.Text
            End If

            ' With no node selected, nothing is exported, but the report end and the summary below
            ' still run.
            If sender.owner.sourcecontrol.SelectedNode Is Nothing Then
            Else
                lvProgress.Items.Clear()
                Me.TabControl1.SelectedTab = tabProgress
                ' Drops one trailing backslash so later joins with "\" don't double it, e.g.
                ' "C:\Export\" becomes "C:\Export" and the report goes to "C:\Export\index.html".
                If Me.txtExportTo.Text.EndsWith("\") Then Me.txtExportTo.Text = txtExportTo.Text.Substring(0, txtExportTo.Text.Length - 1)
                reportfilename = txtExportTo.Text & "\index.html"
                ' These totals feed the summary, so they are zeroed at the start of each run.
                totalexporteddocs = 0
                totalduplicatedocs = 0
                totalsize = 0

                sw.Start()
                folderid = sender.owner.sourcecontrol.SelectedNode.Tag
                foldername = sender.owner.sourcecontrol.SelectedNode.Text

                Select Case sender.owner.sourcecontrol.SelectedNode.SelectedImageKey

                    Case "mymatters"
                        ' The limit query value is taken unchanged from the non-document item
                        ' limit box.
                        url = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/children?limit=" & txtNonDocItemLimit.Text.ToString
                        WriteReportStart(reportfilename, "Export from My Matters for user: " & userid, False)
                        ExportContainer(url, folderid)
                    Case "recentmatters"
                        url = "/libraries/" & libraryid & "/recent-workspaces?limit=" & txtNonDocItemLimit.Text.ToString
                        WriteReportStart(reportfilename, "Export from Recent Matters for user: " & userid, False)
                        ExportContainer(url, folderid)
                    Case "myfavorites"
                        url = "/libraries/" & libraryid & "/my-favorites/children?limit=" & txtNonDocItemLimit.Text.ToString
                        WriteReportStart(reportfilename, "Export from My Favourites for user: " & userid, False)
                        ExportContainer(url, folderid)
                    Case "folder"
                        WriteReportStart(reportfilename, "Export from Folder: " + sender.owner.sourcecontrol.SelectedNode.Text, False)
                        ExportFolder(folderid, foldername, Me.txtExportTo.Text, Me.txtExportTo.Text, False, True, sender.owner.sourcecontrol.SelectedNode.SelectedImageKey)
                    Case "searchfolder"
                        WriteReportStart(reportfilename, "Export from Search Folder: " + sender.owner.sourcecontrol.SelectedNode.Text, False)
                        ExportFolder(folderid, foldername, Me.txtExportTo.Text, Me.txtExportTo.Text, False, True, sender.owner.sourcecontrol.SelectedNode.SelectedImageKey)
                    Case "workspace"
                        WriteReportStart(reportfilename, "Export from Workspace: " + sender.owner.sourcecontrol.SelectedNode.Text, False)
                        ExportFolder(folderid, foldername, Me.txtExportTo.Text, Me.txtExportTo.Text, True, False, sender.owner.sourcecontrol.SelectedNode.SelectedImageKey)
                    Case "subscriptions"
                        WriteReportStart(reportfilename, "Export from Subscriptions for user: " & userid, False)
                        ' A subscriptions node holds one child per user, whose Tag is used as the
                        ' user id for that user's my-matters listing.
                        For Each node In sender.owner.sourcecontrol.SelectedNode.Nodes
                            url = "/libraries/" + libraryid + "/users/" + node.Tag + "/my-matters/children?limit=" + txtNonDocItemLimit.Text.ToString
                            ExportContainer(url, "subscription")
                        Next
                    Case "subscription"
                        WriteReportStart(reportfilename, "Export from Subscriptions for user: " & userid, False)
                        url = "/libraries/" + libraryid + "/users/" + sender.owner.sourcecontrol.SelectedNode.Tag + "/my-matters/children?limit=" + txtNonDocItemLimit.Text.ToString
                        ExportContainer(url, "subscription")
                    ' Unrecognised image keys are treated as plain folders, with both ExportFolder
                    ' flags False.
                    Case Else
                        WriteReportStart(reportfilename, "Export from: " + sender.owner.sourcecontrol.SelectedNode.Text, False)
                        ExportFolder(folderid, foldername, Me.txtExportTo.Text, Me.txtExportTo.Text, False, False, sender.owner.sourcecontrol.SelectedNode.SelectedImageKey)
                End Select

                ' bolProcessing being False here means it was cleared while the export ran, so the
                ' run is reported as stopped rather than finished.
                If bolProcessing = False Then
                    item = Me.lvProgress.Items.Add("Export manually stopped")
                    item.EnsureVisible()
                    item.ForeColor = Color.LightCoral
                    WriteLog(bolLog, "Export manually stopped")
                Else
                    item = Me.lvProgress.Items.Add("Export Finished")
                    item.EnsureVisible()
                    item.ForeColor = Color.LightCoral
                    WriteLog(bolLog, "Export finished")
                End If
            End If
            sw.Stop()

            WriteReportEnd(reportfilename)


            WriteLog(bolLog, "***************** Export Summary *****************")
            If bolJustSize = False Then
                WriteLog(bolLog, "Number of docs exported: " & totalexporteddocs.ToString)
                WriteLog(bolLog, "Number of duplicate docs: " & totalduplicatedocs.ToString)
            Else
                WriteLog(bolLog, "Number of docs: " & totalexporteddocs.ToString)
            End If
            ' totalsize is treated as bytes and shown in MB below 1000 MB, otherwise in GB, e.g.
            ' 2,147,483,648 bytes is 2048 MB, so it is logged as 2 GB.
            If CDbl(totalsize) / 1024 / 1024 < 1000 Then
                WriteLog(bolLog, "Size of export: " & Math.Round((totalsize.ToString) / 1024 / 1024, 2).ToString & " MB")
            Else
                WriteLog(bolLog, "Size of export: " & Math.Round((totalsize.ToString) / 1024 / 1024 / 1024, 2).ToString & " GB")
            End If
            If bolJustSize = False Then
                WriteLog(bolLog, "Time for export (s): " & Math.Round(sw.ElapsedMilliseconds / 1000, 3).ToString)
            End If
            ' The average needs at least one exported document, which avoids dividing by zero;
            ' e.g. 12,500 ms over 50 docs gives 12.5 / 50 = 0.25 s.
            If bolJustSize = False Then
                If totalexporteddocs > 0 Then
                    WriteLog(bolLog, "Average export time per doc (s): " & Math.Round(((sw.ElapsedMilliseconds / 1000) / totalexporteddocs), 3).ToString)
                End If
            End If
            WriteLog(bolLog, "**************************************************")

            ' Repeats the logged summary in the progress list so the user sees it without opening
            ' the log.
            item = Me.lvProgress.Items.Add("***************** Export Summary *****************")
            If bolJustSize = False Then
                item = Me.lvProgress.Items.Add("Number of docs exported: " & totalexporteddocs.ToString)
                item = Me.lvProgress.Items.Add("Number of duplicate docs: " & totalduplicatedocs.ToString)
            Else
                item = Me.lvProgress.Items.Add("Number of docs: " & totalexporteddocs.ToString)

            End If
            If CDbl(totalsize) / 1024 / 1024 < 1000 Then
                item = Me.lvProgress.Items.Add("Size of export: " & Math.Round((totalsize.ToString) / 1024 / 1024, 2).ToString & " MB")
            Else
                item = Me.lvProgress.Items.Add("Size of export: " & Math.Round((totalsize.ToString) / 1024 / 1024 / 1024, 2).ToString & " GB")
            End If
            If bolJustSize = False Then
                item = Me.lvProgress.Items.Add("Time for export (s): " & Math.Round(sw.ElapsedMilliseconds / 1000, 3).ToString)
            End If
            If bolJustSize = False Then
                If totalexporteddocs > 0 Then
                    item = Me.lvProgress.Items.Add("Average export time per doc (s): " & Math.Round(((sw.ElapsedMilliseconds / 1000) / totalexporteddocs), 3).ToString)
                End If
            End If

            ' Scrolls to the last summary line added.
            item.EnsureVisible()
        Catch ex As Exception
            ' Errors are written to both the normal log and the exception log and are not
            ' rethrown, so the caller sees a normal return.
            Dim line As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportFromHere: Line number " & line & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ExportFromHere: Line number " & line & " : " & ex.Message)
        End Try
        ' Sits after the Try so the run flag is cleared on both the success path and the error
        ' path.
        bolProcessing = False
    End Sub


    ''' <summary>
    ''' Turns the export-related menus and buttons on or off together.
    ''' </summary>
    Private Sub EnableCommands(bolEnable As Boolean)
        ctmMyMatters.Enabled = bolEnable
        ctmMarkedforExport.Enabled = bolEnable
        ctmSearch.Enabled = bolEnable
        btnExportNow.Enabled = bolEnable
        btnAddSearchToMarked.Enabled = bolEnable
        btnWorkspaceSearch.Enabled = bolEnable
    End Sub

    ''' <summary>
    ''' Fetches a list of items from url, unwraps the array according to type, and exports each item
    ''' by its wstype. Shortcuts are exported through their target's id but under their own name.
    ''' Each item's output path is the export folder plus the item name.
    ''' </summary>
    Private Sub ExportContainer(url As String, type As String)
        Dim json As Object
        Dim node As Object
        Try
            ' Cleared before the call so a value left from an earlier request can't end this one;
            ' it is checked right after RestCall returns.
            bolAborted = False
            json = RestCall(url, "GET", bolAborted, "", 1, False, "ExportContainer")
            If bolAborted = True Then Exit Sub
            ' mymatters, myfavorites and subscription lists sit under "data", and recentmatters
            ' lists sit under "data"."results"; any other type is iterated as returned.
            Select Case type
                Case "mymatters", "myfavorites"
                    json = json("data")
                Case "recentmatters"
                    json = json("data")("results")
                Case "subscription"
                    json = json("data")
            End Select

            For Each node In json
                ' Items whose wstype matches none of these cases are skipped without any log
                ' entry.
                Select Case node("wstype")
                    Case "folder"
                        ' Plain folders pass "category" as the last argument instead of their own
                        ' wstype, and set both flags False.
                        ExportFolder(node("id"), node("name"), txtExportTo.Text, txtExportTo.Text & "\" & node("name"), False, False, "category")
                    Case "Folder_shortcut"
                        ExportFolder(node("target")("id"), node("name"), txtExportTo.Text, txtExportTo.Text & "\" & node("name"), False, True, node("wstype"))
                    Case "workspace_shortcut"
                        ExportFolder(node("target")("id"), node("name"), txtExportTo.Text, txtExportTo.Text & "\" & node("name"), True, False, node("wstype"))
                    Case "workspace"
                        ExportFolder(node("id"), node("name"), txtExportTo.Text, txtExportTo.Text & "\" & node("name"), True, False, node("wstype"))
                End Select
                ' Checked after each item, so a stop takes effect between items and not in the
                ' middle of one.
                If bolProcessing = False Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            Dim line As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportContainer: Line number " & line & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ExportContainer: Line number " & line & " : " & ex.Message)


        End Try
    End Sub

    ''' <summary>
    ''' Builds a backslash-separated path from the names returned by the folder's path endpoint,
    ''' e.g. entries "Clients" and "Matter 1" give "Clients\Matter 1".
    ''' </summary>
    Private Function GetFolderPath(db As String, folderid As String) As String
        Dim foldername As String = ""
        Dim url As String = "/libraries/" & db & "/folders/" & folderid & "/path"
        Dim json As Object
        json = RestCall(url, "GET", bolAborted, "", 1, False, "GetFolderPath")
        ' Exit Function returns Nothing here rather than an empty string.
        If bolAborted = True Then
            Exit Function
        End If

        ' A null reply, or one without "data", yields an empty string.
        If json IsNot Nothing Then
            If json.containskey("data") Then
                For Each entry In json("data")
                    If foldername = "" Then
                        foldername = entry("name")
                    Else
                        foldername += "\" + entry("name")
                    End If
                Next
            End If
        End If
        Return foldername
    End Function


End Class
