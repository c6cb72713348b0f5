' Manages the form's report settings, a sample HTML report, the workspace tree's context-menu
' actions and the lifecycle of a ZIP export bundle. Report logo, colours, font and export flags
' are loaded from and saved to a current-user registry key, and the colour and font pickers feed
' the same text boxes and preview labels that are saved. Tree menu items pass the selected node to
' export, size and import routines, and the export item wraps the export in OpenZipArchive and
' CloseZipArchive when ZIP output is on. Between those two calls, _zipArchive, _zipFileStream and
' _zipExportBasePath are shared by AddStreamToZip and ToZipKey. Option Compare Text makes every
' plain string comparison here case-insensitive, including the "Y" flags and the Select Case image
' keys.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Diagnostics.Eventing.Reader
Imports System.Drawing.Printing
Imports System.Globalization
Imports System.IO
Imports Microsoft.WindowsAPICodePack.Shell
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Newtonsoft.Json
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text
Imports SharpCompress
Imports SharpCompress.Archives
Imports SharpCompress.Archives.SevenZip
Imports SharpCompress.Common

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    Private Sub btnSelectLogo_Click(sender As Object, e As EventArgs)
        Dim ofd As New OpenFileDialog()

        ' Set filter to only show SVG files (can modify to allow other types)
        ofd.Filter = "SVG Files (*.svg)|*.svg|JPG Files (*.jpg)|*.jpg|PNG Files (*.png)|*.png|GIF Files (*.gif)|*.gif"
        ofd.Title = "Select an image File"

        ' Open the dialog and check if a file was selected
        If ofd.ShowDialog() = DialogResult.OK Then
            txtReportLogo.Text = ofd.FileName
        End If
    End Sub

    Private Sub TestReport()
        ' The sample report is always written to test.html directly under the export folder.
        Dim htmlPath As String = txtExportTo.Text & "\" & "test.html"
        ' The indent counter is reset so that leftover nesting from an earlier report cannot add
        ' extra closing rows here.
        reportindentcount = 0
        WriteReportStart(htmlPath, "Test Client/Matter Workspace Name (9999999.9999)", True)
        WriteReportRow(htmlPath, AllowedLevelValues.Value3, "Matter Number 1", "", "", "")
        WriteReportRow(htmlPath, AllowedLevelValues.Value3, "Sub Folder 1", "", "", "")
        WriteReportRow(htmlPath, AllowedLevelValues.Value3, "Sub Folder 1.1", "", "", "")
        WriteReportRow(htmlPath, AllowedLevelValues.Value1, "Sub Folder 2", "", "", "")
        WriteReportRow(htmlPath, AllowedLevelValues.Value2, "Sub Folder 3", "", "", "")
        WriteReportRow(htmlPath, AllowedLevelValues.Value2, "Sub Folder 4", "", "", "")
        WriteReportRow(htmlPath, AllowedLevelValues.Value2, "Sub Folder 5", "", "", "")
        ' Finish folder report
        While reportindentcount > 0
            WriteReportRow(htmlPath, AllowedLevelValues.Value4, "</OL>", "", "", "")
        End While
        WriteReportEnd(htmlPath)
        If File.Exists(htmlPath) Then
            ' UseShellExecute opens the HTML file in whatever program is registered for it,
            ' normally the default browser.
            Process.Start(New ProcessStartInfo(htmlPath) With {.UseShellExecute = True})
        End If
    End Sub
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles btnTestReport.Click
        ' The current control values are written to the registry before the sample report is
        ' built.
        SaveReportSettings()
        TestReport()
    End Sub

    Private Function HexToColor(hexCode As String) As Drawing.Color
        Try
            ' strip off # character if present (eg it came from a Colour Picker)
            If hexCode.StartsWith("#") Then
                hexCode = hexCode.Substring(1)
            End If
            ' Only 6-digit (RGB) and 8-digit (ARGB) codes are parsed; any other length, or a
            ' non-hex digit caught below, leaves the function returning the default Color value.
            If hexCode.Length = 6 Or hexCode.Length = 8 Then
                If hexCode.Length = 6 Then
                    ' For example, "#FF8000" becomes "FF8000", which parses as R=255, G=128, B=0.
                    Return Color.FromArgb(
        Integer.Parse(hexCode.Substring(0, 2), NumberStyles.HexNumber),
        Integer.Parse(hexCode.Substring(2, 2), NumberStyles.HexNumber),
        Integer.Parse(hexCode.Substring(4, 2), NumberStyles.HexNumber))
                Else
                    ' With eight digits the first pair is alpha, so "80FF0000" gives A=128, R=255,
                    ' G=0, B=0.
                    Return Color.FromArgb(
        Integer.Parse(hexCode.Substring(0, 2), NumberStyles.HexNumber),
        Integer.Parse(hexCode.Substring(2, 2), NumberStyles.HexNumber),
        Integer.Parse(hexCode.Substring(4, 2), NumberStyles.HexNumber),
        Integer.Parse(hexCode.Substring(6, 2), NumberStyles.HexNumber))
                End If
            End If
        Catch ex As Exception
            ' do nothing
        End Try
    End Function

    Private Sub LoadReportSettings()
        Dim reg As Microsoft.Win32.RegistryKey = Nothing
        Try
            ' OpenSubKey returns Nothing when the key does not exist yet, and in that case every
            ' control keeps its designer value.
            reg = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True) 'true sets write access 
            If Not reg Is Nothing Then
                txtReportLogo.Text = reg.GetValue("ReportLogo", "")
                ' The second argument of each GetValue is the default used when that value name is
                ' missing.
                txtWidth.Text = reg.GetValue("LogoWidth", "300")
                txtHighlightColour.Text = reg.GetValue("HighlightColour", "00000")
                txtPrimaryColour.Text = reg.GetValue("PrimaryColour", "00000")
                ' Because of Option Compare Text, a stored "y" also counts as checked.
                If reg.GetValue("ExportReport", "N") = "Y" Then
                    chkExportReport.Checked = True
                Else
                    chkExportReport.Checked = False
                End If
                ' print report per workspace
                If reg.GetValue("WorkspaceReports", "N") = "Y" Then
                    chkWorkspaceReports.Checked = True
                Else
                    chkWorkspaceReports.Checked = False
                End If
                lblFontPreview.Text = reg.GetValue("ReportFont", "")
                ' "Font" is the preview label's placeholder text and is never treated as a real
                ' font name.
                If lblFontPreview.Text = "Font" Then
                    lblFontPreview.Text = "Arial"
                End If
                ' Applies the loaded font name to the preview label so it shows in that typeface.
                UpdateFontPreview()
            End If
        Catch ex As Exception
            Dim strLineNo As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in SaveSettings: Line number " & strLineNo & " : " & ex.Message)
            WriteExceptionLog("ERROR: in SaveSettings: Line number " & strLineNo & " : " & ex.Message)
        End Try
        ' The key is closed outside the Try, so it is released whether or not reading failed.
        If reg IsNot Nothing Then
            reg.Close()
        End If

    End Sub
    Private Sub btnSaveReportSettings_Click(sender As Object, e As EventArgs) Handles btnSaveReportSettings.Click
        SaveReportSettings()
    End Sub

    Private Sub SaveReportSettings()
        Dim reg As Microsoft.Win32.RegistryKey
        Try
            ' CreateSubKey opens the key, or creates it on first save, so reg is only Nothing in
            ' unusual registry failures.
            reg = My.Computer.Registry.CurrentUser.CreateSubKey(SOFTWARE_REG_ENTRY) 'opens with write access, creating the key if needed
            If Not reg Is Nothing Then
                ' Empty text fields are skipped, so clearing a box leaves the previously saved
                ' value in the registry.
                If txtReportLogo.Text <> "" Then
                    reg.SetValue("ReportLogo", txtReportLogo.Text, Microsoft.Win32.RegistryValueKind.String)
                End If
                If txtWidth.Text <> "" Then
                    reg.SetValue("LogoWidth", txtWidth.Text, Microsoft.Win32.RegistryValueKind.String)
                End If
                If txtHighlightColour.Text <> "" Then
                    reg.SetValue("HighlightColour", txtHighlightColour.Text, Microsoft.Win32.RegistryValueKind.String)
                End If
                If txtPrimaryColour.Text <> "" Then
                    reg.SetValue("PrimaryColour", txtPrimaryColour.Text, Microsoft.Win32.RegistryValueKind.String)
                End If
                ' Both check boxes are always written as "Y" or "N", which LoadReportSettings
                ' reads back.
                If chkExportReport.Checked = True Then
                    reg.SetValue("ExportReport", "Y", Microsoft.Win32.RegistryValueKind.String)
                Else
                    reg.SetValue("ExportReport", "N", Microsoft.Win32.RegistryValueKind.String)
                End If
                ' print report per workspace
                If chkWorkspaceReports.Checked = True Then
                    reg.SetValue("WorkspaceReports", "Y", Microsoft.Win32.RegistryValueKind.String)
                Else
                    reg.SetValue("WorkspaceReports", "N", Microsoft.Win32.RegistryValueKind.String)
                End If
                ' The "Font" placeholder is replaced with Arial before saving, so the placeholder
                ' is never stored.
                If lblFontPreview.Text = "Font" Then
                    lblFontPreview.Text = "Arial"
                End If
                reg.SetValue("ReportFont", lblFontPreview.Text, Microsoft.Win32.RegistryValueKind.String)
            End If
            ' Close and the confirmation sit inside the Try, so a failure anywhere above skips the
            ' message and only logs the error.
            reg.Close()
            MessageBox.Show("Report settings saved")
        Catch ex As Exception
            Dim strLineNo As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in SaveSettings: Line number " & strLineNo & " : " & ex.Message)
            WriteExceptionLog("ERROR: in SaveSettings: Line number " & strLineNo & " : " & ex.Message)
        End Try
    End Sub

    Private Sub ClearAllMappingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClearAllMappingsToolStripMenuItem.Click
        ' Confirm the action with the user
        Dim result As DialogResult = MessageBox.Show("Are you sure you want to clear all the CSV field mappings currently defined here?", "Clear all mappings?", MessageBoxButtons.YesNo)
        If result = DialogResult.Yes Then
            ' Loop through all items in ListView1
            For Each item As ListViewItem In lvCSVImportFieldMappings.Items
                ' Keep the first item (name of the metadata field), but clear subitems at index 1 and above
                Try
                    item.SubItems(1).Text = ""
                    item.SubItems(2).Text = ""
                    item.SubItems(3).Text = ""
                Catch
                    ' no existing item so do nothing
                End Try
            Next
        End If
    End Sub

    Private Sub ExportFromHereToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExportFromHereToolStripMenuItem.Click
        Dim nod As TreeNode = Nothing
        ' Commands stay disabled while the export runs and are re-enabled on both the no-selection
        ' exit and the normal exit.
        EnableCommands(False)
        ' False means a real export, as opposed to the size-only pass started from CalculateSize.
        bolJustSize = False
        ' Late-bound access from the clicked menu item through its owning context menu to the
        ' control it was opened on, which gives the node that was right-clicked.
        If sender.owner.sourcecontrol.SelectedNode IsNot Nothing Then
            nod = sender.owner.sourcecontrol.SelectedNode
        End If
        If nod Is Nothing Then
            EnableCommands(True)
            Exit Sub
        Else
            WriteLog(True, String.Format("DEBUG Click: folderid={0} imageKey={1} exportTo={2}", nod.Tag, nod.ImageKey, txtExportTo.Text))
            ' Open a new ZIP bundle if Export to ZIP is enabled
            If chkExportToZip.Checked Then
                ' The timestamp in the name gives each run its own archive in the export folder.
                Dim zipPath As String = System.IO.Path.Combine(txtExportTo.Text, "export_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".zip")
                ' Opening the archive before ExportFromHere makes IsZipExport true, so file writes
                ' during the export can go through AddStreamToZip.
                OpenZipArchive(zipPath)
                WriteLog(bolLog, "ZIP export started: " & zipPath)
            End If
            ExportFromHere(sender)
            ' Close the ZIP bundle if Export to ZIP is enabled
            If chkExportToZip.Checked Then
                ' Closing here also flushes the buffered report and metadata into the archive
                ' before it is finalised.
                CloseZipArchive()
            End If
        End If
        EnableCommands(True)
    End Sub

    Private Sub CalculateSizeToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles CalculateSizeToolStripMenuItem.Click
        EnableCommands(False)
        ' True asks ExportFromHere only to total sizes, and no ZIP archive is opened for this
        ' pass.
        bolJustSize = True
        ExportFromHere(sender)
        EnableCommands(True)
    End Sub

    Private Sub MarkForExportToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles MarkForExportToolStripMenuItem.Click
        AddtoMarked()
    End Sub

    Private Sub ImportFoldersToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ImportFoldersToolStripMenuItem.Click
        Dim nodeid As String = tvMyMatters.SelectedNode.Tag
        Dim nodename As String = tvMyMatters.SelectedNode.Text
        ' Only folder, tab and workspace nodes can receive a folder import; the listed container
        ' and subscription nodes, and any key not listed, do nothing.
        Select Case tvMyMatters.SelectedNode.SelectedImageKey
            Case "mymatters"
                Exit Sub ' always exit
            Case "recentmatters"
                Exit Sub ' always exit
            Case "myfavorites"
                Exit Sub ' always exit
            Case "folder", "tab", "workspace"
                ImportHere(nodeid, nodename, False, tvMyMatters.SelectedNode.SelectedImageKey, "folders")
            Case "subscriptions"
                Exit Sub ' always exit
            Case "subscription"
                Exit Sub ' always exit
        End Select
    End Sub

    Private Sub ImportFilesToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ImportFilesToolStripMenuItem.Click
        Dim nodeid As String = tvMyMatters.SelectedNode.Tag
        Dim nodename As String = tvMyMatters.SelectedNode.Text
        ' File import is allowed only into a plain folder node; workspaces and the other listed
        ' node types exit.
        Select Case tvMyMatters.SelectedNode.SelectedImageKey
            Case "mymatters"
                Exit Sub ' always exit
            Case "recentmatters"
                Exit Sub ' always exit
            Case "myfavorites"
                Exit Sub ' always exit
            Case "folder"
                ImportHere(nodeid, nodename, False, tvMyMatters.SelectedNode.SelectedImageKey, "files")
            Case "workspace"
                Exit Sub ' always exit
            Case "subscriptions"
                Exit Sub ' always exit
            Case "subscription"
                Exit Sub ' always exit
        End Select
    End Sub

    Private Sub LaunchBrowser(url As String)
        'opens browser window at that url
        Try
            ' Shell execute hands the URL to the default browser, and any failure is shown to the
            ' user instead of being thrown.
            System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch ex As System.Exception
            MessageBox.Show("Error opening browser: " & ex.Message)
        End Try
    End Sub

    Private Sub ImportFromCSVToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ImportFromCSVToolStripMenuItem.Click
        Dim nod As TreeNode = tvMyMatters.SelectedNode
        ImportfromCSVSetup(nod, True)
    End Sub

    Private Sub ImportFromZIPToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ImportFromZIPToolStripMenuItem.Click
        Dim nod As TreeNode = tvMyMatters.SelectedNode
        ImportFromZIP(nod, True)
    End Sub

    Private Sub ImportFromPSTToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ImportFromPSTToolStripMenuItem.Click
        Dim nod As TreeNode = tvMyMatters.SelectedNode
        ImportFromPST(nod, True)
    End Sub

    Private Sub lblExportReporting_Click(sender As Object, e As EventArgs) Handles lblExportReporting.Click
        TestReport()

    End Sub

    Private Sub chkExportReport_CheckedChanged(sender As Object, e As EventArgs) Handles chkExportReport.CheckedChanged
        ' A per-workspace report only applies when report export is on, so turning export off also
        ' unchecks it and the next save stores "N".
        If chkExportReport.Checked = True Then
            chkWorkspaceReports.Enabled = True
        Else
            chkWorkspaceReports.Enabled = False
            chkWorkspaceReports.Checked = False
        End If
    End Sub

    Private Sub btnSelectHighlightColour_Click(sender As Object, e As EventArgs) Handles btnSelectHighlightColour.Click
        Using dlg As New ColorDialog()
            dlg.AllowFullOpen = True
            dlg.AnyColor = True
            dlg.SolidColorOnly = False

            If dlg.ShowDialog() = DialogResult.OK Then
                ' X2 gives two uppercase hex digits per channel with no "#" and no alpha, for
                ' example R=255, G=128, B=0 gives "FF8000", the 6-digit form HexToColor accepts.
                Dim colour As String = String.Format("{0:X2}{1:X2}{2:X2}", dlg.Color.R, dlg.Color.G, dlg.Color.B)
                txtHighlightColour.Text = colour
            End If
        End Using
    End Sub

    Private Sub btnBrowseFonts_Click(sender As Object, e As EventArgs) Handles btnBrowseFonts.Click
        Using dlg As New FontDialog()
            ' optional properties
            dlg.ShowEffects = False
            dlg.ShowColor = False

            Try
                ' Seeds the dialog with the current font name at 12 points; if building that font
                ' fails, the dialog opens with its own default.
                dlg.Font = New Font(lblFontPreview.Text, 12)
            Catch
                ' use default font
            End Try
            If dlg.ShowDialog() = DialogResult.OK Then
                Dim selectedfont = dlg.Font.Name
                ' Only the family name is kept; size and style chosen in the dialog are not
                ' stored.
                lblFontPreview.Text = selectedfont
            End If
        End Using
        UpdateFontPreview()
    End Sub

    Private Sub UpdateFontPreview()
        Try
            ' The preview is always drawn at 12 points; the "Font" placeholder is left in the
            ' label's current font.
            If lblFontPreview.Text <> "Font" Then
                lblFontPreview.Font = New Font(lblFontPreview.Text, 12)
            End If
        Catch
            ' No font defined
            lblFontPreview.Font = Font
        End Try
    End Sub

    Private Sub nudFontSize_ValueChanged(sender As Object, e As EventArgs) Handles nudFontSize.ValueChanged
        ' Re-applies the preview from the font name currently held in lblFontPreview.
        UpdateFontPreview()
    End Sub

    Private Sub btnSelectPrimaryColour_Click(sender As Object, e As EventArgs) Handles btnSelectPrimaryColour.Click
        Using dlg As New ColorDialog()
            dlg.AllowFullOpen = True
            dlg.AnyColor = True
            dlg.SolidColorOnly = False

            If dlg.ShowDialog() = DialogResult.OK Then
                ' Same six-digit format as the highlight colour, so both boxes store colours in
                ' the same way.
                Dim colour As String = String.Format("{0:X2}{1:X2}{2:X2}", dlg.Color.R, dlg.Color.G, dlg.Color.B)
                txtPrimaryColour.Text = colour
            End If
        End Using
    End Sub

    Private Sub txtPrimaryColour_TextChanged(sender As Object, e As EventArgs) Handles txtPrimaryColour.TextChanged
        Try
            ' Any leading "#" is removed and one is added back, so "FF8000" and "#FF8000" both
            ' colour the label the same way, and text that cannot be parsed turns it black.
            lblPrimaryColour.ForeColor = ColorTranslator.FromHtml("#" & txtPrimaryColour.Text.TrimStart("#"c))
        Catch
            lblPrimaryColour.ForeColor = Color.Black
        End Try
    End Sub

    Private Sub txtHighlightColour_TextChanged(sender As Object, e As EventArgs) Handles txtHighlightColour.TextChanged
        Try
            ' Same parsing as the primary colour: any leading "#" is dropped and re-added, and
            ' black marks unparseable text.
            lblHighlightColour.ForeColor = ColorTranslator.FromHtml("#" & txtHighlightColour.Text.TrimStart("#"c))
        Catch
            lblHighlightColour.ForeColor = Color.Black
        End Try
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Try
            ' Marks the link as visited so it shows in the visited colour, then opens the site in
            ' the default browser.
            DirectCast(sender, LinkLabel).LinkVisited = True
            Process.Start(New ProcessStartInfo("https://www.vendor.example") With {.UseShellExecute = True})
        Catch ex As System.Exception
            MessageBox.Show("Unable to open link: " & ex.Message)
        End Try
    End Sub

    Private Sub btnSelectLogo_Click_1(sender As Object, e As EventArgs) Handles btnSelectLogo.Click
        Dim openFileDialog As New OpenFileDialog()

        ' Set filter to only show image files
        openFileDialog.Filter = "JPEG Images (*.jpg;*.jpeg)|*.jpg;*.jpeg|GIF Files (*.gif)|*.gif|PNG Files (*.png)|*.png|SVG Files (*.svg)|*.svg|All Image Files (*.jpg;*.jpeg;*.gif;*.png;*.svg)|*.jpg;*.jpeg;*.gif;*.png;*.svg"
        ' FilterIndex is 1-based, so 5 preselects the combined "All Image Files" entry.
        openFileDialog.FilterIndex = 5
        ' RestoreDirectory puts the process's current directory back after the dialog closes.
        openFileDialog.RestoreDirectory = True
        openFileDialog.Title = "Select an image File"

        If openFileDialog.ShowDialog() = DialogResult.OK Then
            ' Get the selected file path
            txtReportLogo.Text = openFileDialog.FileName

        End If
    End Sub

    Private Sub RefreshToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RefreshToolStripMenuItem.Click
        RefreshMyWorkspaces()
    End Sub

    Private Sub RefreshMyWorkspaces()
        ' Both trees and every import target field are cleared so no selection from the old tree
        ' can be used after the rebuild.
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

    '---ZIP Export Methods---
    Private Sub OpenZipArchive(zipFilePath As String)
        ' Any archive still open is closed first, which flushes and finalises it before the new
        ' file is created.
        CloseZipArchive()
        ' The folder holding the ZIP becomes the root that ToZipKey removes from source paths.
        _zipExportBasePath = System.IO.Path.GetDirectoryName(zipFilePath)
        _zipTargetPath = zipFilePath
        ' FileMode.Create overwrites an existing file of the same name, and FileShare.None locks
        ' it while the export runs.
        _zipFileStream = New System.IO.FileStream(zipFilePath, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None)
        ' leaveOpen is True, so disposing the archive does not close the stream, and
        ' CloseZipArchive disposes the stream separately afterwards; entry names are encoded as
        ' UTF-8.
        _zipArchive = New System.IO.Compression.ZipArchive(_zipFileStream, System.IO.Compression.ZipArchiveMode.Create, True, System.Text.Encoding.UTF8)
    End Sub

    Private Sub CloseZipArchive()
        ' Wait for all active zip writes to finish
        WriteLog(bolLog, "DEBUG: CloseZipArchive called, _activeZipWrites=" & _activeZipWrites.ToString())
        Dim waitCount As Integer = 0
        ' waitCount counts milliseconds slept, so this polls every 100 ms up to 300 times, then
        ' carries on even if writes are still counted as active.
        Do While _activeZipWrites > 0 AndAlso waitCount < 30000 ' wait up to 30 seconds
            Threading.Thread.Sleep(100)
            waitCount += 100
        Loop
        WriteLog(bolLog, "DEBUG: CloseZipArchive after wait, _activeZipWrites=" & _activeZipWrites.ToString() & " _zipArchive Is Nothing=" & (_zipArchive Is Nothing).ToString())
        SyncLock _zipLock
            WriteLog(bolLog, "DEBUG: CloseZipArchive inside SyncLock, _zipArchive Is Nothing=" & (_zipArchive Is Nothing).ToString())
            If _zipArchive IsNot Nothing Then
                Try
                    ' Metadata and the report must be added before Dispose, because disposing the
                    ' archive writes its central directory and no entries can be added after that.
                    FlushMetadataToZip()
                    FlushReportToZip()
                    WriteLog(bolLog, "DEBUG: CloseZipArchive after FlushMetadata")
                    _zipArchive.Dispose()
                    WriteLog(bolLog, "DEBUG: CloseZipArchive after Dispose")
                    ' Setting this to Nothing makes IsZipExport false, so later writes no longer
                    ' try to use the archive.
                    _zipArchive = Nothing
                Catch ex As System.Exception
                    WriteLog(bolLog, "ERROR: CloseZipArchive: " & ex.Message)
                End Try
            End If
            If _zipFileStream IsNot Nothing Then
                Try
                    _zipFileStream.Dispose()
                    _zipFileStream = Nothing
                Catch ex As System.Exception
                    WriteLog(bolLog, "ERROR: CloseZipArchive stream: " & ex.Message)
                End Try
            End If
            ' The target path is cleared while still holding _zipLock, together with the archive
            ' and stream.
            _zipTargetPath = ""
        End SyncLock
        WriteLog(bolLog, "DEBUG: CloseZipArchive completed")
    End Sub

    Private Function AddStreamToZip(entryKey As String, sourceStream As System.IO.Stream) As Boolean
        Try
            ' Returns False when no archive is open, so callers can tell that nothing was written.
            If _zipArchive Is Nothing Then
                WriteLog(bolLog, "DEBUG: AddStreamToZip - _zipArchive is Nothing for " & entryKey)
                Return False
            End If
            ' Keys are normalised here as well, so callers may pass either backslash or slash
            ' paths.
            entryKey = NormalizeZipKey(entryKey)
            WriteLog(bolLog, "DEBUG: AddStreamToZip writing " & entryKey)
            Dim entry As System.IO.Compression.ZipArchiveEntry = _zipArchive.CreateEntry(entryKey, System.IO.Compression.CompressionLevel.Optimal)
            Using entryStream As System.IO.Stream = entry.Open()
                ' Copies from the source stream's current position to its end; the caller keeps
                ' ownership of the source stream and must dispose it.
                sourceStream.CopyTo(entryStream)
            End Using
            WriteLog(bolLog, "DEBUG: AddStreamToZip completed " & entryKey)
            Return True
        Catch ex As System.Exception
            WriteLog(bolLog, "ERROR: AddStreamToZip '" & entryKey & "': " & ex.Message)
            WriteExceptionLog("ERROR: AddStreamToZip '" & entryKey & "': " & ex.Message)
            ' Errors are logged to both logs and reported as False instead of being thrown to the
            ' export loop.
            Return False
        End Try
    End Function

    Private ReadOnly Property IsZipExport As Boolean
        Get
            ' True only between OpenZipArchive and a successful dispose in CloseZipArchive.
            Return _zipArchive IsNot Nothing
        End Get
    End Property

    Private Function ToZipKey(absolutePath As String) As String
        ' Both paths go through FromExtendedPath so they are compared in the same form before the
        ' prefix test.
        Dim srcNorm As String = FromExtendedPath(absolutePath)
        Dim baseNorm As String = FromExtendedPath(_zipExportBasePath)
        If Not baseNorm.EndsWith("\") Then baseNorm &= "\"
        ' With base "D:\Exports" and path "D:\Exports\Client\a.pdf", the base becomes
        ' "D:\Exports\" and the key is "Client/a.pdf", with the case of the prefix ignored.
        If srcNorm.StartsWith(baseNorm, StringComparison.OrdinalIgnoreCase) Then
            Return NormalizeZipKey(srcNorm.Substring(baseNorm.Length))
        Else
            ' A path outside the export folder keeps only its file name, so "E:\tmp\b.doc" is
            ' stored as "b.doc" at the archive root.
            Return NormalizeZipKey(System.IO.Path.GetFileName(srcNorm))
        End If
    End Function

    Private Function NormalizeZipKey(key As String) As String
        ' Null and empty keys are returned unchanged.
        If String.IsNullOrEmpty(key) Then Return key
        ' ZIP entry names use forward slashes, so "\Client\\a.pdf" becomes "/Client//a.pdf", then
        ' "/Client/a.pdf", and finally "Client/a.pdf" after the leading slash is trimmed.
        key = key.Replace("\"c, "/"c)
        Do While key.Contains("//")
            key = key.Replace("//", "/")
        Loop
        Return key.TrimStart("/"c)
    End Function

    '---Flush report and metadata to zip before closing---
    Private Sub FlushReportToZip()
        ' Runs only from CloseZipArchive after the archive was checked to be open, so it does not
        ' test _zipArchive itself.
        If _reportLines.Length = 0 Then Exit Sub
        Try
            ' The buffered report is stored as index.html at the archive root.
            Dim entry As ZipArchiveEntry = _zipArchive.CreateEntry("index.html", CompressionLevel.Fastest)
            Using s As Stream = entry.Open()
                Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(_reportLines.ToString())
                s.Write(bytes, 0, bytes.Length)
            End Using
        Catch ex As System.Exception
            WriteLog(bolLog, "ERROR: FlushReportToZip: " & ex.Message)
        Finally
            ' The buffer is cleared even on failure, so report lines cannot carry over into the
            ' next archive.
            _reportLines.Clear()
        End Try
    End Sub

    Private Sub FlushMetadataToZip()
        If _zipArchive Is Nothing Then Exit Sub
        ' No metadata.txt entry is created when nothing was buffered.
        If _metadataLines.Length = 0 Then Exit Sub
        Try
            Dim entry As ZipArchiveEntry = _zipArchive.CreateEntry("metadata.txt", CompressionLevel.Optimal)
            Using s As Stream = entry.Open()
                Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(_metadataLines.ToString())
                s.Write(bytes, 0, bytes.Length)
            End Using
        Catch ex As System.Exception
            WriteLog(bolLog, "ERROR: FlushMetadataToZip: " & ex.Message)
        Finally
            ' Clearing in Finally keeps metadata from one export out of the next bundle, even when
            ' writing fails.
            _metadataLines.Clear()
        End Try
    End Sub

    Private Sub chkExportToZip_CheckedChanged(sender As Object, e As EventArgs) Handles chkExportToZip.CheckedChanged
        ' Re-checks the dependent options whenever ZIP export is switched on or off.
        ValidateCheckbox()
    End Sub

    Private Sub txtExportFilenameFormat_TextChanged(sender As Object, e As EventArgs) Handles txtExportFilenameFormat.TextChanged
        ' Sanitise Windows filename-invalid characters: \ / : | * ? TAB < > "
        Dim fsInvalidChars() As Char = {"\"c, "/"c, ":"c, "|"c, "*"c, "?"c, ControlChars.Tab, "<"c, ">"c, """"c}
        ' Strips every listed character, so typing "Client:Matter?" leaves "ClientMatter".
        Dim sanitised As String = New String(txtExportFilenameFormat.Text.Where(Function(c) Not fsInvalidChars.Contains(c)).ToArray())
        If sanitised <> txtExportFilenameFormat.Text Then
            Dim caret As Integer = txtExportFilenameFormat.SelectionStart
            ' Setting Text raises this handler again, but the second pass finds nothing to strip,
            ' so it does not loop.
            txtExportFilenameFormat.Text = sanitised
            ' The caret moves back one place, as after removing one typed character, and Math.Max
            ' keeps it from going below zero.
            txtExportFilenameFormat.SelectionStart = Math.Max(0, caret - 1)
        End If
        ValidateCheckbox()
    End Sub

End Class
