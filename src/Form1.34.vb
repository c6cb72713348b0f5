' Exports the documents of every workspace in the search tree to a chosen folder, optionally into
' a ZIP file or as a size-only pass. It also points a ZIP import at the tree node the user picked,
' and lets the user browse the contents of a .zip, .7z or .tar archive. Export state lives in
' form-wide fields such as bolProcessing, bolJustSize, totalsize and the document counters;
' btnExportSearch_Click resets them before its loop and reads them back for the summary. Archive
' browsing runs SelectZipFile, then FillTreeView (open, encryption check, icon collection, folder
' nodes), then ShowZipFiles, which reopens the archive to list one folder. Option Compare Text
' makes the = comparisons and Select Case tests on strings below case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.IO
Imports System.Web.Script.Serialization
Imports MisaTor.iwto
Imports MisaTor.iwinterface
Imports Microsoft.WindowsAPICodePack
Imports System.Threading
Imports SharpCompress
Imports SharpCompress.Common
Imports SharpCompress.Archives
Imports SharpCompress.Archives.Tar
Imports SharpCompress.Readers
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Data

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Export Folder Classes "

    ''' <summary>
    ''' Archive opened by FillTreeView and released by CloseArchive; FillTreeView closes it in its
    ''' Finally, so it is Nothing once the tree is built. ShowZipFiles opens its own local archive
    ''' of the same name instead of reusing this field.
    ''' </summary>
    Private WithEvents Archive As IArchive

#End Region

#Region "Export Search"

    ''' <summary>
    ''' Size-only pass: bolJustSize is set before ExportFromHere and left True afterwards, and
    ''' btnExportSearch_Click sets it back to False at its start. Commands stay disabled for the
    ''' whole call so no other operation can start meanwhile.
    ''' </summary>
    Private Sub CalculateExportSizeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CalculateExportSizeToolStripMenuItem.Click
        EnableCommands(False)
        bolJustSize = True
        ExportFromHere(sender)
        EnableCommands(True)

    End Sub


    ''' <summary>
    ''' Only a selected node with the "workspace" image key opens the dialog, and the workspace tree
    ''' is rebuilt only when the dialog was not cancelled.
    ''' </summary>
    Private Sub AddToMyMattersToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddToMyMattersToolStripMenuItem.Click
        Dim objmymatters As New frmMyMatters
        If tvSearch.SelectedNode IsNot Nothing Then
            If tvSearch.SelectedNode.ImageKey = "workspace" Then
                objmymatters.libraryid = libraryid
                objmymatters.userid = userid
                objmymatters.wsid = tvSearch.SelectedNode.Tag
                objmymatters.wsname = tvSearch.SelectedNode.Text
                objmymatters.ShowDialog()
                If objmymatters.cancelled = False Then
                    ShowWorkspaceTree()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Open the download page for a newer version
    ''' </summary>
    Private Sub tsmiNewerVersion_Click(sender As Object, e As EventArgs) Handles tsmiNewerVersion.Click
        Dim linkurl As String = "https://www.vendor.example/downloads"
        Process.Start(linkurl)
    End Sub

    Private Sub cbAuthor_Leave(sender As Object, e As EventArgs) Handles cbAuthor.Leave
        ' Runs when the field loses focus; a value the "users" lookup rejects is blanked rather
        ' than kept.
        If Not ValidateMetadata(False, "users", cbAuthor.Text, libraryid) Then
            cbAuthor.Text = ""
        End If
    End Sub

    Private Sub cbDocClass_Leave(sender As Object, e As EventArgs) Handles cbDocClass.Leave
        ' Same leave-check for the document class, against the "classes" lookup.
        If Not ValidateMetadata(False, "classes", cbDocClass.Text, libraryid) Then
            cbDocClass.Text = ""
        End If
    End Sub

    Private Sub cbDocSubClass_Leave(sender As Object, e As EventArgs) Handles cbDocSubClass.Leave
        ' The subclass is checked under the class currently typed in cbDocClass, so changing the
        ' class changes which subclasses pass; with an empty class the lookup path becomes
        ' "classes//subclasses".
        If Not ValidateMetadata(False, "classes/" & cbDocClass.Text & "/subclasses", cbDocSubClass.Text, libraryid) Then
            cbDocSubClass.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Full export of the search results. The location checks exit before EnableCommands(False), so
    ''' they need no re-enable, while the batch-size failure has to re-enable commands and clear
    ''' bolProcessing itself.
    ''' </summary>
    Private Sub btnExportSearch_Click(sender As Object, e As EventArgs) Handles btnExportSearch.Click
        bolJustSize = False
        ResetExceptions()
        PrepareMetadataOnlyExport()
        ' A red server status label marks a missing connection; no export work happens in that
        ' branch.
        If tsslServer.ForeColor = Color.Red Then
            MessageBox.Show("Please connect to an iManage system first")
        Else
            If txtExportTo.Text = "" Then
                MessageBox.Show("Please select an export location first")
                Exit Sub
            End If
            If System.IO.Directory.Exists(txtExportTo.Text) = False Then
                MessageBox.Show("Export directory does not exist")
                Exit Sub
            End If
            ' The HTML report index is written into the export root and opened by WriteReportStart
            ' and closed by WriteReportEnd around the workspace loop.
            reportfilename = txtExportTo.Text + "\index.html"
            EnableCommands(False)
            bolProcessing = True
            btnStopExport.Visible = True
            exportedfolders.Clear()
            WriteLog(bolLog, "Timeout set to " + txtTimeout.Text)
            'set batch size for a licensed export
            If bolLicensedExport = True Or bolLicensedExportPro = True Then
                ' TryParse with Nothing only validates the text; CInt then does the conversion, so
                ' "500" gives a batch of 500 while "5.5" or "" stops the export here.
                If Not Integer.TryParse(txtBatchSize.Text, Nothing) Then
                    MessageBox.Show("Please enter a valid batch size")
                    EnableCommands(True)
                    bolProcessing = False
                    Exit Sub
                End If
                doclimitexport = CInt(txtBatchSize.Text)
            End If
            'Clear progress
            lvProgress.Items.Clear()
            TabControl1.SelectedTab = tabProgress
            SetProgressView("Messages")
            ' Open ZIP archive if export-to-zip is enabled
            If chkExportToZip.Checked AndAlso Not IsMetadataOnlyExport Then
                ' The ZIP name carries the current date and time to the second, e.g. export_
                ' followed by the yyyyMMdd_HHmmss stamp, and is only created when the export is
                ' not metadata-only.
                Dim zipPath = Path.Combine(txtExportTo.Text, "export_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".zip")
                OpenZipArchive(zipPath)
                WriteLog(bolLog, "ZIP export started: " & zipPath)
            End If
            SaveMetadataSettings()
            ' The metadata header is written only when both the metadata and header boxes are
            ' ticked.
            If chkMetadata.Checked = True And chkHeader.Checked = True Then
                WriteMetadataHeader()
            End If
            Dim stp As Stopwatch
            ' Counters are zeroed here because ExportFolder accumulates into these shared fields
            ' across all workspaces.
            totalsize = 0
            'reset doc count
            totalexporteddocs = 0
            totalduplicatedocs = 0
            WriteReportStart(reportfilename, "Export from Workspace Search", False)

            stp = New Stopwatch
            stp.Start()
            ' Each top-level node is one workspace whose Tag holds the id passed to ExportFolder;
            ' bolProcessing is checked before each one, so clearing it ends the loop before the
            ' next workspace starts.
            For Each wsNode As TreeNode In tvSearch.Nodes
                If bolProcessing = True Then
                    ExportFolder(wsNode.Tag, wsNode.Text, txtExportTo.Text, txtExportTo.Text, True, False, "workspace")
                Else
                    Exit For
                End If
            Next
            ' bolProcessing still True means the loop ran to the end; False means it was cleared
            ' during the export, which is reported as a manual stop.
            If bolProcessing = False Then
                'export has been stopped manually
                Dim lvi As ListViewItem = lvProgress.Items.Add("Export manually stopped")
                lvi.EnsureVisible()
                lvi.ForeColor = Color.LightCoral
                WriteLog(bolLog, "Export manually stopped")
            Else
                bolProcessing = False
                WriteLog(bolLog, "Export Finished")
                Dim lvi As ListViewItem = lvProgress.Items.Add("Export Finished")
                lvi.EnsureVisible()
                lvi.ForeColor = Color.LightCoral
            End If
            stp.Stop()
            WriteReportEnd(reportfilename)
            WriteLog(bolLog, "***************** Export Summary *****************")
            If bolJustSize = False Then
                WriteLog(bolLog, "Number of docs exported: " + totalexporteddocs.ToString())
                WriteLog(bolLog, "Number of duplicate docs: " + totalduplicatedocs.ToString())
            Else
                WriteLog(bolLog, "Number of docs: " + totalexporteddocs.ToString())
            End If
            ' Sizes under 1000 MB are shown in MB, larger ones in GB: 524,288,000 bytes gives 500
            ' MB, while 1,572,864,000 bytes is 1500 MB and so is shown as 1.46 GB.
            If totalsize / 1024 / 1024 < 1000 Then
                WriteLog(bolLog, "Size of export: " + Math.Round(CDbl(totalsize.ToString()) / 1024 / 1024, 2).ToString + " MB")
            Else
                WriteLog(bolLog, "Size of export: " + Math.Round(CDbl(totalsize.ToString()) / 1024 / 1024 / 1024, 2).ToString + " GB")
            End If
            If bolJustSize = False Then
                ' Elapsed time is reported in seconds to three decimals and is left out of a
                ' size-only pass.
                WriteLog(bolLog, "Time for export (s): " + Math.Round(stp.ElapsedMilliseconds / 1000, 3).ToString())
            End If
            If bolJustSize = False Then
                ' Skipped when nothing was exported, since the average divides by the document
                ' count; for example 12,000 ms over 8 docs gives 1.5 s.
                If totalexporteddocs > 0 Then
                    WriteLog(bolLog, "Average export time per doc (s): " + Math.Round((stp.ElapsedMilliseconds / 1000) / totalexporteddocs, 3).ToString())
                End If
            End If
            WriteLog(bolLog, "**************************************************")
            Dim lvi2 As ListViewItem
            ' Same summary mirrored into the progress list; lvi2 keeps the last added line so it
            ' can be scrolled into view at the end.
            lvi2 = lvProgress.Items.Add("***************** Export Summary *****************")
            If bolJustSize = False Then
                lvi2 = lvProgress.Items.Add("Number of docs exported: " + totalexporteddocs.ToString())
                lvi2 = lvProgress.Items.Add("Number of duplicate docs: " + totalduplicatedocs.ToString())

            Else
                lvi2 = lvProgress.Items.Add("Number of docs: " + totalexporteddocs.ToString())
            End If

            If totalsize / 1024 / 1024 < 1000 Then
                lvi2 = lvProgress.Items.Add("Size of export: " + Math.Round(CDbl(totalsize.ToString()) / 1024 / 1024, 2).ToString + " MB")
            Else
                lvi2 = lvProgress.Items.Add("Size of export: " + Math.Round(CDbl(totalsize.ToString()) / 1024 / 1024 / 1024, 2).ToString + " GB")
            End If
            If bolJustSize = False Then
                lvi2 = lvProgress.Items.Add("Time for export (s): " + Math.Round(stp.ElapsedMilliseconds / 1000, 3).ToString())
            End If
            If bolJustSize = False Then
                If totalexporteddocs > 0 Then
                    lvi2 = lvProgress.Items.Add("Average export time per doc (s): " + Math.Round((stp.ElapsedMilliseconds / 1000) / totalexporteddocs, 3).ToString())
                End If
            End If
            lvi2.EnsureVisible()
        End If

        ' CloseZipArchive is reached whenever the box is ticked, on both the connected and
        ' not-connected paths.
        If chkExportToZip.Checked Then
            CloseZipArchive()
        End If
        EnableCommands(True)
        bolProcessing = False
    End Sub
#End Region

#Region "Import from ZIP"

    ''' <summary>
    ''' Passes the My Matters selection with selecttab True so the ZIP import tab is brought to the
    ''' front.
    ''' </summary>
    Private Sub ImportFromZIPToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim selecteditem As TreeNode
        selecteditem = tvMyMatters.SelectedNode
        ImportFromZIP(selecteditem, True)
    End Sub

    ''' <summary>
    ''' set the import location for a zip import from the selected node
    ''' </summary>
    ''' <param name="selectedNode">selected view, can comprise workspaces, folders or tabs</param>
    ''' <param name="selecttab">True or False to indicate if should switch to ZIP tab when ZIP dialog sets up</param>
    Private Sub ImportFromZIP(selectedNode As TreeNode, selecttab As Boolean)
        ' Walks up from the selected node, building the folder path and finding its workspace. For
        ' Workspace W > Folder A > Folder B with B selected, the walk gives importfolder "A\B" and
        ' importworkspace "W", so the label reads "Importing into W\A\B". A root node with no
        ' parent uses its own text as the workspace.
        Dim selecteditem As TreeNode
        Dim importlocationid As String = ""
        Dim importworkspace As String = ""
        Dim importfolder As String = ""
        Try
            selecteditem = selectedNode
            importlocationid = selectedNode.Tag
            If IsNothing(selecteditem.Parent) Then
                importworkspace = selecteditem.Text
            End If
            ' The loop tests ImageKey, while the Select Case below tests SelectedImageKey of the
            ' original node.
            Do While selecteditem.Parent IsNot Nothing
                If selecteditem.ImageKey = "workspace" Then
                    importworkspace = selecteditem.Text
                    Exit Do
                Else
                    If importfolder = "" Then
                        importfolder = selecteditem.Text
                    Else
                        importfolder = selecteditem.Text + "\" + importfolder
                    End If
                End If
                selecteditem = selecteditem.Parent
                If selecteditem.ImageKey = "workspace" Then
                    importworkspace = selecteditem.Text
                End If
            Loop
            ' Only folder, workspace and tab nodes set the import target id and type; every other
            ' kind just ticks the CSV-into-metadata-workspaces option.
            Select Case selectedNode.SelectedImageKey
                Case "mymatters"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
                Case "recentmatters"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
                Case "myfavorites"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
                Case "folder"
                    txtZipRootImportID.Text = importlocationid
                    txtZipRootFolderType.Text = "folder" 'can be workspace, folder, tab
                    lblImportZIPLocation.Text = "Importing into " + importworkspace + "\" + importfolder
                    If selecttab = True Then
                        TabControl1.SelectedTab = TabImportFromZIP
                    End If
                Case "workspace"
                    txtZipRootImportID.Text = importlocationid
                    txtZipRootFolderType.Text = "workspace" 'can be workspace, folder, tab
                    lblImportZIPLocation.Text = "Importing into " + importworkspace + "\" + importfolder
                    If selecttab = True Then
                        TabControl1.SelectedTab = TabImportFromZIP
                    End If
                Case "tab"
                    txtZipRootImportID.Text = importlocationid
                    txtZipRootFolderType.Text = "tab" 'can be workspace, folder, tab
                    lblImportZIPLocation.Text = "Importing into " + importworkspace + "\" + importfolder
                    If selecttab = True Then
                        TabControl1.SelectedTab = TabImportFromZIP
                    End If
                Case "subscriptions"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
                Case "subscription"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
                Case Else
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
            End Select

        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region " Export from ZIP "

    Private Sub btnSelectZIPFile_Click(sender As Object, e As EventArgs) Handles btnSelectZIPFile.Click
        SelectZipFile()
    End Sub

    ''' <summary>
    ''' Clears the file list, lets the user pick an archive and stores its path in szArchivePath,
    ''' which both FillTreeView and ShowZipFiles open. Cancelling leaves the previous path and tree
    ''' in place.
    ''' </summary>
    Private Sub SelectZipFile()
        Dim objFDialog As New OpenFileDialog
        lvZipFiles.Items.Clear()
        Try
            objFDialog.Title = "Select zip file"
            objFDialog.DefaultExt = ".zip"
            objFDialog.Filter = "Supported Files (*.zip,*.7z,*.tar)|*.zip;*.7z;*.tar"
            objFDialog.FilterIndex = 2
            objFDialog.RestoreDirectory = True
            If objFDialog.ShowDialog() = DialogResult.OK Then
                txtZipFile.Text = objFDialog.FileName
                szArchivePath = objFDialog.FileName
                FillTreeView(tvZIPFolders)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds an extension to the list once. An empty extension (a file with none) is added and at
    ''' once removed again, so the list never keeps String.Empty.
    ''' </summary>
    Private Sub GetFileType(GetFrom As String, SearchIn As List(Of String))
        If Not SearchIn.Contains(GetFrom) Then
            SearchIn.Add(GetFrom)
            SearchIn.Remove(String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Loads a small and a large shell icon for each collected extension, keyed by the extension so
    ''' ShowZipFiles can find them with IndexOfKey. Only the large list is checked for an existing
    ''' key, and both adds are marshalled to the UI thread when called from another thread.
    ''' </summary>
    Private Sub ListIcons()
        For Each szFileExt As String In _ImgListFileType
            ' Under Option Compare Text an empty string equals Nothing, so entries that are empty
            ' or Nothing are both skipped here.
            If szFileExt <> Nothing Then
                If Not ImgLargeListView.Images.ContainsKey(szFileExt) Then
                    If Me.InvokeRequired Then
                        Me.Invoke(New CrossThreadState(Sub() ImgListView.Images.Add(szFileExt, GetIcon.GetFileIcon(szFileExt, GetIcon.IconSize.SHGFI_SMALLICON))))
                        Me.Invoke(New CrossThreadState(Sub() ImgLargeListView.Images.Add(szFileExt, GetIcon.GetFileIcon(szFileExt, GetIcon.IconSize.SHGFI_LARGEICON))))
                    Else
                        ImgListView.Images.Add(szFileExt, GetIcon.GetFileIcon(szFileExt, GetIcon.IconSize.SHGFI_SMALLICON))
                        ImgLargeListView.Images.Add(szFileExt, GetIcon.GetFileIcon(szFileExt, GetIcon.IconSize.SHGFI_LARGEICON))
                    End If
                End If
            End If
        Next
    End Sub

    Private Sub CloseArchive()
        If Archive IsNot Nothing Then
            Archive.Dispose()
            Archive = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 for a plain archive, 1 when an entry is encrypted with no password or cannot be
    ''' extracted, and 2 when extraction succeeds. Only the first non-directory entry is tested,
    ''' because of the Exit For. An archive with no file entries returns the default 0.
    ''' </summary>
    Private Function IsZIPEncrypted(zipfile As String, password As String, ziparchive As IArchive) As Integer
        Dim sztempfilename As String = System.IO.Path.GetTempFileName()
        Try
            For Each entry As IArchiveEntry In ziparchive.Entries.Where(Function(f) Not f.IsDirectory)
                ' 7z entries are always probed by extracting to the temp file, whereas other
                ' formats check IsEncrypted first and extract only when a password was given.
                If ziparchive.Type = ArchiveType.SevenZip Then
                    Try
                        entry.WriteToFile(sztempfilename, Nothing)
                        IsZIPEncrypted = 2
                    Catch ex As Exception
                        'error reading 7zip appears to be encrypted
                        IsZIPEncrypted = 1
                    End Try
                Else
                    If entry.IsEncrypted Then
                        'zip entry is encrypted
                        If password <> "" Then
                            Try
                                entry.WriteToFile(sztempfilename, Nothing)
                                IsZIPEncrypted = 2
                            Catch ex As Exception
                                'error reading decrypted zip appears to have an incorrect password
                                IsZIPEncrypted = 1
                            End Try
                        Else
                            'original zip is password protected and no password has been supplied
                            IsZIPEncrypted = 1
                        End If
                    Else
                        'plain zip and no password
                        IsZIPEncrypted = 0
                    End If
                End If
                Exit For
            Next
        Catch ex As Exception
            Dim szLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in IsZipEncrypted: Line number " + szLine + " : " + ex.Message)
            ' After an error outside the inner Try blocks, the result is whatever had been set so
            ' far, or 0.
            WriteException("ERROR: in IsZipEncrypted: Line number " + szLine + " : " + ex.Message, Nothing, Nothing)
        Finally
            'remove temporary result
            TryDeleteFile(sztempfilename)
        End Try

    End Function


    ''' <summary>
    ''' Rebuilds the folder tree for szArchivePath. It opens the archive with the typed password and
    ''' stops with a message when IsZIPEncrypted returns 1. It then loads icons for every file
    ''' extension and adds each file's folder chain under a root named after the archive file.
    ''' </summary>
    Private Sub FillTreeView(TreeViewEntryes As TreeView)
        Dim lstImage As List(Of Image)
        Dim WindowsFolder As String

        CloseArchive()

        TreeViewEntryes.Sort()

        TreeViewEntryes.Nodes.Clear()
        Try
            lstImage = New List(Of Image)()
            Archive = ArchiveFactory.Open(szArchivePath, New ReaderOptions With {
                .Password = txtZIPPassword.Text
            })
            Select Case IsZIPEncrypted(szArchivePath, txtZIPPassword.Text, Archive)
                Case 0
                    'normal zip file
                Case 1
                    'encrypted zip file
                    If txtZIPPassword.Text = "" Then
                        MessageBox.Show("The zip file is password protected, please enter a password and reload the zip file")
                        ' Return inside the Try still runs the Finally, so the archive is closed
                        ' on this path too.
                        Return
                    Else
                        MessageBox.Show("The zip file is password protected and the pasword supplied is incorrect")
                        Return
                    End If

            End Select

            WindowsFolder = Environment.GetFolderPath(Environment.SpecialFolder.Windows)

            ' Image list index 0 becomes the folder icon and index 1 the icon for the archive's
            ' own extension.
            lstImage.Add(GetIcon.GetFolderIcon(WindowsFolder, False))

            ImgListTree.Images.Clear()
            ImgListTree.Images.AddRange(lstImage.ToArray())

            ImgListTree.Images.Add(GetIcon.GetFileIcon(Path.GetExtension(szArchivePath), GetIcon.IconSize.SHGFI_SMALLICON))

            'Add files icons
            For Each entry As IArchiveEntry In Archive.Entries.Where(Function(e) Not e.IsDirectory)
                If Archive IsNot Nothing Then
                    GetFileType(Path.GetExtension(entry.Key), _ImgListFileType)
                End If
            Next

            ListIcons()

            For Each tFileEntry As IArchiveEntry In Archive.Entries
                If tFileEntry.IsDirectory = False Then
                    ' Prefixing the archive file name gives every entry a common root node; for
                    ' "data.zip" and entry "a/b/c.txt" the path "data.zip/a/b/c.txt" is passed on.
                    AddToTreeView(Path.GetFileName(szArchivePath) & "/" & tFileEntry.Key)
                End If
            Next

            TreeViewEntryes.Focus()
            ' With no file entries there is no root node, so this throws and the error is logged
            ' by the Catch below.
            TreeViewEntryes.Nodes(0).Expand()

        Catch ex As Exception
            Dim sztext As String
            Dim szLine As String = GetErrorLine(ex)
            sztext = "ERROR: in FillTreeView (Zip): Line number " + szLine + " : " + ex.Message
            WriteLog(bolLog, sztext)
            WriteException(sztext, Nothing, Nothing)

        Finally
            CloseArchive()
        End Try

    End Sub

    ''' <summary>
    ''' Splits on "/" and creates or reuses one node per segment in tvZIPFolders, keyed by its text,
    ''' so entries that share folders merge. The last segment is the file and is not added:
    ''' "data.zip/a/b/c.txt" yields data.zip &gt; a &gt; b.
    ''' </summary>
    Private Sub AddToTreeView(filePath As String)
        Dim pathParts As String() = filePath.Split("/")
        Dim node As TreeNode = Nothing
        Dim fullpath As String = ""
        Dim displaytext As String = ""

        For i As Integer = 0 To pathParts.GetUpperBound(0)
            displaytext = pathParts(i)
            If node Is Nothing Then
                If tvZIPFolders.Nodes.ContainsKey(displaytext) Then
                    node = tvZIPFolders.Nodes(displaytext)
                Else
                    node = tvZIPFolders.Nodes.Add(displaytext, displaytext)
                End If
            Else
                If i = pathParts.GetUpperBound(0) Then
                    'don't add the file itself, only its folders
                Else
                    If node.Nodes.ContainsKey(displaytext) Then
                        node = node.Nodes(displaytext)
                    Else
                        node = node.Nodes.Add(displaytext, displaytext)
                    End If
                End If
            End If
        Next
    End Sub

    Private Sub tvZIPFolders_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvZIPFolders.NodeMouseClick
        ' Either button selects the clicked node, but only a non-right click refreshes the file
        ' list, and only when viewing files is ticked.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            tvZIPFolders.SelectedNode = e.Node
        Else
            tvZIPFolders.SelectedNode = e.Node
            If chkViewZipFiles.Checked Then
                ShowZipFiles()
            End If
        End If

    End Sub

    ''' <summary>
    ''' populate load view from zipfile
    ''' </summary>
    Private Sub ShowZipFiles()
        ' Reopens the archive and lists the files that sit directly in the selected folder node,
        ' each with the large icon for its extension.
        If Me.tvZIPFolders.SelectedNode Is Nothing OrElse tvZIPFolders.Nodes.Count = 0 Then Exit Sub

        Dim rootText As String = tvZIPFolders.Nodes(0).Text
        Dim rootIsSelected As Boolean = tvZIPFolders.Nodes(0).IsSelected
        ' FullPath joins the node texts with backslashes; turning them into "/" matches the
        ' separator used in the entry keys.
        Dim selectedPath = tvZIPFolders.SelectedNode.FullPath.Replace("\", "/")

        lvZipFiles.BeginUpdate()
        Try
            lvZipFiles.Items.Clear()

            ' Set the view to show details.
            lvZipFiles.View = View.Details

            ' Clear existing columns if any
            lvZipFiles.Columns.Clear()

            lvZipFiles.Columns.Add("Files", lvZipFiles.Width * 10)

            Using Archive = ArchiveFactory.Open(szArchivePath, New ReaderOptions With {
            .Password = txtZIPPassword.Text
        })
                For Each ZipItem As IArchiveEntry In Archive.Entries.Where(Function(f) Not f.IsDirectory)

                    Try
                        Dim fileOrFoldername As String = Path.GetFileName(ZipItem.Key)

                        ' Check if the file is in the current directory
                        Dim flagZipDirectoryMatched As Boolean = If(rootIsSelected,
                                                                ZipItem.Key.StartsWith(fileOrFoldername),
                                                                selectedPath & "/" & fileOrFoldername = rootText & "/" & ZipItem.Key)

                        If flagZipDirectoryMatched Then
                            Dim extension As String = Path.GetExtension(ZipItem.Key)
                            ' Files without an extension look up the key "Empty"; IndexOfKey gives
                            ' -1 when no icon was stored under a key, which leaves that item
                            ' without an image.
                            Dim key As String = If(String.IsNullOrEmpty(extension), "Empty", extension)
                            Dim index As Integer = ImgLargeListView.Images.IndexOfKey(key)
                            lvZipFiles.Items.Add(New ListViewItem(fileOrFoldername, index))
                        End If
                    Catch ex As Exception
                        ' Per-entry handling logs a bad entry and carries on with the rest.
                        Dim szLine As String = GetErrorLine(ex)
                        WriteLog(bolLog, "ERROR: in ShowZipFiles - entry loop: Line number " + szLine + " : " + ex.Message)
                        WriteException("ERROR: in ShowZipFiles - entry loop: Line number " + szLine + " : " + ex.Message, Nothing, Nothing)
                    End Try

                Next
            End Using

        Catch ex As Exception
            Dim szLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ShowZipFiles: Line number " + szLine + " : " + ex.Message)
            WriteException("ERROR: in ShowZipFiles: " + ex.Message, Nothing, Nothing)
        Finally
            ' EndUpdate sits in Finally so the list resumes drawing even when opening the archive
            ' fails.
            lvZipFiles.EndUpdate()
        End Try
    End Sub


#End Region


End Class
