' Imports local files and folders into a folder or workspace of a document library, and holds the
' timestamp helpers used when exported files are written to disk. ImportHere validates the chosen
' author and classes and lets the user pick files or folders. It then sends each file through
' ImportFile with retries, hands ZIP files to ImportNestedZip, and hands each folder to
' ImportFolder, which recurses depth-first. The loops share the form-level bolProcessing flag,
' which btnStopExport_Click clears to stop the run, plus the total counters, pbarImport and the
' background calculation thread. Option Compare Text makes the = and Select Case string
' comparisons here case-insensitive, so status codes, "workspace" and "files"/"folders" match in
' any case.
Option Compare Text

Imports System.IO
Imports Newtonsoft.Json
Imports System.IO.Compression
Imports iwfiletools
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.ComponentModel
Imports System.Threading
Imports iw_api_vb_helper

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Declarations"

#End Region


    'Stop importing

    Private Sub btnStopExport_Click(sender As System.Object, e As System.EventArgs) Handles btnStopExport.Click
        ' The import loops below test bolProcessing only before and after each file or folder,
        ' never inside their retry loops, so a stop takes effect at the next file or folder
        ' boundary.
        bolProcessing = False
        bolBatchAbort = True
    End Sub

        'Check if export file is duplicate of a previously exported file.
    Private Function IsDuplicateExport(ByVal strFile As String, ByVal datecreated As Date, dateaccessed As Date, datemodified As Date) As Boolean
        ' A file counts as a duplicate only when both its creation time and its last write time
        ' equal the document's dates exactly. These are the two values UpdateFileTimeStamps stamps
        ' onto an exported file, so a file written by an earlier export matches, while a file
        ' whose modified time differs by even one second is reported as not a duplicate.
        Dim fi As FileInfo = New FileInfo(strFile)
        Dim bolDuplicate As Boolean = False

        WriteLog(bolLog, "Exported file already present in export location, checking if duplicate for file: " & strFile)

        If chkDebug.Checked Then
            WriteLog(True, "DEBUG: iManage doc created:  " & datecreated.ToString)
            WriteLog(True, "DEBUG: iManage doc modified:  " & datemodified.ToString)
            WriteLog(True, "DEBUG: File created:  " & fi.CreationTime.ToString)
            WriteLog(True, "DEBUG: File modified:  " & fi.LastWriteTime.ToString)
        End If

        ' Any exception while reading the times is logged and swallowed, leaving bolDuplicate
        ' False, so the caller treats an unreadable file as not a duplicate.
        Try
            If (fi.CreationTime = datecreated) And (fi.LastWriteTime = datemodified) Then
                WriteLog(bolLog, "Doc is a duplicate")
                bolDuplicate = True
            Else
                WriteLog(bolLog, "Doc is not a duplicate")
                bolDuplicate = False
            End If
        Catch ex As Exception
            Dim strError As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in IsDuplicateExport: Line number " & strError & " : " & ex.Message)
            WriteException("ERROR: in IsDuplicateExport: Line number " & strError & " : " & ex.Message, Nothing, Nothing)

        End Try
        fi = Nothing
        Return bolDuplicate
    End Function

        'Update file times of exported files to original file times
    Private Sub UpdateFileTimeStamps(ByVal strFile As String, ByVal datecreated As Date, dateaccessed As Date, datemodified As Date)


        ' Times are set in creation, access, write order; if one setter throws, for example on a
        ' missing or locked file, the remaining ones are not applied and the error is only logged,
        ' never rethrown to the caller.
        Dim fi As FileInfo = New FileInfo(strFile)
        Try
            fi.CreationTime = datecreated
            fi.LastAccessTime = dateaccessed
            fi.LastWriteTime = datemodified
        Catch ex As Exception
            Dim strError As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in UpdateFileTimeStamps: Line number " & strError & " : " & ex.Message)
            WriteException("ERROR: in UpdateFileTimeStamps: Line number " & strError & " : " & ex.Message, Nothing, Nothing)

        End Try
        fi = Nothing
    End Sub




    ''' <summary>
    ''' filesorfolders selects a multi-select file picker ("files") or folder picker ("folders"),
    ''' while folderid and foldertype identify the target. For any other value the dialog opens
    ''' untitled as a file picker, and after OK nothing is imported but a zero summary is still
    ''' written.
    ''' </summary>
    Private Sub ImportHere(ByVal folderid As String, ByVal foldername As String, ByVal isworkspace As Boolean, ByVal foldertype As String, ByVal filesorfolders As String)

        Dim bolImportFile As Boolean

        Dim strStatusCode As String = ""
        Dim ex As Object = Nothing

        Dim strFileExtension As String = ""

        ' Each check shows a message, switches to the import options tab and exits before
        ' SaveSettings and EnableCommands(False), so a failed check leaves settings unsaved and
        ' commands enabled. Presence of the three values is checked first, then each is validated
        ' against the library, and only the first problem is reported.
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

        ' Settings are saved only after all six checks pass.
        SaveSettings()


        WriteLog(bolLog, "Supervised Import Mode " & chkSupervisedImport.Checked.ToString)

        ' Commands are disabled before the dialog opens and re-enabled at the end whether or not
        ' the user confirms it.
        EnableCommands(False)

        Dim dlg As CommonOpenFileDialog = New CommonOpenFileDialog

        Select Case filesorfolders.ToLower
            Case Is = "files"
                dlg.Title = "Select files to import"
                dlg.IsFolderPicker = False
            Case Is = "folders"
                dlg.Title = "Select folders to import"
                dlg.IsFolderPicker = True
        End Select
        dlg.Multiselect = True
        dlg.RestoreDirectory = True

        Dim iManagefoldername As String


        If dlg.ShowDialog() = CommonFileDialogResult.Ok Then
            SetProgressView("Messages")

            TabControl1.SelectedTab = tabProgress

            ' A workspace target is shown by its own name; any other folder type is resolved to a
            ' full path through GetFolderPath for the log and progress list.
            If foldertype = "workspace" Then
                iManagefoldername = foldername
            Else
                iManagefoldername = GetFolderPath(folderid)
            End If

            WriteLog(bolLog, "Importing into " & iManagefoldername)
            Dim litem As ListViewItem = lvProgress.Items.Add("Importing into " & iManagefoldername)
            litem.ForeColor = Color.DarkBlue
            litem.EnsureVisible()


            bolProcessing = True
            btnStopExport.Visible = True


            Dim stopwatch As New Stopwatch

            stopwatch.Start()

            ' These counters are form-level and also updated by ImportFolder, so they are reset
            ' here to make the summary cover this run only.
            totalfailedimportededdocs = 0
            totalimporteddocs = 0
            totalskippedimportededdocs = 0
            totalduplicatedocs = 0

            'Start calculation to keep GUI refreshed
            startTime = DateTime.Now
            ' CalculateProgress runs until cancelCalculation is set True after the import loops;
            ' as a background thread it does not keep the process alive if the form closes
            ' mid-import.
            calculationThread = New Thread(AddressOf CalculateProgress)
            calculationThread.IsBackground = True
            cancelCalculation = False
            calculationThread.Start()

            Select Case filesorfolders.ToLower
                Case Is = "files"
                    Dim intTotalFiles As Integer = dlg.FileNames.Count
                    pbarImport.Maximum = intTotalFiles
                    pbarImport.Value = 0


                    WriteLog(bolLog, "Importing into " & iManagefoldername)

                    For Each file In dlg.FileNames


                        Dim filename = ToExtendedPath(file)

                        ' The bar advances before the file is checked, so skipped and stopped
                        ' files still move it and it reaches Maximum after the last selected file.
                        pbarImport.Value += 1

                        strStatusCode = ""
                        strFileExtension = ""

                        If bolProcessing Then
                            Dim intretrycount As Integer = 0
                            Dim fi As New FileInfo(filename)
                            ' The extension is captured only for names not starting with "~" and
                            ' with non-zero length; otherwise it stays empty, so such files cannot
                            ' take the ZIP branch and go to ImportFile instead.
                            If fi.Name.StartsWith("~") = False Then
                                If fi.Length > 0 Then
                                    strFileExtension = fi.Extension
                                End If
                            End If

                            ' A ZIP is unpacked only when its extension is in validZipExtensions,
                            ' extraction is switched on and the pro license is present; otherwise
                            ' the ZIP is passed to ImportFile like any other file.
                            If validZipExtensions.Contains(strFileExtension) And chkExtractZipFiles.Checked And bolLicensedImportPro Then
                                'Need to extract and import all the candidate files

                                Debug.Print("this is a zip file")
                                litem = lvProgress.Items.Add("Extracting and importing files from ZIP file: " & file)
                                litem.EnsureVisible()
                                WriteLog(bolLog, "Extracting and importing files from ZIP file: " & file)
                                ImportNestedZip(folderid, filename, fi.Name, False)



                            Else

                                ' strStatusCode is cleared per file, so the first pass runs at
                                ' once and later passes wait one second. With importretrycount = 3
                                ' and a file that keeps returning "500", ImportFile is called
                                ' three times with two waits and the file is counted once as
                                ' failed. A "200" or "201" ends the loop immediately.
                                Do Until strStatusCode = "201" Or strStatusCode = "200" Or intretrycount >= importretrycount


                                    Select Case strStatusCode

                                        Case Is = ""
                                        Case Else
                                            Threading.Thread.Sleep(1000)
                                            litem = lvProgress.Items.Add("Retrying import " & file)
                                            litem.EnsureVisible()
                                            litem.ForeColor = Color.Red
                                            WriteLog(bolLog, "Status Code: " & strStatusCode & "...Retrying import " & file)
                                    End Select

                                    intretrycount += 1
                                    bolImportFile = ImportFile(filename, folderid, foldertype, foldername, strStatusCode, "normal", ex, 0, 0, 0, Nothing, "")

                                    If bolImportFile Then
                                        totalimporteddocs += 1
                                        ' Exit For leaves the whole For Each over the selected
                                        ' files, not just the retry loop, so when an unlicensed
                                        ' run reaches doclimitimport the remaining files are
                                        ' neither imported nor counted and control goes straight
                                        ' to the summary.
                                        If totalimporteddocs >= doclimitimport And bolLicensedImport = False And bolLicensedImportPro = False Then
                                            litem = lvProgress.Items.Add("No import license: Only 10 documents can be imported")
                                            litem.EnsureVisible()
                                            litem.ForeColor = Color.DarkOrange
                                            WriteLog(bolLog, "No import license: Only 10 documents can be imported")
                                            Exit For
                                        End If
                                    End If

                                Loop
                                ' Failure is counted once per file, after all retries, from the
                                ' result of the last attempt.
                                If Not bolImportFile Then

                                    totalfailedimportededdocs += 1
                                End If
                            End If

                        End If
                        ' Tested outside the bolProcessing block, so the stopped message is added
                        ' once and the loop ends at the first file boundary after the stop.
                        If bolProcessing = False Then
                            litem = lvProgress.Items.Add("Importing files manually stopped")
                            litem.EnsureVisible
                            litem.ForeColor = Color.LightCoral
                            WriteLog(bolLog, "Importing files manually stopped")
                            Exit For
                        End If

                    Next
                Case Is = "folders"


                    Dim iTotalFiles As Integer = 0

                    totalsize = 0
                    For Each dir In dlg.FileNames

                        ' A first pass totals size and file count through GetDirectoryStats so the
                        ' bar's Maximum matches the per-file increments made inside ImportFolder;
                        ' totalsize is a form-level field.
                        Dim stats As Tuple(Of Long, Integer) = Me.GetDirectoryStats(dir)
                        totalsize += stats.Item1
                        iTotalFiles = iTotalFiles + stats.Item2
                    Next

                    pbarImport.Maximum = iTotalFiles
                    pbarImport.Value = 0

                    ' Each selected folder becomes a new or found folder under the target, with
                    ' its subfolders handled recursively by ImportFolder.
                    For Each dir In dlg.FileNames
                        If bolProcessing Then
                            ImportFolder(dir, folderid, foldertype, foldername)
                        End If
                        If bolProcessing = False Then
                            litem = lvProgress.Items.Add("Importing folders manually stopped")
                            litem.EnsureVisible()
                            litem.ForeColor = Color.LightCoral
                            WriteLog(bolLog, "Importing folders manually stopped")
                            Exit For
                        End If
                    Next

            End Select


            ' Stops the background progress calculation once either branch finishes or is stopped.
            cancelCalculation = True


            stopwatch.Stop()

            WriteLog(bolLog, "***************** Import Summary *****************")
            WriteLog(bolLog, "Number of docs imported: " & totalimporteddocs.ToString)
            WriteLog(bolLog, "Number of duplicate docs not imported: " & totalduplicatedocs.ToString)
            WriteLog(bolLog, "Number of skipped docs not imported: " & totalskippedimportededdocs.ToString)
            WriteLog(bolLog, "Number of failed imports: " & totalfailedimportededdocs.ToString)
            WriteLog(bolLog, "Time to import (s): " & Math.Round((stopwatch.ElapsedMilliseconds / 1000), 3).ToString)
            ' The average is printed only when something was imported, since dividing by zero docs
            ' would give Infinity. For example, 12,500 ms and 5 docs give 12.5 / 5 = 2.5 s per
            ' doc.
            If totalimporteddocs > 0 Then
                WriteLog(bolLog, "Average import time per doc (s): " & Math.Round((stopwatch.ElapsedMilliseconds / 1000 / totalimporteddocs), 3).ToString)
            End If
            WriteLog(bolLog, "**************************************************")

            litem = lvProgress.Items.Add("***************** Import Summary *****************")
            litem = lvProgress.Items.Add("Number of docs imported: " & totalimporteddocs.ToString)

            litem = lvProgress.Items.Add("Number of duplicate docs not imported: " & totalduplicatedocs.ToString)

            litem = lvProgress.Items.Add("Number of skipped docs not imported: " & totalskippedimportededdocs.ToString)
            litem = lvProgress.Items.Add("Number of failed imports: " & totalfailedimportededdocs.ToString)
            If totalimporteddocs > 0 Then
                litem = lvProgress.Items.Add("Average import time per doc (s): " & Math.Round((stopwatch.ElapsedMilliseconds / 1000 / totalimporteddocs), 3).ToString)
            End If
            ' Scrolls to the last summary line added above.
            litem.EnsureVisible()
            WriteLog(bolLog, "Import Finished")
            litem = lvProgress.Items.Add("Import Finished")
            litem.EnsureVisible
            litem.ForeColor = Color.LightCoral
            bolProcessing = False
        End If

        dlg.Dispose()
        EnableCommands(True)

    End Sub


    ''' <summary>
    ''' Imports one local directory into a folder created or found under parentfolderid, then
    ''' recurses into its subdirectories after its own files, so the library mirrors the local tree.
    ''' Each directory logs its own summary, while run-wide totals go through the shared counters.
    ''' </summary>
    Private Sub ImportFolder(ByVal dirname As String, ByVal parentfolderid As String, ByVal parentfoldertype As String, ByVal parentfoldername As String)

        Dim strNewFolderID As String

        Dim lastFolderName As String
        Dim exdirname As String = ToExtendedPath(dirname)

        ' Trailing separators are trimmed before splitting, so a path ending in "\Reports\" yields
        ' "Reports" rather than an empty last segment.
        Dim trimmedPath As String = exdirname.TrimEnd(Path.DirectorySeparatorChar)

        lastFolderName = trimmedPath.Split(Path.DirectorySeparatorChar).Last()


        Dim folder As Object = CreateOrFindFolder(parentfolderid, lastFolderName, parentfoldertype, False, False)
        strNewFolderID = folder("id")

        ' When CreateOrFindFolder returns no id, this directory's files and all its subdirectories
        ' are skipped, with nothing logged here.
        If strNewFolderID <> "" Then
            Dim imported As Boolean


            Dim strStatusCode As String = ""


            Dim filescount As Integer = 0
            Dim filesskippedfailed As Integer = 0
            Dim sw As New Stopwatch
            sw.Start()

            Dim strFileExtension As String = ""
            Dim ex As Object = Nothing

            Try
            For Each file In Directory.EnumerateFiles(exdirname)
                Dim strNonExtendFile As String = FromExtendedPath(file)
                ' pbarImport.Maximum was set in ImportHere from GetDirectoryStats; if more files
                ' are enumerated here than that total, setting Value past Maximum throws and the
                ' Catch below ends this directory, including its subdirectories.
                pbarImport.Value += 1
                ' VB's / gives a Double that is rounded to even when converted to Integer: file 1
                ' of 8 gives 12.5 and shows 12, file 3 of 8 gives 37.5 and shows 38.
                Dim intperc As Integer = ((pbarImport.Value / pbarImport.Maximum) * 100)
                UpdateProgress(intperc, pbarImport.Value, pbarImport.Maximum)
                strStatusCode = ""
                strFileExtension = ""


                ' Once the stop flag is cleared, remaining files are still enumerated and advance
                ' the bar but are not imported.
                If bolProcessing Then
                    Dim intretrycount As Integer = 0
                    Dim fi As New FileInfo(file)
                    If fi.Name.StartsWith("~") = False Then
                        If fi.Length > 0 Then
                            strFileExtension = fi.Extension
                        End If
                    End If
                    If validZipExtensions.Contains(strFileExtension) And chkExtractZipFiles.Checked And bolLicensedImportPro Then
                        'Need to extract and import all the candidate files

                        Debug.Print("this is a zip file")
                        Dim litem As ListViewItem = lvProgress.Items.Add("Extracting and importing files from ZIP file: " & strNonExtendFile)
                        litem.EnsureVisible()
                        WriteLog(bolLog, "Extracting and importing files from ZIP file: " & strNonExtendFile)
                        ImportNestedZip(strNewFolderID, file, fi.Name, False)
                    Else

                        ' Same retry pattern as ImportHere, but with a fixed limit of ten attempts
                        ' instead of importretrycount.
                        Do Until strStatusCode = "201" Or strStatusCode = "200" Or intretrycount >= 10


                            Select Case strStatusCode

                                Case Is = ""
                                Case Else
                                    Threading.Thread.Sleep(1000)
                                    Dim litem As ListViewItem = lvProgress.Items.Add("Retrying import " & strNonExtendFile)
                                    litem.EnsureVisible()
                                    litem.ForeColor = Color.Red
                                    WriteLog(bolLog, "Status Code: " & strStatusCode & "...Retrying import " & strNonExtendFile)
                            End Select

                            intretrycount += 1


                            imported = ImportFile(file, strNewFolderID, "folder", lastFolderName, strStatusCode, "normal", ex, 0, 0, 0, Nothing, "")

                            If imported Then
                                filescount += 1
                                totalimporteddocs += 1
                                ' filescount restarts at zero in each directory, so an unlicensed
                                ' run can import up to doclimitimport files per folder; Exit For
                                ' ends only this directory's file loop, and its summary and
                                ' subdirectories still run.
                                If filescount >= doclimitimport And bolLicensedImportPro = False And bolLicensedImport = False Then
                                    Dim litem As ListViewItem = lvProgress.Items.Add("No import license: Only 10 documents per folder can be imported")
                                    litem.EnsureVisible()
                                    litem.ForeColor = Color.DarkOrange
                                    WriteLog(bolLog, "No import license: Only 10 documents per folder can be imported")

                                    Exit For
                                End If
                            End If
                        Loop
                        If Not imported Then

                            filesskippedfailed += 1
                            totalfailedimportededdocs += 1
                        End If
                    End If

                End If

            Next
            ' The summary covers only files in this directory; each subdirectory logs its own.
            sw.Stop()
            WriteLog(bolLog, "***************** Directory Import Summary *****************")
            WriteLog(bolLog, "Directory: " & dirname)
            WriteLog(bolLog, "Number of docs imported: " & filescount.ToString)
            WriteLog(bolLog, "Number of skipped/failed docs not imported: " & filesskippedfailed.ToString)
            WriteLog(bolLog, "Time to import directory (s): " & Math.Round((sw.ElapsedMilliseconds / 1000), 3).ToString)
            If filescount > 0 Then
                WriteLog(bolLog, "Average import time per doc (s): " & Math.Round((sw.ElapsedMilliseconds / 1000 / filescount), 3).ToString)
            End If
            WriteLog(bolLog, "**************************************************")

            ' Each recursive call has its own Try, so an error in one subdirectory ends only that
            ' branch and its siblings continue.
            For Each dir In Directory.EnumerateDirectories(exdirname)

                If bolProcessing Then
                    ImportFolder(dir, strNewFolderID, "folder", lastFolderName)
                End If

            Next
            Catch exEnum As Exception
                ' Any exception in enumeration or in the loops ends the rest of this directory,
                ' including subdirectories not yet reached, and is logged rather than rethrown.
                Dim strError As String = GetErrorLine(exEnum)
                WriteLog(bolLog, "ERROR: in ImportFolder: Line number " & strError & " : " & exEnum.Message)
                WriteException("ERROR: in ImportFolder: Line number " & strError & " : " & exEnum.Message, Nothing, Nothing)
            End Try

        End If
    End Sub

End Class
