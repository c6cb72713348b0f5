' Imports the files of a ZIP archive into a document library, rebuilding the archive's folder
' structure with CreateOrFindFolder and uploading each file through ImportFile. Files that are
' themselves ZIP archives are extracted to temp files and expanded recursively by ImportNestedZip.
' The work is coordinated through shared form state: bolProcessing signals a stop, pbarImport
' tracks progress, lvProgress and the log receive messages, and the module-level totals feed the
' license limit and the final summary. The file also sets the PST import target from a tree
' selection and lets the user pick a PST file. Option Compare Text makes the VB =, <> and similar
' operators here compare strings case-insensitively, but it does not affect String methods such as
' StartsWith or Contains.
Option Compare Text

Imports System.IO
Imports SharpCompress.Archives

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Validates the import options, then walks every file entry in the archive at szArchivePath
    ''' that lies under the folder selected in tvZIPFolders. Each file is placed under the target
    ''' whose ID and type come from the txtZipRoot fields.
    ''' </summary>
    Private Sub ImportFromHereToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportFromHereToolStripMenuItem.Click
        Dim parentid As String = txtZipRootImportID.Text
        Dim parenttype As String = txtZipRootFolderType.Text
        Dim newfolder As Object
        Dim newfolderid As String = ""
        Dim newdoclibfolder As String = ""
        Dim cleanfilename As String
        Dim extension As String = ""
        Dim status As String = ""
        Dim bolImportResult As Boolean
        Dim lvSearch As ListViewItem
        Dim sourceiscompoundfile As Object = Nothing

        ' Each of these checks switches to the import options tab and exits before anything is
        ' saved or opened. The email doc class is only checked for being non-empty, while the
        ' author and doc class are also checked against the library metadata below.
        If cbAuthor.Text = "" Then
            MessageBox.Show("Please select an author for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If
        If cbDocClass.Text = "" Then
            MessageBox.Show("Please select a doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If
        If cbEmailDocClass.Text = "" Then
            MessageBox.Show("Please select an email doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If
        If Not ValidateMetadata(False, "users", cbAuthor.Text, libraryid) = True Then
            MessageBox.Show("Please select a valid author for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        If Not ValidateMetadata(False, "classes", cbDocClass.Text, libraryid) = True Then
            MessageBox.Show("Please select a valid doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        ' The selected node's FullPath sets the scope of the import, so a selection is required.
        If tvZIPFolders.SelectedNode Is Nothing Then
            MessageBox.Show("Please select a folder in the ZIP file to import from")
            Exit Sub
        End If

        ' Settings are saved and CloseArchive is called before the archive is reopened below.
        ' Commands stay disabled until the outer Finally re-enables them.
        Call SaveSettings()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Call CloseArchive()
        Call EnableCommands(False)

        Try
            ' The archive is opened with the password typed by the user. The Using block disposes
            ' it even when an Exit For leaves the loop early.
            Using archive As IArchive = ArchiveFactory.Open(szArchivePath, New SharpCompress.Readers.ReaderOptions() With {.Password = txtZIPPassword.Text})

                ' TreeNode.FullPath joins node texts with the tree's path separator, so the
                ' backslashes are turned into "/" to match the entry keys. For example,
                ' "Archive.zip\Docs\Letters" becomes "Archive.zip/Docs/Letters".
                Dim zipfolderpath As String = tvZIPFolders.SelectedNode.FullPath.Replace("\", "/")

                ' The per-file check below reads this flag after each import and ends the loop
                ' once it is False.
                bolProcessing = True
                btnStopExport.Visible = True
                WriteLog(bolLog, "Supervised Import Mode (ZIP file) " & chkSupervisedImport.Checked.ToString)

                Call SetProgressView("Messages")
                TabControl1.SelectedTab = tabProgress
                WriteLog(bolLog, "Importing into " & lblImportZIPLocation.Text)

                lvSearch = lvProgress.Items.Add("Importing into " & lblImportZIPLocation.Text)
                lvSearch.ForeColor = Color.DarkBlue
                lvSearch.EnsureVisible()

                ' The totals are not incremented in this method. They are read after each
                ' ImportFile call for the license limit and again for the summary.
                totalfailedimportededdocs = 0

                totalimporteddocs = 0
                totalskippedimportededdocs = 0
                totalduplicatedocs = 0
                Dim countsent As Integer
                ' The first path segment is the root node, which is the archive itself, so it is
                ' removed before counting. For example, "Archive.zip/Docs/Letters" counts inside
                ' "Docs/Letters", while selecting the root alone counts the whole archive with "".
                If zipfolderpath.Contains("/") Then
                    countsent = CountFilesInZipFolder(archive, zipfolderpath.Substring(zipfolderpath.IndexOf("/") + 1))
                Else
                    countsent = CountFilesInZipFolder(archive, "")
                End If
                ' The maximum starts at this count. ImportNestedZip raises it further as nested
                ' archives are opened.
                pbarImport.Value = 0
                pbarImport.Maximum = countsent
                StartProgressTimer()

                ' Only file entries are visited. Folders are never created from directory entries;
                ' they come from the path part of each file key.
                For Each entry As IArchiveEntry In archive.Entries.Where(Function(f) f.IsDirectory = False)

                    Dim newdocfile As String = ""
                    Dim nativepath As String = ""
                    Try

                        ' The root node text is prepended to the key so that it is comparable with
                        ' zipfolderpath. With root "Archive.zip" and selection "Archive.zip/Docs",
                        ' the entry "Docs/a.txt" gives "Archive.zip/Docs/a.txt" and matches. The
                        ' trailing "/" keeps "Docs2/b.txt" from matching. The equality branch
                        ' follows Option Compare Text; StartsWith does not.
                        If (tvZIPFolders.Nodes(0).Text & "/" & entry.Key).StartsWith(zipfolderpath & "/") Or (tvZIPFolders.Nodes(0).Text & "/" & entry.Key) = zipfolderpath Then


                            ' Guarded because setting Value above Maximum throws.
                            If pbarImport.Value < pbarImport.Maximum Then pbarImport.Value += 1
                            ' The parent type is reset for every entry because the folder loop
                            ' below changes it to "folder" after the first level.
                            If parentid = "" Then
                                parentid = txtZipRootImportID.Text
                            End If
                            parenttype = txtZipRootFolderType.Text
                            ' The name is split at its last dot. For example, "report.final.pdf"
                            ' gives cleanfilename "report.final" and extension ".pdf", and a name
                            ' with no dot keeps an empty extension.
                            cleanfilename = System.IO.Path.GetFileName(entry.Key)
                            extension = ""
                            If cleanfilename.Contains(".") = True Then
                                extension = cleanfilename.Substring(cleanfilename.LastIndexOf("."))
                                cleanfilename = cleanfilename.Substring(0, cleanfilename.LastIndexOf("."))
                            End If

                            ' GetTempFileName creates an empty temp file. The entry itself is
                            ' written to a second path that carries the real extension, so
                            ' ImportFile sees the file type. Both paths are deleted in Finally.
                            newdocfile = IO.Path.GetTempFileName

                            nativepath = newdocfile & extension

                            ' When the root node is selected, the folder path starts with the
                            ' archive name, without its extension if chkRemoveZipExtension is
                            ' checked. For example, with "Archive.zip" and the box checked,
                            ' "Docs/a.txt" gives "Archive/Docs" and "a.txt" gives "Archive". When
                            ' a subfolder is selected, the entry's full directory, such as
                            ' "Docs/Letters", is recreated under the target.
                            Dim createfolderpath As String
                            If tvZIPFolders.SelectedNode.FullPath = tvZIPFolders.Nodes(0).FullPath Then
                                Dim rootname As String = If(chkRemoveZipExtension.Checked, Path.GetFileNameWithoutExtension(tvZIPFolders.Nodes(0).Text), tvZIPFolders.Nodes(0).Text)
                                If entry.Key.Contains("/") Then
                                    createfolderpath = rootname & "/" & entry.Key.Substring(0, entry.Key.LastIndexOf("/"))
                                Else
                                    createfolderpath = rootname
                                End If
                            Else
                                If entry.Key.Contains("/") Then
                                    createfolderpath = entry.Key.Substring(0, entry.Key.LastIndexOf("/"))
                                Else
                                    createfolderpath = If(chkRemoveZipExtension.Checked, Path.GetFileNameWithoutExtension(tvZIPFolders.Nodes(0).Text), tvZIPFolders.Nodes(0).Text)
                                End If
                            End If
                            ' Each "/" segment is found or created under the previous one, so the
                            ' IDs chain from parentid downward. Empty segments are skipped. Only
                            ' the first level uses the original parent type; deeper levels are
                            ' always "folder".
                            If createfolderpath <> "" Then
                                createfolderpath = createfolderpath.TrimEnd("/"c)
                                newfolderid = parentid
                                Dim createarray() As String = createfolderpath.Split("/"c)
                                For Each x As String In createarray
                                    ' After the loop, this holds the last non-empty segment, which
                                    ' is the name of the folder that receives the file.
                                    newdoclibfolder = x
                                    If newdoclibfolder <> "" Then

                                        newfolder = CreateOrFindFolder(newfolderid, newdoclibfolder, parenttype, False, False)
                                        newfolderid = newfolder("id")
                                        parenttype = "folder"
                                    End If
                                Next
                            Else
                                newfolderid = parentid
                            End If

                            'now save the postfile
                            entry.WriteToFile(nativepath)

                            ' A nested archive is only expanded when chkNestedZip is checked.
                            ' ImportNestedZip receives the extracted temp path with bolDelete
                            ' True, so it deletes that path itself; the Finally here also tries to
                            ' delete it.
                            If validZipExtensions.Contains(extension) And chkNestedZip.Checked Then
                                lvSearch = lvProgress.Items.Add("Importing files from nested ZIP " & entry.Key)
                                lvSearch.EnsureVisible()
                                WriteLog(bolLog, "Importing files from nested ZIP " & entry.Key)
                                Call ImportNestedZip(newfolderid, nativepath, entry.Key, True)

                            ElseIf newfolderid IsNot Nothing And newdoclibfolder <> "" Then

                                ' The status is cleared so the first pass of the retry loop
                                ' neither sleeps nor logs a retry.
                                status = ""
                                bolImportResult = False
                                If bolProcessing = True Then
                                    Dim counter As Integer = 0
                                    ' The loop relies on ImportFile writing its status code into
                                    ' status. It repeats until "200" or "201" is returned or
                                    ' importretrycount attempts have been made. With a retry count
                                    ' of 3 and three failures, there are three attempts, with
                                    ' one-second pauses before the second and third. A retry count
                                    ' of 0 or less makes no attempt.
                                    While status <> "201" And status <> "200" And counter < importretrycount
                                        If Not status = "" Then

                                            ' This pauses the thread running the click handler for
                                            ' one second before each retry.
                                            System.Threading.Thread.Sleep(1000)
                                            lvSearch = lvProgress.Items.Add("Retrying import from ZIP " & cleanfilename)
                                            lvSearch.EnsureVisible()
                                            lvSearch.ForeColor = Color.Red
                                            WriteLog(bolLog, "Status Code: " & status & "...Retrying import from ZIP " & cleanfilename)
                                        End If
                                        counter += 1
                                        bolImportResult = ImportFile(nativepath, newfolderid, "folder", newdoclibfolder, status, "zip", sourceiscompoundfile, 0, 0, 0, Nothing, cleanfilename)
                                        ' Exit For leaves the For Each over the entries, not just
                                        ' the While, which ends the whole import. The check runs
                                        ' after a successful import, once the running total
                                        ' reaches the limit for the current license flags. The
                                        ' message text is fixed and does not come from the limit
                                        ' variable.
                                        If bolImportResult = True And
                                                totalimporteddocs >= doclimitimportpro And bolLicensedImportPro = False And
                                                bolLicensedImport = True Then
                                            lvSearch = lvProgress.Items.Add("No import pro license: Only 10 documents can be imported")
                                            lvSearch.EnsureVisible()
                                            lvSearch.ForeColor = Color.DarkOrange
                                            WriteLog(bolLog, "No import pro license: Only 10 documents can be imported")
                                            Exit For
                                        End If

                                        If bolImportResult = True And
                                                totalimporteddocs >= doclimitimport And bolLicensedImport = False And
                                                bolLicensedImportPro = False Then
                                            lvSearch = lvProgress.Items.Add("No import license: Only 10 documents can be imported")
                                            lvSearch.EnsureVisible()
                                            lvSearch.ForeColor = Color.DarkOrange
                                            WriteLog(bolLog, "No import license: Only 10 documents can be imported")
                                            Exit For
                                        End If

                                    End While
                                End If

                                ' The stop request is only checked here, after a file has been
                                ' imported. Nested-ZIP entries do not reach this check.
                                If bolProcessing = False Then
                                    lvSearch = lvProgress.Items.Add("Importing files from ZIP manually stopped")
                                    lvSearch.EnsureVisible()
                                    lvSearch.ForeColor = Color.LightCoral
                                    WriteLog(bolLog, "Importing files from ZIP manually stopped")
                                    Exit For
                                End If
                            End If

                        End If

                    Catch ex As Exception
                        ' An error in one entry is logged and the loop moves on to the next entry.
                        ' The Finally still removes that entry's temp files.
                        Dim strError As String = GetErrorLine(ex)
                        WriteLog(bolLog, "ERROR: in ImportFromHereToolsStripMenuItem - Doc loop (Zip Import): Line number " & strError & " : " & ex.Message)
                        WriteException("ERROR: in ImportFromHereToolsStripMenuItem - Doc loop (Zip Import): Line number " & strError & " : " & ex.Message, Nothing, Nothing)

                    Finally
                        If Not nativepath = "" Then TryDeleteFile(nativepath)
                        If Not newdocfile = "" Then TryDeleteFile(newdocfile)

                    End Try
                Next

            End Using
            ' The elapsed time covers folder creation and extraction as well as uploading. For
            ' example, 12,345 ms for 5 documents gives an average of 12.345 / 5 = 2.469 s.
            sw.Stop()
            StopProgressTimer()

            WriteLog(bolLog, "***************** Import Summary *****************")
            WriteLog(bolLog, "Number of docs imported from ZIP: " & totalimporteddocs.ToString)
            WriteLog(bolLog, "Number of duplicate docs not imported from ZIP: " & totalduplicatedocs.ToString)
            WriteLog(bolLog, "Number of skipped docs not imported from ZIP: " & totalskippedimportededdocs.ToString)
            WriteLog(bolLog, "Number of failed imports from ZIP: " & totalfailedimportededdocs.ToString)
            WriteLog(bolLog, "Time to import from (s): " & Math.Round(sw.ElapsedMilliseconds / 1000, 3).ToString)
            If totalimporteddocs > 0 Then
                WriteLog(bolLog, "Average import time per doc (s): " & Math.Round((sw.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString)
            End If
            WriteLog(bolLog, "**************************************************")

            ' lvSearch is left on the last added line so that EnsureVisible scrolls to the end of
            ' the summary. When nothing was imported, that line is the failed-count line.
            lvProgress.Items.Add("***************** Import Summary *****************")
            lvProgress.Items.Add("Number of docs imported from ZIP: " & totalimporteddocs.ToString)
            lvProgress.Items.Add("Number of duplicate docs not imported from ZIP: " & totalduplicatedocs.ToString)
            lvProgress.Items.Add("Number of skipped docs not imported from ZIP: " & totalskippedimportededdocs.ToString)
            lvSearch = lvProgress.Items.Add("Number of failed imports from ZIP: " & totalfailedimportededdocs.ToString)
            If totalimporteddocs > 0 Then
                lvSearch = lvProgress.Items.Add("Average import time per doc (s): " & Math.Round((sw.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString)
            End If
            lvSearch.EnsureVisible()
            WriteLog(bolLog, "ZIP Import Finished")

            lvSearch = lvProgress.Items.Add("ZIP Import Finished")
            lvSearch.EnsureVisible()
            lvSearch.ForeColor = Color.LightCoral

        Catch ex As Exception
            ' This catches failures outside the per-entry handler, such as errors from opening the
            ' archive or counting its files. The Finally clears bolProcessing and re-enables
            ' commands in every outcome.
            Dim strError As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ImportFromHereToolsStripMenuItem - Main loop (Zip Import): Line number " & strError & " : " & ex.Message)
            WriteException("ERROR: in ImportFromHereToolsStripMenuItem - Main loop (Zip Import) Line number " & strError & " : " & ex.Message, Nothing, Nothing)
        Finally
            Call StopProgressTimer()
            bolProcessing = False
            Call EnableCommands(True)

        End Try

    End Sub

    ''' <summary>
    ''' Imports every file of an extracted nested archive at zipfile under startfolderid. It creates
    ''' a folder named after the nested archive, then the entry's own directories, and recurses into
    ''' any deeper archives. When bolDelete is True, zipfile is deleted at the end, even after a
    ''' failure.
    ''' </summary>
    Private Sub ImportNestedZip(ByVal startfolderid As String, ByVal zipfile As String, ByVal nestedzipname As String, ByVal bolDelete As Boolean)
        Dim parentdoclibfolder As String
        Dim cleanfilename As String
        Dim extension As String
        Dim newfolder As Object
        Dim newfolderid As String = ""
        Dim newdoclibfolder As String = ""
        Dim status As String
        Dim bolImportResult As Boolean
        Dim lvSearch As ListViewItem
        Dim sourceiscompoundfile As Object = Nothing

        Try

            ' The archive is opened with an empty password. Only NotEncrypted and
            ' EncryptedNoPassword continue; any other result reports the archive and exits. The
            ' Using block and the Finally still dispose the archive and delete the file.
            Using archive As IArchive = ArchiveFactory.Open(zipfile, New SharpCompress.Readers.ReaderOptions() With {.Password = ""})
                Select Case IsZIPEncrypted(zipfile, "", archive)
                    Case EncryptResult.NotEncrypted, EncryptResult.EncryptedNoPassword
                    Case Else
                        lvSearch = lvProgress.Items.Add("Password protected nested zip files are not supported: " & nestedzipname)
                        lvSearch.ForeColor = Color.DarkRed
                        lvSearch.EnsureVisible()
                        WriteLog(bolLog, "The nested zip file is password protected, password protected nested zip files are not supported: " & nestedzipname)
                        Exit Sub
                End Select
                ' The maximum grows by the nested file count so that the progress bar keeps room
                ' for these entries.
                pbarImport.Maximum += (CountFilesInZipFolder(archive, ""))

                For Each entry As IArchiveEntry In archive.Entries.Where(Function(f) f.IsDirectory = False)

                    Dim newdocfile As String = ""
                    Dim nativepath As String = ""
                    Try

                        If pbarImport.Value < pbarImport.Maximum Then pbarImport.Value += 1
                        ' Each entry's folder chain starts again from startfolderid.
                        parentdoclibfolder = startfolderid
                        cleanfilename = System.IO.Path.GetFileName(entry.Key)
                        extension = ""
                        If cleanfilename.Contains(".") = True Then
                            extension = cleanfilename.Substring(cleanfilename.LastIndexOf("."))
                            cleanfilename = cleanfilename.Substring(0, cleanfilename.LastIndexOf("."))
                        End If
                        newdocfile = IO.Path.GetTempFileName
                        nativepath = newdocfile & extension

                        ' The nested archive's file name becomes the first folder level, and
                        ' Path.GetFileName drops any directories from its key. For example, key
                        ' "Docs/inner.zip" with the box checked and entry "x/y.txt" gives the path
                        ' "inner/x".
                        Dim createfolderpath As String = If(chkRemoveZipExtension.Checked, Path.GetFileNameWithoutExtension(nestedzipname), Path.GetFileName(nestedzipname))
                        If entry.Key.Contains("/") Then
                            createfolderpath = (createfolderpath & "/" & entry.Key.Substring(0, entry.Key.LastIndexOf("/"))).TrimEnd("/"c)
                        End If
                        ' Every level here, including the first, is created or found with the type
                        ' "folder".
                        Dim createarray() As String = createfolderpath.Split("/"c)
                        For Each x As String In createarray
                            newdoclibfolder = x
                            If newdoclibfolder <> "" Then
                                newfolder = CreateOrFindFolder(parentdoclibfolder, newdoclibfolder, "folder", False, False)
                                newfolderid = newfolder("id")
                                parentdoclibfolder = newfolderid
                            End If
                        Next

                        'now save the postfile
                        entry.WriteToFile(nativepath)

                        ' Unlike the top level, there is no chkNestedZip check here. Any archive
                        ' found inside an expanded archive is expanded as well, as deep as the
                        ' content goes.
                        If validZipExtensions.Contains(extension) Then
                            lvSearch = lvProgress.Items.Add("Importing files from nested ZIP " & entry.Key)
                            lvSearch.EnsureVisible()
                            WriteLog(bolLog, "Importing files from nested ZIP " & entry.Key)
                            Call ImportNestedZip(newfolderid, nativepath, entry.Key, True)

                        ElseIf newfolderid IsNot Nothing And newdoclibfolder <> "" Then

                            status = ""
                            bolImportResult = False
                            If bolProcessing = True Then
                                Dim counter As Integer = 0
                                ' This is the same retry loop as in the top-level import, sharing
                                ' importretrycount and the status codes "200" and "201".
                                While status <> "201" And status <> "200" And counter < importretrycount
                                    If Not status = "" Then

                                        System.Threading.Thread.Sleep(1000)
                                        lvSearch = lvProgress.Items.Add("Retrying import from ZIP " & cleanfilename)
                                        lvSearch.EnsureVisible()
                                        lvSearch.ForeColor = Color.Red
                                        WriteLog(bolLog, "Status Code: " & status & "...Retrying import from ZIP " & cleanfilename)
                                    End If
                                    counter += 1
                                    bolImportResult = ImportFile(nativepath, newfolderid, "folder", newdoclibfolder, status, "zip", sourceiscompoundfile, 0, 0, 0, Nothing, cleanfilename)
                                    If bolImportResult = True And
                                            totalimporteddocs >= doclimitimportpro And bolLicensedImportPro = False And
                                            bolLicensedImport = True Then
                                        lvSearch = lvProgress.Items.Add("No import pro license: Only 10 documents can be imported")
                                        lvSearch.EnsureVisible()
                                        lvSearch.ForeColor = Color.DarkOrange
                                        WriteLog(bolLog, "No import pro license: Only 10 documents can be imported")
                                        ' Exit For only ends this archive's loop. The caller then
                                        ' continues with its next entry, which hits the limit
                                        ' check again after its next successful import.
                                        Exit For
                                    End If

                                    If bolImportResult = True And
                                            totalimporteddocs >= doclimitimport And bolLicensedImport = False And
                                            bolLicensedImportPro = False Then
                                        lvSearch = lvProgress.Items.Add("No import license: Only 10 documents can be imported")
                                        lvSearch.EnsureVisible()
                                        lvSearch.ForeColor = Color.DarkOrange
                                        WriteLog(bolLog, "No import license: Only 10 documents can be imported")
                                        Exit For
                                    End If

                                End While
                            End If

                            ' Ending here returns to the caller. The caller then skips further
                            ' imports because bolProcessing is False, and leaves at its own stop
                            ' check.
                            If bolProcessing = False Then
                                lvSearch = lvProgress.Items.Add("Importing files from ZIP manually stopped")
                                lvSearch.EnsureVisible()
                                lvSearch.ForeColor = Color.LightCoral
                                WriteLog(bolLog, "Importing files from ZIP manually stopped")
                                Exit For
                            End If

                        End If

                    Catch ex As Exception
                        ' A failing entry is logged with the nested archive name and its key, and
                        ' the next entry is processed.
                        Dim strError As String = GetErrorLine(ex)
                        WriteLog(bolLog, "ERROR: in ImportNestedZip - entry " & entry.Key & ": Line number " & strError & " : " & ex.Message)
                        WriteException("ERROR: in ImportNestedZip (" & nestedzipname & "/" & entry.Key & "): " & ex.Message, Nothing, Nothing)

                    Finally
                        If Not nativepath = "" Then TryDeleteFile(nativepath)
                        If Not newdocfile = "" Then TryDeleteFile(newdocfile)
                    End Try

                Next
            End Using

        Catch ex As Exception
            Dim strError As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ImportNestedZip: Line number " & strError & " : " & ex.Message)
            WriteException("ERROR: in ImportNestedZip: Line number " & strError & " : " & ex.Message, Nothing, Nothing)
        Finally
            ' Runs even when opening or the encryption check failed, so extracted nested archives
            ' do not remain in the temp folder.
            If bolDelete = True Then TryDeleteFile(zipfile)
        End Try

    End Sub

    ''' <summary>
    ''' The archive path and tree are only reloaded when the text box names a file that exists;
    ''' otherwise nothing changes.
    ''' </summary>
    Private Sub btnReload_Click(sender As Object, e As EventArgs) Handles btnReload.Click
        If txtZipFile.Text <> "" Then
            If File.Exists(txtZipFile.Text) Then
                szArchivePath = txtZipFile.Text

                FillTreeView(tvZIPFolders)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passes the node selected in tvSearch to ImportFromZIP, with True as the second argument.
    ''' </summary>
    Private Sub ImportFromZIPToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ImportFromZIPToolStripMenuItem1.Click
        Dim tvi As TreeNode = tvSearch.SelectedNode

        Call ImportFromZIP(tvi, True)
    End Sub

    ''' <summary>
    ''' Uses the node selected in tvMyMatters as the PST import target and allows switching to the
    ''' PST tab.
    ''' </summary>
    Private Sub ImportFromPSTToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim tvi As TreeNode = tvMyMatters.SelectedNode

        Call ImportFromPST(tvi, True)

    End Sub

    ''' <summary>
    ''' Walks up from the selected node to build the folder path and find the workspace name. For
    ''' folder, workspace and tab nodes it fills the PST target fields and label; any other
    ''' SelectedImageKey only checks rbCSVImportIntoMetadataWorkspaces.
    ''' </summary>
    Private Sub ImportFromPST(ByVal selectedNode As TreeNode, ByVal selecttab As Boolean)
        Dim selectedfolderid As String = ""
        Dim workspacename As String = ""
        Dim fullname As String = ""
        Try

            Dim tvi As TreeNode = selectedNode
            ' The node's Tag is taken as the ID of the import target.
            selectedfolderid = CStr(selectedNode.Tag)
            ' A root node has no parent, so the loop below never runs and its own text becomes the
            ' workspace name. The label then reads "Importing into W\".
            If IsNothing(tvi.Parent) Then
                workspacename = tvi.Text
            End If
            ' Trace for workspace W, folder A and selected folder B: B gives fullname "B", A gives
            ' "A\B", then W is reached and recorded as the workspace. The next pass finds W's
            ' ImageKey and exits, so the label reads "W\A\B". The walk tests ImageKey, while the
            ' Select below tests SelectedImageKey.
            While tvi.Parent IsNot Nothing
                If tvi.ImageKey = "workspace" Then
                    workspacename = tvi.Text
                    Exit While
                Else
                    If fullname = "" Then
                        fullname = tvi.Text
                    Else
                        fullname = tvi.Text & "\" & fullname
                    End If
                    tvi = tvi.Parent
                End If
                If tvi.ImageKey = "workspace" Then
                    workspacename = tvi.Text
                End If
            End While
            Select Case selectedNode.SelectedImageKey
                Case "mymatters"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
                Case "recentmatters"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
                Case "myfavorites"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
                Case "folder"
                    txtPSTRootImportID.Text = selectedfolderid
                    txtPSTRootFolderType.Text = "folder"
                    lblImportPSTLocation.Text = "Importing into " & workspacename & "\" & fullname
                    If selecttab = True Then TabControl1.SelectedTab = TabPST

                Case "workspace"
                    txtPSTRootImportID.Text = selectedfolderid
                    txtPSTRootFolderType.Text = "workspace"
                    lblImportPSTLocation.Text = "Importing into " & workspacename & "\" & fullname
                    If selecttab = True Then TabControl1.SelectedTab = TabPST

                Case "tab"
                    txtPSTRootImportID.Text = selectedfolderid
                    txtPSTRootFolderType.Text = "tab"
                    lblImportPSTLocation.Text = "Importing into " & workspacename & "\" & fullname
                    If selecttab = True Then TabControl1.SelectedTab = TabPST
                Case "subscriptions"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
                Case "subscription"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
                Case Else
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
            End Select

        Catch ex As Exception
            ' Errors are logged and shown to the user, and any target fields already set are left
            ' as they are.
            Dim strError As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ImportFromPST: Line number " & strError & " : " & ex.Message)
            MessageBox.Show("Unable to set the PST import location: " & ex.Message)
        End Try

    End Sub

    Private Sub btnSelectPSTFile_Click(sender As Object, e As EventArgs) Handles btnSelectPSTFile.Click
        Call SelectPSTFile()
    End Sub

    ''' <summary>
    ''' Asks the user for a PST file. Only after OK does it store the path in txtPSTFile and pass it
    ''' to ViewPSTFile; cancelling leaves both untouched.
    ''' </summary>
    Private Sub SelectPSTFile()
        Dim dialog As New OpenFileDialog

        Try
            dialog.Title = "Select PST file"
            'set the filter Name or Extension
            dialog.DefaultExt = ".pst"
            dialog.Filter = "Supported Files (*.pst)|*.pst"
            'Specify its initial Index
            dialog.FilterIndex = 2
            ' RestoreDirectory makes the dialog put the current directory back after it closes.
            dialog.RestoreDirectory = True

            If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then

                txtPSTFile.Text = dialog.FileName
                ViewPSTFile(txtPSTFile.Text)

            End If
        Catch ex As Exception
        End Try

    End Sub
End Class
