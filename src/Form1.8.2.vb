Option Compare Text

Imports System.Web
Imports Newtonsoft
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json
Imports System.Net.WebRequestMethods

Partial Public Class Form1
    Inherits Form

    Private Sub ExportFromHere(sender As Object)


        Try

            Dim strFolderID As String = ""
            Dim strFolderName As String = ""
            Dim strFolderURL As String = ""

            Dim myStopWatch As Stopwatch = New Stopwatch()

            ResetExceptions()

            SaveSettings()

            If txtExportTo.Text = "" Then
                MessageBox.Show("Please select an export location first")
                Exit Sub
            End If

            If Not Directory.Exists(txtExportTo.Text) Then
                MessageBox.Show("Export directory does not exist")
                Exit Sub
            End If

            bolProcessing = True


            Dim myitem As ListViewItem
            Dim strContainerREST As String

            btnStopExport.Visible = True

            'Save the directory names that we have exported, in case the workspace contains shortcuts
            exportedfolders.Clear()
            SaveMetadataSettings()


            If chkMetadata.Checked = True And chkHeader.Checked = True Then
                WriteMetadataHeader()
            End If

            WriteLog(bolLog, "Timeout set to " & txtTimeout.Text)

            If bolLicensedExport = True Or bolLicensedExportPro = True Then
                doclimitexport = txtBatchSize.Text
            End If

            'Start from the current selected node
            If Not sender.owner.sourcecontrol.SelectedNode Is Nothing Then

                'Clear the progress bar before we start
                lvProgress.Items.Clear()

                'Change to the Export Progress tab
                TabControl1.SelectedTab = tabProgress

                If txtExportTo.Text.EndsWith("\") = True Then
                    txtExportTo.Text = txtExportTo.Text.Substring(0, txtExportTo.Text.Length - 1)
                End If

                reportfilename = txtExportTo.Text & "\index.html"

                ' The totals are reset here so the summary below covers only this run and not
                ' earlier exports from the same session.
                totalexporteddocs = 0
                totalduplicatedocs = 0
                totalsize = 0

                myStopWatch.Start()

                ' The node's Tag holds the id passed to the export calls, and its Text is used as
                ' the folder name and in the report title.
                strFolderID = sender.owner.sourcecontrol.SelectedNode.Tag
                strFolderName = sender.owner.sourcecontrol.SelectedNode.Text

                ' The node's selected image key is the node type, and it chooses the export path:
                ' container nodes build a REST list URL for ExportContainer, while folder and
                ' workspace nodes go straight to ExportFolder.
                Select Case sender.owner.sourcecontrol.SelectedNode.SelectedImageKey

                    Case "mymatters"

                        strContainerREST = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/children?limit=" & txtNonDocItemLimit.Text.ToString
                        WriteReportStart(reportfilename, "Export from My Matters for user: " & userid, False)

                        ' The node's Tag is passed as the type argument, so ExportContainer
                        ' unwraps the response's "data" only when the Tag holds one of the keys it
                        ' matches.
                        ExportContainer(strContainerREST, strFolderID)

                    Case "recentmatters"

                        strContainerREST = "/libraries/" & libraryid & "/recent-workspaces?limit=" & txtNonDocItemLimit.Text.ToString
                        WriteReportStart(reportfilename, "Export from Recent Matters for user: " & userid, False)

                        ExportContainer(strContainerREST, strFolderID)

                    Case "myfavorites"

                        strContainerREST = "/libraries/" & libraryid & "/my-favorites/children?limit=" & txtNonDocItemLimit.Text.ToString

                        WriteReportStart(reportfilename, "Export from My Favourites for user: " & userid, False)

                        ExportContainer(strContainerREST, strFolderID)

                    Case "folder"

                        WriteReportStart(reportfilename, "Export from Folder: " + sender.owner.sourcecontrol.SelectedNode.Text, False)

                        ExportFolder(strFolderID, strFolderName, txtExportTo.Text, txtExportTo.Text, False, True, sender.owner.sourcecontrol.SelectedNode.SelectedImageKey)


                    Case "searchfolder"

                        WriteReportStart(reportfilename, "Export from Search Folder: " + sender.owner.sourcecontrol.SelectedNode.Text, False)

                        ExportFolder(strFolderID, strFolderName, txtExportTo.Text, txtExportTo.Text, False, True, sender.owner.sourcecontrol.SelectedNode.SelectedImageKey)

                    Case "workspace"

                        WriteReportStart(reportfilename, "Export from Workspace: " + sender.owner.sourcecontrol.SelectedNode.Text, False)

                        ' Workspaces pass True then False for the two flags, while folders and
                        ' search folders pass False then True.
                        ExportFolder(strFolderID, strFolderName, txtExportTo.Text, txtExportTo.Text, True, False, sender.owner.sourcecontrol.SelectedNode.SelectedImageKey)

                    Case "subscriptions"

                        'Get the subcriptions and call export subscription for each of the locations

                        WriteReportStart(reportfilename, "Export from Subscriptions for user: " & userid, False)

                        ' Each child node of the subscriptions node carries a user id in its Tag,
                        ' and that user's matters are exported in turn into the same report.
                        For Each item As TreeNode In sender.owner.sourcecontrol.SelectedNode.Nodes

                            strContainerREST = "/libraries/" & libraryid & "/users/" + item.Tag + "/my-matters/children?limit=" + txtNonDocItemLimit.Text.ToString


                            ' A failure in one subscription is caught and logged inside
                            ' ExportContainer, so the loop goes on to the next child node.
                            ExportContainer(strContainerREST, "subscription")

                        Next


                    Case "subscription"

                        WriteReportStart(reportfilename, "Export from Subscriptions for user: " & userid, False)

                        strContainerREST = "/libraries/" & libraryid & "/users/" + sender.owner.sourcecontrol.SelectedNode.Tag + "/my-matters/children?limit=" + txtNonDocItemLimit.Text.ToString

                        ExportContainer(strContainerREST, "subscription")


                    Case Else
                        'This shouldn't happen
                        WriteReportStart(reportfilename, "Export from: " + sender.owner.sourcecontrol.SelectedNode.Text, False)

                        ExportFolder(strFolderID, strFolderName, txtExportTo.Text, txtExportTo.Text, False, False, sender.owner.sourcecontrol.SelectedNode.SelectedImageKey)
                End Select

                ' bolProcessing was set to True before the export began, so a False value here
                ' means it was cleared while the export was running.
                If bolProcessing = False Then
                    myitem = lvProgress.Items.Add("Export manually stopped")
                    myitem.EnsureVisible()
                    myitem.ForeColor = Color.LightCoral

                    WriteLog(bolLog, "Export manually stopped")

                Else
                    myitem = lvProgress.Items.Add("Export Finished")
                    myitem.EnsureVisible()
                    myitem.ForeColor = Color.LightCoral

                    WriteLog(bolLog, "Export finished")

                End If


            End If
            ' If no node was selected, the stopwatch never started and the summary below reports
            ' zero time and the counts from before the reset.
            myStopWatch.Stop()

            WriteReportEnd(reportfilename)

            WriteLog(bolLog, "***************** Export Summary *****************")

            If bolJustSize = False Then
                WriteLog(bolLog, "Number of docs exported: " & totalexporteddocs.ToString)
                WriteLog(bolLog, "Number of duplicate docs: " & totalduplicatedocs.ToString)
            Else
                WriteLog(bolLog, "Number of docs: " & totalexporteddocs.ToString)
            End If

            ' The unit switches at 1000 MB; for example, 1,572,864,000 bytes is 1500 MB, so it is
            ' shown as 1,572,864,000 / 1024³ ≈ 1.46 GB.
            If totalsize / 1024 / 1024 < 1000 Then
                WriteLog(bolLog, "Size of export: " & Math.Round(CDbl(totalsize.ToString) / 1024 / 1024, 2).ToString & " MB")
            Else
                WriteLog(bolLog, "Size of export: " & Math.Round(CDbl(totalsize.ToString) / 1024 / 1024 / 1024, 2).ToString & " GB")
            End If

            If bolJustSize = False Then
                WriteLog(bolLog, "Time for export (s): " & Math.Round(CDbl(myStopWatch.ElapsedMilliseconds / 1000), 3).ToString)
            End If

            If bolJustSize = False Then
                ' The zero check avoids dividing by zero; for example, 12,000 ms over 8 docs gives
                ' 1.5 s per doc.
                If totalexporteddocs > 0 Then
                    WriteLog(bolLog, "Average export time per doc (s): " & Math.Round(CDbl(myStopWatch.ElapsedMilliseconds / 1000 / totalexporteddocs), 3).ToString)
                End If
            End If

            WriteLog(bolLog, "**************************************************")

            ' The same summary is repeated in the progress list so it is visible without opening
            ' the log.
            myitem = lvProgress.Items.Add("***************** Export Summary *****************")

            If bolJustSize = False Then
                myitem = lvProgress.Items.Add("Number of docs exported: " & totalexporteddocs.ToString)
                myitem = lvProgress.Items.Add("Number of duplicate docs: " & totalduplicatedocs.ToString)
            Else
                myitem = lvProgress.Items.Add("Number of docs: " & totalexporteddocs.ToString)
            End If

            If totalsize / 1024 / 1024 < 1000 Then
                myitem = lvProgress.Items.Add("Size of export: " & Math.Round(CDbl(totalsize.ToString) / 1024 / 1024, 2).ToString & " MB")
            Else
                myitem = lvProgress.Items.Add("Size of export: " & Math.Round(CDbl(totalsize.ToString) / 1024 / 1024 / 1024, 2).ToString & " GB")
            End If

            If bolJustSize = False Then
                myitem = lvProgress.Items.Add("Time for export (s): " & Math.Round(CDbl(myStopWatch.ElapsedMilliseconds / 1000), 3).ToString)
            End If

            If bolJustSize = False Then
                If totalexporteddocs > 0 Then
                    myitem = lvProgress.Items.Add("Average export time per doc (s): " & Math.Round(CDbl(myStopWatch.ElapsedMilliseconds / 1000 / totalexporteddocs), 3).ToString)
                End If
            End If

            ' myitem always refers to the last line added, so this scrolls the list to the end of
            ' the summary.
            myitem.EnsureVisible()

        Catch ex As Exception
            ' Any error ends the export at that point but is logged to both the log and the
            ' exception log; it is not rethrown, so the caller always goes on.
            Dim strLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportFromHere: Line number " & strLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ExportFromHere: Line number " & strLine & " : " & ex.Message)
        End Try

        ' Clearing the flag after the Try block resets it whether the export finished or failed;
        ' the early Exit Sub paths return before the flag was ever set.
        bolProcessing = False

    End Sub


    Private Sub ExportFromHereToolStripMenuItem_Click_1(sender As Object, e As EventArgs)

        ' Export commands stay disabled for the whole run so a second export cannot start while
        ' this one is in progress; ExportFromHere catches its own errors, so re-enabling always
        ' runs.
        EnableCommands(False)
        ' With bolJustSize False, the summary includes exported and duplicate counts and timings
        ' instead of only the doc count and size.
        bolJustSize = False
        ExportFromHere(sender)
        EnableCommands(True)

    End Sub


    Private Sub EnableCommands(bolEnable As Boolean)

        ctmMyMatters.Enabled = bolEnable
        ctmMarkedforExport.Enabled = bolEnable
        ctmSearch.Enabled = bolEnable

        btnExportNow.Enabled = bolEnable
        btnAddSearchToMarked.Enabled = bolEnable
        btnWorkspaceSearch.Enabled = bolEnable

    End Sub

    ''' <summary>
    ''' Fetches one container listing and exports each workspace or folder in it into a subfolder of
    ''' the export root, named after the item.
    ''' </summary>
    Private Sub ExportContainer(url As String, type As String)
        Try
            ' After the call, bolAborted is checked so an aborted request leaves before the
            ' response is read.
            Dim json = RestCall(url, "GET", Not bolAborted, "", 1, False, "ExportContainer")
            If bolAborted = True Then Exit Sub
            ' Types other than those listed use the response as returned; "recentmatters" nests
            ' its items one level deeper, under "results".
            Select Case type
                Case "mymatters", "myfavorites"
                    json = json("data")
                Case "recentmatters"
                    json = json("data")("results")
                Case "subscription"
                    json = json("data")
            End Select

            For Each item In json

                ' Under Option Compare Text this Select Case compares without regard to case, so
                ' "folder" and "Folder" match the same branch. Items of any other wstype are
                ' skipped.
                Select Case item("wstype")

                    Case "folder"
                        ' Plain folders pass "category" as the node type instead of their wstype.
                        ExportFolder(item("id"), item("name"), txtExportTo.Text, txtExportTo.Text & "\" & item("name"), False, False, "category")


                    Case "Folder_shortcut"
                        ' Shortcuts export the target's id but are named after the shortcut
                        ' itself, so the output folder carries the shortcut's name.
                        ExportFolder(item("target")("id"), item("name"), txtExportTo.Text, txtExportTo.Text & "\" & item("name"), False, True, item("wstype"))


                    Case "workspace_shortcut"

                        ExportFolder(item("target")("id"), item("name"), txtExportTo.Text, txtExportTo.Text & "\" & item("name"), True, False, item("wstype"))

                    Case "workspace"

                        ExportFolder(item("id"), item("name"), txtExportTo.Text, txtExportTo.Text & "\" & item("name"), True, False, item("wstype"))

                End Select

                ' Checked after each item so that clearing bolProcessing stops the listing between
                ' items rather than partway through one.
                If bolProcessing = False Then
                    Exit For
                End If

            Next
        Catch ex As Exception
            ' Errors are logged and swallowed here, so ExportFromHere still writes its summary and
            ' report end.
            Dim strLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportContainer: Line number " & strLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ExportContainer: Line number " & strLine & " : " & ex.Message)
        End Try
    End Sub

End Class
