' Runs and manages the form's batch import list. A folder entry is checked (target, source
' folders, author, doc class), its documents are counted for the progress bar, and each source
' folder is passed to ImportFolder before a summary is written to the log and to lvProgress. A ZIP
' entry reuses the manual ZIP import by filling tvZIPFolders and calling the "import from here"
' handler on the root node. The list can be reordered by dragging, which hands the item to the
' drop handler through _batchDragItem. Option Compare Text makes every string comparison and
' Select Case here case-insensitive.
Option Compare Text

Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    Private Sub RunBatchFolderImport(entry As FolderImportEntry)
        ' In VB a Nothing string compares equal to "", so a missing TargetId is caught here too.
        ' The method returns before the totals or the progress bar are touched.
        If entry Is Nothing _
            OrElse entry.TargetId = "" _
            OrElse entry.SourceDirs Is Nothing _
            OrElse entry.SourceDirs.Count = 0 Then

            Dim liMissingInfo As ListViewItem = lvProgress.Items.Add("Folder import entry is missing target or source information")
            liMissingInfo.ForeColor = Color.Red
            liMissingInfo.EnsureVisible()
            WriteLog(bolLog, "Batch folder import skipped, missing target/source")
            Exit Sub
        End If

        'make sure we have a valid author
        If cbAuthor.Text = "" OrElse Not ValidateMetadata(False, "users", cbAuthor.Text, libraryid) Then
            ' Reached when the author box is empty or ValidateMetadata rejects it against "users"
            ' for the current libraryid. Author is checked before doc class, so only the first
            ' problem found is reported.
            Dim lia As ListViewItem = lvProgress.Items.Add("Batch folder import skipped, no valid author set")
            lia.ForeColor = Color.Red
            lia.EnsureVisible()
            WriteLog(bolLog, "Batch folder import skipped, no valid author")
            Exit Sub
        End If

        'make sure we have a specific doc class selected
        If cbDocClass.Text = "" OrElse Not ValidateMetadata(False, "classes", cbDocClass.Text, libraryid) Then
            ' Same rule for the document class, checked against "classes".
            Dim [lib] As ListViewItem = lvProgress.Items.Add("Batch folder import skipped, no valid doc class set")
            [lib].ForeColor = Color.Red
            [lib].EnsureVisible()
            WriteLog(bolLog, "Batch folder import skipped, no valid doc class")
            Exit Sub
        End If

        WriteLog(bolLog, "Importing folders into " & entry.TargetName)
        Dim lif As ListViewItem = lvProgress.Items.Add("Importing folders into " & entry.TargetName)
        lif.ForeColor = Color.DarkBlue
        lif.EnsureVisible()

        ' sum up the number of docs across all available source folders
        Dim TotDataRows As Integer = 0
        For Each d As String In entry.SourceDirs
            ' Only folders that exist are counted, so a missing folder does not inflate the bar.
            ' For example, folders holding 120 and 30 docs give a Maximum of 150. If none exist,
            ' Math.Max keeps the Maximum at 1 so the bar still has a valid range.
            If Directory.Exists(d) Then TotDataRows += GetDirectoryStats(d).Item2
        Next
        pbarImport.Maximum = Math.Max(1, TotDataRows)
        pbarImport.Value = 0

        'reset totals
        totalimporteddocs = 0
        ' These shared counters are zeroed once per entry, not once per folder, so the summary
        ' below covers every source folder of this entry.
        totalduplicatedocs = 0
        totalskippedimportededdocs = 0
        totalfailedimportededdocs = 0

        ' The timer starts after the counting pass, so time spent on GetDirectoryStats is excluded
        ' from the import time and the per-doc average.
        Dim swImport As New Stopwatch
        swImport.Start()

        bolProcessing = True
        For Each SourceDir As String In entry.SourceDirs
            ' The abort flags are checked only between source folders. A folder that is already
            ' being imported is not stopped by this test.
            If bolBatchAbort OrElse Not bolProcessing Then Exit For ' Allow manual abort
            ' A folder can disappear after the counting pass. It is reported in red and the
            ' remaining folders still run.
            If Not Directory.Exists(SourceDir) Then
                Dim liMissing As ListViewItem = lvProgress.Items.Add("Source folder not found, skipped: " & SourceDir)
                liMissing.ForeColor = Color.Red
                liMissing.EnsureVisible()
                WriteLog(bolLog, "Batch folder import, source not found: " & SourceDir)
                Continue For
            End If
            ' Every source folder goes into the same target, using the entry's id, type and name.
            ImportFolder(SourceDir, entry.TargetId, entry.TargetType, entry.TargetName)
        Next
        ' Cleared after the loop, whether it finished or was aborted.
        bolProcessing = False

        swImport.Stop()

        WriteLog(bolLog, "***************** Import Summary *****************")
        WriteLog(bolLog, "Number of docs imported: " & totalimporteddocs.ToString)
        WriteLog(bolLog, "Number of duplicate docs not imported: " & totalduplicatedocs.ToString)
        WriteLog(bolLog, "Number of skipped docs not imported: " & totalskippedimportededdocs.ToString)
        WriteLog(bolLog, "Number of failed imports: " & totalfailedimportededdocs.ToString)
        ' For example, 12345 ms is logged as 12.345 s. With 50 docs imported, the average is 0.247
        ' s.
        WriteLog(bolLog, "Time to import (s): " & Math.Round((swImport.ElapsedMilliseconds / 1000), 3).ToString)
        ' Skipped when nothing was imported, which would otherwise divide by zero.
        If totalimporteddocs > 0 Then WriteLog(bolLog, "Average import time per doc (s): " & Math.Round((swImport.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString)
        WriteLog(bolLog, "**************************************************")

        ' li is reassigned to each new row, so the EnsureVisible at the end scrolls to the last
        ' summary line added.
        Dim li As ListViewItem = lvProgress.Items.Add("***************** Import Summary *****************")
        li = lvProgress.Items.Add("Number of docs imported: " & totalimporteddocs.ToString)
        li = lvProgress.Items.Add("Number of duplicate docs not imported: " & totalduplicatedocs.ToString)
        li = lvProgress.Items.Add("Number of skipped docs not imported: " & totalskippedimportededdocs.ToString)
        li = lvProgress.Items.Add("Number of failed imports: " & totalfailedimportededdocs.ToString)
        If totalimporteddocs > 0 Then li = lvProgress.Items.Add("Average import time per doc (s): " & Math.Round((swImport.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString)

        li.EnsureVisible()
    End Sub


    Private Sub SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Click
        ' The config is saved before the batch entry is added, so the entry always points at a
        ' file that exists. Cancelling the dialog changes nothing.
        Using sfd As New SaveFileDialog()
            sfd.Filter = "Config files (*.cfg)|*.cfg|All files (*.*)|*.*"
            sfd.DefaultExt = "cfg"
            sfd.AddExtension = True
            sfd.Title = "Save ZIP Import config and add to batch import"
            If sfd.ShowDialog() <> DialogResult.OK Then Exit Sub

            ' Only the controls on the ZIP tab are written, under the "zipimport" section.
            SaveConfigSettings(sfd.FileName, "zipimport", TabImportFromZIP.Controls)
            AddBatchImportEntry(sfd.FileName, "zip")

            MessageBox.Show("This batch import will always import the whole ZIP file." & vbCrLf & vbCrLf & "If you need to import only a selected part of the ZIP, do it as a manual import instead.", "Batch ZIP Import", MessageBoxButtons.OK, MessageBoxIcon.Information)
            TabControl1.SelectedTab = tabBatchImports
        End Using
    End Sub


    Private Sub RunBatchZipImport()
        ' The ZIP path and target id are read from the tab's text boxes, so they must hold this
        ' entry's values when the method runs.
        If String.IsNullOrEmpty(txtZipFile.Text) OrElse Not File.Exists(txtZipFile.Text) Then
            WriteLog(bolLog, "Batch ZIP import skipped, zip file not found: " & txtZipFile.Text)
            Dim liNoFile As ListViewItem = lvProgress.Items.Add("ZIP file not found: " & txtZipFile.Text)
            liNoFile.ForeColor = Color.Red
            liNoFile.EnsureVisible()
            Exit Sub
        End If

        ' Check whether there is an iManage target folder set for zip import
        If txtZipRootImportID.Text = "" Then
            WriteLog(bolLog, "Batch ZIP import skipped, no iManage target folder in config: " & txtZipFile.Text)
            Dim liNoTarget As ListViewItem = lvProgress.Items.Add("No iManage import location saved in this ZIP config")
            liNoTarget.ForeColor = Color.Red
            liNoTarget.EnsureVisible()
            Exit Sub
        End If

        ' The archive path is stored in the shared field before FillTreeView runs, because
        ' FillTreeView is given only the tree view to fill.
        szArchivePath = txtZipFile.Text
        ' Reuse the manual import path
        FillTreeView(tvZIPFolders)
        ' An empty tree is treated as an unreadable archive, such as one with a wrong password or
        ' no contents.
        If tvZIPFolders.Nodes.Count = 0 Then
            WriteLog(bolLog, "Batch ZIP import skipped, archive tree is empty (bad password or empty zip): " & txtZipFile.Text)
            Dim liBadZip As ListViewItem = lvProgress.Items.Add("Could not read ZIP contents (check password): " & txtZipFile.Text)
            liBadZip.ForeColor = Color.Red
            liBadZip.EnsureVisible()
            Exit Sub
        End If

        ' Selecting the root node and calling the manual handler with a Nothing sender imports the
        ' whole archive, as the message shown when saving warns.
        tvZIPFolders.SelectedNode = tvZIPFolders.Nodes(0)
        ImportFromHereToolStripMenuItem_Click(Nothing, EventArgs.Empty)
    End Sub

    Private Sub RemoveEntryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveEntryToolStripMenuItem.Click
        For Each item As ListViewItem In lvBatchImports.SelectedItems
            lvBatchImports.Items.Remove(item)
        Next
    End Sub

    ' Right-click on the list selects the item under the cursor so the context
    ' menu acts on it
    Private Sub lvBatchImports_MouseDown(sender As Object, e As MouseEventArgs) Handles lvBatchImports.MouseDown
        ' Selecting on right-click means the context menu's Remove acts on the row under the
        ' cursor.
        If e.Button = MouseButtons.Right Then
            Dim hit As ListViewItem = lvBatchImports.GetItemAt(e.X, e.Y)
            If hit IsNot Nothing Then
                hit.Selected = True
            End If
        End If
    End Sub

    Private Sub cmsBatchImport_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles cmsBatchImport.Opening
        ' Cancelling the menu when nothing is selected keeps Remove from running on an empty
        ' selection.
        If lvBatchImports.SelectedItems.Count = 0 Then e.Cancel = True
    End Sub

    ' Keeps the item being dragged so the drop handler can move it

    ' Drag & drop up or down the batch import list
    Private Sub lvBatchImports_ItemDrag(sender As Object, e As System.Windows.Forms.ItemDragEventArgs) Handles lvBatchImports.ItemDrag
        _batchDragItem = CType(e.Item, ListViewItem)
        ' DoDragDrop blocks until the drop ends, so DragDrop runs while the field is still set.
        ' Clearing it afterwards makes drags from outside this list find Nothing and be ignored.
        lvBatchImports.DoDragDrop(_batchDragItem, DragDropEffects.Move)
        _batchDragItem = Nothing
    End Sub

    Private Sub lvBatchImports_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles lvBatchImports.DragEnter
        e.Effect = DragDropEffects.Move
    End Sub

    Private Sub lvBatchImports_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles lvBatchImports.DragOver
        e.Effect = DragDropEffects.Move
    End Sub

    Private Sub lvBatchImports_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles lvBatchImports.DragDrop
        If _batchDragItem Is Nothing Then Exit Sub

        ' e.X and e.Y are screen coordinates and must be converted before hit-testing.
        Dim clientPos As Point = lvBatchImports.PointToClient(New Point(e.X, e.Y))
        Dim targetItem As ListViewItem = lvBatchImports.GetItemAt(clientPos.X, clientPos.Y)

        Dim newIndex As Integer
        If targetItem Is Nothing Then
            ' Dropped below the last row
            newIndex = lvBatchImports.Items.Count
        Else
            newIndex = targetItem.Index
            ' Insert after the drop target if dropped in its lower half
            Dim bounds As Rectangle = targetItem.GetBounds(ItemBoundsPortion.Entire)
            ' Dropping on the lower half of a row places the item after that row, and the upper
            ' half places it before.
            If clientPos.Y > bounds.Top + bounds.Height \ 2 Then newIndex += 1
        End If

        Dim oldIndex As Integer = _batchDragItem.Index
        ' Removing the item first shifts every later row up by one. For example, in a list of 5,
        ' dragging index 1 onto the lower half of index 3 gives 4, which becomes 3 here, so the
        ' item lands just after the row it was dropped on.
        If newIndex > oldIndex Then newIndex -= 1
        If newIndex < 0 Then newIndex = 0
        ' Clamping keeps Insert within range after the removal. For example, dragging index 0
        ' below the last of 5 rows gives 5, then 4, which stays 4.
        If newIndex > lvBatchImports.Items.Count - 1 Then newIndex = lvBatchImports.Items.Count - 1

        If newIndex <> oldIndex Then
            lvBatchImports.Items.Remove(_batchDragItem)
            lvBatchImports.Items.Insert(newIndex, _batchDragItem)
        End If
        _batchDragItem = Nothing
    End Sub

    Private Sub ImportFoldersAddToBatchImportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportFoldersAddToBatchImportToolStripMenuItem.Click
        If tvMyMatters.SelectedNode Is Nothing Then
            MessageBox.Show("Please select a Workspace, folder or tab to import into first")
            Exit Sub
        End If

        ' The node's image key is used as its kind. Option Compare Text makes the Case labels
        ' match regardless of letter case.
        Dim TargetType As String = tvMyMatters.SelectedNode.SelectedImageKey
        Select Case TargetType
            Case "workspace", "folder", "tab"
                ' Folder import is only possible if there is a specific location to import into
                ' Cannot import to cabinets, favorites or flat folders
            Case Else
                MessageBox.Show("Folder imports can only target a Workspace, folder or tab")
                Exit Sub
        End Select

        Dim srcDirs As New List(Of String)
        Using cfd As New Microsoft.WindowsAPICodePack.Dialogs.CommonOpenFileDialog()
            cfd.Title = "Select folders to import"
            cfd.IsFolderPicker = True
            cfd.Multiselect = True
            cfd.RestoreDirectory = True
            If cfd.ShowDialog() <> Microsoft.WindowsAPICodePack.Dialogs.CommonFileDialogResult.Ok Then Exit Sub
            srcDirs.AddRange(cfd.FileNames)
        End Using
        ' Guards against a dialog that returns OK with no folders picked.
        If srcDirs.Count = 0 Then Exit Sub

        Dim entry As New FolderImportEntry With {
            .TargetId = tvMyMatters.SelectedNode.Tag,
            .TargetType = TargetType,
            .TargetName = tvMyMatters.SelectedNode.Text,
            .SourceDirs = srcDirs
        }

        'add to import batch; a workspace has no folder path, so its name is shown, as ImportHere does
        Dim strSelectedNodeFullPath As String = If(TargetType = "workspace", entry.TargetName, GetFolderPath(entry.TargetId))

        Dim dirList As List(Of String) = srcDirs.ToList
        Dim DirString As String
        ' The display text names at most three folders. For example, five folders show "a, b, c
        ' …(+2 more)", while the tooltip lists them all.
        If dirList.Count <= 3 Then
            DirString = String.Join(", ", dirList)
        Else
            DirString = String.Join(", ", dirList.Take(3)) & " …(+" & (dirList.Count - 3) & " more)"
        End If
        Dim szDisplayEntry As String = "Folder import → " & strSelectedNodeFullPath & "  [" & DirString & "]"
        Dim li As ListViewItem = lvBatchImports.Items.Add(szDisplayEntry)
        ' The full entry, with every source folder, is kept in Tag. The row text is only a summary
        ' for display.
        li.Tag = entry
        li.ImageKey = "folder"
        li.ToolTipText = entry.TargetName & vbCrLf & String.Join(vbCrLf, srcDirs)

        TabControl1.SelectedTab = tabBatchImports
    End Sub


    ' True when every file & folder path inside the given root(s) is under the
    ' given character limit.
    ' We cannot bulk import files or folders with a path longer than the limit
    Private Function AllPathsWithinLimit(dirs As IEnumerable(Of String)) As Boolean
        ' Stops at the first root that fails. An empty set of roots returns True.
        For Each root As String In dirs
            If Not CheckPathsRecursive(root) Then Return False
        Next
        Return True
    End Function

    ' Walks root with an explicit stack and fails fast on the first entry over
    ' the path limit.
    Private Function CheckPathsRecursive(root As String) As Boolean
        Dim stack As New Stack(Of String)
        ' An explicit stack walks the tree depth-first without recursion, so deep folder trees
        ' cannot overflow the call stack.
        stack.Push(root)

        While stack.Count > 0
            Dim current As String = stack.Pop()
            ' The root itself is checked too. A path whose length equals the limit already fails,
            ' since the test is >=.
            If current.Length >= MaxDirPathLength Then Return False

            Try
                ' Check that this dir doesn't contain any files with paths + filenames over the limit
                For Each f As String In Directory.EnumerateFiles(current)
                    If f.Length >= MaxFilePathLength Then Return False
                Next
                ' If not, then push any folders in the current dir onto the stack to check
                For Each d As String In Directory.EnumerateDirectories(current)
                    stack.Push(d)
                Next
            Catch ex As PathTooLongException
                Return False
            Catch ex As UnauthorizedAccessException
                ' Skip unreadable dirs
            End Try
        End While

        Return True
    End Function

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally ensures the base Dispose runs even if disposing the components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
