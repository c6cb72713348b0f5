' Imports documents from an archive file shown in the tvZIPFolders tree into a target folder,
' recreating each entry's directory path as folders with CreateOrFindFolder and uploading each
' file with ImportFile, with retries. Entries that are zip files can be opened and imported
' recursively with ImportNestedZip, which extends the same progress bar and writes to the same
' log. The two import routines share form-level state: the Archive opened from szArchivePath (set
' by btnReload), the bolProcessing flag that stops the run when cleared, the totals shown in the
' final summary, and a background CalculateProgress thread stopped through cancelCalculation.
' ImportFromPST walks up a selected tree node to fill in the PST import target and its label.
' Option Compare Text makes the VB string comparisons and Select Case tests below
' case-insensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports System.IO
Imports Newtonsoft
Imports Newtonsoft.Json.JsonConvert
Imports Newtonsoft.Json
Imports System.IO.Path
Imports System.Environment
Imports Microsoft.VisualBasic.FileIO
Imports System.Threading

Imports Microsoft.WindowsAPICodePack.Dialogs
Imports SharpCompress.Archives
Imports SharpCompress.Archives.Zip
Imports SharpCompress.Compressors
Imports SharpCompress.Common
Imports SharpCompress.Readers

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Checks the import options, opens the archive, counts the files under the selected tree node
    ''' for the progress bar and imports each matching entry. Afterwards it writes a summary to the
    ''' log and the progress list. The summary and the re-enabling of commands run after the outer
    ''' Try, so they happen even when opening or walking the archive fails.
    ''' </summary>
    Private Sub ImportFromHereToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImportFromHereToolStripMenuItem.Click

        'load variables

        Dim strZipRootImportID As String = txtZipRootImportID.Text
        Dim strZipRootFolderType As String = txtZipRootFolderType.Text
        Dim strFolderID As String = ""
        ' Holds the result of CreateOrFindFolder, which is indexed by "id" to get the id of the
        ' found or created folder.
        Dim folderid As Object

        Dim strFileName As String = ""
        Dim strFileExtension As String = ""
        Dim strFileTitle As String = ""
        Dim strFileTargetFolder As String = ""
        ' The starting value is replaced once the archive is open, so archive keys are always
        ' split on the value set in the Select Case below.
        Dim strDelimeter As String = "\"
        Dim strIWResponse As String = ""

        Dim strCurrentFileFolder As String = ""

        Dim ListItm As System.Windows.Forms.ListViewItem

        Dim intStatusCode As Object = Nothing
        Dim strTempFile As String = ""

        ' Settings are saved before the checks and again once they all pass.
        SaveSettings()
        'end load variables

        If cbAuthor.Text = "" Then
            MessageBox.Show("Please select an author for the import")
            tcOptions.SelectedTab = tpImportOptions
            Return
        End If

        If cbDocClass.Text = "" Then
            MessageBox.Show("Please select a doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Return
        End If

        If cbEmailDocClass.Text = "" Then
            MessageBox.Show("Please select an email doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Return
        End If

        ' Only the author and the doc class are checked against the library with ValidateMetadata.
        ' The email doc class is only checked for being non-empty.
        If ValidateMetadata(False, "users", cbAuthor.Text, libraryid) = False Then
            MessageBox.Show("Please select a valid author for the import")
            tcOptions.SelectedTab = tpImportOptions
            Return
        End If

        If ValidateMetadata(False, "classes", cbDocClass.Text, libraryid) = False Then
            MessageBox.Show("Please select a valid doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Return
        End If

        SaveSettings()

        'start time for total time taken
        Dim stopWatch As New Stopwatch()
        ' Timing starts before the archive is opened. The stopwatch is stopped after the outer
        ' Try, so a run that fails is still timed in the summary.
        stopWatch.Start()

        Try

            ' Archive is a form-level field, which is why it is disposed after the outer Try
            ' rather than inside it. The password text is passed for every archive type.
            Archive = ArchiveFactory.Open(szArchivePath, New ReaderOptions() With {.Password = txtZIPPassword.Text})

            ' Every branch sets "/", so entry keys are always compared and split on "/" whatever
            ' the archive type.
            Select Case Archive.Type
                Case = ArchiveType.Tar
                    strDelimeter = "/"
                Case = ArchiveType.Zip
                    strDelimeter = "/"
                Case ArchiveType.SevenZip
                    strDelimeter = "/"
                Case Else
                    strDelimeter = "/"
            End Select

            ' FullPath joins node texts with the tree's path separator, "\" by default. Replacing
            ' it with "/" makes the path comparable to archive keys. If no node is selected, this
            ' throws and the outer Catch logs it.
            Dim source = tvZIPFolders.SelectedNode.FullPath

            Dim strsourcefolder = source.Replace("\", strDelimeter)

            ' bolProcessing is checked after each upload attempt. Clearing it elsewhere stops the
            ' loop at the next check.
            bolProcessing = True

            WriteLog(bolLog, "Supervised Import Mode (ZIP file) " & chkSupervisedImport.Checked.ToString)

            ' Commands stay disabled until EnableCommands(True) at the end, which runs whether or
            ' not the import succeeded.
            EnableCommands(False)

            SetProgressView("Messages")
            TabControl1.SelectedTab = tabProgress

            WriteLog(bolLog, "Importing into " & lblImportZIPLocation.Text)

            ListItm = lvProgress.Items.Add("Importing into " & lblImportZIPLocation.Text)
            ListItm.ForeColor = Color.DarkBlue
            ListItm.EnsureVisible()

            bolProcessing = True

            ' The totals are reset for this run. This routine only reads them afterwards, for the
            ' licence limits and the summary.
            totalfailedimportededdocs = 0
            totalimporteddocs = 0
            totalskippedimportededdocs = 0
            totalduplicatedocs = 0

            'faster to do the total here and then we have the expected total and the overall percent on screen complete at any time
            'dont want it to slow down the import too much
            'get count of files to import in folder for progress bar maximum

            Dim intTotalFiles As Integer = 0

            ' The root node's text is stripped off so the count is relative to the archive. For
            ' example, "a.zip/docs" counts entries under "docs", while the bare root "a.zip" has
            ' no "/" and counts the whole archive.
            If strsourcefolder.Contains(strDelimeter) Then
                intTotalFiles = CountFilesInZipFolder(Archive, strsourcefolder.Substring(strsourcefolder.IndexOf(strDelimeter) + 1))
            Else
                intTotalFiles = CountFilesInZipFolder(Archive, "")
            End If

            pbarImport.Value = 0
            ' Nested zips add their own file counts to this maximum when they are opened.
            pbarImport.Maximum = intTotalFiles

            ' The flag is cleared before the thread starts and set again once the import ends,
            ' which ends CalculateProgress.
            cancelCalculation = False
            calculationThread = New Thread(AddressOf CalculateProgress)
            calculationThread.IsBackground = True
            calculationThread.Start()

            ' Directory entries are skipped because folders are created from file paths. Each
            ' entry has its own Try, so a failing entry is logged and the loop moves on to the
            ' next one.
            For Each archiveEntry As IArchiveEntry In Archive.Entries.Where(Function(f) f.IsDirectory = False)

                Try
                    '4 cases

                    'If nested zip option not chosen, don't want child entries at all
                    'If chosen but both check boxes unticked - expect to trim zip extension from nested zip file name
                    'if nested zip option ticked and trim zip extension it, expect to upload into parent zip folder
                    'if nested zip option ticked and don't trim zip extension, expect child entries in parent zip and child zip folders
                    '(make this as title in this case)

                    If (tvZIPFolders.Nodes(0).Text & strDelimeter & archiveEntry.Key).StartsWith(strsourcefolder & strDelimeter) Then

                        ' Only entries under the selected tree node are handled. The root node's
                        ' text is put in front of each key so it can be compared with the node
                        ' path. For example, root "a.zip" and key "docs/x.pdf" give
                        ' "a.zip/docs/x.pdf", which starts with "a.zip/docs/". Skipped entries do
                        ' not move the progress bar.
                        pbarImport.Value += 1

                        ' Math.Round uses banker's rounding. For example, 3 of 8 files gives 37.5,
                        ' which becomes 38.
                        Dim progressPercentage As Integer = Math.Round((pbarImport.Value / pbarImport.Maximum) * 100)
                        UpdateProgress(progressPercentage, pbarImport.Value, pbarImport.Maximum)

                        Debug.Print(archiveEntry.Key)

                        'strZipRootImportID is the id to load the subsequent folder under

                        If strZipRootImportID = "" Then
                            ' The root id is refilled from the text box only when it is empty.
                            strZipRootImportID = txtZipRootImportID.Text
                        End If
                        ' The root type is reset for each entry because the folder walk below
                        ' switches it to "folder" after the first level. Only the top folder is
                        ' created under a parent of the type in the text box.
                        strZipRootFolderType = txtZipRootFolderType.Text

                        ' Only the last dot splits the name. For example, "report.v2.pdf" gives
                        ' title "report.v2" and extension ".pdf". A name with no dot keeps its
                        ' whole title and has extension "".
                        strFileTitle = GetFileName(archiveEntry.Key)

                        If strFileTitle.Contains(".") Then
                            strFileExtension = strFileTitle.Substring(strFileTitle.LastIndexOf("."))
                            strFileTitle = strFileTitle.Substring(0, strFileTitle.LastIndexOf("."))
                        Else
                            strFileExtension = ""
                        End If

                        ' GetTempFileName creates an empty file. The entry is written to that name
                        ' plus its own extension so the upload keeps the file type, for example
                        ' "tmp1A.tmp.pdf". Both files are removed in Finally.
                        strTempFile = IO.Path.GetTempFileName()
                        strFileName = strTempFile & strFileExtension

                        ' When the root node is selected, the archive's own name becomes the top
                        ' folder. For example, with root "a.zip" and key "docs/x.pdf", the path is
                        ' "a/docs" if chkRemoveZipExtension is ticked and "a.zip/docs" if not. A
                        ' key with no "/" goes straight into "a" or "a.zip".
                        If tvZIPFolders.SelectedNode.FullPath = tvZIPFolders.Nodes(0).FullPath Then

                            If archiveEntry.Key.Contains(strDelimeter) Then
                                If chkRemoveZipExtension.Checked Then
                                    strCurrentFileFolder = Path.GetFileNameWithoutExtension(tvZIPFolders.Nodes(0).Text) & strDelimeter & archiveEntry.Key.Substring(0, archiveEntry.Key.LastIndexOf(strDelimeter))
                                Else
                                    strCurrentFileFolder = tvZIPFolders.Nodes(0).Text & strDelimeter & archiveEntry.Key.Substring(0, archiveEntry.Key.LastIndexOf(strDelimeter))
                                End If
                            Else
                                If chkRemoveZipExtension.Checked Then
                                    strCurrentFileFolder = Path.GetFileNameWithoutExtension(tvZIPFolders.Nodes(0).Text)
                                Else
                                    strCurrentFileFolder = tvZIPFolders.Nodes(0).Text
                                End If
                            End If

                        Else

                            If archiveEntry.Key.Contains(strDelimeter) Then
                                ' For a subfolder selection, the full directory part of the key is
                                ' recreated under the root id, without the archive name. For
                                ' example, "docs/sub/x.pdf" gives "docs/sub".
                                strCurrentFileFolder = archiveEntry.Key.Substring(0, archiveEntry.Key.LastIndexOf(strDelimeter))
                            Else
                                If chkRemoveZipExtension.Checked Then
                                    strCurrentFileFolder = Path.GetFileNameWithoutExtension(tvZIPFolders.Nodes(0).Text)
                                Else
                                    strCurrentFileFolder = tvZIPFolders.Nodes(0).Text
                                End If
                            End If

                        End If

                        ' Trailing delimiters are trimmed so the split below does not end on an
                        ' empty segment. For example, "a.zip/inner.zip/" becomes
                        ' "a.zip/inner.zip".
                        If Not strCurrentFileFolder = "" Then

                            'strip out empty entries at end of string
                            'quite a lot of these appear as the nested zip folders themselves appear as folders if "don't remove zip extension" is selected
                            'should appear as a file only
                            'it seems that if we add it as a folder and then a file in the folder, then the error avoided
                            Do Until strCurrentFileFolder.Last <> strDelimeter
                                strCurrentFileFolder = strCurrentFileFolder.Substring(0, strCurrentFileFolder.Length - 1)
                            Loop

                            ' The path is walked from the root id. Each segment is found or
                            ' created under the previous one, and its id becomes the parent for
                            ' the next. For example, "a/docs" creates or finds "a" under the root,
                            ' then "docs" under "a".
                            strFileTargetFolder = strZipRootImportID

                            For Each s As String In strCurrentFileFolder.Split(strDelimeter)

                                strFolderID = s
                                If strFolderID <> "" Then

                                    folderid = CreateOrFindFolder(strFileTargetFolder, strFolderID, strZipRootFolderType, False, False)

                                    strFileTargetFolder = folderid("id")
                                    strZipRootFolderType = "folder"

                                End If

                            Next

                        Else
                            ' With no folder path, the file goes directly under the root id.
                            strFileTargetFolder = strZipRootImportID
                        End If

                        ' The entry is extracted before the nested-zip decision, so
                        ' ImportNestedZip has a file on disk to open.
                        archiveEntry.WriteToFile(strFileName)

                        ' A zip entry is treated as nested only when chkNestedZip is ticked.
                        ' Otherwise it falls through and is uploaded like any other file.
                        ' ImportNestedZip is told to delete the extracted file itself.
                        If validZipExtensions.Contains(strFileExtension) And chkNestedZip.Checked Then

                            Debug.Print("this is a nested zip file")
                            ListItm = lvProgress.Items.Add("Importing files from nested ZIP " & archiveEntry.Key)
                            ListItm.EnsureVisible()

                            WriteLog(bolLog, "Importing files from nested ZIP " & archiveEntry.Key)

                            'should upload into the nested zip folder and then recirsively call the ImportZip routine
                            'Leave the nested zip as part of the overall file chain

                            'process the nested zip file here
                            'import into the same location that is being imported into

                            ImportNestedZip(strFileTargetFolder, strFileName, archiveEntry.Key, True)

                        ElseIf Not strFileTargetFolder Is Nothing And Not strFolderID = "" Then
                            Dim bolFileImported As Boolean

                            strIWResponse = ""

                            If bolProcessing Then

                                ' Up to importretrycount attempts are made until strIWResponse
                                ' reads "200" or "201". The first attempt runs at once, and each
                                ' later one waits a second and is logged. For example, with 3
                                ' allowed attempts, responses "500" then "201" give two ImportFile
                                ' calls.
                                Dim retrycount As Integer = 0

                                While strIWResponse <> "201" And strIWResponse <> "200" And retrycount < importretrycount
                                    Select Case strIWResponse
                                        Case = ""
                                            'resume as normal for first attempt

                                        Case Else

                                            System.Threading.Thread.Sleep(1000)

                                            ListItm = lvProgress.Items.Add("Retrying import from ZIP " & strFileTitle)
                                            ListItm.EnsureVisible()
                                            ListItm.ForeColor = Color.Red

                                            WriteLog(bolLog, "Status Code: " & strIWResponse & "...Retrying import from ZIP " & strFileTitle)

                                    End Select

                                    retrycount = retrycount + 1

                                    bolFileImported = ImportFile(strFileName, strFileTargetFolder, "folder", strFolderID, strIWResponse, "zip", intStatusCode, 0, 0, 0, Nothing, strFileTitle)

                                    If bolFileImported = True Then

                                        ' After a successful upload, the import stops once the
                                        ' licence limit for the current licence state is reached.
                                        ' Exit For leaves both the retry loop and the entry loop,
                                        ' and Finally still cleans up the temp files.
                                        If totalimporteddocs >= doclimitimportpro And bolLicensedImportPro = False And bolLicensedImport = True Then

                                            ListItm = lvProgress.Items.Add("No import pro license: Only 10 documents can be imported")
                                            ListItm.EnsureVisible()
                                            ListItm.ForeColor = Color.DarkOrange

                                            WriteLog(bolLog, "No import prop license: Only 10 documents can be imported")

                                            Exit For

                                        ElseIf totalimporteddocs >= doclimitimport And bolLicensedImport = False And bolLicensedImportPro = False Then

                                            ListItm = lvProgress.Items.Add("No import license: Only 10 documents can be imported")
                                            ListItm.EnsureVisible()
                                            ListItm.ForeColor = Color.DarkOrange

                                            WriteLog(bolLog, "No import license: Only 10 documents can be imported")

                                            Exit For
                                        End If

                                    End If

                                End While

                            End If

                            ' A cleared bolProcessing flag ends the whole entry loop after the
                            ' current file.
                            If bolProcessing = False Then

                                ListItm = lvProgress.Items.Add("Importing files from ZIP manually stopped")
                                ListItm.EnsureVisible()
                                ListItm.ForeColor = Color.LightCoral

                                WriteLog(bolLog, "Importing files from ZIP manually stopped")

                                Exit For

                            End If

                        End If

                    End If

                Catch ex As Exception

                    ' Errors on a single entry are logged with their line and exception, and the
                    ' loop continues with the next entry.
                    Dim errorline As String = GetErrorLine(ex)

                    'return status message and stop
                    WriteLog(bolLog, "ERROR: in ImportFromHereToolsStripMenuItem - Doc loop (Zip Import): Line number " & errorline & " : " & ex.Message)
                    WriteException("ERROR: in ImportFromHereToolsStripMenuItem - Doc loop (Zip Import): Line number " & errorline & " : " & ex.Message, Nothing, Nothing)

                Finally

                    ' Cleanup runs on success, error or Exit For. The extracted copy and the empty
                    ' file from GetTempFileName are both removed.
                    If IO.File.Exists(strFileName) Then
                        IO.File.Delete(strFileName)
                    End If

                    If IO.File.Exists(strTempFile) Then
                        IO.File.Delete(strTempFile)
                    End If

                End Try

            Next

        Catch ex As Exception

            ' This Catch handles failures outside the entry loop, such as opening the archive, a
            ' missing tree selection or counting. The loop is then skipped and the summary still
            ' runs.
            Dim errorline As String = GetErrorLine(ex)

            WriteLog(bolLog, "ERROR: in ImportFromHereToolsStripMenuItem - Main loop (Zip Import): Line number " & errorline & " : " & ex.Message)
            WriteException("ERROR: in ImportFromHereToolsStripMenuItem - Main loop (Zip Import) Line number " & errorline & " : " & ex.Message, Nothing, Nothing)

        End Try

        'stop watch time ends before this
        stopWatch.Stop()

        'this stops the directory structure calculation in its tracks and handles an unattended crash
        cancelCalculation = True

        ' The archive is disposed here because it is a form field that must be released on every
        ' path out of the Try.
        If Archive IsNot Nothing Then Archive.Dispose()

        WriteLog(bolLog, "***************** Import Summary *****************")

        WriteLog(bolLog, "Number of docs imported from ZIP: " & totalimporteddocs.ToString)
        WriteLog(bolLog, "Number of duplicate docs not imported from ZIP: " & totalduplicatedocs.ToString)
        WriteLog(bolLog, "Number of skipped docs not imported from ZIP: " & totalskippedimportededdocs.ToString)
        WriteLog(bolLog, "Number of failed imports from ZIP: " & totalfailedimportededdocs.ToString)
        ' Elapsed milliseconds are shown in seconds to three places. For example, 12345 ms gives
        ' 12.345.
        WriteLog(bolLog, "Time to import from (s): " & Math.Round(stopWatch.ElapsedMilliseconds / 1000, 3).ToString)

        If totalimporteddocs > 0 Then
            ' The average is written only when at least one document was imported, which avoids
            ' dividing by zero. For example, 12.345 s over 5 documents gives 2.469.
            WriteLog(bolLog, "Average import time per doc (s): " & Math.Round(stopWatch.ElapsedMilliseconds / 1000 / totalimporteddocs, 3).ToString)
        End If

        WriteLog(bolLog, "**************************************************")

        ListItm = lvProgress.Items.Add("***************** Import Summary *****************")
        ListItm = lvProgress.Items.Add("Number of docs imported from ZIP: " & totalimporteddocs.ToString)
        ListItm = lvProgress.Items.Add("Number of duplicate docs not imported from ZIP: " & totalduplicatedocs.ToString)
        ListItm = lvProgress.Items.Add("Number of skipped docs not imported from ZIP: " & totalskippedimportededdocs.ToString)
        ListItm = lvProgress.Items.Add("Number of failed imports from ZIP: " & totalfailedimportededdocs.ToString)

        If totalimporteddocs > 0 Then
            ListItm = lvProgress.Items.Add("Average import time per doc (s): " & Math.Round(stopWatch.ElapsedMilliseconds / 1000 / totalimporteddocs, 3).ToString)
        End If

        ' This scrolls to the last summary line that was added.
        ListItm.EnsureVisible()

        WriteLog(bolLog, "ZIP Import Finished")

        ListItm = lvProgress.Items.Add("ZIP Import Finished")
        ListItm.EnsureVisible()
        ListItm.ForeColor = Color.LightCoral

        ' bolProcessing is left True and commands are re-enabled for the next run.
        bolProcessing = True
        EnableCommands(True)

    End Sub

    ''' <summary>
    ''' Imports every file of an extracted zip under startfolderid. The nested zip's name, with or
    ''' without its extension, becomes the top folder, and deeper zips are handled by calling
    ''' itself. Password-protected archives are rejected. When bolDelete is True, the zip file on
    ''' disk is deleted after its entries are processed.
    ''' </summary>
    Private Sub ImportNestedZip(startfolderid As String, zipfile As String, nestedzipname As String, bolDelete As Boolean)

        'This is recursive and will import multi-level child zip files

        Dim currentfolderid As String = startfolderid
        Dim ziparch As IArchive = Nothing
        Dim delimiter As String = "\"
        Dim strFileName As String = ""
        Dim strFileExtension As String = ""
        Dim strFileTitle As String = ""
        Dim strFileTargetFolder As String = ""
        Dim strCurrentFileFolder As String = ""
        Dim folderid As Object
        Dim strFolderID As String = ""
        Dim strIWResponse As String = ""
        Dim ListItm As System.Windows.Forms.ListViewItem
        Dim intStatusCode As Object = Nothing
        Dim bolFileImported As Boolean
        ' Every folder lookup here uses "folder" as the parent type.
        Dim strZipRootFolderType As String = "folder"
        Dim strTempFile As String = ""

        Try

            ' Nested archives are always opened with an empty password.
            ziparch = ArchiveFactory.Open(zipfile, New ReaderOptions() With {.Password = ""})

            ' A non-zero result from IsZIPEncrypted ends this archive without importing anything.
            ' The extracted file is then removed by the caller's own cleanup, not here.
            Dim errornumber As Integer = IsZIPEncrypted(zipfile, "", ziparch)

            If errornumber <> 0 Then

                ListItm = lvProgress.Items.Add("Password protected nested zip files are not supported: " & nestedzipname)
                ListItm.ForeColor = Color.DarkRed
                ListItm.EnsureVisible()

                WriteLog(bolLog, "The nested zip file is password protected, password protected nested zip files are not supported: " & nestedzipname)

                ziparch.Dispose()

                Return
            End If

            Select Case ziparch.Type
                Case = ArchiveType.Tar
                    delimiter = "/"
                Case = ArchiveType.Zip
                    delimiter = "/"
                Case ArchiveType.SevenZip
                    delimiter = "/"
                Case Else
                    delimiter = "/"
            End Select

            ' The maximum grows by this archive's file count, so the progress value that is added
            ' below stays within range.
            pbarImport.Maximum = pbarImport.Maximum + CountFilesInZipFolder(ziparch, "")

            For Each archiveEntry As IArchiveEntry In ziparch.Entries.Where(Function(f) f.IsDirectory = False)

                Debug.Print(nestedzipname & delimiter & archiveEntry.Key)

                ' Every file in a nested zip is imported, so each one advances the progress bar,
                ' with no folder filter.
                pbarImport.Value += 1

                Dim progressPercentage As Integer = Math.Round((pbarImport.Value / pbarImport.Maximum) * 100)

                UpdateProgress(progressPercentage, pbarImport.Value, pbarImport.Maximum)

                'startfolderid is still set to the parent zip file - so need a separate variable for the impot folderit always needs to reflect
                'the current containing folder

                currentfolderid = startfolderid
                strFileTitle = GetFileName(archiveEntry.Key)

                If strFileTitle.Contains(".") Then
                    strFileExtension = strFileTitle.Substring(strFileTitle.LastIndexOf("."))
                    strFileTitle = strFileTitle.Substring(0, strFileTitle.LastIndexOf("."))
                Else
                    strFileExtension = ""
                End If

                strTempFile = IO.Path.GetTempFileName()
                strFileName = strTempFile & strFileExtension

                ' The path is cleared so a value from the previous entry is never reused.
                strCurrentFileFolder = ""

                ' For example, nestedzipname "docs/inner.zip" with key "a/b.pdf" gives "inner/a"
                ' if chkRemoveZipExtension is ticked, because GetFileNameWithoutExtension also
                ' splits on "/". If it is not ticked, it gives "docs/inner.zip/a", which creates
                ' "docs", "inner.zip" and "a".
                If archiveEntry.Key.Contains(delimiter) Then
                    'this assumes the zip file will always be subordinate to a folder tree within the main folder structure

                    If chkRemoveZipExtension.Checked Then
                        strCurrentFileFolder = Path.GetFileNameWithoutExtension(nestedzipname) & delimiter & archiveEntry.Key.Substring(0, archiveEntry.Key.LastIndexOf(delimiter))
                    Else
                        strCurrentFileFolder = nestedzipname & delimiter & archiveEntry.Key.Substring(0, archiveEntry.Key.LastIndexOf(delimiter))
                    End If

                    'strip out empty entries at end of string
                    'quite a lot of these appear as the nested zip folders themselves appear as folders if "don't remove zip extension" is selected
                    'should appear as a file only
                    'it seems that if we add it as a folder and then a file in the folder, then the error avoided
                    Do Until strCurrentFileFolder.Last <> delimiter
                        strCurrentFileFolder = strCurrentFileFolder.Substring(0, strCurrentFileFolder.Length - 1)
                    Loop
                Else
                    If chkRemoveZipExtension.Checked Then
                        strCurrentFileFolder = Path.GetFileNameWithoutExtension(nestedzipname)
                    Else
                        strCurrentFileFolder = nestedzipname
                    End If
                End If

                ' Each segment is created under the previous one. strFileTargetFolder ends on the
                ' deepest folder, which is where the file is uploaded.
                For Each s As String In strCurrentFileFolder.Split(delimiter)

                    strFolderID = s
                    If strFolderID <> "" Then

                        folderid = CreateOrFindFolder(currentfolderid, strFolderID, strZipRootFolderType, False, False)

                        strFileTargetFolder = folderid("id")
                        currentfolderid = strFileTargetFolder

                    End If
                Next

                ' The entry is written out before the check below, so a deeper zip can be opened
                ' from disk.
                archiveEntry.WriteToFile(strFileName)

                ' Deeper zips are always followed here, because this routine is only reached when
                ' nested import was chosen. The entry key becomes the next level's name, and its
                ' containing folder becomes the start folder.
                If validZipExtensions.Contains(strFileExtension) Then
                    Debug.Print("this is a nested zip file")
                    ListItm = lvProgress.Items.Add("Importing files from nested ZIP " & archiveEntry.Key)
                    ListItm.EnsureVisible()

                    WriteLog(bolLog, "Importing files from nested ZIP " & archiveEntry.Key)

                    'should upload into the nested zip folder and then recirsively call the ImportZip routine
                    'leave the nested zip as part of the overall file chain

                    ImportNestedZip(strFileTargetFolder, strFileName, archiveEntry.Key, True)

                ElseIf Not strFileTargetFolder Is Nothing And Not strFolderID = "" Then

                    strIWResponse = ""

                    If bolProcessing Then

                        Dim retrycount As Integer = 0

                        ' This uses the same retry rule as the top-level import: up to
                        ' importretrycount attempts until "200" or "201", with a one-second wait
                        ' before each retry.
                        While strIWResponse <> "201" And strIWResponse <> "200" And retrycount < importretrycount
                            Select Case strIWResponse
                                Case = ""
                                    'resume as normal for first attempt

                                Case Else

                                    System.Threading.Thread.Sleep(1000)

                                    ListItm = lvProgress.Items.Add("Retrying import from ZIP " & strFileTitle)
                                    ListItm.EnsureVisible()
                                    ListItm.ForeColor = Color.Red

                                    WriteLog(bolLog, "Status Code: " & strIWResponse & "...Retrying import from ZIP " & strFileTitle)

                            End Select

                            retrycount = retrycount + 1

                            bolFileImported = ImportFile(strFileName, strFileTargetFolder, "folder", strFolderID, strIWResponse, "zip", intStatusCode, 0, 0, 0, Nothing, strFileTitle)

                            If bolFileImported = True Then

                                ' Exit For here ends only this archive's loop. The archive is
                                ' still disposed and deleted below, and the caller moves on to its
                                ' next entry.
                                If totalimporteddocs >= doclimitimportpro And bolLicensedImportPro = False And bolLicensedImport = True Then

                                    ListItm = lvProgress.Items.Add("No import pro license: Only 10 documents can be imported")
                                    ListItm.EnsureVisible()
                                    ListItm.ForeColor = Color.DarkOrange

                                    WriteLog(bolLog, "No import prop license: Only 10 documents can be imported")

                                    Exit For

                                ElseIf totalimporteddocs >= doclimitimport And bolLicensedImport = False And bolLicensedImportPro = False Then

                                    ListItm = lvProgress.Items.Add("No import license: Only 10 documents can be imported")
                                    ListItm.EnsureVisible()
                                    ListItm.ForeColor = Color.DarkOrange

                                    WriteLog(bolLog, "No import license: Only 10 documents can be imported")

                                    Exit For

                                End If

                            End If

                        End While

                    End If

                    ' A cleared bolProcessing flag ends this archive's loop only. The caller
                    ' checks the flag again on its own next upload.
                    If bolProcessing = False Then

                        ListItm = lvProgress.Items.Add("Importing files from ZIP manually stopped")
                        ListItm.EnsureVisible()
                        ListItm.ForeColor = Color.LightCoral

                        WriteLog(bolLog, "Importing files from ZIP manually stopped")

                        Exit For

                    End If

                End If

                'instead of import to temp dir, extract it to a temp file name and use the zip filename AND extension

                If IO.File.Exists(strFileName) Then
                    ' The extracted entry and its empty temp file are removed at the end of each
                    ' entry.
                    IO.File.Delete(strFileName)
                End If

                If IO.File.Exists(strTempFile) Then
                    IO.File.Delete(strTempFile)
                End If

            Next archiveEntry

            ' The archive is disposed before the delete so it no longer holds the file open.
            ziparch.Dispose()

            If bolDelete = True Then
                If IO.File.Exists(zipfile) Then
                    IO.File.Delete(zipfile)
                End If

            End If

        Catch ex As Exception

            ' Errors end this archive only. They are logged, the archive is released, and control
            ' returns to the caller's loop.
            Dim errorline As String = GetErrorLine(ex)

            'return status message and stop
            WriteLog(bolLog, "ERROR: in ImportNestedZip: Line number " & errorline & " : " & ex.Message)
            WriteException("ERROR: in ImportNestedZip: Line number " & errorline & " : " & ex.Message, Nothing, Nothing)

            If ziparch IsNot Nothing Then ziparch.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Reloads the archive tree. An empty or missing path leaves szArchivePath and the tree
    ''' unchanged.
    ''' </summary>
    Private Sub btnReload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReload.Click

        If txtZipFile.Text = "" Then
            Return
        End If

        If IO.File.Exists(txtZipFile.Text) = True Then

            'load zip archive into treeview

            szArchivePath = txtZipFile.Text
            ' szArchivePath is the path that ImportFromHereToolStripMenuItem_Click opens, so the
            ' tree and the import read the same file.
            FillTreeView(tvZIPFolders)

        End If

    End Sub

    Private Sub ImportFromZIPToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImportFromZIPToolStripMenuItem1.Click
        ' Passes the node selected in tvSearch to ImportFromZIP, with True as its second argument.
        Dim selectedNode As TreeNode = tvSearch.SelectedNode
        ImportFromZIP(selectedNode, True)

    End Sub

    Private Sub ImportFromPSTToolStripMenuItem_Click(sender As Object, e As EventArgs)

        ' Uses the node selected in tvMyMatters and asks ImportFromPST to switch to the PST tab.
        Dim selectedNode As TreeNode = tvMyMatters.SelectedNode

        ImportFromPST(selectedNode, True)

    End Sub

    ''' <summary>
    ''' Walks up from the selected node to find the workspace name and the folder path below it. For
    ''' folder, workspace and tab nodes, it sets the PST target id, type and label. For other node
    ''' types, it only ticks the metadata-workspaces radio button.
    ''' </summary>
    Private Sub ImportFromPST(ByVal selectedNode As TreeNode, selecttab As Boolean)

        'sharing - devices folder imports into root workspaces

        'this assumes a single subfolder only
        Dim selectedID As String = ""
        Dim workspace As String = ""
        Dim pathString As String = ""

        ' Any exception, such as a Nothing node, ends the method without a message, keeping
        ' whatever fields were already set.
        Try
            Dim currentNode = selectedNode

            selectedID = selectedNode.Tag

            ' A root node is treated as its own workspace, and pathString stays empty.
            If IsNothing(currentNode.Parent) Then
                workspace = currentNode.Text
            End If

            ' For example, with workspace W, then folder A, then folder B selected, pathString
            ' becomes "B", then "A\B", and the walk stops at W. This gives the label "Importing
            ' into W\A\B".
            While Not currentNode.Parent Is Nothing

                'This is what the current item is.
                If currentNode.ImageKey = "workspace" Then
                    workspace = currentNode.Text

                    Exit While
                End If

                If pathString = "" Then
                    pathString = currentNode.Text
                Else

                    pathString = currentNode.Text & "\" & pathString

                End If

                'This is the parent of what is now the current item.
                currentNode = currentNode.Parent

                If currentNode.ImageKey = "workspace" Then
                    workspace = currentNode.Text

                End If

            End While

            'set up appropriate radio box ticks

            Dim s As String = selectedNode.SelectedImageKey

            ' The walk above tests ImageKey, but this Select tests SelectedImageKey. Under Option
            ' Compare Text, the case tests ignore letter case.
            Select Case s

                Case "mymatters"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
                Case "recentmatters"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True
                Case "myfavorites"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True

                ' Only the selected node becomes the import target: its Tag is the id, and its
                ' type is fixed by this case.
                Case "folder"

                    'imported the folder selected only, no others

                    txtPSTRootImportID.Text = selectedID
                    txtPSTRootFolderType.Text = "folder"
                    lblImportPSTLocation.Text = "Importing into " & workspace & "\" & pathString
                    If selecttab Then TabControl1.SelectedTab = TabPST

                Case "workspace"

                    'imported the folder selected only, no others

                    txtPSTRootImportID.Text = selectedID
                    txtPSTRootFolderType.Text = "workspace"
                    lblImportPSTLocation.Text = "Importing into " & workspace & "\" & pathString
                    If selecttab Then TabControl1.SelectedTab = TabPST

                Case "tab"

                    'imported the folder selected only, no others

                    txtPSTRootImportID.Text = selectedID
                    txtPSTRootFolderType.Text = "tab"
                    lblImportPSTLocation.Text = "Importing into " & workspace & "\" & pathString
                    If selecttab Then TabControl1.SelectedTab = TabPST

                ' Subscription nodes are not import targets and only change the radio button.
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

End Class
