' Saves the form's control values to key=value text files and restores them, and runs a list of
' saved imports in sequence. SaveConfigSettings walks a control tree through SaveControls, sorts
' the lines, puts a __type__ marker first and appends the batch list entries. LoadConfigSettings
' parses a file into a name map, pushes the values back through ApplyControls, and rebuilds the
' batch list only for "All" files. The per-tab handlers save from a single tab and check __type__
' before loading. The batch runner loads each saved config into the same shared controls before
' starting its import, so each entry's settings overwrite the previous entry's. Escape and
' Unescape keep the | ; and \ delimiters and line breaks out of serialized values.
Option Compare Text
Imports iw8.Logging
Imports System.Drawing.Imaging, System.Runtime.InteropServices
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports System.Text
Imports System.Data.SqlClient
Imports System.IO


Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region "Global Variables"

#End Region

    ''' <summary>
    ''' Drops a tab and the characters that Windows forbids in file names as they are typed. Setting
    ''' Handled discards the keystroke, and every other key passes through unchanged.
    ''' </summary>
    Private Sub txtExportFilenameFormat_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtExportFilenameFormat.KeyPress
        Select Case e.KeyChar
            Case ControlChars.Tab, """"c, "*"c, "/"c, ":"c, "<"c, ">"c, "?"c, "\"c, "|"c
                e.Handled = True
            Case Else
                Return
        End Select
    End Sub

    ''' <summary>
    ''' Keeps this box and chkExportNRLs mutually exclusive. Unchecking does nothing. Clearing the
    ''' other box fires its handler, but that handler only acts on a check, so the two handlers
    ''' don't loop.
    ''' </summary>
    Private Sub chkAttachments_CheckedChanged(sender As Object, e As EventArgs) Handles chkAttachments.CheckedChanged
        If chkAttachments.Checked Then
            chkExportNRLs.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Mirror of chkAttachments_CheckedChanged. Checking this box clears the attachments box, and
    ''' unchecking it leaves the other box alone.
    ''' </summary>
    Private Sub chkExportNRLs_CheckedChanged(sender As Object, e As EventArgs) Handles chkExportNRLs.CheckedChanged
        If chkExportNRLs.Checked Then
            chkAttachments.Checked = False
        End If
    End Sub


    ''' <summary>
    ''' Saves the whole form with type "All". That is the only type whose batch entries are read
    ''' back on load.
    ''' </summary>
    Private Sub SaveConfigurationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveConfigurationToolStripMenuItem.Click
        Using dlg As New SaveFileDialog()
            dlg.Filter = "Config files (*.cfg)|*.cfg|All files (*.*)|*.*"
            dlg.DefaultExt = "cfg"
            dlg.AddExtension = True
            dlg.Title = "Save Settings"

            If dlg.ShowDialog() = DialogResult.OK Then
                SaveConfigSettings(dlg.FileName, "All")
            End If
        End Using
    End Sub
    ''' <summary>
    ''' When root is Nothing, the whole form's control tree is saved. Control lines are sorted
    ''' before __type__ is inserted at index 0 and before the batch lines are appended, so the type
    ''' line always stays first and batch lines keep list order. Example: "txtA=1" and "chkB=True"
    ''' sort to chkB, then txtA, and "__type__=csvimport" is placed above them. Batch lines are
    ''' written for every config type, but LoadConfigSettings only reads them back for "All".
    ''' </summary>
    Private Sub SaveConfigSettings(filePath As String, configType As String, Optional root As Control.ControlCollection = Nothing)
        Dim lines As New List(Of String)
        ' Only save properties of controls
        SaveControls(If(root Is Nothing, Me.Controls, root), lines)

        ' Sort properties by name for consistent output
        lines.Sort(StringComparer.OrdinalIgnoreCase)
        ' Add config type metadata at the top of the file
        lines.Insert(0, $"__type__={configType}")

        ' Save lvBatchImports content
        ' Each batch import entry is a file path or a FolderImportEntry object stored in the Tag property,
        ' serialized as "__filebatch__=importfilename|text" or "__folderbatch__=serialisedFolderImport".
        ' These batch import entries wil be used to run batch imports without prompting the user for the type of import to run.
        For Each item As ListViewItem In lvBatchImports.Items
            ' A folder entry writes six |-separated fields in the order text, image key, target
            ' id, target type, target name and source dirs, with the dirs joined by "/".
            ' LoadConfigSettings reads parts(0) to parts(5) in exactly this order.
            If TypeOf item.Tag Is FolderImportEntry Then
                Dim e = CType(item.Tag, FolderImportEntry)
                Dim parts As New List(Of String) From {
                    Escape(item.Text),
                    Escape(item.ImageKey),
                    Escape(e.TargetId),
                    Escape(e.TargetType),
                    Escape(e.TargetName),
                    String.Join("/", e.SourceDirs.Select(Function(d) Escape(d)))
                }
                lines.Add("__folderbatch__=" & String.Join("|", parts))
            Else
                ' A file entry stores the config path held in Tag first and the display text
                ' second, matching parts(0) and parts(1) on load.
                lines.Add("__filebatch__=" & Escape(item.Tag?.ToString()) & "|" & Escape(item.Text))
            End If
        Next

        ' WriteAllLines replaces any existing file at the chosen path.
        System.IO.File.WriteAllLines(filePath, lines)
    End Sub

    ''' <summary>
    ''' The name and exclusion tests apply only to the control itself. Children of an excluded or
    ''' unnamed container are still visited through the recursion below. Each control matches only
    ''' the first type test that fits, and labels and list views are saved only when they appear in
    ''' their include lists. Check and radio states are written as True or False, which
    ''' Boolean.TryParse reads back on load.
    ''' </summary>
    Private Sub SaveControls(ctrls As Control.ControlCollection, lines As List(Of String))
        For Each ctrl As Control In ctrls
            If Not String.IsNullOrEmpty(ctrl.Name) AndAlso Not ExcludedControls.Contains(ctrl.Name) Then

                ' For text boxes save the text
                If TypeOf ctrl Is TextBox Then
                    lines.Add($"{ctrl.Name}={CType(ctrl, TextBox).Text}")

                    ' For check and radio boxes save the state (checked or not)
                ElseIf TypeOf ctrl Is CheckBox Then
                    lines.Add($"{ctrl.Name}={CType(ctrl, CheckBox).Checked}")
                ElseIf TypeOf ctrl Is RadioButton Then
                    lines.Add($"{ctrl.Name}={CType(ctrl, RadioButton).Checked}")

                    ' For combo boxes save the text
                ElseIf TypeOf ctrl Is ComboBox Then
                    lines.Add($"{ctrl.Name}={CType(ctrl, ComboBox).Text}")

                    ' Add lists and labels
                ElseIf TypeOf ctrl Is Label AndAlso IncludedLabels.Contains(ctrl.Name) Then
                    lines.Add($"{ctrl.Name}={CType(ctrl, Label).Text}")
                ElseIf TypeOf ctrl Is ListView AndAlso IncludedListViews.Contains(ctrl.Name) Then
                    lines.Add($"{ctrl.Name}={SerializeListView(CType(ctrl, ListView))}")
                End If
            End If

            ' Nested controls inside tab pages, group boxes and similar containers are written as
            ' flat name=value lines. The load side keys its map by name, so a name repeated
            ' anywhere in the tree would restore one value into both controls.
            If ctrl.HasChildren Then
                SaveControls(ctrl.Controls, lines)
            End If
        Next
    End Sub

    Private Sub OpenConfigurationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenConfigurationToolStripMenuItem.Click
        Using dlg As New OpenFileDialog()
            dlg.Filter = "Config files (*.cfg)|*.cfg|All files (*.*)|*.*"
            dlg.DefaultExt = "cfg"
            dlg.Title = "Open Settings"

            If dlg.ShowDialog() = DialogResult.OK Then
                LoadConfigSettings(dlg.FileName)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns silently if the file is missing. Each line is split at its first "=", so values may
    ''' themselves contain "=". Lines with no "=" or starting with "=" are ignored, and a later
    ''' duplicate key overwrites an earlier one. Example: "txtPath=C:\a=b" gives key txtPath and
    ''' value "C:\a=b". The __type__ and batch lines also enter the map, but no control carries
    ''' those names.
    ''' </summary>
    Private Sub LoadConfigSettings(filePath As String)
        If Not System.IO.File.Exists(filePath) Then Exit Sub

        Dim map As New Dictionary(Of String, String)
        Dim lines() As String = System.IO.File.ReadAllLines(filePath)
        For Each line As String In lines
            Dim idx As Integer = line.IndexOf("="c)
            If idx > 0 Then
                map(line.Substring(0, idx)) = line.Substring(idx + 1)
            End If
        Next

        ' Apply the saved settings to controls
        ApplyControls(Me.Controls, map)

        ' Fill the batch import list only if this is a generic config file, usually meaning it was saved from the top level menu
        Dim cfgType As String = If(map.ContainsKey("__type__"), map("__type__"), "All")
        ' Only "All" files, or files with no __type__ line, clear and rebuild the batch list. The
        ' batch runner calls this method for csvimport and zipimport files while it is iterating
        ' lvBatchImports, so those loads leave the list untouched.
        If cfgType.Equals("All", StringComparison.OrdinalIgnoreCase) Then
            lvBatchImports.Items.Clear()
            ' Rescans the raw lines instead of the map, because every batch line shares the same
            ' key and the map keeps only the last one.
            For Each line As String In lines
                Dim fileImportEntry As ListViewItem
                If line.StartsWith("__folderbatch__=") Then
                    Dim parts = line.Substring("__folderbatch__=".Length).Split("|"c)
                    ' Lines with fewer than six fields are skipped. Empty pieces are dropped from
                    ' the dir split, so an entry saved with no dirs yields an empty list, which
                    ' RunBatchFolderImport then rejects.
                    If parts.Length >= 6 Then
                        fileImportEntry = lvBatchImports.Items.Add(Unescape(parts(0)))
                        fileImportEntry.Tag = New FolderImportEntry() With {
                            .TargetId = Unescape(parts(2)),
                            .TargetType = Unescape(parts(3)),
                            .TargetName = Unescape(parts(4)),
                            .SourceDirs = parts(5).Split("/"c).Where(Function(s) s <> "").Select(Function(s) Unescape(s)).ToList()
                        }
                        fileImportEntry.ImageKey = Unescape(parts(1))
                        fileImportEntry.ToolTipText = CType(fileImportEntry.Tag, FolderImportEntry).TargetName & vbNewLine &
                            String.Join(vbNewLine, CType(fileImportEntry.Tag, FolderImportEntry).SourceDirs)
                    End If
                ElseIf line.StartsWith("__filebatch__=") Then
                    Dim parts = line.Substring("__filebatch__=".Length).Split("|"c)
                    ' parts(0) is the config path, used as both Tag and tooltip. parts(1) is the
                    ' display text.
                    If parts.Length >= 2 Then
                        fileImportEntry = lvBatchImports.Items.Add(Unescape(parts(1)))
                        fileImportEntry.Tag = Unescape(parts(0))
                        fileImportEntry.ToolTipText = Unescape(parts(0))
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Controls with no entry in the map keep their current values. Values that are not True or
    ''' False are ignored for check and radio boxes. Setting Checked fires CheckedChanged, so for
    ''' chkAttachments and chkExportNRLs the one applied later in tree order wins if both were saved
    ''' as True.
    ''' </summary>
    Private Sub ApplyControls(ctrls As Control.ControlCollection, map As Dictionary(Of String, String))
        For Each ctrl As Control In ctrls
            ' Set the property to the control itself if it exists in the map
            If map.ContainsKey(ctrl.Name) Then
                Dim val As String = map(ctrl.Name)

                ' Set textbox content
                If TypeOf ctrl Is TextBox Then
                    CType(ctrl, TextBox).Text = val

                    ' Set check and radio boxes content
                ElseIf TypeOf ctrl Is CheckBox Then
                    Dim b As Boolean
                    If Boolean.TryParse(val, b) Then
                        CType(ctrl, CheckBox).Checked = b
                    End If
                ElseIf TypeOf ctrl Is RadioButton Then
                    Dim b As Boolean
                    If Boolean.TryParse(val, b) Then
                        CType(ctrl, RadioButton).Checked = b
                    End If

                    ' Set combobox content
                ElseIf TypeOf ctrl Is ComboBox Then
                    CType(ctrl, ComboBox).Text = val

                    ' Set list and label content
                ElseIf TypeOf ctrl Is Label AndAlso IncludedLabels.Contains(ctrl.Name) Then
                    CType(ctrl, Label).Text = val
                ElseIf TypeOf ctrl Is ListView AndAlso IncludedListViews.Contains(ctrl.Name) Then
                    DeserializeListView(CType(ctrl, ListView), val)
                End If
            End If

            ' Every control may contain other controls, so recurse and check the properties of child controls
            If ctrl.HasChildren Then
                ApplyControls(ctrl.Controls, map)
            End If
        Next
    End Sub

    ' Row format: Checked|Tag|Imagekey|Text|SubItem1|SubItem2|...
    ' Use | as separator, escaping it
    ' Use ; as row separator, escaping it
    Private Function SerializeListView(lv As ListView) As String
        ' SubItems includes the item's own text at index 0, so the subitem loop emits the Text
        ' column after the image key. Example: a checked item with no tag, image "zip", text "a;b"
        ' and one extra subitem "c" gives "1||zip|a\sb|c".
        Dim itemStrings As New List(Of String)
        For Each itm As ListViewItem In lv.Items
            Dim parts As New List(Of String)
            parts.Add(If(itm.Checked, "1", "0"))
            parts.Add(Escape(If(itm.Tag?.ToString(), "")))
            parts.Add(Escape(itm.ImageKey))
            For Each subItem As ListViewItem.ListViewSubItem In itm.SubItems
                parts.Add(Escape(subItem.Text))
            Next
            itemStrings.Add(String.Join("|", parts))
        Next
        Return String.Join(";", itemStrings)
    End Function

    ''' <summary>
    ''' Rows with fewer than four columns are skipped. Column 3 becomes the item text and columns 4
    ''' onward become extra subitems. Splitting on raw ; and | is reliable because Escape turns
    ''' those characters inside values into \s and \p. BeginUpdate and EndUpdate suppress repainting
    ''' while the list is refilled.
    ''' </summary>
    Private Sub DeserializeListView(lv As ListView, data As String)
        lv.BeginUpdate()
        lv.Items.Clear()
        Dim rows() As String = data.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        For Each row As String In rows
            Dim cols() As String = row.Split("|"c)
            If cols.Length < 4 Then Continue For

            Dim itm As New ListViewItem(Unescape(cols(3)))
            itm.Checked = (cols(0) = "1")

            Dim tag As String = Unescape(cols(1))
            ' An empty tag is stored as Nothing, matching the empty string that SerializeListView
            ' writes for a missing Tag.
            itm.Tag = If(tag.Length = 0, Nothing, tag)

            itm.ImageKey = Unescape(cols(2))
            For i As Integer = 4 To cols.Length - 1
                itm.SubItems.Add(Unescape(cols(i)))
            Next
            lv.Items.Add(itm)
        Next
        lv.EndUpdate()
    End Sub

    ' Escaping / unescaping to handle delimiters in text
    Private Function Escape(s As String) As String
        ' Backslash must be doubled first. Otherwise the backslashes introduced by the later
        ' replacements would be doubled as well and would not unescape correctly. Example: "a|b"
        ' becomes "a\pb", and a literal "\p" becomes "\\p".
        Return s.Replace("\", "\\").Replace("|", "\p").Replace(";", "\s").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function
    ''' <summary>
    ''' Scans the string two characters at a time at each backslash. An unknown escape yields the
    ''' following character itself, and a lone backslash at the very end is copied as is. Example:
    ''' "\\p" appends "\" for the pair, then "p", giving "\p" back.
    ''' </summary>
    Private Function Unescape(s As String) As String
        Dim sb As New StringBuilder()
        Dim i As Integer = 0
        While i < s.Length
            If s(i) = "\"c AndAlso i + 1 < s.Length Then
                Select Case s(i + 1)
                    Case "\"c : sb.Append("\"c)
                    Case "p"c : sb.Append("|"c)
                    Case "s"c : sb.Append(";"c)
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
#Region "Batch import tab"
    Private Sub btnBatchImportsClear_Click(sender As Object, e As EventArgs) Handles btnBatchImportsClear.Click
        Me.lvBatchImports.Items.Clear()
    End Sub

#End Region

    ''' <summary>
    ''' Clears bolProcessing so that a running folder import loop stops at its next check. The
    ''' settings registry key is opened, or created if absent, under the current user and then
    ''' closed. Any registry error is swallowed so that Logout and Close still run.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Try
            bolProcessing = False
            Dim key As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)

            If key Is Nothing Then
                key = My.Computer.Registry.CurrentUser.CreateSubKey(SOFTWARE_REG_ENTRY)
            End If
            key.Close()
        Catch ex As Exception
            'Do nothing.
        End Try
        Logout()
        Close()
    End Sub

#Region "Import from CSV tab"

    Private Sub SaveCSVImportSettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveCSVImportSettingsToolStripMenuItem.Click
        Using dlg As New SaveFileDialog()
            dlg.Filter = "Config files (*.cfg)|*.cfg|All files (*.*)|*.*"
            dlg.DefaultExt = "cfg"
            dlg.AddExtension = True
            dlg.Title = "Save CSV Import config"

            If dlg.ShowDialog() = DialogResult.OK Then
                ' Only the CSV tab's controls are saved, tagged with type csvimport.
                SaveConfigSettings(dlg.FileName, "csvimport", Me.tabImportCSV.Controls)
            End If
        End Using
    End Sub
    Private Sub SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Click
        Using dlg As New SaveFileDialog()
            dlg.Filter = "Config files (*.cfg)|*.cfg|All files (*.*)|*.*"
            dlg.DefaultExt = "cfg"
            dlg.AddExtension = True
            dlg.Title = "Save CSV Import config and add to batch import"

            If dlg.ShowDialog() = DialogResult.OK Then
                SaveConfigSettings(dlg.FileName, "csvimport", Me.tabImportCSV.Controls)
                ' Adds the path to the batch list with the "csv" image key, unless the list
                ' already holds it.
                AddBatchImportEntry(dlg.FileName, "csv")
                TabControl1.SelectedTab = tabBatchImports
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The duplicate check compares each item's Tag string with the path, ignoring case. A new item
    ''' uses the path as its text, Tag and tooltip.
    ''' </summary>
    Private Sub AddBatchImportEntry(filePath As String, imagename As String)
        For Each itm As ListViewItem In lvBatchImports.Items
            If String.Equals(itm.Tag?.ToString(), filePath, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If
        Next
        Dim li As ListViewItem = lvBatchImports.Items.Add(filePath)
        li.Tag = filePath
        li.ImageKey = imagename
        li.ToolTipText = filePath
    End Sub

    Private Sub OpenCSVImportSettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenCSVImportSettingsToolStripMenuItem.Click
        Using dlg As New OpenFileDialog()
            dlg.Filter = "Config files (*.cfg)|*.cfg|All files (*.*)|*.*"
            dlg.DefaultExt = "cfg"
            dlg.Title = "Open CSV Import config"

            If dlg.ShowDialog() = DialogResult.OK Then

                ' Check config type
                Dim cfgType As String = GetConfigType(dlg.FileName)
                ' Option Compare Text makes these <> comparisons case-insensitive, so "CSVImport"
                ' is accepted. A file with no __type__ line counts as "All" and is accepted too,
                ' and loading it restores every control and replaces the batch list.
                If cfgType <> "csvimport" AndAlso cfgType <> "All" Then
                    MessageBox.Show($"This file is a '{cfgType}' configuration, not a CSV Import configuration.",
                            "Wrong configuration type", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
                LoadConfigSettings(dlg.FileName)
                ' Focus correct tab so that user knows what type of config has been imported
                TabControl1.SelectedTab = tabImportCSV
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Reads the whole file and returns the value of the first line that starts with __type__=.
    ''' This prefix test is case-sensitive. ReadAllLines throws if the file does not exist.
    ''' </summary>
    Private Function GetConfigType(filePath As String) As String
        Dim lines As String() = System.IO.File.ReadAllLines(filePath)
        For Each line As String In lines
            If line.StartsWith("__type__=") Then
                Return line.Substring("__type__=".Length)
            End If
        Next
        Return "All" ' Default fallback if no type found
    End Function
#End Region

#Region "Import from ZIP file"

    Private Sub SaveZIPImportSettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveZIPImportSettingsToolStripMenuItem.Click
        Using dlg As New SaveFileDialog()
            dlg.Filter = "Config files (*.cfg)|*.cfg|All files (*.*)|*.*"
            dlg.DefaultExt = "cfg"
            dlg.AddExtension = True
            dlg.Title = "Save ZIP Import config"

            If dlg.ShowDialog() = DialogResult.OK Then
                ' Only the ZIP tab's controls are saved, tagged with type zipimport.
                SaveConfigSettings(dlg.FileName, "zipimport", Me.TabImportFromZIP.Controls)
            End If
        End Using
    End Sub

    Private Sub OpenZIPImportSettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenZIPImportSettingsToolStripMenuItem.Click
        Using dlg As New OpenFileDialog()
            dlg.Filter = "Config files (*.cfg)|*.cfg|All files (*.*)|*.*"
            dlg.DefaultExt = "cfg"
            dlg.Title = "Open ZIP Import config"

            If dlg.ShowDialog() = DialogResult.OK Then

                ' Check config type
                Dim cfgType As String = GetConfigType(dlg.FileName)
                If cfgType <> "zipimport" AndAlso cfgType <> "All" Then
                    MessageBox.Show($"This file is a '{cfgType}' configuration, not a ZIP Import configuration.",
                            "Wrong configuration type", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
                LoadConfigSettings(dlg.FileName)
                ' LoadConfigSettings only sets control text, so the archive path variable is
                ' refreshed from the restored text box and the folder tree is rebuilt from it.
                szArchivePath = Me.txtZipFile.Text
                FillTreeView(Me.tvZIPFolders)
                ' Focus correct tab so that user knows what type of config has been imported
                TabControl1.SelectedTab = TabImportFromZIP
            End If
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' The connection state is read from the status label's colour: red means not connected.
    ''' Progress rows are cleared once per run. Folder entries run straight from their Tag, using
    ''' whatever author and doc class the controls currently hold.
    ''' </summary>
    Private Sub btnBatchImportNow_Click(sender As Object, e As EventArgs) Handles btnBatchImportNow.Click
        If lvBatchImports.Items.Count = 0 Then
            MessageBox.Show("There are no batch imports in the list to run")
        Else
            If tsslServer.ForeColor = Color.Red Then
                MessageBox.Show("Please connect to an iManage system first")
            Else
                Me.lvProgress.Items.Clear()
                Me.TabControl1.SelectedTab = tabProgress
                bolBatchAbort = False
                For Each li As ListViewItem In lvBatchImports.Items
                    ' bolBatchAbort is reset above and checked both before and after each entry.
                    ' The check after each entry is what lets a stop request stop the run between
                    ' imports.
                    If bolBatchAbort Then
                        Exit For
                    Else
                        Dim itm As ListViewItem = lvProgress.Items.Add("Running batch entry: " & li.Text)
                        itm.ForeColor = Color.DarkBlue
                        itm.EnsureVisible()

                        If TypeOf li.Tag Is FolderImportEntry Then
                            RunBatchFolderImport(CType(li.Tag, FolderImportEntry))
                        Else
                            Dim fileName As String = li.Tag?.ToString()

                            ' Check file existence here for verbose logging
                            If String.IsNullOrEmpty(fileName) OrElse Not System.IO.File.Exists(fileName) Then
                                WriteLog(bolLog, "Batch import skipped, file not found: " & fileName)
                                Continue For
                            Else
                                Dim cfgType As String = GetConfigType(fileName)
                                ' Load the control settings only for the types run below
                                If cfgType.ToLower() = "csvimport" OrElse cfgType.ToLower() = "zipimport" Then
                                    LoadConfigSettings(fileName)
                                End If
                                Select Case cfgType.ToLower()
                                    Case "csvimport"
                                        WriteLog(bolLog, "======== Running batch CSV import: " & fileName & " ========")
                                        CSVImport(False)
                                    Case "zipimport"
                                        WriteLog(bolLog, "======== Running batch ZIP import: " & fileName & " ========")
                                        RunBatchZipImport()
                                    Case "all"
                                        WriteLog(bolLog, "Batch import skipped, 'All' config is ambiguous for batch: " & fileName)
                                    Case Else
                                        WriteLog(bolLog, "Batch import skipped, unsupported config type '" & cfgType & "': " & fileName)
                                End Select
                            End If
                        End If
                    End If
                    ' Processes pending UI messages so that an abort request and the progress rows
                    ' are handled between entries.
                    Application.DoEvents()
                    If bolBatchAbort Then
                        Exit For
                    End If
                Next
                WriteLog(bolLog, "Batch import run finished")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The author and doc class are checked against the library on each call, using the current
    ''' combo values. Those may come from whichever config was loaded last. Each check that fails
    ''' logs a red progress row and returns before any import starts.
    ''' </summary>
    Private Sub RunBatchFolderImport(entry As FolderImportEntry)
        If entry Is Nothing OrElse entry.TargetId = "" OrElse entry.SourceDirs Is Nothing OrElse entry.SourceDirs.Count = 0 Then
            Dim itm As ListViewItem = lvProgress.Items.Add("Folder import entry is missing target or source information")
            itm.ForeColor = Color.Red
            itm.EnsureVisible()
            WriteLog(bolLog, "Batch folder import skipped, missing target/source")
            Return
        End If
        If cbAuthor.Text = "" OrElse Not ValidateMetadata(False, "users", cbAuthor.Text, libraryid) Then
            Dim itm As ListViewItem = lvProgress.Items.Add("Batch folder import skipped, no valid author set")
            itm.ForeColor = Color.Red
            itm.EnsureVisible()
            WriteLog(bolLog, "Batch folder import skipped, no valid author")
            Return
        End If
        If cbDocClass.Text = "" OrElse Not ValidateMetadata(False, "classes", cbDocClass.Text, libraryid) Then
            Dim itm As ListViewItem = lvProgress.Items.Add("Batch folder import skipped, no valid doc class set")
            itm.ForeColor = Color.Red
            itm.EnsureVisible()
            WriteLog(bolLog, "Batch folder import skipped, no valid doc class")
            Return
        End If
        WriteLog(bolLog, "Importing folders into " & entry.TargetName)
        Dim li As ListViewItem = lvProgress.Items.Add("Importing folders into " & entry.TargetName)
        li.ForeColor = Color.DarkBlue
        li.EnsureVisible()
        ' Sums the second value returned by GetDirectoryStats for each existing source dir to size
        ' the progress bar. Math.Max keeps the maximum at least 1 when nothing is counted.
        Dim num = 0
        For Each d In entry.SourceDirs
            If Directory.Exists(d) Then
                num += GetDirectoryStats(d).Item2
            End If
        Next
        pbarImport.Maximum = Math.Max(1, num)
        pbarImport.Value = 0
        ' The shared totals are reset before the folders are imported, because the summary below
        ' reads them after the loop.
        totalimporteddocs = 0
        totalduplicatedocs = 0
        totalskippedimportededdocs = 0
        totalfailedimportededdocs = 0
        Dim sw As New System.Diagnostics.Stopwatch()
        sw.Start()
        ' Holds bolProcessing True during the loop. The Exit menu clears it, which, like
        ' bolBatchAbort, stops the run before the next source folder.
        bolProcessing = True
        For Each sourceFolder In entry.SourceDirs
            If bolBatchAbort OrElse Not bolProcessing Then
                Exit For
            End If
            If Not Directory.Exists(sourceFolder) Then
                Dim itm As ListViewItem = lvProgress.Items.Add("Source folder not found, skipped: " & sourceFolder)
                itm.ForeColor = Color.Red
                itm.EnsureVisible()
                WriteLog(bolLog, "Batch folder import, source not found: " & sourceFolder)
                Continue For
            End If
            Call ImportFolder(sourceFolder, entry.TargetId, entry.TargetType, entry.TargetName)
        Next
        bolProcessing = False
        sw.Stop()
        WriteLog(bolLog, "***************** Import Summary *****************")
        WriteLog(bolLog, "Number of docs imported: " & totalimporteddocs.ToString)
        WriteLog(bolLog, "Number of duplicate docs not imported: " & totalduplicatedocs.ToString)
        WriteLog(bolLog, "Number of skipped docs not imported: " & totalskippedimportededdocs.ToString)
        WriteLog(bolLog, "Number of failed imports: " & totalfailedimportededdocs.ToString)
        ' Elapsed milliseconds are converted to seconds and rounded to three places. Example:
        ' 12345 ms gives 12.345, and with 5 docs imported the average is 2.469. The average is
        ' only reported when at least one doc was imported.
        WriteLog(bolLog, "Time to import (s): " & Math.Round((sw.ElapsedMilliseconds / 1000), 3).ToString)
        If totalimporteddocs > 0 Then
            WriteLog(bolLog, "Average import time per doc (s): " & Math.Round((sw.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString)
        End If
        WriteLog(bolLog, "**************************************************")

        Dim itm2 As ListViewItem = lvProgress.Items.Add("***************** Import Summary *****************")
        itm2 = lvProgress.Items.Add("Number of docs imported: " & totalimporteddocs.ToString)
        itm2 = lvProgress.Items.Add("Number of duplicate docs not imported: " & totalduplicatedocs.ToString)
        itm2 = lvProgress.Items.Add("Number of skipped docs not imported: " & totalskippedimportededdocs.ToString)
        itm2 = lvProgress.Items.Add("Number of failed imports: " & totalfailedimportededdocs.ToString)
        If totalimporteddocs > 0 Then
            itm2 = lvProgress.Items.Add("Average import time per doc (s): " & Math.Round((sw.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString)
        End If
        ' itm2 holds the last row added, so this scrolls the progress list to the end of the
        ' summary.
        itm2.EnsureVisible()
    End Sub

    Private Sub SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Click
        Using dlg As New SaveFileDialog()
            dlg.Filter = "Config files (*.cfg)|*.cfg|All files (*.*)|*.*"
            dlg.DefaultExt = "cfg"
            dlg.AddExtension = True
            dlg.Title = "Save ZIP Import config and add to batch import"

            If dlg.ShowDialog() = DialogResult.OK Then
                ' Saves only the ZIP tab's controls as zipimport and adds the file to the batch
                ' list with the "zip" image key before the notice is shown.
                SaveConfigSettings(dlg.FileName, "zipimport", Me.TabImportFromZIP.Controls)
                AddBatchImportEntry(dlg.FileName, "zip")
                MessageBox.Show("This batch import will always import the whole ZIP file." & vbCrLf & vbCrLf &
                                "If you need to import only a selected part of the ZIP, do it as a manual import instead.",
                                "Batch ZIP Import", MessageBoxButtons.OK, MessageBoxIcon.Information)
                TabControl1.SelectedTab = tabBatchImports
            End If
        End Using
    End Sub

End Class
