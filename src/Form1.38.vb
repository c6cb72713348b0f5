' Writes export output into an open ZIP archive, saves and restores the form's settings as config
' files, and runs the batch import list. For ZIP export, _zipArchive must already be open: file
' streams go in through AddStreamToZip under keys from ToZipKey and NormalizeZipKey, and the
' buffered _reportLines and _metadataLines text is written as single entries by the Flush methods.
' Config files are plain key=value lines built by walking the control tree, with a __type__ line
' first and batch entries packed with Escape and Unescape. The batch runner loads each CSV or ZIP
' config into the live controls before running that import. Option Compare Text makes plain string
' = and <> comparisons here case-insensitive.
Option Compare Text

Imports System.Data.OleDb
Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.Script.Serialization
Imports SharpCompress
Imports SharpCompress.Archives
Imports SharpCompress.Common
Imports System.IO.Compression
Imports System.Text

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Copies sourceStream from its current position into a new Optimal-compressed entry and
    ''' returns True, or False when no archive is open or any step throws. The caller keeps
    ''' ownership of sourceStream, which is never closed here.
    ''' </summary>
    Private Function AddStreamToZip(entryKey As String, sourceStream As Stream) As Boolean
        Try
            If _zipArchive Is Nothing Then
                WriteLog(bolLog, "DEBUG: AddStreamToZip - _zipArchive is Nothing for " & entryKey)
                Return False
            End If
            entryKey = NormalizeZipKey(entryKey)
            WriteLog(bolLog, "DEBUG: AddStreamToZip writing " & entryKey)
            ' The key is normalised first so Windows-style paths become forward-slash entry names.
            Dim entry As ZipArchiveEntry = _zipArchive.CreateEntry(entryKey, CompressionLevel.Optimal)
            ' Disposing the entry stream ends the entry, so nothing may be written to this entry
            ' after the Using block.
            Using entryStream As Stream = entry.Open()
                sourceStream.CopyTo(entryStream)
            End Using
            WriteLog(bolLog, "DEBUG: AddStreamToZip completed " & entryKey)
            Return True
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: AddStreamToZip '" & entryKey & "': " & ex.Message)
            WriteExceptionLog("ERROR: AddStreamToZip '" & entryKey & "': " & ex.Message)
            Return False
        Finally
        End Try
    End Function
    ''' <summary>
    ''' True only when document export is switched off and the run is not a size-only pass
    ''' (bolJustSize), so a size calculation still counts documents.
    ''' </summary>
    Private ReadOnly Property IsMetadataOnlyExport As Boolean
        Get
            Return chkDoNotExportDocs.Checked AndAlso Not bolJustSize
        End Get
    End Property
    ''' <summary>
    ''' When documents are skipped, the metadata option is forced on so the export still produces
    ''' output. An empty lvmSelected list is only logged, not blocked.
    ''' </summary>
    Private Sub PrepareMetadataOnlyExport()
        If IsMetadataOnlyExport Then
            chkMetadata.Checked = True
            WriteLog(bolLog, "Metadata-only export: no documents will be downloaded and no folders will be created")
            If lvmSelected.Items.Count = 0 Then
                WriteLog(bolLog, "WARNING: Metadata-only export but no metadata fields are selected")
            End If
        End If
    End Sub
    Private ReadOnly Property IsZipExport As Boolean
        Get
            Return _zipArchive IsNot Nothing
        End Get
    End Property
    ''' <summary>
    ''' Turns an absolute file path into an archive-relative key. For example, base "C:\Export" and
    ''' path "C:\Export\Sub\a.pdf" give base "C:\Export\", a case-insensitive prefix match,
    ''' remainder "Sub\a.pdf", and key "Sub/a.pdf". A path outside the base keeps only its file
    ''' name, so its folders are flattened.
    ''' </summary>
    Private Function ToZipKey(absolutePath As String) As String
        ' Both paths go through FromExtendedPath so they are compared in the same form before the
        ' prefix test.
        Dim normalizedPath As String = FromExtendedPath(absolutePath)
        Dim normalizedBase As String = FromExtendedPath(_zipExportBasePath)
        ' The trailing backslash stops "C:\Export2\x" from matching base "C:\Export".
        If Not normalizedBase.EndsWith("\") Then normalizedBase &= "\"
        If normalizedPath.StartsWith(normalizedBase, StringComparison.OrdinalIgnoreCase) Then
            Return NormalizeZipKey(normalizedPath.Substring(normalizedBase.Length))
        End If
        ' Fallback: use just the filename
        Return NormalizeZipKey(System.IO.Path.GetFileName(normalizedPath))
    End Function
    ''' <summary>
    ''' Empty or Nothing input is returned unchanged.
    ''' </summary>
    Private Function NormalizeZipKey(key As String) As String
        If String.IsNullOrEmpty(key) Then Return key
        key = key.Replace("\", "/")
        ' Remove duplicate slashes
        While key.Contains("//")
            key = key.Replace("//", "/")
        End While
        ' Remove leading slash (ZIP entries should not start with /)
        key = key.TrimStart("/"c)
        Return key
    End Function
    ''' <summary>
    ''' Writes the whole buffered HTML report as index.html with Fastest compression. The buffer is
    ''' cleared in Finally, so report lines are dropped whether the write worked or failed; failures
    ''' are only logged.
    ''' </summary>
    Private Sub FlushReportToZip()
        If _reportLines.Length = 0 Then Return

        Try
            Dim reportEntry As ZipArchiveEntry = _zipArchive.CreateEntry("index.html", CompressionLevel.Fastest)

            Using entryStream As Stream = reportEntry.Open()
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(_reportLines.ToString())
                entryStream.Write(bytes, 0, bytes.Length)
            End Using
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: FlushReportToZip: " & ex.Message)
        Finally
            _reportLines.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as FlushReportToZip for metadata.txt, but it returns early without clearing
    ''' when no archive is open, so the buffered lines stay available.
    ''' </summary>
    Private Sub FlushMetadataToZip()
        If _zipArchive Is Nothing Then Return
        If _metadataLines.Length = 0 Then Return

        Try
            ' Add the metadata entry directly to the open archive
            Dim metadataEntry As ZipArchiveEntry = _zipArchive.CreateEntry("metadata.txt", CompressionLevel.Optimal)

            Using entryStream As Stream = metadataEntry.Open()
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(_metadataLines.ToString())
                entryStream.Write(bytes, 0, bytes.Length)
            End Using

        Catch ex As Exception
            WriteLog(bolLog, "ERROR: FlushMetadataToZip: " & ex.Message)
        Finally
            ' Clearing here means a second call with no new lines returns at the length check and
            ' adds no entry.
            _metadataLines.Clear()
        End Try
    End Sub
    Private Sub chkExportToZip_CheckedChanged(sender As Object, e As EventArgs) Handles chkExportToZip.CheckedChanged
        ValidateCheckbox()
    End Sub
    ''' <summary>
    ''' Removes path-invalid characters that reach the box without a KeyPress, such as pasted text.
    ''' Setting Text raises this handler again, but the cleaned text has nothing left to remove, so
    ''' the second pass only calls ValidateCheckbox.
    ''' </summary>
    Private Sub txtExportFilenameFormat_TextChanged(sender As Object, e As EventArgs) Handles txtExportFilenameFormat.TextChanged
        Dim forbidden() As Char = {"\"c, "/"c, ":"c, "|"c, "*"c, "?"c, ControlChars.Tab, "<"c, ">"c, ControlChars.Quote}
        Dim cleaned = New String(txtExportFilenameFormat.Text.Where(Function(c) Not forbidden.Contains(c)).ToArray())
        If cleaned <> txtExportFilenameFormat.Text Then
            Dim caret = txtExportFilenameFormat.SelectionStart
            txtExportFilenameFormat.Text = cleaned
            ' Moves the caret back one place, matching one removed character. Math.Max keeps it at
            ' zero or above when the caret was at the start.
            txtExportFilenameFormat.SelectionStart = Math.Max(0, caret - 1)
        End If
        ValidateCheckbox()
    End Sub
    ''' <summary>
    ''' Blocks the same character set as the TextChanged filter while typing, before it reaches the
    ''' text.
    ''' </summary>
    Private Sub txtExportFilenameFormat_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtExportFilenameFormat.KeyPress
        Select Case e.KeyChar
            Case "\"c, "/"c, ":"c, "|"c, "*"c, "?"c, ControlChars.Tab, "<"c, ">"c, ControlChars.Quote
                e.Handled = True ' suppress the character
        End Select
    End Sub
    ''' <summary>
    ''' Attachments and NRL export are mutually exclusive. Unchecking the other box raises its
    ''' handler, but that handler acts only on Checked = True, so the two do not loop.
    ''' </summary>
    Private Sub chkAttachments_CheckedChanged(sender As Object, e As EventArgs) Handles chkAttachments.CheckedChanged
        If chkAttachments.Checked Then chkExportNRLs.Checked = False
    End Sub
    Private Sub chkExportNRLs_CheckedChanged(sender As Object, e As EventArgs) Handles chkExportNRLs.CheckedChanged
        If chkExportNRLs.Checked Then chkAttachments.Checked = False
    End Sub
    Private Sub SaveConfigurationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveConfigurationToolStripMenuItem.Click
        ' Master
        Using sfd As New SaveFileDialog()
            sfd.Filter = "Config files (*.cfg)|*.cfg|All files (*.*)|*.*"
            sfd.DefaultExt = "cfg"
            sfd.AddExtension = True
            sfd.Title = "Save Settings"

            If sfd.ShowDialog() = DialogResult.OK Then
                ' Save settings to the selected file path
                SaveConfigSettings(sfd.FileName, "All")
            End If
        End Using


    End Sub
    ''' <summary>
    ''' Saves controls under root (the whole form by default) as Name=value lines, sorted
    ''' case-insensitively, with __type__ placed first so GetConfigType finds it on the first line.
    ''' Batch list lines are appended after the sort, so they always come last in the file.
    ''' </summary>
    Private Sub SaveConfigSettings(filePath As String, configType As String, Optional root As Control.ControlCollection = Nothing)
        Dim lines As New List(Of String)
        SaveControls(If(root, Me.Controls), lines)
        lines.Sort(StringComparer.OrdinalIgnoreCase)
        lines.Insert(0, $"__type__={configType}")

        For Each item As ListViewItem In lvBatchImports.Items
            If TypeOf item.Tag Is FolderImportEntry Then
                Dim entry = CType(item.Tag, FolderImportEntry)
                ' Six |-separated fields: text, image key, target id, type, name, and the source
                ' folders joined with "/". Escape turns any "|" in a value into "\p", so the split
                ' on load stays aligned.
                Dim fields = New List(Of String) From {
        Escape(item.Text),
        Escape(item.ImageKey),
        Escape(entry.TargetId),
        Escape(entry.TargetType),
        Escape(entry.TargetName),
        String.Join("/", entry.SourceDirs.Select(Function(d) Escape(d)))
    }
                lines.Add("__folderbatch__=" & String.Join("|", fields))
            Else
                ' A config-file batch entry stores its path (Tag) and then its display text.
                lines.Add("__filebatch__=" & Escape(item.Tag?.ToString()) & "|" & Escape(item.Text))
            End If
        Next

        File.WriteAllLines(filePath, lines)
    End Sub
    ''' <summary>
    ''' Walks the control tree depth-first. A control's own value is written before its children,
    ''' and children are walked even when the parent type is not saved, so controls inside panels
    ''' and tabs are found. Unnamed and excluded controls are skipped; labels and list views are
    ''' saved only when whitelisted.
    ''' </summary>
    Private Sub SaveControls(ctrls As Control.ControlCollection, lines As List(Of String))
        For Each ctrl As Control In ctrls
            If String.IsNullOrEmpty(ctrl.Name) OrElse ExcludedControls.Contains(ctrl.Name) Then
                ' skip
            ElseIf TypeOf ctrl Is TextBox Then
                lines.Add($"{ctrl.Name}={CType(ctrl, TextBox).Text}")
            ElseIf TypeOf ctrl Is CheckBox Then
                ' Boolean values are written as "True" or "False", which Boolean.TryParse reads
                ' back in ApplyControls.
                lines.Add($"{ctrl.Name}={CType(ctrl, CheckBox).Checked}")
            ElseIf TypeOf ctrl Is RadioButton Then
                lines.Add($"{ctrl.Name}={CType(ctrl, RadioButton).Checked}")
            ElseIf TypeOf ctrl Is ComboBox Then
                lines.Add($"{ctrl.Name}={CType(ctrl, ComboBox).Text}")
            ElseIf TypeOf ctrl Is Label AndAlso IncludedLabels.Contains(ctrl.Name) Then
                lines.Add($"{ctrl.Name}={CType(ctrl, Label).Text}")
            ElseIf TypeOf ctrl Is ListView AndAlso IncludedListViews.Contains(ctrl.Name) Then
                lines.Add($"{ctrl.Name}={SerializeListView(CType(ctrl, ListView))}")
            End If
            If ctrl.HasChildren Then SaveControls(ctrl.Controls, lines)
        Next
    End Sub
    Private Sub OpenConfigurationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenConfigurationToolStripMenuItem.Click
        ' Master
        Using ofd As New OpenFileDialog()
            ofd.Filter = "Config files (*.cfg)|*.cfg|All files (*.*)|*.*"
            ofd.DefaultExt = "cfg"
            ofd.Title = "Open Settings"

            If ofd.ShowDialog() = DialogResult.OK Then
                LoadConfigSettings(ofd.FileName)
            End If
        End Using


    End Sub
    ''' <summary>
    ''' Builds a name-to-value map from every line with "=" after its first character. The split is
    ''' at the first "=", so values may contain "=". Lines without one, or starting with "=", are
    ''' ignored, and a later duplicate key overwrites an earlier one.
    ''' </summary>
    Private Sub LoadConfigSettings(filePath As String)
        If Not File.Exists(filePath) Then Exit Sub
        Dim map As New Dictionary(Of String, String)
        Dim sett = File.ReadAllLines(filePath)
        For Each line In sett
            Dim idx = line.IndexOf("="c)
            If idx > 0 Then map(line.Substring(0, idx)) = line.Substring(idx + 1)
        Next
        ' Values apply to any matching control on the whole form, so a tab-only config changes
        ' just the controls it contains.
        ApplyControls(Me.Controls, map)
        ' A file without a __type__ line is treated as a master "All" config.
        Dim cfgType As String = If(map.ContainsKey("__type__"), map("__type__"), "All")
        ' Only load batch entries for master configs
        If cfgType.Equals("All", StringComparison.OrdinalIgnoreCase) Then
            ' The batch list is replaced only by master configs. Loading a CSV or ZIP config
            ' leaves the current batch list untouched.
            lvBatchImports.Items.Clear()
            For Each line In sett
                If line.StartsWith("__folderbatch__=") Then
                    Dim parts = line.Substring("__folderbatch__=".Length).Split("|"c)
                    ' Lines with fewer than six fields are skipped rather than half-built.
                    If parts.Length < 6 Then Continue For
                    Dim entry As New FolderImportEntry With {
    .TargetId = Unescape(parts(2)),
    .TargetType = Unescape(parts(3)),
    .TargetName = Unescape(parts(4)),
    .SourceDirs = parts(5).Split("/"c).Where(Function(s) s <> "").Select(Function(s) Unescape(s)).ToList()
}
                    Dim lvItem = lvBatchImports.Items.Add(Unescape(parts(0)))
                    lvItem.Tag = entry
                    lvItem.ImageKey = Unescape(parts(1))
                    lvItem.ToolTipText = entry.TargetName & vbCrLf & String.Join(vbCrLf, entry.SourceDirs)
                ElseIf line.StartsWith("__filebatch__=") Then
                    Dim parts = line.Substring("__filebatch__=".Length).Split("|"c)
                    If parts.Length < 2 Then Continue For
                    Dim lvItem = lvBatchImports.Items.Add(Unescape(parts(1)))
                    ' The Tag holds the config file path as a string, which
                    ' btnBatchImportNow_Click reads back as cfgPath.
                    lvItem.Tag = Unescape(parts(0))
                    lvItem.ToolTipText = Unescape(parts(0))
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Assigning values raises the controls' own change handlers. For example, restoring
    ''' chkAttachments to True runs chkAttachments_CheckedChanged, which clears chkExportNRLs. A
    ''' checkbox value that does not parse leaves the control as it was.
    ''' </summary>
    Private Sub ApplyControls(ctrls As Control.ControlCollection, map As Dictionary(Of String, String))
        For Each ctrl As Control In ctrls
            If map.ContainsKey(ctrl.Name) Then
                Dim val = map(ctrl.Name)
                If TypeOf ctrl Is TextBox Then
                    CType(ctrl, TextBox).Text = val
                ElseIf TypeOf ctrl Is CheckBox Then
                    Dim b As Boolean
                    If Boolean.TryParse(val, b) Then CType(ctrl, CheckBox).Checked = b
                ElseIf TypeOf ctrl Is RadioButton Then
                    Dim b As Boolean
                    If Boolean.TryParse(val, b) Then CType(ctrl, RadioButton).Checked = b
                ElseIf TypeOf ctrl Is ComboBox Then
                    CType(ctrl, ComboBox).Text = val
                ElseIf TypeOf ctrl Is Label AndAlso IncludedLabels.Contains(ctrl.Name) Then
                    CType(ctrl, Label).Text = val
                ElseIf TypeOf ctrl Is ListView AndAlso IncludedListViews.Contains(ctrl.Name) Then
                    DeserializeListView(CType(ctrl, ListView), val)
                End If
            End If
            If ctrl.HasChildren Then ApplyControls(ctrl.Controls, map)
        Next
    End Sub
    ''' <summary>
    ''' Each row is checked flag | tag | image key | every subitem. SubItems(0) is the item's own
    ''' text, so it lands in field 3. A checked item "Name" with no tag, image key "x" and one extra
    ''' subitem "Y" gives "1||x|Name|Y". Rows are joined with ";", which Escape encodes as "\s"
    ''' inside fields.
    ''' </summary>
    Private Function SerializeListView(lv As ListView) As String
        Dim rows As New List(Of String)
        For Each item As ListViewItem In lv.Items
            Dim fields As New List(Of String)
            fields.Add(If(item.Checked, "1", "0"))
            ' Appending "" turns a missing tag into an empty string instead of Nothing before
            ' Escape.
            fields.Add(Escape(item.Tag?.ToString() & ""))
            fields.Add(Escape(item.ImageKey))
            For Each sub_item As ListViewItem.ListViewSubItem In item.SubItems
                fields.Add(Escape(sub_item.Text))
            Next
            rows.Add(String.Join("|", fields))
        Next
        Return String.Join(";", rows)
    End Function
    ''' <summary>
    ''' Replaces all items. Rows with fewer than four fields are skipped, because field 3 is needed
    ''' as the item text. BeginUpdate and EndUpdate stop the list from redrawing for each added row.
    ''' </summary>
    Private Sub DeserializeListView(lv As ListView, data As String)
        lv.BeginUpdate()
        lv.Items.Clear()
        For Each row In data.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim fields() As String = row.Split("|"c)
            If fields.Length < 4 Then Continue For
            Dim itm As New ListViewItem(Unescape(fields(3))) With {
    .Checked = (fields(0) = "1"),
    .Tag = If(Unescape(fields(1)) = "", Nothing, Unescape(fields(1))),
    .ImageKey = Unescape(fields(2))
}
            ' Fields from index 4 on become the extra subitems, matching their order in
            ' SerializeListView.
            For i = 4 To fields.Length - 1
                itm.SubItems.Add(Unescape(fields(i)))
            Next
            lv.Items.Add(itm)
        Next
        lv.EndUpdate()
    End Sub

    ''' <summary>
    ''' The backslash is doubled first so the backslashes added by the later replacements are not
    ''' doubled again. For example, "a|b\c" becomes "a\pb\\c".
    ''' </summary>
    Private Function Escape(s As String) As String
        Return s.Replace("\", "\\").Replace("|", "\p").Replace(";", "\s") _
      .Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function
    ''' <summary>
    ''' Reverses Escape in one left-to-right pass, so "a\pb\\c" gives back "a|b\c". An unknown
    ''' escape such as "\x" yields "x", and a lone trailing backslash is kept as is.
    ''' </summary>
    Private Function Unescape(s As String) As String
        Dim sb As New StringBuilder
        Dim i As Integer = 0
        While i < s.Length
            If s(i) = "\"c AndAlso i + 1 < s.Length Then
                Select Case s(i + 1)
                    Case "\"c : sb.Append("\")
                    Case "p"c : sb.Append("|")
                    Case "s"c : sb.Append(";")
                    Case "r"c : sb.Append(vbCr)
                    Case "n"c : sb.Append(vbLf)
                    Case Else : sb.Append(s(i + 1))
                End Select
                i += 2
            Else
                sb.Append(s(i))
                i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    Private Sub btnBatchImportsClear_Click(sender As Object, e As EventArgs) Handles btnBatchImportsClear.Click
        lvBatchImports.Items.Clear()
    End Sub
    ''' <summary>
    ''' Clears bolProcessing and makes sure the HKCU settings key exists before closing. Any
    ''' registry error is ignored so the form still closes.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Try
            bolProcessing = False
            Dim rkey As Microsoft.Win32.RegistryKey
            rkey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)
            If rkey Is Nothing Then
                rkey = My.Computer.Registry.CurrentUser.CreateSubKey(SOFTWARE_REG_ENTRY)
            End If
            rkey.Close()
        Catch ex As Exception
            'have an error but just fail silently
        End Try
        Me.Close()
    End Sub

    Private Sub SaveCSVImportSettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveCSVImportSettingsToolStripMenuItem.Click
        Using sfd As New SaveFileDialog()
            sfd.Filter = "Config files (*.cfg)|*.cfg|All files (*.*)|*.*"
            sfd.DefaultExt = "cfg"
            sfd.AddExtension = True
            sfd.Title = "Save CSV Import config"

            If sfd.ShowDialog() = DialogResult.OK Then
                ' Only controls on the CSV import tab are saved, typed "csvimport" so the batch
                ' runner and the open dialog recognise the file.
                SaveConfigSettings(sfd.FileName, "csvimport", tabImportCSV.Controls)
            End If
        End Using
    End Sub

    Private Sub SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Click
        Using sfd As New SaveFileDialog()
            sfd.Filter = "Config files (*.cfg)|*.cfg|All files (*.*)|*.*"
            sfd.DefaultExt = "cfg"
            sfd.AddExtension = True
            sfd.Title = "Save CSV Import config and add to batch import"

            If sfd.ShowDialog() = DialogResult.OK Then
                ' Save settings to the selected file path
                SaveConfigSettings(sfd.FileName, "csvimport", tabImportCSV.Controls)

                ' Add the config file to the batch imports list
                AddBatchImportEntry(sfd.FileName, "csv")

                'switch to the tab
                TabControl1.SelectedTab = tabBatchImports
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Adds a config file to the batch list with its full path as both text and Tag and imageName
    ''' as the icon key. It does nothing if an entry whose Tag matches the path case-insensitively
    ''' is already listed.
    ''' </summary>
    Private Sub AddBatchImportEntry(filePath As String, imagename As String)
        ' Add the config file to the batch imports list

        ' Skip duplicates
        For Each item As ListViewItem In lvBatchImports.Items
            If String.Equals(item.Tag?.ToString(), filePath, StringComparison.OrdinalIgnoreCase) Then
                Exit Sub
            End If
        Next

        Dim lvItem As ListViewItem

        lvItem = lvBatchImports.Items.Add(filePath)
        lvItem.Tag = filePath
        lvItem.ImageKey = imagename
        lvItem.ToolTipText = filePath
    End Sub

    Private Sub OpenCSVImportSettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenCSVImportSettingsToolStripMenuItem.Click
        Using ofd As New OpenFileDialog()
            ofd.Filter = "Config files (*.cfg)|*.cfg|All files (*.*)|*.*"
            ofd.DefaultExt = "cfg"
            ofd.Title = "Open CSV Import config"

            If ofd.ShowDialog() = DialogResult.OK Then
                ' Master "All" files are also accepted; loading one restores every control and the
                ' batch list, not just the CSV tab.
                Dim configType = GetConfigType(ofd.FileName)
                If configType <> "csvimport" AndAlso configType <> "All" Then
                    MessageBox.Show($"This file is a '{configType}' configuration, not a CSV Import configuration.",
            "Wrong configuration type", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
                LoadConfigSettings(ofd.FileName)
                TabControl1.SelectedTab = tabImportCSV
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Returns the value of the first __type__ line, or "All" when there is none. Files written by
    ''' SaveConfigSettings have it on the first line, so the scan stops at once.
    ''' </summary>
    Private Function GetConfigType(filePath As String) As String
        For Each line In File.ReadAllLines(filePath)
            If line.StartsWith("__type__=") Then Return line.Substring("__type__=".Length)
        Next
        Return "All"
    End Function

    Private Sub SaveZIPImportSettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveZIPImportSettingsToolStripMenuItem.Click
        Using sfd As New SaveFileDialog()
            sfd.Filter = "Config files (*.cfg)|*.cfg|All files (*.*)|*.*"
            sfd.DefaultExt = "cfg"
            sfd.AddExtension = True
            sfd.Title = "Save ZIP Import config"

            If sfd.ShowDialog() = DialogResult.OK Then
                SaveConfigSettings(sfd.FileName, "zipimport", TabImportFromZIP.Controls)
            End If
        End Using
    End Sub

    Private Sub OpenZIPImportSettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenZIPImportSettingsToolStripMenuItem.Click
        Using ofd As New OpenFileDialog()
            ofd.Filter = "Config files (*.cfg)|*.cfg|All files (*.*)|*.*"
            ofd.DefaultExt = "cfg"
            ofd.Title = "Open ZIP Import config"

            If ofd.ShowDialog() = DialogResult.OK Then
                Dim configType = GetConfigType(ofd.FileName)
                If configType <> "zipimport" AndAlso configType <> "All" Then
                    MessageBox.Show($"This file is a '{configType}' configuration, not a ZIP Import configuration.",
            "Wrong configuration type", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
                LoadConfigSettings(ofd.FileName)
                ' The ZIP path comes from the restored text box, and the folder tree is rebuilt so
                ' it matches the reloaded archive.
                szArchivePath = txtZipFile.Text
                FillTreeView(tvZIPFolders)
                TabControl1.SelectedTab = TabImportFromZIP
            End If
        End Using
    End Sub

    ''' <summary>
    ''' A red server status label is treated as "not connected". Entries run in list order, and
    ''' bolBatchAbort is checked before and after each one so a stop request takes effect between
    ''' entries, not during one.
    ''' </summary>
    Private Sub btnBatchImportNow_Click(sender As Object, e As EventArgs) Handles btnBatchImportNow.Click
        If lvBatchImports.Items.Count = 0 Then
            MessageBox.Show("There are no batch imports in the list to run")
            Exit Sub
        End If
        If tsslServer.ForeColor = Color.Red Then
            MessageBox.Show("Please connect to an iManage system first")
            Exit Sub
        End If
        lvProgress.Items.Clear()
        TabControl1.SelectedTab = tabProgress

        bolBatchAbort = False

        For Each itm As ListViewItem In lvBatchImports.Items
            If bolBatchAbort Then Exit For

            Dim displayitem As ListViewItem = lvProgress.Items.Add("Running batch entry: " & itm.Text)
            displayitem.ForeColor = Color.DarkBlue
            displayitem.EnsureVisible()

            ' ── Folder entry ────────────────────────────────────────────────────────
            If TypeOf itm.Tag Is FolderImportEntry Then
                ' Folder entries carry all their settings in the Tag and run without loading any
                ' config file.
                RunBatchFolderImport(CType(itm.Tag, FolderImportEntry))
                Continue For
            End If

            ' ── Config-file entry ────────────────────────────────────────────────────
            Dim cfgPath As String = itm.Tag?.ToString()
            If String.IsNullOrEmpty(cfgPath) OrElse Not File.Exists(cfgPath) Then
                WriteLog(bolLog, "Batch import skipped, file not found: " & cfgPath)
                Continue For
            End If

            ' Determine config type before loading
            Dim cfgType As String = GetConfigType(cfgPath)
            ' Only CSV and ZIP import files are loaded. Other types end in the skip branches
            ' below and are only logged.
            If cfgType.ToLower() = "csvimport" OrElse cfgType.ToLower() = "zipimport" Then
                ' Loading writes the config's values into the live controls, which the import then
                ' reads. Those values stay in place after the run, and later entries overwrite
                ' them. Other types are not loaded, so they cannot change the form.
                LoadConfigSettings(cfgPath)
            End If

            Select Case cfgType.ToLower()
                Case "csvimport"
                    ' CSVImport() reads the already-loaded UI state (fields set by LoadConfigSettings above)
                    WriteLog(bolLog, "======== Running batch CSV import: " & cfgPath & " ========")
                    CSVImport(False)

                Case "zipimport"
                    WriteLog(bolLog, "======== Running batch ZIP import: " & cfgPath & " ========")
                    RunBatchZipImport()

                Case "all"
                    ' This should not normally occur for a batch entry, but guard against it
                    WriteLog(bolLog, "Batch import skipped, 'All' config is ambiguous for batch: " & cfgPath)

                Case Else
                    WriteLog(bolLog, "Batch import skipped, unsupported config type '" & cfgType & "': " & cfgPath)

            End Select

            ' Lets the form process pending messages between entries, such as progress updates or
            ' an abort click that sets bolBatchAbort.
            Application.DoEvents()
            If bolBatchAbort Then Exit For
        Next

        WriteLog(bolLog, "Batch import run finished")
    End Sub

End Class
