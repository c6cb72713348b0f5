' Runs an export of every item in the marked-for-export list and keeps the three workspace search
' fields in the current user's registry. ExportFromMarkedList checks the connection and target
' folder, zeroes the run totals, optionally opens a ZIP archive, and then hands each marked item
' to ExportContainer, ExportFolder or ExportSearch according to its ImageKey. Afterwards it writes
' the same summary to the log and to the progress list. The export and size buttons share this
' routine and differ only in bolJustSize, which decides which summary lines appear. The loop
' checks bolProcessing before each item.
Option Compare Text

Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Threading
Imports System.ComponentModel
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Linq
Imports System.Web
Imports System.Security.Cryptography
Imports iwhost
Imports iwto
Imports Microsoft.Win32
Imports System.Data.OleDb

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Export code
    Private Sub ExportFromMarkedList()
        Dim strURL As String = ""
        Dim lvi As ListViewItem
        Dim lviSpacer As ListViewItem
        ' Declared as Object so the REST result can be indexed late-bound, as strMatters("data")
        ' and item("userid") below.
        Dim strMatters As Object

        ' Everything up to End Try is guarded, so the ZIP close, EnableCommands(True) and the
        ' bolProcessing reset after it still run when an error occurs mid-export.
        Try
            ResetExceptions()
            'check for server connection
            If tsslServer.ForeColor = Color.Red Then
                MessageBox.Show("Please connect to an iManage system first")
            Else
                If txtExportTo.Text = "" Then
                    MessageBox.Show("Please select an export location first")
                    Exit Sub
                End If
                ' The HTML report always sits in the export folder: an export to C:\Out writes
                ' C:\Out\index.html.
                reportfilename = txtExportTo.Text & "\index.html"
                EnableCommands(False)

                bolProcessing = True
                btnStopExport.Visible = True
                exportedfolders.Clear()
                WriteLog(bolLog, "Timeout set to " & txtTimeout.Text)
                If (bolLicensedExport = True) Or (bolLicensedExportPro = True) Then
                    ' Only licensed runs take the document limit from the batch size box;
                    ' non-numeric text makes CInt throw, which the handler below logs.
                    doclimitexport = CInt(txtBatchSize.Text)
                End If
                ' With an empty marked list nothing is exported, and commands are simply
                ' re-enabled after End Try.
                If lvMarkedForExport.Items.Count > 0 Then
                    lvProgress.Items.Clear()
                    Dim strCabinet As String
                    Dim strFolderID As String
                    Dim strFolderType As String
                    TabControl1.SelectedTab = tabProgress
                    SetProgressView("Messages")
                    SaveMetadataSettings()
                    ' The metadata header is written only when both metadata and header boxes are
                    ' ticked.
                    If chkMetadata.Checked = True And chkHeader.Checked = True Then
                        WriteMetadataHeader()
                    End If

                    If chkExportToZip.Checked = True Then
                        ' The yyyyMMdd_HHmmss stamp gives each run a new archive name, unless two
                        ' runs start within the same second.
                        Dim zipExportPath As String = System.IO.Path.Combine(txtExportTo.Text, "export_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".zip")

                        OpenZipArchive(zipExportPath)
                        WriteLog(bolLog, "ZIP export started: " & zipExportPath)

                    End If

                    ' Zeroed before the loop so the summary after it reports this run only.
                    totalsize = 0
                    totalexporteddocs = 0
                    totalduplicatedocs = 0
                    WriteReportStart(reportfilename, "Export from Marked List", False)
                    Dim stopwatch As New Stopwatch()
                    stopwatch.Start()
                    ' Each marked item carries its cabinet (or, for a single subscription, a user
                    ' id) in Tag, its folder id in Text and its item type in ImageKey.
                    For Each lvi In lvMarkedForExport.Items
                        If bolProcessing = True Then
                            strCabinet = lvi.Tag
                            strFolderID = lvi.Text
                            strFolderType = lvi.ImageKey
                            ' Option Compare Text makes these Case matches case-insensitive, so
                            ' "MyMatters" would also match "mymatters".
                            Select Case strFolderType
                                Case "mymatters"
                                    WriteReportRow(reportfilename, AllowedLevelValues.Value3, "🛍️ " & userid, "", "", "")
                                    ' The item limit is appended to the query exactly as typed in
                                    ' the text box.
                                    strURL = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/children?limit=" & txtNonDocItemLimit.Text.ToString
                                    ExportContainer(strURL, strCabinet)
                                Case "recentmatters"
                                    WriteReportRow(reportfilename, AllowedLevelValues.Value3, "🛍️ " & userid, "", "", "")
                                    strURL = "/libraries/" & libraryid & "/recent-workspaces?limit=" & txtNonDocItemLimit.Text.ToString
                                    ExportContainer(strURL, strCabinet)
                                Case "myfavorites"
                                    WriteReportRow(reportfilename, AllowedLevelValues.Value3, "️⭐ " & userid, "", "", "")
                                    strURL = "/libraries/" & libraryid & "/my-favorites/children?limit=" & txtNonDocItemLimit.Text.ToString
                                    ExportContainer(strURL, strCabinet)
                                Case "subscriptions"
                                    WriteReportRow(reportfilename, AllowedLevelValues.Value3, "️🤵 " & userid, "", "", "")
                                    strURL = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/subscriptions"
                                    strMatters = RestCall(strURL, "GET", Not bolAborted, "", 1, False, "ExportFromMarkedList")
                                    ' An aborted REST call ends the whole run at once. The run
                                    ' falls through to the stop message, summary and report end.
                                    If bolAborted = True Then
                                        bolProcessing = False
                                        Exit For
                                    End If
                                    ' Each returned subscription yields one user id, and that
                                    ' user's my-matters children are exported with "subscription"
                                    ' as the cabinet.
                                    For Each item In strMatters("data")
                                        strURL = "/libraries/" & libraryid & "/users/" & item("userid") & "/my-matters/children?limit=" & txtNonDocItemLimit.Text.ToString
                                        ExportContainer(strURL, "subscription")
                                    Next
                                Case "subscription"
                                    WriteReportRow(reportfilename, AllowedLevelValues.Value3, "️🤵 " & strCabinet, "", "", "")
                                    ' For this type the Tag value is used as the user id in the
                                    ' URL.
                                    strURL = "/libraries/" & libraryid & "/users/" & strCabinet & "/my-matters/children?limit=" & txtNonDocItemLimit.Text.ToString
                                    ExportContainer(strURL, "subscription")
                                Case "folder", "regular"
                                    WriteReportRow(reportfilename, AllowedLevelValues.Value3, strFolderID, "", "folder", "")
                                    ' The two Boolean arguments differ by type: folder/regular
                                    ' pass False, True; workspace True, False; searchfolder True,
                                    ' True; tab and category False, False.
                                    ExportFolder(strCabinet, strFolderID, txtExportTo.Text, txtExportTo.Text, False, True, lvi.ImageKey)
                                Case "search"
                                    WriteReportRow(reportfilename, AllowedLevelValues.Value3, strFolderID, "", "folder", "")
                                    ExportSearch(lvi.Text)
                                Case "workspace"
                                    WriteReportRow(reportfilename, AllowedLevelValues.Value3, strFolderID, "", "workspace", "")
                                    ExportFolder(strCabinet, strFolderID, txtExportTo.Text, txtExportTo.Text, True, False, lvi.ImageKey)
                                Case "searchfolder"
                                    ' Ticking skip only suppresses the report row; the search
                                    ' folder is still passed to ExportFolder.
                                    If chkSkipSearchFolders.Checked = False Then
                                        WriteReportRow(reportfilename, AllowedLevelValues.Value3, strFolderID, "", "searchfolder", "")
                                    End If
                                    ExportFolder(strCabinet, strFolderID, txtExportTo.Text, txtExportTo.Text, True, True, lvi.ImageKey)
                                Case "tab"
                                    WriteReportRow(reportfilename, AllowedLevelValues.Value3, strFolderID, "", "folder", "")
                                    ExportFolder(strCabinet, strFolderID, txtExportTo.Text, txtExportTo.Text, False, False, lvi.ImageKey)
                                Case "category"
                                    WriteReportRow(reportfilename, AllowedLevelValues.Value3, strFolderID, "", "folder", "")
                                    ExportFolder(strCabinet, strFolderID, txtExportTo.Text, txtExportTo.Text, False, False, lvi.ImageKey)
                                ' Unrecognised item types are skipped without any message.
                                Case Else
                            End Select
                        End If
                    Next
                    ' False here means the loop was cut short, either by an aborted REST call or
                    ' by bolProcessing being cleared during the run.
                    If bolProcessing = False Then
                        lviSpacer = lvProgress.Items.Add("Export manually stopped")
                        lviSpacer.EnsureVisible()
                        lviSpacer.ForeColor = Color.LightCoral
                        WriteLog(bolLog, "Export manually stopped")
                    Else
                        WriteLog(bolLog, "Export Finished")
                        lviSpacer = lvProgress.Items.Add("Export Finished")
                        lviSpacer.EnsureVisible()
                        lviSpacer.ForeColor = Color.LightCoral
                    End If
                    stopwatch.Stop()
                    WriteReportEnd(reportfilename)

                    'write export summary to Log
                    WriteLog(bolLog, "***************** Export Summary *****************")
                    If bolJustSize = False Then
                        WriteLog(bolLog, "Number of docs exported: " & totalexporteddocs.ToString)
                        WriteLog(bolLog, "Number of duplicate docs: " & totalduplicatedocs.ToString)
                    Else
                        WriteLog(bolLog, "Number of docs: " & totalexporteddocs.ToString)
                    End If
                    ' Under 1000 MB the size is shown in MB, otherwise in GB: 1,572,864 bytes
                    ' gives 1.5 MB, while 2,147,483,648 bytes is 2048 MB and so shows as 2 GB.
                    If totalsize / 1024 / 1024 < 1000 Then
                        WriteLog(bolLog, "Size of export: " & Math.Round((CDbl(totalsize.ToString) / 1024 / 1024), 2).ToString & " MB")
                    Else
                        WriteLog(bolLog, "Size of export: " & Math.Round((CDbl(totalsize.ToString) / 1024 / 1024 / 1024), 2).ToString & " GB")
                    End If
                    If bolJustSize = False Then
                        ' Elapsed milliseconds are turned into seconds rounded to three decimals;
                        ' a size-only run omits timing.
                        WriteLog(bolLog, "Time for export (s): " & Math.Round(((stopwatch.ElapsedMilliseconds) / 1000), 3).ToString)
                    End If
                    If bolJustSize = False Then
                        ' Guarded so a run with no exported documents does not divide by zero and
                        ' report an infinite or undefined average.
                        If totalexporteddocs > 0 Then
                            WriteLog(bolLog, "Average export time per doc (s): " & Math.Round(((stopwatch.ElapsedMilliseconds / 1000) / totalexporteddocs), 3).ToString)
                        End If
                    End If
                    WriteLog(bolLog, "**************************************************")

                    'The following adds a line directly into the progress window
                    lviSpacer = lvProgress.Items.Add("***************** Export Summary *****************")
                    If bolJustSize = False Then
                        lviSpacer = lvProgress.Items.Add("Number of docs exported: " & totalexporteddocs.ToString)
                        lviSpacer = lvProgress.Items.Add("Number of duplicate docs: " & totalduplicatedocs.ToString)
                    Else
                        lviSpacer = lvProgress.Items.Add("Number of docs: " & totalexporteddocs.ToString)
                    End If
                    If totalsize / 1024 / 1024 < 1000 Then
                        lviSpacer = lvProgress.Items.Add("Size of export: " & Math.Round((CDbl(totalsize.ToString) / 1024 / 1024), 2).ToString & " MB")
                    Else
                        lviSpacer = lvProgress.Items.Add("Size of export: " & Math.Round((CDbl(totalsize.ToString) / 1024 / 1024 / 1024), 2).ToString & " GB")
                    End If
                    If bolJustSize = False Then
                        lviSpacer = lvProgress.Items.Add("Time for export (s): " & Math.Round(((stopwatch.ElapsedMilliseconds) / 1000), 3).ToString)
                    End If
                    If bolJustSize = False Then
                        If totalexporteddocs > 0 Then
                            lviSpacer = lvProgress.Items.Add("Average export time per doc (s): " & Math.Round(((stopwatch.ElapsedMilliseconds / 1000) / totalexporteddocs), 3).ToString)
                        End If
                    End If
                    ' Scrolls the progress list to the last summary line added.
                    lviSpacer.EnsureVisible()

                End If
            End If

        Catch ex As Exception
            Dim line As String = GetErrorLine(ex)
            ' The message names btnExportNow_Click even when the size button started the run.
            WriteLog(bolLog, "ERROR: in btnExportNow_Click: Line number " & line & " : " & ex.Message)
            WriteException("ERROR: in btnExportNow_Click: Line number " & line & " : " & ex.Message, Nothing, Nothing)
        End Try

        'close zip archive:
        If chkExportToZip.Checked = True Then
            ' Placed after End Try so the archive is closed even when the export failed partway.
            CloseZipArchive()
        End If

        EnableCommands(True)
        ' Cleared in every case so the next run starts from the idle state.
        bolProcessing = False


    End Sub

    Private Sub btnExportNow_Click(sender As Object, e As EventArgs) Handles btnExportNow.Click
        ' Must be set before the call because the summary reads it to choose between export and
        ' size-only lines.
        bolJustSize = False
        ExportFromMarkedList()
    End Sub

    Private Sub btnCalulateExportSize_Click(sender As Object, e As EventArgs) Handles btnCalulateExportSize.Click
        ' Size-only mode shows a plain document count without duplicates, and no timing lines.
        bolJustSize = True
        ExportFromMarkedList()
    End Sub

    Private Sub btnClearMarked_Click(sender As Object, e As EventArgs) Handles btnClearMarked.Click
        lvMarkedForExport.Items.Clear()
    End Sub

    Private Sub btnWorkspaceSearch_Click(sender As Object, e As EventArgs) Handles btnWorkspaceSearch.Click
        ' The search fields are saved first, so the registry holds what was searched even if the
        ' search fails.
        SaveSearchSettings()
        SearchWorkspacesCursor()
    End Sub

    Private Sub SaveSearchSettings()

        Dim regKey As Microsoft.Win32.RegistryKey
        ' Opened writable; if the key does not exist OpenSubKey returns Nothing and nothing is
        ' saved, as the key is not created here.
        regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)

        If Not regKey Is Nothing Then
            regKey.SetValue("SearchField1", cboSearchField1.Text)
            regKey.SetValue("SearchField2", cboSearchField2.Text)
            regKey.SetValue("SearchField3", cboSearchField3.Text)
            regKey.Close()
        End If

    End Sub

    Private Sub LoadSearchSettings()

        Dim regKey As Microsoft.Win32.RegistryKey
        regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)

        If Not regKey Is Nothing Then
            ' A missing value falls back to an empty string, leaving the combo box blank.
            cboSearchField1.Text = regKey.GetValue("SearchField1", "")
            cboSearchField2.Text = regKey.GetValue("SearchField2", "")
            cboSearchField3.Text = regKey.GetValue("SearchField3", "")
            regKey.Close()
        End If

    End Sub

End Class
