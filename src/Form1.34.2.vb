' Option Compare Text makes every = comparison and Select Case on strings in this file
' case-insensitive, which matters for the image-key and path checks below. The form code covers
' two features. The first exports every top-level node of the search tree to a folder, optionally
' into a timestamped zip, and writes an HTML report and a summary of counts, size and elapsed
' time. The second prepares an import from an archive: it records the target folder taken from the
' matters tree, opens the file chosen by SelectZipFile with SharpCompress, checks it for
' encryption, builds a folder-only tree and lists the files under the selected folder. The shared
' Archive property holds the open archive, and CloseArchive disposes it before each reopen.
' szArchivePath must be set before FillTreeView or ShowZipFiles run.
Option Compare Text

Imports System.IO
Imports Microsoft.WindowsAPICodePack
Imports System.Security.Cryptography
Imports iwfolder
Imports iwusers
Imports iwworkspace
Imports iwsearch
Imports iwdocument
Imports iwprofile
Imports iwpredefinedsearches
Imports iwcompoundfolder
Imports iwemail
Imports iwacl
Imports iwconverter
Imports iweventhistory
Imports iwnotifications
Imports iwsecurityaudit
Imports iwgroups
Imports ImportExportCommon
Imports iwbulkupdate
Imports iwchecklists
Imports System.Web
Imports iwbulkrightsrevoke
Imports iwbulkacl
Imports iwtodoitem
Imports iwImportSettings
Imports iwsecurereader
Imports iwfailedjobhistory
Imports iwUsersGroupsACL
Imports iwtasks
Imports SharpCompress
Imports SharpCompress.Archives
Imports SharpCompress.Archives.Rar
Imports SharpCompress.Archives.SevenZip
Imports SharpCompress.Archives.Tar
Imports SharpCompress.Common
Imports SharpCompress.Readers
Imports SharpCompress.Writers
Imports Newtonsoft.Json

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The currently open archive, shared by FillTreeView, ShowZipFiles and CloseArchive. It is
    ''' replaced by a fresh ArchiveFactory.Open each time rather than reused.
    ''' </summary>
    Private Property Archive As IArchive

