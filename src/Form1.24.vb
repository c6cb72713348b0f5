' Imports user-picked files or folders into a library folder or workspace, and compares or sets
' file timestamps against given document dates. ImportHere validates the import options, shows a
' picker and resets the class-level run counters. It then either retries ImportFile per file or
' hands each folder to ImportFolder, which recurses through subfolders. Archives go to
' ImportNestedZip instead when extraction is ticked and the Pro licence is held. The shared
' bolProcessing flag is checked between items, so clearing it stops a run. Option Compare Text
' makes the "=" and "<>" string tests here, such as foldertype and status codes, ignore case.
Option Compare Text
Imports System.ComponentModel
Imports System.Threading
Imports System.Web.Script.Serialization
Imports SharpCompress.Archives
Imports SharpCompress.Archives.Rar
Imports SharpCompress.Common
Imports System.Linq
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Web.UI.WebControls.Expressions
Imports iwinterop
Imports System.Data.SqlClient
Imports System.IO
Imports IWInterfaces
Imports iwapplication
Imports System.Runtime.InteropServices
Imports Microsoft.WindowsAPICodePack
Imports Microsoft.WindowsAPICodePack.Dialogs

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Global var holding current library id

    'Global var that turns logging on or off


    'Global var for the number of docs that can be imported without a license


    'Global for how much data is being imported from the folder selected at a time

    'Global vars for import summary

    'Declare zip extensions allowed

