' Builds a list of items marked for export and runs an export over that list. Items come from
' either the search tree or the My Matters tree into lvMarkedForExport, with duplicates detected
' by Tag. ExportFromMarkedList walks that list and sends each item to a container, folder or
' search export routine according to its ImageKey. While it runs it writes an HTML report,
' optionally a ZIP archive, and a summary to the log and to lvProgress. The Export Now and
' Calculate Size buttons share that path and differ only in bolJustSize, while bolProcessing
' serves as the per-item stop flag. The three search-field choices persist in the current user's
' registry key.
Option Compare Text

Imports System.IO
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Threading
Imports Newtonsoft.Json


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Export"

#End Region

    '*****************************************************************************
    Private Sub AddSearchWSToMarked()

        '*****************************************************************************
        Dim tagstr As String = ""
        Dim txtstr As String = ""
        Dim imagekey As String = ""
        Dim lvitem As ListViewItem
        Dim alreadymarked As Boolean = False

        ' Takes the selected search-tree node. With no selection, reading Tag throws, the Catch
        ' block logs the error, and nothing is added.
        Try

            Dim SelectedNode As TreeNode = tvSearch.SelectedNode

            tagstr = SelectedNode.Tag
            txtstr = SelectedNode.Text
            imagekey = SelectedNode.ImageKey

            ' The Tag holds the item's id. Under Option Compare Text this equality test ignores
            ' case, so ids differing only in case count as the same item.
            For Each lvitem In lvMarkedForExport.Items
                If lvitem.Tag = tagstr Then
                    alreadymarked = True
                    Exit For
                End If
            Next
            ' A new entry keeps the node's text and image key. The image key later decides which
            ' export route ExportFromMarkedList takes for it.
            If alreadymarked = False Then
                lvitem = lvMarkedForExport.Items.Add(txtstr, imagekey)
                lvitem.Tag = tagstr
                lvitem.ToolTipText = txtstr
            End If

        Catch ex As Exception
            Dim errline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in AddSearchWSToMarked: Line number " & errline & " : " & ex.Message)
            WriteExceptionLog("ERROR: in AddSearchWSToMarked: Line number " & errline & " : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Delegates to AddtoMarked, which reads the current My Matters selection rather than anything
    ''' passed in.
    ''' </summary>
    Private Sub MarkForExportToolStripMenuItem_Click(sender As Object, e As EventArgs)
        'User selects to mark a workspace from the My Matters list for export
        'Used for Export Now and adding to the Push/Pull Queue

        AddtoMarked()

    End Sub

    '*****************************************************************************
    Private Sub AddtoMarked()
        'Used for Export Now, Add to Push/Pull Queue, and Add Doc List to Push/Pull Queue
        '*****************************************************************************

        Dim tagstr As String = ""
        Dim txtstr As String = ""
        Dim imagekey As String = ""
        Dim lvitem As ListViewItem
        Dim alreadymarked As Boolean = False

        Try

            ' With no selection the sub returns quietly, so the menu item does nothing.
            If tvMyMatters.SelectedNode Is Nothing Then Exit Sub

            tagstr = tvMyMatters.SelectedNode.Tag
            txtstr = tvMyMatters.SelectedNode.Text
            imagekey = tvMyMatters.SelectedNode.ImageKey

            For Each lvitem In lvMarkedForExport.Items
                If lvitem.Tag = tagstr Then
                    alreadymarked = True
                    Exit For
                End If
            Next
            If alreadymarked = False Then
                lvitem = lvMarkedForExport.Items.Add(txtstr, imagekey)
                lvitem.Tag = tagstr

                ' Climbs from the selected node toward the root and stops at the first node,
                ' itself included, whose image key is "workspace". The tooltip then names the
                ' enclosing workspace. If no workspace is found, the climb ends at the root and
                ' the root's text is used. Example: a folder two levels below a workspace climbs
                ' twice.
                Dim curnode As TreeNode
                curnode = tvMyMatters.SelectedNode
                While curnode.Parent IsNot Nothing
                    If curnode.ImageKey = "workspace" Then
                        Exit While
                    Else
                        curnode = curnode.Parent
                    End If
                End While

                lvitem.ToolTipText = curnode.Text

            End If

        Catch ex As Exception
            Dim errline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in AddToMarked: Line number " & errline & " : " & ex.Message)
            WriteExceptionLog("ERROR: in AddToMarked: Line number " & errline & " : " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Clears columns and items, then adds one full-width column for a known view type. Any other
    ''' viewtype leaves the list empty with no columns.
    ''' </summary>
    Private Sub SetProgressView(ByVal viewtype As String)
        lvProgress.Columns.Clear()
        lvProgress.Items.Clear()
        Select Case viewtype
            Case "Messages"
                lvProgress.Columns.Add("Message", lvProgress.Width)
                lvProgress.View = View.Details
            Case "CSVImport"
                lvProgress.Columns.Add("CSV Data", lvProgress.Width)
                lvProgress.View = View.Details
        End Select
    End Sub

    ''' <summary>
    ''' Clears the exception counter, the exception tree and the tab caption so a new run starts
    ''' with no exceptions shown.
    ''' </summary>
    Private Sub ResetExceptions()
        exceptioncount = 0
        trvExceptions.Nodes.Clear()
        tabExceptions.Text = "Exceptions"
    End Sub

    Private Sub ExportFromMarkedList()
        Dim tagstr As String = ""
        Dim txtstr As String = ""
        Dim imagekey As String = ""
        Dim lvitem As ListViewItem
        Dim TabName As String
        Dim TabId As String

        Try

            ' Runs before the connection and location checks, so a refused export still clears the
            ' previous run's exceptions.
            ResetExceptions()

            PrepareMetadataOnlyExport()

            ' A red server label means no connection. Exit Try jumps past End Try, so the ZIP
            ' close check and EnableCommands(True) still run.
            If tsslServer.ForeColor = Color.Red Then
                MessageBox.Show("Please connect to an iManage system first")
                Exit Try
            End If

            ' Exit Sub leaves without reaching the code after End Try. Commands have not been
            ' disabled yet, so nothing needs restoring.
            If txtExportTo.Text = "" Then
                MessageBox.Show("Please select an export location first")
                Exit Sub
            End If

            reportfilename = txtExportTo.Text & "\index.html"

            ' bolProcessing is checked before each marked item. Clearing it elsewhere stops the
            ' run between items and produces the "manually stopped" message.
            EnableCommands(False)
            bolProcessing = True
            btnStopExport.Visible = True

            'reset exported folders
            exportedfolders.Clear()

            WriteLog(bolLog, "Timeout set to " & txtTimeout.Text)

            ' Only the licensed modes take the document limit from the batch-size box.
            If bolLicensedExport = True Or bolLicensedExportPro = True Then
                doclimitexport = txtBatchSize.Text
            End If

            ' An empty marked list skips the report, the ZIP archive and the summary entirely.
            If lvMarkedForExport.Items.Count > 0 Then

                lvProgress.Items.Clear()
                TabControl1.SelectedTab = tabProgress
                SetProgressView("Messages")

                ' Open ZIP archive once before export if checkbox is checked (but not for metadata only export)
                If chkExportToZip.Checked AndAlso Not IsMetadataOnlyExport Then
                    ' The archive goes into the export folder, named with the start time to the
                    ' second, for example export_yyyyMMdd_HHmmss.zip with those fields filled in.
                    Dim zipPath As String = IO.Path.Combine(txtExportTo.Text, "export_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".zip")
                    OpenZipArchive(zipPath)
                    WriteLog(bolLog, "ZIP export started: " & zipPath)
                End If

                SaveMetadataSettings()

                ' The metadata header is written only when both the metadata and header boxes are
                ' checked.
                If chkMetadata.Checked = True And chkHeader.Checked = True Then
                    WriteMetadataHeader()
                End If

                ' The totals are reset for each run. The export routines called in the loop add to
                ' them, and the summary below reads them.
                totalsize = 0
                totalexporteddocs = 0
                totalduplicatedocs = 0

                WriteReportStart(reportfilename, "Export from Marked List", False)

                Dim sw As Stopwatch = New Stopwatch
                sw.Start()

                ' Each item is routed by its ImageKey, which is compared case-insensitively, and
                ' keys not listed fall through to Case Else and are skipped. Once bolProcessing is
                ' false, the remaining items are passed over.
                For Each lvitem In lvMarkedForExport.Items
                    If bolProcessing = True Then
                        tagstr = lvitem.Tag
                        txtstr = lvitem.Text
                        Select Case lvitem.ImageKey
                            Case "mymatters"


                                WriteReportRow(reportfilename, AllowedLevelValues.Value3, "🛍️ " & userid, "")
                                ' Container keys build a REST path from libraryid, userid and the
                                ' non-document item limit text, and pass the item's tag to
                                ' ExportContainer.
                                Dim strRequestURI As String = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/children?limit=" & txtNonDocItemLimit.Text.ToString
                                ExportContainer(strRequestURI, tagstr)
                            Case "recentmatters"

                                WriteReportRow(reportfilename, AllowedLevelValues.Value3, "🛍️ " & userid, "")
                                Dim strRequestURI As String = "/libraries/" & libraryid & "/recent-workspaces" & "?limit=" & txtNonDocItemLimit.Text.ToString
                                ExportContainer(strRequestURI, tagstr)
                            Case "myfavorites"


                                WriteReportRow(reportfilename, AllowedLevelValues.Value3, "️⭐ " & userid, "")
                                Dim strRequestURI As String = "/libraries/" & libraryid & "/my-favorites/children?limit=" & txtNonDocItemLimit.Text.ToString
                                ExportContainer(strRequestURI, tagstr)
                            Case "subscriptions"

                                WriteReportRow(reportfilename, AllowedLevelValues.Value3, "️🤵 " & userid, "")
                                Dim strRequestURI As String = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/subscriptions"
                                ' One GET lists the subscribed users, then each user's My Matters
                                ' is exported. An empty "data" array exports nothing. On abort
                                ' the export stops, and the remaining items are skipped as for
                                ' a manual stop.
                                Dim results = RestCall(strRequestURI, "GET", bolAborted, "", 1, False, "ExportFromMarkedList")
                                If bolAborted Then
                                    bolProcessing = False
                                    Exit Select
                                End If
                                results = results("data")

                                For Each result In results
                                    ' Each subscribed user's My Matters is exported under the
                                    ' fixed tag "subscription", the same tag a single subscription
                                    ' item uses.
                                    strRequestURI = "/libraries/" + libraryid + "/users/" + result("userid") + "/my-matters/children?limit=" + txtNonDocItemLimit.Text.ToString
                                    ExportContainer(strRequestURI, "subscription")
                                Next

                            Case "subscription"

                                ' For a single subscription the tag holds the user's id, which is
                                ' used in both the report row and the request path.
                                WriteReportRow(reportfilename, AllowedLevelValues.Value3, "️🤵 " & tagstr, "")
                                Dim strRequestURI As String = "/libraries/" & libraryid & "/users/" & tagstr & "/my-matters/children?limit=" & txtNonDocItemLimit.Text.ToString
                                ExportContainer(strRequestURI, "subscription")


                            ' Folder-like keys all call ExportFolder with the export folder as
                            ' both path arguments. Only the two Boolean flags differ:
                            ' folder/regular pass False,True; workspace True,False; searchfolder
                            ' True,True; tab and category False,False.
                            Case "folder", "regular"

                                WriteReportRow(reportfilename, AllowedLevelValues.Value3, txtstr, "", "folder")
                                ExportFolder(tagstr, txtstr, txtExportTo.Text, txtExportTo.Text, False, True, lvitem.ImageKey)

                            Case "search"

                                WriteReportRow(reportfilename, AllowedLevelValues.Value3, txtstr, "", "folder")
                                ' A search item is exported by its display text, not its tag.
                                ExportSearch(lvitem.Text)

                            Case "workspace"

                                WriteReportRow(reportfilename, AllowedLevelValues.Value3, txtstr, "", "workspace")
                                ExportFolder(tagstr, txtstr, txtExportTo.Text, txtExportTo.Text, True, False, lvitem.ImageKey)


                            Case "searchfolder"

                                ' When search folders are set to be skipped, only the report row
                                ' is left out. ExportFolder is still called.
                                If chkSkipSearchFolders.Checked = False Then
                                    WriteReportRow(reportfilename, AllowedLevelValues.Value3, txtstr, "", "searchfolder")
                                End If
                                ExportFolder(tagstr, txtstr, txtExportTo.Text, txtExportTo.Text, True, True, lvitem.ImageKey)


                            Case "tab"

                                WriteReportRow(reportfilename, AllowedLevelValues.Value3, txtstr, "", "folder")
                                ExportFolder(tagstr, txtstr, txtExportTo.Text, txtExportTo.Text, False, False, lvitem.ImageKey)


                            Case "category"

                                WriteReportRow(reportfilename, AllowedLevelValues.Value3, txtstr, "", "folder")
                                ExportFolder(tagstr, txtstr, txtExportTo.Text, txtExportTo.Text, False, False, lvitem.ImageKey)


                            Case Else

                        End Select
                    End If


                Next

                ' A cleared bolProcessing means the loop was stopped (or a subscription lookup
                ' aborted), so the end message says so instead of "Finished".
                If bolProcessing = False Then
                    Dim removelvitem As ListViewItem = lvProgress.Items.Add("Export manually stopped")
                    removelvitem.EnsureVisible()
                    removelvitem.ForeColor = Color.LightCoral
                    WriteLog(bolLog, "Export manually stopped")
                Else
                    WriteLog(bolLog, "Export Finished")
                    Dim removelvitem As ListViewItem = lvProgress.Items.Add("Export Finished")
                    removelvitem.EnsureVisible()
                    removelvitem.ForeColor = Color.LightCoral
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
                ' Sizes under 1000 MB are shown in MB, larger ones in GB. Example: 1,572,864 bytes
                ' gives 1.5 MB, while 2,147,483,648 bytes is 2048 MB, which is at least 1000, so
                ' it shows as 2 GB.
                If totalsize / 1024 / 1024 < 1000 Then
                    WriteLog(bolLog, "Size of export: " & Math.Round(totalsize.ToString / 1024 / 1024, 2).ToString & " MB")
                Else
                    WriteLog(bolLog, "Size of export: " & Math.Round(totalsize.ToString / 1024 / 1024 / 1024, 2).ToString & " GB")
                End If
                If bolJustSize = False Then
                    ' Timing lines appear only for a real export, not a size calculation. The
                    ' average is skipped when no docs were counted. Example: 12,500 ms over 50
                    ' docs gives 12.5 s and 0.25 s per doc.
                    WriteLog(bolLog, "Time for export (s): " & Math.Round(sw.ElapsedMilliseconds / 1000, 3).ToString)
                End If
                If bolJustSize = False Then
                    If totalexporteddocs > 0 Then
                        WriteLog(bolLog, "Average export time per doc (s): " & Math.Round((sw.ElapsedMilliseconds / 1000) / totalexporteddocs, 3).ToString)
                    End If
                End If
                WriteLog(bolLog, "**************************************************")

                ' Repeats the log summary in the progress list. lvitem is reused so that the last
                ' line added is the one scrolled into view.
                lvitem = lvProgress.Items.Add("***************** Export Summary *****************")
                If bolJustSize = False Then
                    lvitem = lvProgress.Items.Add("Number of docs exported: " & totalexporteddocs.ToString)
                    lvitem = lvProgress.Items.Add("Number of duplicate docs: " & totalduplicatedocs.ToString)
                Else
                    lvitem = lvProgress.Items.Add("Number of docs: " & totalexporteddocs.ToString)
                End If
                If totalsize / 1024 / 1024 < 1000 Then
                    lvitem = lvProgress.Items.Add("Size of export: " & Math.Round(totalsize.ToString / 1024 / 1024, 2).ToString & " MB")
                Else
                    lvitem = lvProgress.Items.Add("Size of export: " & Math.Round(totalsize.ToString / 1024 / 1024 / 1024, 2).ToString & " GB")
                End If
                If bolJustSize = False Then
                    lvitem = lvProgress.Items.Add("Time for export (s): " & Math.Round(sw.ElapsedMilliseconds / 1000, 3).ToString)
                End If
                If bolJustSize = False Then
                    If totalexporteddocs > 0 Then
                        lvitem = lvProgress.Items.Add("Average export time per doc (s): " & Math.Round((sw.ElapsedMilliseconds / 1000) / totalexporteddocs, 3).ToString)
                    End If
                End If
                lvitem.EnsureVisible()

            End If

        Catch ex As Exception
            ' Any failure in the run is logged and reported as an exception. Control then
            ' continues below so the cleanup still happens.
            Dim errline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in btnExportNow_Click: Line number " & errline & " : " & ex.Message)
            WriteException("ERROR: in btnExportNow_Click: Line number " & errline & " : " & ex.Message)
        End Try

        ' Close ZIP archive if the option is checked
        If chkExportToZip.Checked Then
            CloseZipArchive()
        End If

        EnableCommands(True)
        bolProcessing = False


    End Sub

    ''' <summary>
    ''' Clears bolJustSize so the run is treated as a real export, including the timing lines in the
    ''' summary.
    ''' </summary>
    Private Sub btnExportNow_Click(sender As Object, e As EventArgs) Handles btnExportNow.Click
        bolJustSize = False
        ExportFromMarkedList()
    End Sub

    ''' <summary>
    ''' Sets bolJustSize for a size-only run over the same marked list; the summary then reports
    ''' docs and size without timings.
    ''' </summary>
    Private Sub btnCalulateExportSize_Click(sender As Object, e As EventArgs) Handles btnCalulateExportSize.Click
        bolJustSize = True
        ExportFromMarkedList()
    End Sub

    ''' <summary>
    ''' Empties the marked list. The next export with nothing marked then does nothing.
    ''' </summary>
    Private Sub btnClearMarked_Click(sender As Object, e As EventArgs) Handles btnClearMarked.Click
        lvMarkedForExport.Items.Clear()
    End Sub


    Private Sub btnWorkspaceSearch_Click(sender As Object, e As EventArgs) Handles btnWorkspaceSearch.Click


        ' Saves the three search fields before searching, so the choices persist even if the
        ' search fails.
        SaveSearchSettings()
        SearchWorkspacesCursor()

    End Sub

    Private Sub SaveSearchSettings()

        Dim regKey2 As RegistryKey
        ' Opens the key for writing. If the key does not exist, nothing is saved and no error is
        ' raised.
        regKey2 = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
        If regKey2 IsNot Nothing Then
            regKey2.SetValue("SearchField1", cboSearchField1.Text)
            regKey2.SetValue("SearchField2", cboSearchField2.Text)
            regKey2.SetValue("SearchField3", cboSearchField3.Text)
            regKey2.Close()
        End If
    End Sub

    Private Sub LoadSearchSettings()

        Dim regKey2 As RegistryKey
        ' Opens the key read-only, and any missing value falls back to an empty field.
        regKey2 = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)
        If regKey2 IsNot Nothing Then
            cboSearchField1.Text = regKey2.GetValue("SearchField1", "")
            cboSearchField2.Text = regKey2.GetValue("SearchField2", "")
            cboSearchField3.Text = regKey2.GetValue("SearchField3", "")
            regKey2.Close()
        End If
    End Sub

End Class
