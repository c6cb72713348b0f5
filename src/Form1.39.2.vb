Option Compare Text

Imports System.ComponentModel
Imports System.IO

Partial Public Class Form1
   Inherits System.Windows.Forms.Form

   'Required by the Windows Form Designer

   Private Sub RunBatchZipImport()

       '13th June 2024 - auto-import the ZIP sitting in txtZipFile as part of the batch.
       '                 A saved target in txtZipRootImportID is required before the import runs.

       If String.IsNullOrEmpty(txtZipFile.Text) OrElse Not File.Exists(txtZipFile.Text) Then
           WriteLog(bolLog, "Batch ZIP import skipped, zip file not found: " & txtZipFile.Text)
           With lvProgress.Items.Add("ZIP file not found: " & txtZipFile.Text)
               .ForeColor = Color.Red
               .EnsureVisible()
           End With
           Exit Sub
         End If

       ' Option Compare Text applies, but an empty string only equals "".
       If txtZipRootImportID.Text = "" Then
           WriteLog(bolLog, "Batch ZIP import skipped, no iManage target folder in config: " & txtZipFile.Text)
           With lvProgress.Items.Add("No iManage import location saved in this ZIP config")
               .ForeColor = Color.Red
               .EnsureVisible()
           End With
           Exit Sub
         End If

       szArchivePath = txtZipFile.Text
       FillTreeView(tvZIPFolders)
       ' An empty tree is treated as an unreadable archive, so the import never starts without a
       ' root node to select.
       If tvZIPFolders.Nodes.Count = 0 Then
           WriteLog(bolLog, "Batch ZIP import skipped, archive tree is empty (bad password or empty zip): " & txtZipFile.Text)
           With lvProgress.Items.Add("Could not read ZIP contents (check password): " & txtZipFile.Text)
               .ForeColor = Color.Red
               .EnsureVisible()
           End With
           Exit Sub
         End If
       ' The archive root is selected before the import handler runs, which is called directly
       ' with a Nothing sender.
       tvZIPFolders.SelectedNode = tvZIPFolders.Nodes(0)

       '10th November 2024 - select the archive root, then run the import as if the menu item had been clicked.

       ImportFromHereToolStripMenuItem_Click(Nothing, EventArgs.Empty)
   End Sub

   Private Sub RemoveEntryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveEntryToolStripMenuItem.Click

       '12th June 2024 - remove the selected entry or entries from the grid

       For Each itm As ListViewItem In lvBatchImports.SelectedItems
           lvBatchImports.Items.Remove(itm)
       Next
   End Sub

   Private Sub lvBatchImports_MouseDown(sender As Object, e As MouseEventArgs) Handles lvBatchImports.MouseDown
       '12th June 2024 - ensure the right-clicked item gets selected (like the other grids)
       If e.Button <> MouseButtons.Right Then Exit Sub
       ' MouseEventArgs are already in client coordinates. A right-click on empty space leaves
       ' the selection unchanged.
       Dim item = lvBatchImports.GetItemAt(e.X, e.Y)
       If item IsNot Nothing Then item.Selected = True
   End Sub

   Private Sub cmsBatchImport_Opening(sender As Object, e As CancelEventArgs) Handles cmsBatchImport.Opening
       ' Cancelling the menu here means Remove only runs when at least one row is selected.
       If lvBatchImports.SelectedItems.Count = 0 Then e.Cancel = True
   End Sub

   Private Sub lvBatchImports_ItemDrag(sender As Object, e As ItemDragEventArgs) Handles lvBatchImports.ItemDrag

       '6th July 2024 - drag an entry up/down to reorder the batch. Stash the dragged item
       '                at the form level so the drop handler can read its Index; then start
       '                the drag with that item as the data payload.

       _batchDragItem = CType(e.Item, ListViewItem)
       lvBatchImports.DoDragDrop(_batchDragItem, DragDropEffects.Move)
   End Sub

   Private Sub lvBatchImports_DragEnter(sender As Object, e As DragEventArgs) Handles lvBatchImports.DragEnter
       e.Effect = DragDropEffects.Move
   End Sub

   Private Sub lvBatchImports_DragOver(sender As Object, e As DragEventArgs) Handles lvBatchImports.DragOver
       e.Effect = DragDropEffects.Move
   End Sub

   Private Sub lvBatchImports_DragDrop(sender As Object, e As DragEventArgs) Handles lvBatchImports.DragDrop

       '6th July 2024 - reorder the dragged item to just above/below the item the pointer is
       '                hovering over. Empty-space drops go to the end of the list.

       If _batchDragItem Is Nothing Then Exit Sub

       ' DragEventArgs reports screen coordinates, while GetItemAt expects client coordinates.
       Dim clientPt = lvBatchImports.PointToClient(New Point(e.X, e.Y))
       Dim target = lvBatchImports.GetItemAt(clientPt.X, clientPt.Y)
       Dim insertAt As Integer
       If target Is Nothing Then
           insertAt = lvBatchImports.Items.Count
       Else
           insertAt = target.Index
           Dim hit = target.GetBounds(ItemBoundsPortion.Entire)
           ' A drop on the lower half of a row inserts after that row. The integer division keeps
           ' the midpoint whole.
           If clientPt.Y > hit.Top + hit.Height \ 2 Then insertAt += 1
       End If

       Dim sourceIdx = _batchDragItem.Index
       ' Removing the dragged item first shifts every later row up by one, so a target past the
       ' source is reduced by one. Example: moving row 1 to below row 3 gives insertAt 4, which
       ' becomes 3 after the removal.
       If insertAt > sourceIdx Then insertAt -= 1
       If insertAt < 0 Then insertAt = 0
       ' The clamp keeps Insert within the list once the item has been removed. Inserting at
       ' Count - 1 then appends it as the last row.
       If insertAt > lvBatchImports.Items.Count - 1 Then insertAt = lvBatchImports.Items.Count - 1
       If insertAt <> sourceIdx Then
           lvBatchImports.Items.Remove(_batchDragItem)
           lvBatchImports.Items.Insert(insertAt, _batchDragItem)
       End If
       ' Clearing the field means a later drop that no ItemDrag on this list started is ignored
       ' by the guard above.
       _batchDragItem = Nothing
   End Sub

   Private Sub ImportFoldersAddToBatchImportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportFoldersAddToBatchImportToolStripMenuItem.Click

       '7th July 2024 - pick one or more Windows folders via a folder-picker, then queue a FolderImportEntry
       '                into the batch targeting the currently selected Workspace, folder or tab.

       If tvMyMatters.SelectedNode Is Nothing Then
           MessageBox.Show("Please select a Workspace, folder or tab to import into first")
           Exit Sub
       End If

       Dim sType = tvMyMatters.SelectedNode.SelectedImageKey
       ' Option Compare Text makes this Select Case case-insensitive, so "Folder" or "TAB" keys
       ' are also accepted.
       Select Case sType
           Case "folder", "tab", "workspace" 'all the same for folder imports
           Case Else
               MessageBox.Show("Folder imports can only target a Workspace, folder or tab")
               Exit Sub
       End Select

       '18th November 2025 - multi-select a whole set of Windows dirs
       Dim sourceDirs As New List(Of String)
       Using dlg As New Microsoft.WindowsAPICodePack.Dialogs.CommonOpenFileDialog()
           dlg.Title = "Select folders to import"
           dlg.IsFolderPicker = True
           dlg.Multiselect = True
           dlg.RestoreDirectory = True
           If dlg.ShowDialog() <> Microsoft.WindowsAPICodePack.Dialogs.CommonFileDialogResult.Ok Then Exit Sub
           sourceDirs.AddRange(dlg.FileNames)
       End Using

       ' This guards against an OK result that returned no folder names.
       If sourceDirs.Count = 0 Then Exit Sub

       '20th November 2025 - summary row lists up to the first 3 folder names then "…(+n more)" so long picks stay readable
       Dim entry As New FolderImportEntry With {
           .TargetId = CStr(tvMyMatters.SelectedNode.Tag),
           .TargetType = sType,
           .TargetName = tvMyMatters.SelectedNode.Text,
           .SourceDirs = sourceDirs}

       '22nd November 2025 - resolve target path so the summary row is readable
       Dim targetDisplay = GetFolderPath(entry.TargetId)

       Dim summaryList = sourceDirs.ToList()
       Dim summaryName As String
       ' The list holds full paths as the dialog returned them. Example: 5 picks show the first 3
       ' paths plus " …(+2 more)".
       If summaryList.Count > 3 Then
           summaryName = String.Join(", ", summaryList.Take(3)) & " …(+" & (summaryList.Count - 3) & " more)"
       Else
           summaryName = String.Join(", ", summaryList)
       End If
       Dim row = "Folder import → " & targetDisplay & "  [" & summaryName & "]"
       With lvBatchImports.Items.Add(row)
           ' The FolderImportEntry is kept in Tag so the row carries its full target and source
           ' list.
           .Tag = entry
           .ImageKey = "folder"
           ' The tooltip lists every picked directory without truncation.
           .ToolTipText = entry.TargetName & vbCrLf & String.Join(vbCrLf, sourceDirs)
       End With

       TabControl1.SelectedTab = tabBatchImports
   End Sub

   ''' <summary>
   ''' An empty sequence returns True.
   ''' </summary>
   Private Function AllPathsWithinLimit(dirs As IEnumerable(Of String)) As Boolean

       '20th November 2025 - checks each picked source dir and its descendants against Windows' 248-char dir limit
       '                     — files at/over the 260-char file limit are treated as a rejection signal.
       For Each dir In dirs
           If Not CheckPathsRecursive(dir) Then Return False
       Next
       Return True
   End Function

   Private Function CheckPathsRecursive(root As String) As Boolean
       ' Directories are walked depth-first with an explicit stack rather than recursion. The
       ' walk stops at the first path over the limit.
       Dim stack As New Stack(Of String)
       stack.Push(root)
       While stack.Count > 0
           Dim d = stack.Pop()
           ' The check uses >=, so a directory path of exactly 248 characters, or a file path of
           ' exactly 260, already fails.
           If d.Length >= MaxDirPathLength Then Return False
           Try
               For Each f In Directory.EnumerateFiles(d)
                   If f.Length >= MaxFilePathLength Then Return False
               Next
               For Each sub_ In Directory.EnumerateDirectories(d)
                   stack.Push(sub_)
               Next
           Catch ex As PathTooLongException
               Return False
           Catch ex As UnauthorizedAccessException
               'skip permission-denied dirs silently
           End Try
       End While
       Return True
   End Function

   'Form overrides dispose to clean up the component list.
   <System.Diagnostics.DebuggerNonUserCode()>
   Protected Overrides Sub Dispose(ByVal disposing As Boolean)
       Try
           If disposing AndAlso components IsNot Nothing Then
               components.Dispose()
           End If
       Finally
           MyBase.Dispose(disposing)
       End Try
   End Sub
End Class