#Region "Side tab - Export from Search"

    ''' <summary>
    ''' Checks the connection and target folder, then resets the running totals and starts the
    ''' report. It exports each top-level search node through ExportFolder, then writes one summary
    ''' to both the log and the progress list.
    ''' </summary>
    Private Sub btnExportSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExportSearch.Click

        ' The summary branches below read this flag, so it is cleared first to get the full-export
        ' wording.
        bolJustSize = False

        ResetExceptions()

        ' The red colour of the server status label is the only not-connected signal used here.
        If tsslServer.ForeColor = Color.Red Then
            MessageBox.Show("Please connect to an iManage system first")
        Else

            ' These early exits come before EnableCommands(False), so there is no UI state to
            ' restore.
            If txtExportTo.Text = "" Then
                MessageBox.Show("Please select an export location first")
                Exit Sub
            End If

            If IO.Directory.Exists(txtExportTo.Text) = False Then
                MessageBox.Show("Export directory does not exist")
                Exit Sub
            End If

            reportfilename = txtExportTo.Text & "\index.html"

            ' bolProcessing also acts as the stop flag that the node loop checks, so it must be
            ' True before the loop starts.
            EnableCommands(False)
            bolProcessing = True
            btnStopExport.Visible = True
            exportedfolders.Clear()

            WriteLog(bolLog, "Timeout set to " & txtTimeout.Text)

            ' Only licensed exports parse the batch size. Text that is not numeric, such as "abc"
            ' or an empty box, throws and lands in the Catch.
            If bolLicensedExport = True Or bolLicensedExportPro = True Then
                Try
                    doclimitexport = CType(txtBatchSize.Text, Integer)
                Catch ex As Exception
                    MessageBox.Show("Please enter a whole number for the batch size")
                    ' Commands and the processing flag were already changed above, so they are put
                    ' back before leaving.
                    EnableCommands(True)
                    bolProcessing = False
                    Exit Sub
                End Try
            End If

            lvProgress.Items.Clear()


            TabControl1.SelectedTab = tabProgress
            SetProgressView("Messages")

            'Save the settings for the metadata so that it can be replicated for the import
            SaveMetadataSettings()
            'Write out the metadata header file of all fields required for the exported docs
            If chkMetadata.Checked = True And chkHeader.Checked = True Then WriteMetadataHeader()

            ' The summary reads these totals, so they are zeroed for every run.
            totalsize = 0
            totalexporteddocs = 0
            totalduplicatedocs = 0

            WriteReportStart(reportfilename, "Export from Workspace Search", False)

            Dim zipName As String

            If chkExportToZip.Checked = True Then
                ' The name carries the start time down to the second, so runs started in different
                ' seconds get separate archives in the export folder.
                zipName = System.IO.Path.Combine(txtExportTo.Text, "export_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".zip")
                OpenZipArchive(zipName)
                WriteLog(bolLog, "ZIP export started: " & zipName)
            End If

            'Start the timer
            Dim sw As New Stopwatch
            sw.Start()

            For Each nodefolder As TreeNode In tvSearch.Nodes
                ' The flag is checked once before each node. After it turns False the remaining
                ' nodes are skipped, but a node already inside ExportFolder is not interrupted
                ' here.
                If bolProcessing = True Then
                    ExportFolder(nodefolder.Tag, nodefolder.Text, txtExportTo.Text, txtExportTo.Text, True, False, "workspace")
                Else
                    Exit For
                End If
            Next

            ' False here means the loop was stopped early. True means it ran through every node.
            If bolProcessing = False Then
                Dim liv As ListViewItem
                liv = lvProgress.Items.Add("Export manually stopped")
                liv.EnsureVisible()
                liv.ForeColor = Color.LightCoral
                WriteLog(bolLog, "Export manually stopped")
            Else
                ' Cleared so that the finished path leaves the same flag state as the stopped
                ' path.
                bolProcessing = False
                WriteLog(bolLog, "Export Finished")
                Dim liv As ListViewItem
                liv = lvProgress.Items.Add("Export Finished")
                liv.EnsureVisible()
                liv.ForeColor = Color.LightCoral
            End If

            sw.Stop()

            ' The report is closed on both the stopped and the finished paths.
            WriteReportEnd(reportfilename)

            WriteLog(bolLog, "***************** Export Summary *****************")
            If bolJustSize = False Then
                WriteLog(bolLog, "Number of docs exported: " & totalexporteddocs.ToString)
                WriteLog(bolLog, "Number of duplicate docs: " & totalduplicatedocs.ToString)
            Else
                WriteLog(bolLog, "Number of docs: " & totalexporteddocs.ToString)
            End If
            ' The size is scaled by 1024 twice. For example, 524288000 gives 500 MB, and
            ' 2147483648 gives 2048, which reaches the 1000 threshold and is shown as 2 GB.
            ' Because the cut-off is 1000 and not 1024, a size of 1010 MB is shown as 0.99 GB.
            If ((totalsize / 1024) / 1024) < 1000 Then
                WriteLog(bolLog, "Size of export: " & (Math.Round((CType(totalsize.ToString, Double) / 1024) / 1024, 2).ToString) & " MB")
            Else
                WriteLog(bolLog, "Size of export: " & (Math.Round((CType(totalsize.ToString, Double) / 1024) / 1024 / 1024, 2).ToString) & " GB")
            End If
            If bolJustSize = False Then WriteLog(bolLog, "Time for export (s): " & (Math.Round(sw.ElapsedMilliseconds / 1000, 3)).ToString)
            ' The count guard avoids dividing by zero. For example, 30 s over 12 docs logs 2.5.
            If bolJustSize = False Then If totalexporteddocs > 0 Then WriteLog(bolLog, "Average export time per doc (s): " & Math.Round(((sw.ElapsedMilliseconds / 1000) / totalexporteddocs), 3).ToString)
            WriteLog(bolLog, "**************************************************")

            ' The same summary is repeated in the progress list. Assigning the header line first
            ' means lvi is never Nothing when EnsureVisible runs.
            Dim lvi As ListViewItem
            lvi = lvProgress.Items.Add("***************** Export Summary *****************")
            If bolJustSize = False Then
                lvi = lvProgress.Items.Add("Number of docs exported: " & totalexporteddocs.ToString)
                lvi = lvProgress.Items.Add("Number of duplicate docs: " & totalduplicatedocs.ToString)
            Else
                lvi = lvProgress.Items.Add("Number of docs: " & totalexporteddocs.ToString)
            End If
            If ((totalsize / 1024) / 1024) < 1000 Then
                lvi = lvProgress.Items.Add("Size of export: " & (Math.Round((CType(totalsize.ToString, Double) / 1024) / 1024, 2).ToString) & " MB")
            Else
                lvi = lvProgress.Items.Add("Size of export: " & (Math.Round((CType(totalsize.ToString, Double) / 1024) / 1024 / 1024, 2).ToString) & " GB")
            End If
            If bolJustSize = False Then lvi = lvProgress.Items.Add("Time for export (s): " & (Math.Round(sw.ElapsedMilliseconds / 1000, 3)).ToString)
            If bolJustSize = False Then If totalexporteddocs > 0 Then lvi = lvProgress.Items.Add("Average export time per doc (s): " & Math.Round(((sw.ElapsedMilliseconds / 1000) / totalexporteddocs), 3).ToString)
            lvi.EnsureVisible()

        End If

        ' This line is reached on both the connected and the not-connected paths. Only the Exit
        ' Sub returns above skip it.
        If chkExportToZip.Checked = True Then CloseZipArchive()

        EnableCommands(True)
        bolProcessing = False

    End Sub

#End Region


#Region "Import from ZIP"

    ''' <summary>
    ''' Uses the node selected in tvMyMatters as the import target and asks for a switch to the
    ''' import tab.
    ''' </summary>
    Private Sub ImportFromZIPToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim mySelectedNode As TreeNode
        mySelectedNode = tvMyMatters.SelectedNode
        ImportFromZIP(mySelectedNode, True)
    End Sub

    ''' <summary>
    ''' Walks up from the node to its workspace ancestor, building the folder path on the way. It
    ''' then stores the target ID and type in the zip-import fields for folder, workspace and tab
    ''' nodes, and ticks the metadata-workspaces option for every other node kind.
    ''' </summary>
    Private Sub ImportFromZIP(selectedNode As TreeNode, selecttab As Boolean)

        Dim strWorkspaceFolderID As String = ""
        Dim strWorkspaceName As String = ""
        Dim strFolderPath As String = ""

        Try
            Dim nodeWiew As TreeNode = selectedNode

            'Get the top level ID, name and workspace id
            strWorkspaceFolderID = CType(selectedNode.Tag, String)
            ' A root node is treated as the workspace itself, and its folder path stays empty.
            If IsNothing(nodeWiew.Parent) = True Then
                'The first node is already a workspace
                strWorkspaceName = nodeWiew.Text
            End If
            ' Worked example: with workspace A > B > C and C selected, the path becomes "C" and
            ' then "B\C", and the name becomes "A". If A has a parent, the next pass sees the
            ' workspace key and exits. The loop tests ImageKey, but the Select below tests
            ' SelectedImageKey.
            While nodeWiew.Parent IsNot Nothing
                If nodeWiew.ImageKey = "workspace" Then
                    strWorkspaceName = nodeWiew.Text
                    Exit While
                Else
                    If strFolderPath = "" Then
                        strFolderPath = nodeWiew.Text
                    Else
                        strFolderPath = nodeWiew.Text & "\" & strFolderPath
                    End If
                    nodeWiew = nodeWiew.Parent
                    If nodeWiew.ImageKey = "workspace" Then strWorkspaceName = nodeWiew.Text
                End If
            End While

            'Check what we have 
            Select Case selectedNode.SelectedImageKey
                Case "mymatters"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
                Case "recentmatters"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
                Case "myfavorites"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
                Case "folder"
                    txtZipRootImportID.Text = strWorkspaceFolderID
                    txtZipRootFolderType.Text = "folder"
                    ' For the example above this reads "Importing into A\B\C". A selected
                    ' workspace gives a trailing backslash, because its path is empty.
                    lblImportZIPLocation.Text = "Importing into " & strWorkspaceName & "\" & strFolderPath
                    If selecttab = True Then TabControl1.SelectedTab = TabImportFromZIP
                Case "workspace"
                    txtZipRootImportID.Text = strWorkspaceFolderID
                    txtZipRootFolderType.Text = "workspace"
                    lblImportZIPLocation.Text = "Importing into " & strWorkspaceName & "\" & strFolderPath
                    If selecttab = True Then TabControl1.SelectedTab = TabImportFromZIP
                Case "tab"
                    txtZipRootImportID.Text = strWorkspaceFolderID
                    txtZipRootFolderType.Text = "tab"
                    lblImportZIPLocation.Text = "Importing into " & strWorkspaceName & "\" & strFolderPath
                    If selecttab = True Then TabControl1.SelectedTab = TabImportFromZIP
                Case "subscriptions"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
                Case "subscription"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
                Case Else
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
            End Select
        Catch ex As Exception
            Dim strLineNumber As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ImportFromZIP: Line number " & strLineNumber & " : " & ex.Message)
            WriteException("ERROR: in ImportFromZIP: Line number " & strLineNumber & " : " & ex.Message, Nothing, Nothing)
        End Try

    End Sub

    Private Sub btnSelectZIPFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSelectZIPFile.Click

        SelectZipFile()

    End Sub

    ''' <summary>
    ''' The file list is cleared even when the dialog is cancelled. On OK, the path goes into both
    ''' the textbox and szArchivePath, which FillTreeView reads.
    ''' </summary>
    Private Sub SelectZipFile()

        Dim ofd As New OpenFileDialog

        lvZipFiles.Items.Clear()

        Try
            ofd.Title = "Select zip file"
            ofd.DefaultExt = ".zip"
            ofd.Filter = "Supported Files (*.zip,*.7z,*.tar)|*.zip;*.7z;*.tar"
            ofd.FilterIndex = 2
            ofd.RestoreDirectory = True

            If ofd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                txtZipFile.Text = ofd.FileName
                szArchivePath = ofd.FileName
                FillTreeView(tvZIPFolders)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Adds an extension to the list once. An empty extension is added and then removed at once, so
    ''' files without an extension leave no entry. List.Contains compares by case, so ".PDF" and
    ''' ".pdf" are both kept.
    ''' </summary>
    Private Sub GetFileType(ByVal GetFrom As String, ByVal SearchIn As List(Of String))

        If SearchIn.Contains(GetFrom) = False Then
            SearchIn.Add(GetFrom)
            SearchIn.Remove(String.Empty)
        End If

    End Sub

    ''' <summary>
    ''' Loads the shell icons for each collected extension into the small and large image lists
    ''' under the extension key. It marshals to the UI thread when called from another thread.
    ''' </summary>
    Private Sub ListIcons()

        For Each sImageType As String In _ImgListFileType
            ' Under Option Compare Text, an empty string also equals Nothing, so empty keys are
            ' skipped.
            If sImageType <> Nothing Then
                ' Only the large list is checked, so both lists stay in step because they are
                ' always added to together. ImageList keys are case-insensitive, so a second
                ' casing of the same extension is skipped here.
                If ImgLargeListView.Images.ContainsKey(sImageType) = False Then
                    If Me.InvokeRequired Then
                        Me.Invoke(New GeneratedVoidHandler(Sub() ImgListView.Images.Add(sImageType, GetIcon.GetFileIcon(sImageType, GetIcon.IconSize.SHGFI_SMALLICON))))
                        Me.Invoke(New GeneratedVoidHandler(Sub() ImgLargeListView.Images.Add(sImageType, GetIcon.GetFileIcon(sImageType, GetIcon.IconSize.SHGFI_LARGEICON))))

                    Else
                        ImgListView.Images.Add(sImageType,
                                                                GetIcon.GetFileIcon(sImageType, GetIcon.IconSize.SHGFI_SMALLICON))
                        ImgLargeListView.Images.Add(sImageType,
                                                                GetIcon.GetFileIcon(sImageType, GetIcon.IconSize.SHGFI_LARGEICON))
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Archive still points at the disposed object until the next ArchiveFactory.Open replaces it.
    ''' </summary>
    Private Sub CloseArchive()
        If Archive IsNot Nothing Then Archive.Dispose()
    End Sub

    ''' <summary>
    ''' Decides from the first file entry only, and the loop exits after one pass. An archive with
    ''' no file entries leaves the default 0, as does an error thrown outside the inner Try blocks.
    ''' </summary>
    Private Function IsZIPEncrypted(ByVal zipfile As String, ByVal password As String, ByVal ziparchive As IArchive) As Integer
        '0 = not encrypted 1= password protected 2 = password protected and workable

        Dim temppath As String
        temppath = IO.Path.GetTempFileName()

        Try


            For Each ZIPentry As IArchiveEntry In ziparchive.Entries.Where(Function(e) Not e.IsDirectory)

                ' For 7z, IsEncrypted is not consulted; a trial extraction decides. Success gives
                ' 2 and failure gives 1.
                If ziparchive.Type = ArchiveType.SevenZip Then
                    Try
                        ZIPentry.WriteToFile(temppath, Nothing)
                        IsZIPEncrypted = 2
                    Catch ex As Exception
                        IsZIPEncrypted = 1
                    End Try
                Else

                    If ZIPentry.IsEncrypted = True Then
                        ' The trial extraction uses the password the archive was opened with. The
                        ' password parameter only decides whether a trial is made.
                        If password <> "" Then
                            Try
                                ZIPentry.WriteToFile(temppath, Nothing)
                                IsZIPEncrypted = 2
                            Catch ex As Exception
                                IsZIPEncrypted = 1
                            End Try
                        Else
                            IsZIPEncrypted = 1
                        End If
                    Else
                        IsZIPEncrypted = 0
                    End If
                End If
                'For now we only check the first file in the zip
                Exit For
            Next


        Catch ex As Exception
            Dim strLineNumber As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in IsZipEncrypted: Line number " & strLineNumber & " : " & ex.Message)
            WriteException("ERROR: in IsZipEncrypted: Line number " & strLineNumber & " : " & ex.Message, Nothing, Nothing)
        Finally
            ' GetTempFileName creates the scratch file up front, so it is removed here whatever
            ' the outcome.
            If File.Exists(temppath) Then File.Delete(temppath)
        End Try


    End Function

    ''' <summary>
    ''' Reopens the archive and stops with a message when the result is 1. Otherwise it adds the
    ''' icons and builds the folder tree. AddToTreeView always writes to tvZIPFolders, so the clear
    ''' and expand here only match the built nodes when that tree is passed in, as SelectZipFile
    ''' does.
    ''' </summary>
    Private Sub FillTreeView(ByVal TreeViewEntryes As TreeView)

        CloseArchive()

        TreeViewEntryes.Sort()
        TreeViewEntryes.Nodes.Clear()

        Try

            Dim icons As New List(Of Image)
            Dim dir As String

            ' The format is detected from the file itself. An empty password textbox is passed
            ' through as is.
            Archive = ArchiveFactory.Open(szArchivePath, New ReaderOptions() With {.Password = txtZIPPassword.Text})

            Select Case IsZIPEncrypted(szArchivePath, txtZIPPassword.Text, Archive)
                Case 0
                    'no need to do anything
                Case 1
                    ' Results 0 and 2 both fall through and load the archive.
                    If txtZIPPassword.Text = "" Then
                        MessageBox.Show("The zip file is password protected, please enter a password and reload the zip file")
                        Exit Sub
                    Else
                        MessageBox.Show("The zip file is password protected and the pasword supplied is incorrect")
                        Exit Sub
                    End If
            End Select

            ' The tree image list gets the Windows folder icon first and the archive file's own
            ' icon second.
            dir = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
            icons.Add(GetIcon.GetFolderIcon(dir, False))

            ImgListTree.Images.AddRange(icons.ToArray)
            'Fix for the drive not defined on red x
            ImgListTree.Images.Add(GetIcon.GetFileIcon(IO.Path.GetExtension(szArchivePath), GetIcon.IconSize.SHGFI_SMALLICON))

            For Each ZARentry As IArchiveEntry In Archive.Entries.Where(Function(e) Not e.IsDirectory)
                If Archive IsNot Nothing Then GetFileType(IO.Path.GetExtension(ZARentry.Key), _ImgListFileType)
            Next

            ListIcons()

            ' Each key is prefixed with the archive file name, so that name becomes the single
            ' root node, for example "data.zip/docs/a.pdf".
            For Each ZIPentry As IArchiveEntry In Archive.Entries
                If ZIPentry.IsDirectory = False Then
                    AddToTreeView(IO.Path.GetFileName(szArchivePath) & "/" & ZIPentry.Key)
                End If
            Next


            TreeViewEntryes.Focus()
            ' An archive with no file entries leaves the tree empty, so Item(0) throws and the
            ' Catch below logs it.
            TreeViewEntryes.Nodes.Item(0).Expand()

        Catch ex As Exception
            Dim strLineNumber As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in FillTreeView (Zip): Line number " & strLineNumber & " : " & ex.Message)
            WriteException("ERROR: in FillTreeView (Zip): Line number " & strLineNumber & " : " & ex.Message, Nothing, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Builds only the folder nodes for one entry path. For example, "data.zip/docs/2023/a.pdf"
    ''' yields root "data.zip", then "docs", then "2023", and "a.pdf" is not drawn. Node keys are
    ''' their text, and TreeNodeCollection keys ignore case, so "Docs" and "docs" merge into one
    ''' node.
    ''' </summary>
    Private Sub AddToTreeView(filePath As String)

        ' Split the file path into parts
        Dim pathParts As String() = filePath.Split("/"c)

        ' Create a reference to the current TreeNode
        Dim currentNode As TreeNode = Nothing
        Dim strFullpath As String = ""

        Dim part As String = ""
        ' Iterate over the parts of the file path
        For i As Integer = 0 To pathParts.GetUpperBound(0)
            part = pathParts(i)

            ' If the current node is null, add the part to the TreeView as a root node
            If currentNode Is Nothing Then
                If Me.tvZIPFolders.Nodes.ContainsKey(part) = True Then
                    currentNode = tvZIPFolders.Nodes(part)
                Else
                    currentNode = Me.tvZIPFolders.Nodes.Add(part, part)
                End If
            Else
                If i = pathParts.GetUpperBound(0) Then
                    'Don't draw the last part in the zip file
                    Exit Sub
                Else
                    If currentNode.Nodes.ContainsKey(part) = True Then
                        currentNode = currentNode.Nodes(part)
                    Else
                        currentNode = currentNode.Nodes.Add(part, part)
                    End If
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' A right click only selects the node. A left click also refreshes the file list when viewing
    ''' is ticked.
    ''' </summary>
    Private Sub tvZIPFolders_NodeMouseClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles tvZIPFolders.NodeMouseClick

        If e.Button = Windows.Forms.MouseButtons.Right Then
            Me.tvZIPFolders.SelectedNode = e.Node
        Else
            Me.tvZIPFolders.SelectedNode = e.Node
            If Me.chkViewZipFiles.Checked = True Then ShowZipFiles()
        End If

    End Sub

    ''' <summary>
    ''' Reopens the archive and shows a single wide column. It lists each file entry whose folder
    ''' matches the selected node, and leaves out files in subfolders.
    ''' </summary>
    Private Sub ShowZipFiles()

        ' Declare variables of different types
        Dim strzipPath As String

        Dim strFolderID As String
        Dim strFolderType As String
        Dim strSeparetor As String
        Dim strFilename As String

        ' Initialize variables with values
        strzipPath = Me.tvZIPFolders.SelectedNode.FullPath
        strFolderType = Me.txtZipRootFolderType.Text
        strSeparetor = "\"

        ' Open the zip archive
        CloseArchive()
        Archive = ArchiveFactory.Open(szArchivePath, New ReaderOptions() With {.Password = txtZIPPassword.Text})

        ' Set the separator based on the type of archive
        Select Case Archive.Type
            ' Both branches set "/", so every archive type is compared with forward slashes.
            Case ArchiveType.Zip, ArchiveType.Tar, ArchiveType.SevenZip
                strSeparetor = "/"

            Case Else
                strSeparetor = "/"
        End Select

        ' Clear the listview and add a column header
        lvZipFiles.Items.Clear()
        lvZipFiles.View = View.Details
        lvZipFiles.Columns.Clear()
        ' The column is ten times the list width so that long entry names are not cut off.
        lvZipFiles.Columns.Add("Files", CInt(lvZipFiles.Width * 10))

        ' Loop through each file in the zip archive
        For Each ZIPentry As IArchiveEntry In Archive.Entries.Where(Function(f) Not f.IsDirectory)

            Try
                Debug.Print(ZIPentry.Key)
                ' Set the path of the current file
                strzipPath = Me.tvZIPFolders.Nodes(0).Text & strSeparetor & ZIPentry.Key

                ' Get the name of the current file
                strFilename = IO.Path.GetFileName(ZIPentry.Key)

                ' Check if the file has an extension
                Dim extension As String = IO.Path.GetExtension(ZIPentry.Key)
                Dim lvi As ListViewItem
                If extension = Nothing Then
                    ' IndexOfKey returns -1 for a missing key, and the item then shows no icon.
                    lvi = New ListViewItem(strFilename, ImgLargeListView.Images.IndexOfKey("Empty"))
                Else
                    lvi = New ListViewItem(strFilename, ImgLargeListView.Images.IndexOfKey(IO.Path.GetExtension(ZIPentry.Key)))
                End If

                ' Set the ROOT foldertype and ID
                strFolderID = Me.txtZipRootImportID.Text
                strFolderType = Me.txtZipRootFolderType.Text

                ' At the root, a key that starts with its own file name has no folder part. For
                ' example, "a.pdf" is listed but "docs/a.pdf" is not.
                If Me.tvZIPFolders.Nodes(0).IsSelected Then
                    If ZIPentry.Key.StartsWith(IO.Path.GetFileName(ZIPentry.Key)) = True Then Me.lvZipFiles.Items.Add(lvi)
                Else
                    ' FullPath joins nodes with the tree's PathSeparator, which defaults to
                    ' backslash, so the result is turned into the "/" form. For example,
                    ' "data.zip\docs" plus "a.pdf" becomes "data.zip/docs/a.pdf", which matches
                    ' the root name plus the key "docs/a.pdf".
                    Dim s As String = Me.tvZIPFolders.SelectedNode.FullPath & "\" & IO.Path.GetFileName(ZIPentry.Key).ToString
                    s = s.Replace("\", "/")

                    If s = Me.tvZIPFolders.Nodes(0).Text & "/" & ZIPentry.Key Then
                        Me.lvZipFiles.Items.Add(lvi)
                    End If
                End If
            Catch ex As Exception
                ' A failure on one entry is logged, and the loop carries on with the next entry.
                Dim strLineNumber As String = GetErrorLine(ex)
                WriteLog(bolLog, "ERROR: in ImportFromHereToolsStripMenuItem - Doc loop (Zip Import): Line number " & strLineNumber & " : " & ex.Message)
                WriteException("ERROR: in ImportFromHereToolsStripMenuItem - Doc loop (Zip Import): Line number " & strLineNumber & " : " & ex.Message, Nothing, Nothing)
            End Try


        Next
    End Sub


#End Region


End Class
