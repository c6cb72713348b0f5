' Runs the export and import screens of the main form. It walks folder trees to total their file
' sizes and estimates time remaining, posting both to the UI thread. It saves and loads report
' styling (logo, colours, font) under the current user's registry key, and it can build a sample
' HTML report. Context-menu handlers pick an import or export path from the selected tree node's
' image key. An export to ZIP must call OpenZipArchive before ExportFromHere and CloseZipArchive
' afterwards in a Finally block, which waits for parallel writes and flushes queued metadata and
' the report into the archive. Option Compare Text makes every "=" string test in this file
' case-insensitive, including the image-key and "Y" checks, but not StartsWith or EndsWith.
Option Compare Text
Imports System.IO
Imports System.IO.Compression
Imports SharpCompress
Imports System.Threading
Imports Microsoft.Win32
Imports System.Web
Imports Newtonsoft.Json
Imports System.Globalization
Imports System.Threading.Tasks
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Walks the tree depth-first with an explicit stack instead of recursion, so very deep folder
    ''' trees cannot overflow the call stack. It returns (total bytes, file count). For example, a
    ''' root holding two files of 100 and 50 bytes plus a subfolder with one 10-byte file gives
    ''' (160, 3).
    ''' </summary>
    Function GetDirectoryStats_old1(ByVal directoryPath As String) As Tuple(Of Long, Integer)
        Dim totalSize As Long = 0
        Dim fileCount As Integer = 0
        Try
            ' Create a stack for directories to process
            Dim directories As New Stack(Of String)
            directories.Push(directoryPath)
            While directories.Count > 0
                Dim currentDir As String = directories.Pop()
                Try
                    ' Get all files in the current directory and calculate total size and count
                    For Each filePath In Directory.GetFiles(currentDir)
                        ' A file that vanishes or cannot be read between listing and FileInfo is
                        ' left out of both totals, and the walk goes on.
                        Try
                            Dim currentFile As New FileInfo(filePath)
                            totalSize += currentFile.Length
                            fileCount += 1
                        Catch fileEx As Exception
                            ' Handle individual file exceptions if necessary

                        End Try
                    Next
                    ' Push all subdirectories to the stack for processing
                    For Each dirPath In Directory.GetDirectories(currentDir)
                        directories.Push(dirPath)
                    Next
                Catch uaEx As UnauthorizedAccessException
                    ' Handle the exception or log it

                Catch ex As Exception
                    ' Handle other exceptions if needed

                End Try
            End While
        Catch ex As Exception
            ' Only failures outside the per-folder handlers reach this point, such as an invalid
            ' root argument. They are wrapped with the original kept as InnerException.
            Throw New Exception($"Error calculating directory size: {ex.Message}", ex)
        End Try
        Return New Tuple(Of Long, Integer)(totalSize, fileCount)
    End Function

    ''' <summary>
    ''' Works out time remaining from the time taken per percent so far. For example, 25% done after
    ''' 60 s gives 2.4 s per percent, times the 75% left, which is 180 s, shown as "Time remaining:
    ''' 03:00". The imported and totalfiles arguments play no part in the result.
    ''' </summary>
    Private Sub UpdateProgress(progressPercentage As Integer, imported As Integer, totalfiles As Integer)
        Dim doccounts As String = $"Imported:{totalimporteddocs} Duplicates:{totalduplicatedocs} Skipped:{totalskippedimportededdocs} Failed:{totalfailedimportededdocs}"
        Dim result As String

        ' The first call starts the clock, so the estimate covers time since the first progress
        ' report, not since the job began. startTime must be reset to DateTime.MinValue before a
        ' new run.
        If startTime = DateTime.MinValue Then
            startTime = DateTime.Now
        End If

        Dim elapsed As TimeSpan = DateTime.Now - startTime
        ' At 0% no rate can be worked out, which would mean dividing by zero. Nothing is shown,
        ' not even the document counts, until some progress is reported.
        If progressPercentage > 0 Then
            Dim pct As Double = 100 - progressPercentage
            Dim secondsPerPercent As Double = elapsed.TotalSeconds / progressPercentage

            Dim secondsRemaining As Double = secondsPerPercent * pct
            Dim timeRemaining As TimeSpan = TimeSpan.FromSeconds(secondsRemaining)

            ' The hours field is shown only for an hour or more; shorter waits use mm:ss.
            If timeRemaining.TotalHours >= 1 Then
                result = $"Time remaining: {timeRemaining.Hours:D2}:{timeRemaining.Minutes:D2}:{timeRemaining.Seconds:D2}"
            Else
                result = $"Time remaining: {timeRemaining.Minutes:D2}:{timeRemaining.Seconds:D2}"
            End If

            ' Update UI with time remaining
            UpdateUI(result, doccounts)
        End If

    End Sub
    ''' <summary>
    ''' Callable from worker threads. When off the UI thread it re-invokes itself synchronously
    ''' through Control.Invoke, so the caller blocks until both labels are set.
    ''' </summary>
    Private Sub UpdateUI(ByVal result As String, ByVal doccounts As String)

        ' Update the UI with time remaining
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of String, String)(AddressOf UpdateUI), result, doccounts)
            Return
        End If
        lblTimeRemaining.Text = result
        lblDocCounts.Text = doccounts

    End Sub

    ''' <summary>
    ''' Counts file entries at any depth under folderPath, including nested subfolders. For "docs",
    ''' the path becomes "docs/", so "docs/a.txt" and "docs/sub/b.txt" count, but the directory
    ''' entry "docs/" does not. An empty folderPath matches every key, so all file entries in the
    ''' archive are counted.
    ''' </summary>
    Public Function CountFilesInZipFolder(ByVal zip As SharpCompress.Archives.IArchive, ByVal folderPath As String) As Integer

        Dim fileCount As Integer = 0

        ' Append a trailing slash to the folder path if it is not already present and if the folder path is not empty
        If Not folderPath.EndsWith("/") AndAlso Not String.IsNullOrEmpty(folderPath) Then
            folderPath &= "/"
        End If

        For Each entry In zip.Entries
            ' Check if the entry is within the target folder
            If entry.Key.StartsWith(folderPath) Then
                ' Count only files, not the folder entry itself
                If Not entry.IsDirectory AndAlso Not entry.Key = folderPath Then
                    fileCount += 1
                End If
            End If
        Next

        Return fileCount
    End Function
    ''' <summary>
    ''' Has no Handles clause. The logo button is wired to btnSelectLogo_Click_1 further down, which
    ''' lists the same formats with an all-images filter chosen by default.
    ''' </summary>
    Private Sub btnSelectLogo_Click(sender As Object, e As EventArgs)
        Dim selectFile As OpenFileDialog

        selectFile = New OpenFileDialog()
        selectFile.Filter = "SVG Files (*.svg)|*.svg|JPG Files (*.jpg)|*.jpg|PNG Files (*.png)|*.png|GIF Files (*.gif)|*.gif"
        selectFile.Title = "Select an image File"

        If selectFile.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            txtReportLogo.Text = selectFile.FileName
        End If

    End Sub
    ''' <summary>
    ''' Writes a fixed sample report to test.html in the export folder and opens it in the default
    ''' handler. This lets the current logo, colour and font settings be previewed without running
    ''' an export.
    ''' </summary>
    Private Sub TestReport()
        Dim strReportPath As String = txtExportTo.Text & "\test.html"
        ' Resets the shared nesting counter, because WriteReportRow works out list depth from it
        ' across calls.
        reportindentcount = 0
        'Write Base stuff
        WriteReportStart(strReportPath, "Test Client/Matter Workspace Name (9999999.9999)", True)
        WriteReportRow(strReportPath, AllowedLevelValues.Value3, "Matter Number 1", "", "", "")
        WriteReportRow(strReportPath, AllowedLevelValues.Value3, "Sub Folder 1", "", "", "")
        WriteReportRow(strReportPath, AllowedLevelValues.Value3, "Sub Folder 1.1", "", "", "")
        WriteReportRow(strReportPath, AllowedLevelValues.Value1, "Sub Folder 2", "", "", "")
        WriteReportRow(strReportPath, AllowedLevelValues.Value2, "Sub Folder 3", "", "", "")
        WriteReportRow(strReportPath, AllowedLevelValues.Value2, "Sub Folder 4", "", "", "")
        WriteReportRow(strReportPath, AllowedLevelValues.Value2, "Sub Folder 5", "", "", "")
        ' Writes closing rows until the indent count falls back to zero, so that every list opened
        ' above is closed. The loop body only calls WriteReportRow, so the loop ends only when
        ' that call lowers reportindentcount.
        While reportindentcount > 0
            WriteReportRow(strReportPath, AllowedLevelValues.Value4, "</OL>", "", "", "")
        End While
        WriteReportEnd(strReportPath)
        ' Shell execute opens the .html with the user's default browser. The check skips this if
        ' WriteReportStart did not create the file.
        If System.IO.File.Exists(strReportPath) Then
            Dim psi As New ProcessStartInfo(strReportPath)
            psi.UseShellExecute = True
            Process.Start(psi)
        End If
    End Sub
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles btnTestReport.Click
        ' Saves settings first so the preview and the registry agree. This also shows the "Report
        ' settings saved" message before the report opens.
        SaveReportSettings()
        TestReport()
    End Sub
    ''' <summary>
    ''' Accepts "RRGGBB" or "AARRGGBB", with or without a leading "#". For example, "#FF8000" gives
    ''' Color.FromArgb(255, 128, 0), and "80FF8000" gives alpha 128 with the same RGB. Any other
    ''' length, or a bad hex digit caught below, reaches End Function and returns the default Color
    ''' value.
    ''' </summary>
    Private Function HexToColor(ByVal hexCode As String) As System.Drawing.Color
        Try
            If hexCode.StartsWith("#") Then
                hexCode = hexCode.Substring(1)
            End If
            If hexCode.Length <> 6 AndAlso hexCode.Length <> 8 Then

            ElseIf hexCode.Length = 6 Then

                Return System.Drawing.Color.FromArgb(Integer.Parse(hexCode.Substring(0, 2), System.Globalization.NumberStyles.HexNumber),
                  Integer.Parse(hexCode.Substring(2, 2), System.Globalization.NumberStyles.HexNumber),
                  Integer.Parse(hexCode.Substring(4, 2), System.Globalization.NumberStyles.HexNumber))
            Else
                Return System.Drawing.Color.FromArgb(Integer.Parse(hexCode.Substring(0, 2), System.Globalization.NumberStyles.HexNumber),
                  Integer.Parse(hexCode.Substring(2, 2), System.Globalization.NumberStyles.HexNumber),
                  Integer.Parse(hexCode.Substring(4, 2), System.Globalization.NumberStyles.HexNumber),
                  Integer.Parse(hexCode.Substring(6, 2), System.Globalization.NumberStyles.HexNumber))
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Fills the report settings controls from the current user's registry key, with defaults for
    ''' missing values. If the key does not exist it is not created, and the controls keep their
    ''' current contents.
    ''' </summary>
    Private Sub LoadReportSettings()
        Dim regKey As Microsoft.Win32.RegistryKey

        Try
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)

            If Not regKey Is Nothing Then
                txtReportLogo.Text = regKey.GetValue("ReportLogo", "")
                txtWidth.Text = regKey.GetValue("LogoWidth", "300")
                txtHighlightColour.Text = regKey.GetValue("HighlightColour", "00000")
                txtPrimaryColour.Text = regKey.GetValue("PrimaryColour", "00000")
                ' Yes/no options are stored as "Y"/"N" strings. Under Option Compare Text, "y"
                ' also counts as checked.
                If regKey.GetValue("ExportReport", "N") = "Y" Then
                    chkExportReport.Checked = True
                Else
                    chkExportReport.Checked = False
                End If
                If regKey.GetValue("WorkspaceReports", "N") = "Y" Then
                    chkWorkspaceReports.Checked = True
                Else
                    chkWorkspaceReports.Checked = False
                End If
                lblFontPreview.Text = regKey.GetValue("ReportFont", "")
                ' "Font" is the label's placeholder text and is never kept as a font name. It
                ' becomes "Arial" here and again on save.
                If lblFontPreview.Text = "Font" Then lblFontPreview.Text = "Arial"
                UpdateFontPreview()
            End If

        Catch ex As Exception
            Dim strLineNo As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in SaveSettings: Line number " & strLineNo & " : " & ex.Message)
            WriteExceptionLog("ERROR: in SaveSettings: Line number " & strLineNo & " : " & ex.Message)
        End Try
        ' Closed outside the Try, so the key is released even when reading a value threw. regKey
        ' is still Nothing if OpenSubKey itself failed.
        If regKey IsNot Nothing Then regKey.Close()
    End Sub

    Private Sub btnSaveReportSettings_Click(sender As Object, e As EventArgs) Handles btnSaveReportSettings.Click
        SaveReportSettings()
    End Sub
    ''' <summary>
    ''' Writes the report settings to the current user's registry key, creating the key if needed.
    ''' Empty text boxes leave any earlier stored value in place, so a field cannot be cleared to
    ''' blank this way. The two check boxes and the font are always written.
    ''' </summary>
    Private Sub SaveReportSettings()

        Dim regKey As Microsoft.Win32.RegistryKey

        Try
            regKey = My.Computer.Registry.CurrentUser.CreateSubKey(SOFTWARE_REG_ENTRY)

            If Not regKey Is Nothing Then
                If txtReportLogo.Text <> "" Then
                    regKey.SetValue("ReportLogo", txtReportLogo.Text, RegistryValueKind.String)
                End If
                If txtWidth.Text <> "" Then
                    regKey.SetValue("LogoWidth", txtWidth.Text, RegistryValueKind.String)
                End If
                If txtHighlightColour.Text <> "" Then
                    regKey.SetValue("HighlightColour", txtHighlightColour.Text, RegistryValueKind.String)
                End If
                If txtPrimaryColour.Text <> "" Then
                    regKey.SetValue("PrimaryColour", txtPrimaryColour.Text, RegistryValueKind.String)
                End If
                If chkExportReport.Checked Then
                    regKey.SetValue("ExportReport", "Y", RegistryValueKind.String)
                Else
                    regKey.SetValue("ExportReport", "N", RegistryValueKind.String)
                End If
                If chkWorkspaceReports.Checked Then
                    regKey.SetValue("WorkspaceReports", "Y", RegistryValueKind.String)
                Else
                    regKey.SetValue("WorkspaceReports", "N", RegistryValueKind.String)
                End If
                If lblFontPreview.Text = "Font" Then lblFontPreview.Text = "Arial"
                regKey.SetValue("ReportFont", lblFontPreview.Text, RegistryValueKind.String)

            End If
            regKey.Close()
            MessageBox.Show("Report settings saved")
        Catch ex As Exception
            Dim strLineNo As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in SaveSettings: Line number " & strLineNo & " : " & ex.Message)
            WriteExceptionLog("ERROR: in SaveSettings: Line number " & strLineNo & " : " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Blanks the three mapping columns but keeps each row and its column 0. A row with fewer
    ''' subitems throws part-way, so its earlier columns are cleared and the rest are skipped.
    ''' </summary>
    Private Sub ClearAllMappingsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ClearAllMappingsToolStripMenuItem.Click
        If MessageBox.Show("Are you sure you want to clear all the CSV field mappings currently defined here?", "Clear all mappings?", MessageBoxButtons.YesNo) = System.Windows.Forms.DialogResult.Yes Then
            For Each item As ListViewItem In lvCSVImportFieldMappings.Items
                Try
                    item.SubItems(1).Text = ""
                    item.SubItems(2).Text = ""
                    item.SubItems(3).Text = ""
                Catch ex As Exception

                End Try
            Next
        End If
    End Sub
    ''' <summary>
    ''' The node comes from the context menu's SourceControl, resolved late-bound, so the same
    ''' handler serves whichever tree opened the menu. With no selection, commands are re-enabled
    ''' and nothing is exported.
    ''' </summary>
    Private Sub ExportFromHereToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExportFromHereToolStripMenuItem.Click
        Dim strFolderID As TreeNode = Nothing
        EnableCommands(False)
        bolJustSize = False
        If sender.owner.sourcecontrol.SelectedNode IsNot Nothing Then strFolderID = sender.owner.sourcecontrol.SelectedNode
        If strFolderID Is Nothing Then
            EnableCommands(True)
        Else
            WriteLog(True, $"DEBUG Click: folderid={strFolderID.Tag} imageKey={strFolderID.ImageKey} exportTo={txtExportTo.Text}")
            Try
                ' A metadata-only export never opens an archive, even when the ZIP box is checked.
                ' The yyyyMMdd_HHmmss timestamp in the name keeps runs started in different
                ' seconds from overwriting each other.
                If chkExportToZip.Checked AndAlso Not IsMetadataOnlyExport Then
                    Dim strZip As String = System.IO.Path.Combine(txtExportTo.Text, "export_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".zip")
                    OpenZipArchive(strZip)
                    WriteLog(bolLog, "ZIP export started: " & strZip)
                End If
                ExportFromHere(sender)
            Finally
                CloseZipArchive()
                EnableCommands(True)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Uses the same ExportFromHere entry point as a real export. The two differ only by
    ''' bolJustSize, which is True here and False in the export handler. No archive is opened on
    ''' this path.
    ''' </summary>
    Private Sub CalculateSizeToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles CalculateSizeToolStripMenuItem.Click

        EnableCommands(False)
        bolJustSize = True
        ExportFromHere(sender)
        EnableCommands(True)

    End Sub

    Private Sub MarkForExportToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles MarkForExportToolStripMenuItem.Click
        AddtoMarked()

    End Sub

    ''' <summary>
    ''' Only folder, tab and workspace nodes can take folder imports. The Tag is passed as the
    ''' target ID and "folders" picks the import kind. Root, favourites, subscription and any other
    ''' node kinds end the handler without action.
    ''' </summary>
    Private Sub ImportFoldersToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ImportFoldersToolStripMenuItem.Click

        Dim strFolderID As String
        Dim strFoldername As String
        Dim strimageKey As String

        If tvMyMatters.SelectedNode Is Nothing Then Exit Sub
        strFolderID = tvMyMatters.SelectedNode.Tag
        strFoldername = tvMyMatters.SelectedNode.Text
        strimageKey = tvMyMatters.SelectedNode.SelectedImageKey
        If strimageKey = "mymatters" Then Exit Sub
        If strimageKey = "recentmatters" Then Exit Sub
        If strimageKey = "myfavorites" Then Exit Sub
        If strimageKey = "folder" OrElse strimageKey = "tab" OrElse strimageKey = "workspace" Then
            ImportHere(strFolderID, strFoldername, False, tvMyMatters.SelectedNode.SelectedImageKey, "folders")
        ElseIf strimageKey = "subscriptions" Then
            Exit Sub
        ElseIf strimageKey = "subscription" Then
            Exit Sub
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Unlike the folder import, only plain "folder" nodes accept file imports. Workspaces and all
    ''' other kinds are left out.
    ''' </summary>
    Private Sub ImportFilesToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ImportFilesToolStripMenuItem.Click

        Dim strFolderID As String
        Dim strFoldername As String
        Dim strimageKey As String

        strFolderID = tvMyMatters.SelectedNode.Tag
        strFoldername = tvMyMatters.SelectedNode.Text
        strimageKey = tvMyMatters.SelectedNode.SelectedImageKey
        If strimageKey = "mymatters" Then Exit Sub
        If strimageKey = "recentmatters" Then Exit Sub
        If strimageKey = "myfavorites" Then Exit Sub
        If strimageKey = "folder" Then ImportHere(strFolderID, strFoldername, False, tvMyMatters.SelectedNode.SelectedImageKey, "files")
        If strimageKey = "workspace" Then Exit Sub
        If strimageKey = "subscriptions" Then Exit Sub
        If strimageKey = "subscription" Then Exit Sub
    End Sub

    Private Sub LaunchBrowser(ByVal url As String)
        Try
            Dim psi As New ProcessStartInfo(url)
            psi.UseShellExecute = True
            Process.Start(psi)
        Catch ex As Exception
            MessageBox.Show("Error opening browser: " & ex.Message)
        End Try
    End Sub
    Private Sub ImportFromCSVToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ImportFromCSVToolStripMenuItem.Click
        ImportfromCSVSetup(tvMyMatters.SelectedNode, True)
    End Sub
    Private Sub ImportFromZIPToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ImportFromZIPToolStripMenuItem.Click
        Dim selectedNode As TreeNode = tvMyMatters.SelectedNode

        ImportFromZIP(selectedNode, True)

    End Sub
    ''' <summary>
    ''' This PST import starts from the search tree's selection, while the handler below uses the My
    ''' Matters tree. Both pass True as the second argument.
    ''' </summary>
    Private Sub ImportFromPSTToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ImportFromPSTToolStripMenuItem1.Click
        Dim selectedNode As TreeNode = tvSearch.SelectedNode

        ImportFromPST(selectedNode, True)

    End Sub
    Private Sub ImportFromPSTToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ImportFromPSTToolStripMenuItem.Click
        Dim selectedNode As TreeNode = tvMyMatters.SelectedNode
        ImportFromPST(selectedNode, True)
    End Sub



    Private Sub lblExportReporting_Click(sender As Object, e As EventArgs) Handles lblExportReporting.Click
        TestReport()
    End Sub

    ''' <summary>
    ''' Workspace reports depend on the export report. Turning the export report off also clears the
    ''' dependent box, so a saved setting can never be "workspace on, export off".
    ''' </summary>
    Private Sub chkExportReport_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkExportReport.CheckedChanged
        If chkExportReport.Checked Then
            chkWorkspaceReports.Enabled = True
        Else
            chkWorkspaceReports.Enabled = False
            chkWorkspaceReports.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Stores only R, G and B as six hex digits and drops alpha. For example, R=255, G=128, B=0
    ''' becomes "FF8000". Setting the text also fires txtHighlightColour_TextChanged, which
    ''' recolours the label.
    ''' </summary>
    Private Sub btnSelectHighlightColour_Click(sender As Object, e As EventArgs) Handles btnSelectHighlightColour.Click
        Using colourPicker As New ColorDialog()
            ' Configure the color dialog as needed
            colourPicker.AllowFullOpen = True
            colourPicker.AnyColor = True
            colourPicker.SolidColorOnly = False

            ' Show the color dialog and check if the user clicked OK
            If colourPicker.ShowDialog() = DialogResult.OK Then
                ' Get the selected color and convert it to a 6-digit hex code
                Dim hexColor As String = $"{colourPicker.Color.R:X2}{colourPicker.Color.G:X2}{colourPicker.Color.B:X2}"
                txtHighlightColour.Text = hexColor
            End If
        End Using
    End Sub
    Private Sub btnBrowseFonts_Click(sender As Object, e As EventArgs) Handles btnBrowseFonts.Click
        Using fontPicker As New FontDialog()
            ' Configure the font dialog as needed
            fontPicker.ShowEffects = False
            fontPicker.ShowColor = False
            ' Preselects the current preview font. A placeholder or unusable name just leaves the
            ' dialog's default selection.
            Try
                fontPicker.Font = New Font(lblFontPreview.Text, 12)
            Catch
            End Try
            If (fontPicker.ShowDialog() = DialogResult.OK) Then
                ' Get the selected font family name
                Dim selectedFontFamily As String = fontPicker.Font.Name
                ' Update the font preview
                lblFontPreview.Text = selectedFontFamily

            End If
        End Using
        ' Runs even on Cancel, which simply reapplies the unchanged name.
        UpdateFontPreview()
    End Sub
    ''' <summary>
    ''' Always previews at 12 points. If the font cannot be built, it falls back to the form's own
    ''' font instead of leaving a stale one.
    ''' </summary>
    Private Sub UpdateFontPreview()
        Try
            If lblFontPreview.Text <> "Font" Then
                lblFontPreview.Font = New Font(lblFontPreview.Text, 12)
            End If
        Catch
            lblFontPreview.Font = Me.Font
        End Try
    End Sub


    Private Sub nudFontSize_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudFontSize.ValueChanged
        UpdateFontPreview()
    End Sub

    Private Sub btnSelectPrimaryColour_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectPrimaryColour.Click
        Using colourPicker As New ColorDialog()
            ' Configure the color dialog as needed
            colourPicker.AllowFullOpen = True
            colourPicker.AnyColor = True
            colourPicker.SolidColorOnly = False

            ' Show the color dialog and check if the user clicked OK
            If colourPicker.ShowDialog() = DialogResult.OK Then
                ' Get the selected color and convert it to a 6-digit hex code
                Dim hexColor As String = $"{colourPicker.Color.R:X2}{colourPicker.Color.G:X2}{colourPicker.Color.B:X2}"
                txtPrimaryColour.Text = hexColor
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Strips any "#" and adds exactly one back, so both "FF8000" and "#FF8000" parse. Text that
    ''' ColorTranslator cannot parse, including partly typed values, shows the label in black.
    ''' </summary>
    Private Sub txtPrimaryColour_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPrimaryColour.TextChanged
        Try
            lblPrimaryColour.ForeColor = ColorTranslator.FromHtml("#" & txtPrimaryColour.Text.TrimStart("#"c))
        Catch
            lblPrimaryColour.ForeColor = Color.Black
        End Try
    End Sub

    Private Sub txtHighlightColour_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtHighlightColour.TextChanged
        Try
            lblHighlightColour.ForeColor = ColorTranslator.FromHtml("#" & txtHighlightColour.Text.TrimStart("#"c))
        Catch
            lblHighlightColour.ForeColor = Color.Black
        End Try
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Try
            ' Mark the link as visited
            CType(sender, LinkLabel).LinkVisited = True

            ' Open the website in the user's default browser
            Dim psi As New ProcessStartInfo("https://www.vendor.example")
            psi.UseShellExecute = True
            Process.Start(psi)
        Catch ex As Exception
            ' Handle any errors that might occur when opening the website (e.g., no web browser installed)
            MessageBox.Show("Unable to open link: " & ex.Message)
        End Try
    End Sub

    Private Sub btnSelectLogo_Click_1(sender As Object, e As EventArgs) Handles btnSelectLogo.Click

        ' Create a new OpenFileDialog object
        Dim logoDialog As New OpenFileDialog

        ' Set the dialog's Filter property to only show image files
        logoDialog.Filter = "JPEG Images (*.jpg;*.jpeg)|*.jpg;*.jpeg|GIF Files (*.gif)|*.gif|PNG Files (*.png)|*.png|SVG Files (*.svg)|*.svg|All Image Files (*.jpg;*.jpeg;*.gif;*.png;*.svg)|*.jpg;*.jpeg;*.gif;*.png;*.svg"
        ' FilterIndex is 1-based, so 5 selects the combined "All Image Files" entry.
        logoDialog.FilterIndex = 5

        ' Set the dialog's RestoreDirectory and Title properties
        logoDialog.RestoreDirectory = True
        logoDialog.Title = "Select an image File"

        ' Show the dialog box and check if the user clicked the "Open" button
        If logoDialog.ShowDialog() = DialogResult.OK Then
            ' Set the selected image file path to the Logo path textbox
            txtReportLogo.Text = logoDialog.FileName
        End If

    End Sub

    Private Sub RefreshToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RefreshToolStripMenuItem.Click
        RefreshMyWorkspaces()
    End Sub
    ''' <summary>
    ''' Clears both trees and every import target field before rebuilding, so no ZIP, PST or CSV
    ''' import can still point at a node from the previous tree.
    ''' </summary>
    Private Sub RefreshMyWorkspaces()
        tvMyMatters.Nodes.Clear()
        tvSearch.Nodes.Clear()
        lblWorkspaceID.Text = ""
        lblWorkspaceName.Text = ""
        txtWorkspaceFolder.Text = ""
        lblImportZIPLocation.Text = "Import into..."
        lblImportPSTLocation.Text = "Import into..."
        txtPSTRootFolderType.Text = ""
        txtPSTRootImportID.Text = ""
        txtZipRootFolderType.Text = ""
        txtZipRootImportID.Text = ""
        rbCSVImportIntoMetadataWorkspaces.Checked = False
        ShowWorkspaceTree()
    End Sub

    ''' <summary>
    ''' Any archive already open is finished first. FileMode.Create replaces an existing file of the
    ''' same name, and FileShare.None locks it until CloseZipArchive. leaveOpen True means disposing
    ''' the archive does not close the stream, which is why CloseZipArchive disposes them
    ''' separately. Entry names are encoded as UTF-8.
    ''' </summary>
    Private Sub OpenZipArchive(zipFilePath As String)
        CloseZipArchive()
        _zipExportBasePath = System.IO.Path.GetDirectoryName(zipFilePath)
        _zipTargetPath = zipFilePath
        _zipFileStream = New System.IO.FileStream(zipFilePath, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None)
        _zipArchive = New System.IO.Compression.ZipArchive(_zipFileStream, System.IO.Compression.ZipArchiveMode.Create, True, System.Text.Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Must run after all export writes. It waits for the in-flight counter to reach zero, then
    ''' adds the queued metadata and report entries and finalises the archive under _zipLock. It is
    ''' safe to call when nothing is open.
    ''' </summary>
    Private Sub CloseZipArchive()
        WriteLog(bolLog, "DEBUG: CloseZipArchive called, _activeZipWrites=" & _activeZipWrites.ToString())
        ' Wait for any in-flight parallel ZIP writes to complete before closing
        Dim waitCount As Integer = 0
        ' Polls every 100 ms for at most 30000 ms (300 sleeps). After that it closes anyway, even
        ' if writes are still counted as active.
        While _activeZipWrites > 0 AndAlso waitCount < 30000
            System.Threading.Thread.Sleep(100)
            waitCount += 100
        End While
        WriteLog(bolLog, "DEBUG: CloseZipArchive after wait, _activeZipWrites=" & _activeZipWrites.ToString() & " _zipArchive Is Nothing=" & (_zipArchive Is Nothing).ToString())

        SyncLock _zipLock
            WriteLog(bolLog, "DEBUG: CloseZipArchive inside SyncLock, _zipArchive Is Nothing=" & (_zipArchive Is Nothing).ToString())
            If _zipArchive IsNot Nothing Then
                Try
                    ' Both flushes must come before Dispose, because disposing writes the ZIP's
                    ' central directory, and no entries can be added after that.
                    FlushMetadataToZip() ' write any queued metadata before closing
                    FlushReportToZip() ' write report inside the ZIP
                    WriteLog(bolLog, "DEBUG: CloseZipArchive after FlushMetadata")
                    _zipArchive.Dispose()
                    WriteLog(bolLog, "DEBUG: CloseZipArchive after Dispose")
                    _zipArchive = Nothing
                Catch ex As Exception
                    WriteLog(bolLog, "ERROR: CloseZipArchive: " & ex.Message)
                End Try
            End If
            ' The stream is disposed only after the archive, since the archive was opened with
            ' leaveOpen True and needs the stream while it finishes.
            If _zipFileStream IsNot Nothing Then
                Try
                    _zipFileStream.Dispose()
                    _zipFileStream = Nothing
                Catch ex As Exception
                    WriteLog(bolLog, "ERROR: CloseZipArchive stream: " & ex.Message)
                End Try
            End If
            _zipTargetPath = ""
        End SyncLock
        WriteLog(bolLog, "DEBUG: CloseZipArchive completed")
    End Sub


End Class