#Region "Import Functions"
    ''' <summary>
    ''' Returns True only when the existing file's creation time and last write time both equal the
    ''' given dates exactly, tick for tick. A file whose times differ by any fraction of a second
    ''' counts as not a duplicate. The dateaccessed argument takes no part in the comparison. An
    ''' exception inside the Try is logged, and the result stays False.
    ''' </summary>
    Private Function IsDuplicateExport(strFile As String, datecreated As Date, dateaccessed As Date, datemodified As Date) As Boolean
        Dim objFileInfo As New FileInfo(strFile)
        Dim bolIsDuplicate As Boolean = False
        WriteLog(bolLog, "Exported file already present in export location, checking if duplicate for file: " & strFile)
        If chkDebug.Checked = True Then
            WriteLog(True, "DEBUG: iManage doc created:  " & datecreated.ToString())
            WriteLog(True, "DEBUG: iManage doc modified:  " & datemodified.ToString())
            WriteLog(True, "DEBUG: File created:  " & objFileInfo.CreationTime.ToString())
            WriteLog(True, "DEBUG: File modified:  " & objFileInfo.LastWriteTime.ToString())
        End If

        Try
            ' And evaluates both comparisons, and both must hold; a matching creation time alone
            ' is not enough.
            If objFileInfo.CreationTime = datecreated And objFileInfo.LastWriteTime = datemodified Then
                WriteLog(bolLog, "Doc is a duplicate")
                bolIsDuplicate = True
            Else
                WriteLog(bolLog, "Doc is not a duplicate")
                bolIsDuplicate = False
            End If
        Catch ex As Exception
            Dim strErrorLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in IsDuplicateExport: Line number " & strErrorLine & " : " & ex.Message)
            WriteException("ERROR: in IsDuplicateExport: Line number " & strErrorLine & " : " & ex.Message)
        End Try
        objFileInfo = Nothing
        Return bolIsDuplicate
    End Function
    ''' <summary>
    ''' Stamps the given created, accessed and modified dates onto the file. A locked or missing
    ''' file raises inside the Try and is only logged, so the caller carries on as if the stamps
    ''' were applied.
    ''' </summary>
    Private Sub UpdateFileTimeStamps(strFile As String, datecreated As Date, dateaccessed As Date, datemodified As Date)
        Dim objFileInfo As New FileInfo(strFile)

        Try
            objFileInfo.CreationTime = datecreated
            objFileInfo.LastAccessTime = dateaccessed
            objFileInfo.LastWriteTime = datemodified
        Catch ex As Exception
            Dim strErrorLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in UpdateFileTimeStamps: Line number " & strErrorLine & " : " & ex.Message)
            WriteException("ERROR: in UpdateFileTimeStamps: Line number " & strErrorLine & " : " & ex.Message)
        End Try
        objFileInfo = Nothing
    End Sub

    ''' <summary>
    ''' Runs one interactive import: filesorfolders picks the picker mode ("files" or "folders") and
    ''' the import path. Any other value leaves the dialog in its default file mode, matches neither
    ''' branch below, and only writes a zero-count summary.
    ''' </summary>
    Private Sub ImportHere(folderid As String, foldername As String, isworkspace As Boolean, foldertype As String, filesorfolders As String)
        Dim objParentFolder As Object = Nothing
        Dim strTarget As String
        Dim lvi As ListViewItem
        Dim strStatusCode As String = ""
        Dim strExtension As String = ""
        Dim bolImportStatus As Boolean

        ' Validation of some of the param added by plugin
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
            MessageBox.Show("Please select a email doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        If ValidateMetadata(False, "users", cbAuthor.Text, libraryid) = False Then
            MessageBox.Show("Please select a valid author for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        If ValidateMetadata(False, "classes", cbDocClass.Text, libraryid) = False Then
            MessageBox.Show("Please select a valid doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If
        If ValidateMetadata(False, "classes", cbEmailDocClass.Text, libraryid) = False Then
            MessageBox.Show("Please select a valid email doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If
        ' Reached only when all six checks pass, so settings are saved only for a valid set of
        ' options.
        SaveSettings()
        WriteLog(bolLog, "Supervised Import Mode " & chkSupervisedImport.Checked.ToString())
        ' Paired with EnableCommands(True) in Finally, so every exit from here on, including a
        ' cancelled dialog or an exception, re-enables the commands.
        EnableCommands(False)
        Try
            'Open file dialog for user to select desired files or folders to import
            Using fd As New Dialogs.CommonOpenFileDialog()
                Select Case filesorfolders.ToLower()
                    Case "files"
                        fd.Title = "Select files to import"
                        fd.IsFolderPicker = False
                    Case "folders"
                        fd.Title = "Select folders to import"
                        fd.IsFolderPicker = True
                End Select
                fd.Multiselect = True
                fd.RestoreDirectory = True
                If fd.ShowDialog() = CommonFileDialogResult.Ok Then
                    ' Holds file paths or folder paths depending on IsFolderPicker.
                    Dim slist As List(Of String) = fd.FileNames.ToList()
                    'Set tab view to progress
                    SetProgressView("Messages")
                    Me.TabControl1.SelectedTab = tabProgress

                    'Select folder from plugin
                    If foldertype = "workspace" Then
                        strTarget = foldername
                    Else
                        strTarget = GetFolderPath(folderid)
                    End If

                    WriteLog(bolLog, "Importing into " & strTarget)
                    lvi = Me.lvProgress.Items.Add("Importing into " & strTarget)
                    lvi.ForeColor = Color.DarkBlue
                    lvi.EnsureVisible()
                    ' The file and folder loops read bolProcessing before each item; Finally sets
                    ' it back to False when the run ends.
                    bolProcessing = True
                    Me.btnStopExport.Visible = True
                    Dim stopwatchimport As Stopwatch = Stopwatch.StartNew()

                    'Set system globals to 0 so we start import with 0 count of imported docs
                    totalfailedimportededdocs = 0
                    totalimporteddocs = 0
                    totalskippedimportededdocs = 0
                    totalduplicatedocs = 0

                    'Start progress timer
                    StartProgressTimer()

                    Select Case filesorfolders.ToLower()
                        Case "files"
                            ' One bar step per selected file; the guard below keeps Value from
                            ' passing Maximum, which the ProgressBar would reject with an
                            ' exception.
                            Me.pbarImport.Maximum = slist.Count
                            Me.pbarImport.Value = 0
                            For Each strFile In slist
                                ' The converted path is used for all file access, while strFile,
                                ' the path as picked, is shown in messages.
                                Dim strFullFileName As String = ToExtendedPath(strFile)
                                'Increment progress bar
                                If Me.pbarImport.Value < Me.pbarImport.Maximum Then
                                    Me.pbarImport.Value += 1
                                End If
                                strStatusCode = ""
                                strExtension = ""
                                bolImportStatus = False
                                If bolProcessing Then
                                    Dim intcount As Integer = 0
                                    Dim objFileInfo As New FileInfo(strFullFileName)

                                    'Skip hidden temp files name started with ~
                                    If objFileInfo.Name.StartsWith("~") = False Then
                                        If objFileInfo.Length > 0 Then
                                            strExtension = objFileInfo.Extension
                                        End If
                                    End If
                                    ' All three conditions must hold for extraction. Archive
                                    ' failures are not added to totalfailedimportededdocs here.
                                    If validZipExtensions.Contains(strExtension) And chkExtractZipFiles.Checked = True And bolLicensedImportPro = True Then
                                        lvi = Me.lvProgress.Items.Add("Extracting and importing files from ZIP file: " & strFile)
                                        lvi.EnsureVisible()
                                        WriteLog(bolLog, "Extracting and importing files from ZIP file: " & strFile)
                                        ImportNestedZip(folderid, strFullFileName, objFileInfo.Name, False)
                                    Else

                                        'Open loop importing file, when folder uriref and docid has value finish
                                        While strStatusCode <> "201" And strStatusCode <> "200" And intcount < importretrycount
                                            ' An empty code means no attempt has reported yet, so
                                            ' the first pass imports at once; any other code means
                                            ' the last attempt did not end in 200 or 201.
                                            Select Case strStatusCode
                                                Case ""

                                                Case Else
                                                    'Sleep thread and wait for iManage/network needs to unlock the file for import
                                                    Thread.Sleep(1000)
                                                    lvi = Me.lvProgress.Items.Add("Retrying import " & strFile)
                                                    lvi.EnsureVisible()
                                                    lvi.ForeColor = Color.Red
                                                    WriteLog(bolLog, "Status Code: " & strStatusCode & "...Retrying import " & strFile)
                                            End Select

                                            intcount += 1

                                            ' The status code seen by the loop condition comes
                                            ' from this call.
                                            bolImportStatus = ImportFile(strFullFileName, folderid, foldertype, foldername, strStatusCode, "normal", objParentFolder, 0, 0, 0, Nothing, "")
                                            'If there are more than 10 docs imported and no license then stop and show a notice that only 10 docs will be imported
                                            If bolImportStatus = True Then
                                                ' ImportFile has counted the import in
                                                ' totalimporteddocs, the count of the whole run.
                                                ' Reaching doclimitimport without either licence
                                                ' leaves both the retry loop and the file loop.
                                                If totalimporteddocs >= doclimitimport And bolLicensedImport = False And bolLicensedImportPro = False Then
                                                    lvi = Me.lvProgress.Items.Add("No import license: Only 10 documents can be imported")
                                                    lvi.EnsureVisible()
                                                    lvi.ForeColor = Color.DarkOrange
                                                    WriteLog(bolLog, "No import license: Only 10 documents can be imported")
                                                    ' Exit For leaves both the While and the For Each at
                                                    ' once, skipping the failure count and the stop
                                                    ' check. The summary below is still written. For
                                                    ' example, with doclimitimport 10 and neither
                                                    ' licence, the tenth successful import ends the run
                                                    ' and the rest of the files are not touched.
                                                    Exit For
                                                End If
                                            End If
                                        End While
                                        ' A file is counted as failed once, after all of its
                                        ' attempts, not once per attempt.
                                        If bolImportStatus = False Then
                                            totalfailedimportededdocs += 1
                                        End If
                                    End If
                                End If
                                ' Checked after every file, so a stop takes effect before the next
                                ' file starts.
                                If bolProcessing = False Then
                                    lvi = Me.lvProgress.Items.Add("Importing files manually stopped")
                                    lvi.EnsureVisible()
                                    lvi.ForeColor = Color.LightCoral
                                    WriteLog(bolLog, "Importing files manually stopped")
                                    Exit For
                                End If

                            Next
                        Case "folders"
                            ' Sums the size (Item1, into the class-level totalsize) and Item2 of
                            ' every selected folder before importing. The Item2 total becomes the
                            ' bar maximum, because ImportFolder adds one per file without guarding
                            ' against passing Maximum.
                            Dim intTotalcount As Integer = 0
                            totalsize = 0
                            For Each strDirs In slist
                                Dim PSdata As Tuple(Of Long, Integer) = GetDirectoryStats(strDirs)
                                totalsize += PSdata.Item1
                                intTotalcount += PSdata.Item2
                            Next
                            Me.pbarImport.Maximum = intTotalcount
                            Me.pbarImport.Value = 0
                            ' Each selected folder is recreated under the target by ImportFolder,
                            ' which also walks its subfolders.
                            For Each strFolder In slist
                                If bolProcessing = True Then
                                    ImportFolder(strFolder, folderid, foldertype, foldername)
                                End If
                                If bolProcessing = False Then
                                    lvi = Me.lvProgress.Items.Add("Importing folders manually stopped")
                                    lvi.EnsureVisible()
                                    lvi.ForeColor = Color.LightCoral
                                    WriteLog(bolLog, "Importing folders manually stopped")
                                    Exit For
                                End If
                            Next
                    End Select
                    ' The progress timer is stopped here and again in Finally, so the normal path
                    ' calls StopProgressTimer twice.
                    stopwatchimport.Stop()
                    StopProgressTimer()
                    WriteLog(bolLog, "***************** Import Summary *****************")
                    WriteLog(bolLog, "Number of docs imported: " & totalimporteddocs.ToString())
                    WriteLog(bolLog, "Number of duplicate docs not imported: " & totalduplicatedocs.ToString())
                    WriteLog(bolLog, "Number of skipped docs not imported: " & totalskippedimportededdocs.ToString())
                    WriteLog(bolLog, "Number of failed imports: " & totalfailedimportededdocs.ToString())
                    ' The "/" operator divides as Double, so 12500 ms gives 12.5 s, and over 5
                    ' imported docs an average of 2.5 s.
                    WriteLog(bolLog, "Time to import (s): " & Math.Round(stopwatchimport.ElapsedMilliseconds / 1000, 3).ToString())
                    ' Without this guard a zero count would divide a Double by zero and print
                    ' Infinity rather than raise an error.
                    If totalimporteddocs > 0 Then
                        WriteLog(bolLog, "Average import time per doc (s): " & Math.Round((stopwatchimport.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString())
                    End If
                    WriteLog(bolLog, "**************************************************")

                    'Progress box
                    Me.lvProgress.Items.Add("***************** Import Summary *****************")
                    Me.lvProgress.Items.Add("Number of docs imported: " & totalimporteddocs.ToString())
                    Me.lvProgress.Items.Add("Number of duplicate docs not imported: " & totalduplicatedocs.ToString())
                    Me.lvProgress.Items.Add("Number of skipped docs not imported: " & totalskippedimportededdocs.ToString())
                    ' lvi is kept pointing at the last summary line so EnsureVisible scrolls the
                    ' list to the end of the summary.
                    lvi = Me.lvProgress.Items.Add("Number of failed imports: " & totalfailedimportededdocs.ToString())
                    If totalimporteddocs > 0 Then
                        lvi = Me.lvProgress.Items.Add("Average import time per doc (s): " & Math.Round((stopwatchimport.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString())
                    End If
                    lvi.EnsureVisible()

                    WriteLog(bolLog, "Import Finished")
                    lvi = Me.lvProgress.Items.Add("Import Finished")
                    lvi.EnsureVisible()
                    lvi.ForeColor = Color.LightCoral
                End If
            End Using

        Catch ex As Exception
            ' Any exception not handled deeper ends the whole run; it is logged and shown in red
            ' in the progress list.
            Dim strErrorLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ImportHere: Line number " & strErrorLine & " : " & ex.Message)
            lvi = Me.lvProgress.Items.Add("ERROR: " & ex.Message)
            lvi.ForeColor = Color.Red
            lvi.EnsureVisible()
            WriteException("ERROR: in ImportHere: Line number " & strErrorLine & " : " & ex.Message)
        Finally
            ' Runs after success, a cancelled dialog or an error, leaving the form idle with
            ' commands enabled.
            StopProgressTimer()
            bolProcessing = False
            EnableCommands(True)
        End Try
    End Sub
    ''' <summary>
    ''' Creates or finds a folder named after the directory's last path segment under the parent,
    ''' imports the directory's files into it and then recurses into each subdirectory. The new
    ''' folder's id becomes the parent for the subdirectories. The unlicensed limit is counted per
    ''' call here, so each folder gets its own allowance.
    ''' </summary>
    Private Sub ImportFolder(dirname As String, parentfolderid As String, parentfoldertype As String, parentfoldername As String)

        Dim objFolder As Object
        Dim intImportCount As Integer = 0
        Dim intFailCount As Integer = 0
        Dim strStatusCode = ""
        Dim lvi As ListViewItem
        Dim bolImportStatus As Boolean
        Dim objParentFolder = Nothing
        Dim strParentFolderId As String
        Dim strExtension As String = ""

        Dim strFullDirName As String = ToExtendedPath(dirname)
        ' For example, "C:\Data\Reports\" is trimmed to "C:\Data\Reports" and split to "Reports",
        ' which becomes the folder name.
        Dim strDirname As String = strFullDirName.TrimEnd(Path.DirectorySeparatorChar) 'remove any trailing \ 
        strDirname = strDirname.Split(Path.DirectorySeparatorChar).Last()

        ' objFolder is read with a late-bound indexer. An empty id skips this directory's files,
        ' its summary and all of its subdirectories, and their progress steps are not added.
        objFolder = CreateOrFindFolder(parentfolderid, strDirname, parentfoldertype, False, False)
        strParentFolderId = objFolder("id")
        If strParentFolderId <> "" Then
            'Start stopwatch
            Dim stopwatch As New Stopwatch()
            stopwatch.Start()
            For Each strFile In Directory.EnumerateFiles(strFullDirName)
                Dim strFullDirFile As String = strFile
                ' strFileName is only used in messages; strFullDirFile is used for all file
                ' access.
                Dim strFileName As String = FromExtendedPath(strFile)

                'Increase progress bar
                Me.pbarImport.Value += 1
                ' Math.Round rounds halves to even, so 25 of 200 gives 12.5 and shows 12.
                Dim intprogressbar As Integer = Math.Round((Me.pbarImport.Value / Me.pbarImport.Maximum) * 100)
                UpdateProgress(intprogressbar, Me.pbarImport.Value, Me.pbarImport.Maximum)
                strStatusCode = ""
                strExtension = ""
                ' After a stop, the rest of this directory's files only advance the bar; nothing
                ' more is imported.
                If bolProcessing = True Then
                    Dim intcount As Integer = 0
                    Dim objFileInfo As New FileInfo(strFullDirFile)

                    'skip hidden ~ files
                    If objFileInfo.Name.StartsWith("~") = False Then
                        If objFileInfo.Length > 0 Then
                            strExtension = objFileInfo.Extension
                        End If
                    End If

                    ' Archives are extracted into the folder just created for this directory, not
                    ' the original parent.
                    If validZipExtensions.Contains(strExtension) And chkExtractZipFiles.Checked = True And bolLicensedImportPro = True Then
                        Debug.Print("this is a zip file")
                        lvi = Me.lvProgress.Items.Add("Extracting and importing files from ZIP file: " & strFileName)
                        lvi.EnsureVisible()
                        WriteLog(bolLog, "Extracting and importing files from ZIP file: " & strFileName)
                        ImportNestedZip(strParentFolderId, strFullDirFile, objFileInfo.Name, False)
                    Else

                        'Open loop importing file, when folder uriref have value finish while loop and add doc
                        While strStatusCode <> "201" And strStatusCode <> "200" And intcount < 10
                            Select Case strStatusCode
                                Case ""
                                Case Else
                                    'Sleep thread and wait for iManage/network needs to unlock the file for import
                                    Thread.Sleep(1000)
                                    lvi = Me.lvProgress.Items.Add("Retrying import " & strFileName)
                                    lvi.EnsureVisible()
                                    lvi.ForeColor = Color.Red
                                    WriteLog(bolLog, "Status Code: " & strStatusCode & "...Retrying import " & strFileName)
                            End Select
                            intcount += 1

                            bolImportStatus = ImportFile(strFullDirFile, strParentFolderId, "folder", strDirname, strStatusCode, "normal", objParentFolder, 0, 0, 0, Nothing, "")
                            'If there are more than 10 docs imported and no license then stop and show a notice that only 10 docs will be imported
                            If bolImportStatus = True Then
                                ' intImportCount counts only this directory, so the licence check
                                ' below limits each folder separately.
                                intImportCount += 1
                                If intImportCount >= doclimitimport And bolLicensedImportPro = False And bolLicensedImport = False Then
                                    lvi = Me.lvProgress.Items.Add("No import license: Only 10 documents per folder can be imported")
                                    lvi.EnsureVisible()
                                    lvi.ForeColor = Color.DarkOrange
                                    WriteLog(bolLog, "No import license: Only 10 documents per folder can be imported")
                                    ' Leaves only this directory's file loop. The directory
                                    ' summary is still logged and subdirectories are still
                                    ' imported, each with a fresh count up to doclimitimport.
                                    Exit For
                                End If
                            End If
                        End While
                        ' Counted both in this directory's summary and in the run-wide failure
                        ' total.
                        If bolImportStatus = False Then
                            intFailCount += 1
                            totalfailedimportededdocs += 1
                        End If
                    End If
                End If
            Next
            stopwatch.Stop()
            WriteLog(bolLog, "***************** Directory Import Summary *****************")
            WriteLog(bolLog, "Directory: " & dirname)
            WriteLog(bolLog, "Number of docs imported: " & intImportCount.ToString())
            ' intFailCount holds files that still failed after their attempts; archive extractions
            ' add nothing to it.
            WriteLog(bolLog, "Number of skipped/failed docs not imported: " & intFailCount.ToString())
            WriteLog(bolLog, "Time to import directory (s): " & Math.Round(stopwatch.ElapsedMilliseconds / 1000, 3).ToString())
            If intImportCount > 0 Then
                WriteLog(bolLog, "Average import time per doc (s): " & Math.Round((stopwatch.ElapsedMilliseconds / 1000) / intImportCount, 3).ToString())
            End If
            WriteLog(bolLog, "**************************************************")

            'Import folders in folder
            For Each strDir In Directory.EnumerateDirectories(strFullDirName)
                Dim strDir2 As String = strDir
                If bolProcessing Then
                    ImportFolder(strDir2, strParentFolderId, "folder", strDirname)
                End If
            Next
        End If


    End Sub

#End Region
End Class
