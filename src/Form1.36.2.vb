' Imports mail from a PST file into library folders, and also holds helpers for directory totals,
' progress estimates and zip folder counts. Choosing a file opens it through a Redemption RDO
' session and fills a tree with its mail folders. Importing then walks the selected tree node
' recursively: each message is saved to a temporary .msg file and uploaded with ImportFile into a
' folder made or found by CreateOrFindFolder. ViewPSTFile must run first, because the import reads
' RDOSession and objPSTStore. bolProcessing is the shared stop flag, checked between messages and
' folders, and the run totals feed both the summary and UpdateProgress.
Option Compare Text

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Newtonsoft.Json ' install using NuGet: Newtonsoft.Json
Imports System.ComponentModel
Imports System.Math
Imports System.Threading
Imports System.IO
Imports iwhost
Imports iwinterfaces
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Web
Imports iwto
Imports System.Runtime.CompilerServices
Imports SharpCompress
Imports SharpCompress.Archives
Imports SharpCompress.Archives.Zip
Imports SharpCompress.Common
Imports SharpCompress.Readers
Imports SharpCompress.Writers
Imports <xmlns:ns="x-schema:Form1.xdr">
Imports System.IO.Compression
Imports Microsoft.Win32
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.Runtime.InteropServices
Imports System.Collections.Concurrent


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "PST Files"

    ''' <summary>
    ''' Button entry point; SelectPSTFile does all the work.
    ''' </summary>
    Private Sub btnSelectPSTFile_Click(sender As Object, e As EventArgs) Handles btnSelectPSTFile.Click

        SelectPSTFile()


    End Sub

    Private Sub SelectPSTFile()

        Dim opd As New OpenFileDialog

        ' Any exception from the dialog or from loading is swallowed here with no message.
        ' ViewPSTFile catches its own errors anyway.
        Try

            opd.Title = "Select PST file"
            opd.DefaultExt = ".pst"
            opd.Filter = "Supported Files (*.pst)|*.pst"
            opd.FilterIndex = 2
            opd.RestoreDirectory = True

            ' Only OK loads a file. On Cancel, txtPSTFile and the tree keep their earlier
            ' contents.
            If opd.ShowDialog = Windows.Forms.DialogResult.OK Then
                txtPSTFile.Text = opd.FileName
                ViewPSTFile(txtPSTFile.Text)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' A logged-on session is logged off before a new one replaces it, so the form holds one RDO
    ''' session at a time. The tree is cleared first, so a failed open leaves it empty.
    ''' </summary>
    Private Sub ViewPSTFile(Optional ByRef strPSTFile As String = "")

        Dim rFolder As Redemption.RDOFolder

        Try

            trvPSTFolders.Nodes.Clear()

            If RDOSession IsNot Nothing AndAlso RDOSession.LoggedOn Then
                RDOSession.Logoff()
            End If
            RDOSession = New Redemption.RDOSession
            RDOSession.Logon()

            ' If the path is empty or missing, objPSTStore keeps the store from an earlier call.
            ' The root lookup below then reads that store, or throws into the catch if there is
            ' none.
            If strPSTFile <> "" Then
                If File.Exists(strPSTFile) Then

                    objPSTStore = RDOSession.Stores.AddPSTStore(strPSTFile)

                End If
            End If

            ' The RDO session takes the MAPI session object of a new Outlook instance, and then
            ' Outlook's own session is logged off and the application quit.
            objOutlook = New Microsoft.Office.Interop.Outlook.Application
            RDOSession.MAPIOBJECT = objOutlook.Session.MAPIOBJECT
            objOutlook.Session.Logoff()
            objOutlook.Quit()

            Dim parentnode As TreeNode, bolrootfolder As Boolean = True
            Dim rootname As String

            rFolder = objPSTStore.IPMRootFolder
            ' Backslashes are removed from the folder path for the root node's label, so a path
            ' such as "\Inbox" is shown as "Inbox".
            rootname = rFolder.folderpath.ToString.Replace("\", "")
            ' The node key is the folder EntryID. Import code reads it back through TreeNode.Name
            ' and passes it to GetFolderFromID.
            parentnode = trvPSTFolders.Nodes.Add(rFolder.EntryID, rootname, "Personal Folders")
            RecurseLoadFolders(rFolder, parentnode)
            parentnode.Expand()

        Catch ex As Exception
            WriteLog(bolLog, "PST error: Unable to open the PST file, please make sure you have x64 bit Outlook installed on this PC and have a valid MAPI profile created")
            WriteLog(bolLog, ex.Message)

            WriteExceptionLog("PST error: Unable to open the PST file, please make sure you have x64 bit Outlook installed on this PC and have a valid MAPI profile created")
            WriteExceptionLog(ex.Message)

            MessageBox.Show("Unable to open the PST file, please make sure you have x64 bit Outlook installed on this PC and have a valid MAPI profile created")
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the tree depth-first, adding only folders whose default message class is "IPM.Note".
    ''' Option Compare Text makes that match case-insensitive. A folder that fails the test is
    ''' skipped with all its subfolders, so mail folders under it never appear and are never
    ''' imported.
    ''' </summary>
    Public Sub RecurseLoadFolders(objFolder As Redemption.RDOFolder, parentnode As TreeNode)

        Dim rFolder As Redemption.RDOFolder, rnode As TreeNode

        For Each rFolder In objFolder.Folders
            If rFolder.DefaultMessageClass = "IPM.Note" Then
                rnode = parentnode.Nodes.Add(rFolder.EntryID, rFolder.Name, "Folder")
                RecurseLoadFolders(rFolder, rnode)
                rnode.Expand()
                ' Lets the form repaint and respond to input while large folder trees load.
                Application.DoEvents()
            End If
        Next

    End Sub

    Private Sub tsmiImportPSTFolders_Click(sender As Object, e As EventArgs) Handles tsmiImportPSTFolders.Click
        ImportPSTFolders()
    End Sub


    ''' <summary>
    ''' A right-click makes the clicked node the selected one. ImportPSTFolders works from
    ''' SelectedNode, so the context-menu import then acts on the node under the mouse.
    ''' </summary>
    Private Sub trvPSTFolders_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles trvPSTFolders.NodeMouseClick

        If e.Button = MouseButtons.Right Then
            Me.trvPSTFolders.SelectedNode = e.Node
        End If

    End Sub

    ''' <summary>
    ''' Checks the author and email doc class in order, returning to the options tab on the first
    ''' failure. It then saves settings, imports the selected node and its whole subtree, and writes
    ''' a summary to the log and the progress list.
    ''' </summary>
    Private Sub ImportPSTFolders()
        ' upload documents from PST files
        Dim rFolder As Redemption.RDOFolder, rnode As TreeNode, lvwitem As ListViewItem, foldercode As String = trvPSTFolders.SelectedNode?.Tag,
            searchtext As String, parentfolderid As String, pstrootfolderid As String, strtype As String
        Dim delimeter As String = "\", strCode As String = ""

        If cbAuthor.Text = "" Then
            MessageBox.Show("Please select an author for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        If cbEmailDocClass.Text = "" Then
            MessageBox.Show("Please select an email doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        ' ValidateMetadata checks that the typed author exists in the library, so a free-typed
        ' name is rejected before any upload.
        If ValidateMetadata(False, "users", cbAuthor.Text, libraryid) = False Then
            MessageBox.Show("Please select a valid author for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        If ValidateMetadata(False, "classes", cbEmailDocClass.Text, libraryid) = False Then
            MessageBox.Show("Please select a valid email doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        ' Settings are saved only once every check has passed.
        SaveSettings()

        ' If no node is selected, rnode is Nothing and reading rnode.Name below throws. The catch
        ' then logs it and re-enables the commands.
        rnode = trvPSTFolders.SelectedNode

        Dim swImport As New System.Diagnostics.Stopwatch
        swImport.Start()
        Dim estimatedtimeperemail As Double

        Try

            bolProcessing = True

            btnStopExport.Visible = True

            WriteLog(bolLog, "Supervised Import Mode (PST file) " & chkSupervisedImport.Checked.ToString)

            EnableCommands(False)

            SetProgressView("Messages")
            TabControl1.SelectedTab = tabProgress
            WriteLog(bolLog, "Importing into " & lblImportPSTLocation.Text)

            lvwitem = lvProgress.Items.Add("Importing into " & lblImportPSTLocation.Text)
            lvwitem.ForeColor = Color.DarkBlue
            lvwitem.EnsureVisible()

            bolProcessing = True
            ' The totals are reset for each run. ImportPSTFolder and the upload code increment
            ' them while the tree is walked.
            totalfailedimportededdocs = 0
            totalimporteddocs = 0
            totalduplicatedocs = 0

            ' The destination root folder id and its type come from the form's text boxes, not
            ' from the PST.
            pstrootfolderid = txtPSTRootImportID.Text
            strtype = txtPSTRootFolderType.Text
            rFolder = objPSTStore.GetFolderFromID(rnode.Name)

            ' Passing True for pstroot names the top destination folder after the tree node text
            ' rather than the PST folder name.
            ImportPSTFolder(rFolder, rnode, pstrootfolderid, strtype, True)


            bolProcessing = False

            lvwitem = lvProgress.Items.Add("Finished")
            lvwitem.ForeColor = Color.Green
            lvwitem.EnsureVisible()

            EnableCommands(True)

        Catch ex As Exception

            ' GetErrorLine pulls the failing location from the exception for the log entry.
            Dim strline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ImportPSTFolders - Main loop (PST Import): Line number " & strline & " : " & ex.Message)
            WriteException("ERROR: in ImportPSTFolders - Main loop (PST Import) Line number " & strline & " : " & ex.Message)

            bolProcessing = False
            EnableCommands(True)

        End Try

        ' The summary runs after both success and a caught exception, so a failed run still
        ' reports the counts reached so far.
        swImport.Stop()

        WriteLog(bolLog, "***************** Import Summary *****************")
        WriteLog(bolLog, "Number of emails imported from PST: " & totalimporteddocs.ToString)
        WriteLog(bolLog, "Number of duplicate emails not imported from PST: " & totalduplicatedocs.ToString)
        WriteLog(bolLog, "Total number of emails not imported from PST: " & totalfailedimportededdocs.ToString)
        WriteLog(bolLog, "Time to import from (s): " & Math.Round(swImport.ElapsedMilliseconds / 1000, 3).ToString)
        If totalimporteddocs > 0 Then
            ' Example: 30,000 ms elapsed with 12 emails imported gives 30 / 12 = 2.5 s. The guard
            ' keeps a zero count from dividing.
            WriteLog(bolLog, "Average import time per email (s): " & Math.Round((swImport.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString)
        End If
        WriteLog(bolLog, "**************************************************")
        lvwitem = lvProgress.Items.Add("***************** Import Summary *****************")
        lvwitem = lvProgress.Items.Add("Number of emails imported from PST: " & totalimporteddocs.ToString)
        lvwitem = lvProgress.Items.Add("Number of duplicate emails not imported from PST: " & totalduplicatedocs.ToString)
        lvwitem = lvProgress.Items.Add("Total number of emails not imported from PST: " & totalfailedimportededdocs.ToString)

        If totalimporteddocs > 0 Then
            lvwitem = lvProgress.Items.Add("Average import time per email (s): " & Math.Round((swImport.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString)
        End If

        ' lvwitem is the last summary row added, so the list scrolls to the end of the summary.
        lvwitem.EnsureVisible()

    End Sub

    ''' <summary>
    ''' Makes or finds the destination folder for one PST folder and uploads its messages one by
    ''' one. It then recurses into the child tree nodes, not the PST's own subfolders, so only
    ''' folders shown in the tree are imported. Each child's new folder id becomes the parent id one
    ''' level down.
    ''' </summary>
    Private Sub ImportPSTFolder(pstFolder As Redemption.RDOFolder, thisnode As TreeNode, parentfolderid As String, foldertype As String, pstroot As Boolean)
        Dim bolImportResult As Boolean
        Dim rFolders As Object, lvwitem As ListViewItem
        Dim swImport As New Stopwatch
        Dim pstSubFolder As Redemption.RDOFolder
        Dim rSubRfolder As Object, pstitem As Object
        Dim newfolderid As String = "", newfoldername As String = "", rMessage As Object
        Dim pstentryid As String, strfilename As String, strmsgvalue As String, intRetryCount As Integer
        Dim opmetadata As New Dictionary(Of String, String)
        Dim zippedfilecreateddate As Object = Nothing

        Try

            Debug.Print(pstFolder.Name)

            If pstroot = True Then
                ' The root level uses the tree node text as the folder name. Deeper levels use the
                ' PST folder name.
                rFolders = CreateOrFindFolder(parentfolderid, thisnode.Text, foldertype, False, True)
            Else
                rFolders = CreateOrFindFolder(parentfolderid, pstFolder.Name, foldertype, False, True)
            End If
            ' The result is indexed by "id" and "name". Messages are uploaded only when both are
            ' present.
            newfolderid = rFolders("id")
            newfoldername = rFolders("name")

            ' Below the first level every destination is created with type "folder", whatever type
            ' the root used.
            foldertype = "folder"

            If pstFolder.Items.Count > 0 Then

                For Each rMessage In pstFolder.Items

                    Try
                        pstentryid = pstFolder.StoreID
                        ' Each message is loaded again from the store by its entry id before being
                        ' saved.
                        pstitem = objPSTStore.GetMessageFromID(rMessage.entryid)

                        Debug.Print(pstitem.Subject)
                        Debug.Print(pstitem.conversationindex)

                        ' The file name comes from the message field with this tag. Characters not
                        ' allowed in Windows file names, and the apostrophe, are removed before it
                        ' is used as a temp file name.
                        strfilename = CStr(pstitem.Fields(&H1035001E))
                        strfilename = strfilename.Replace(":", "")
                        strfilename = strfilename.Replace("/", "")
                        strfilename = strfilename.Replace("\", "")
                        strfilename = strfilename.Replace("?", "")
                        strfilename = strfilename.Replace("*", "")
                        strfilename = strfilename.Replace(Chr(34), "")
                        strfilename = strfilename.Replace("'", "")
                        strfilename = strfilename.Replace(">", "")
                        strfilename = strfilename.Replace("<", "")
                        strfilename = strfilename.Replace("|", "")

                        ' Each message is written to the temp directory as a .msg file. The
                        ' Finally block deletes it after its upload attempts.
                        strfilename = Path.GetTempPath & strfilename & ".msg"
                        pstitem.SaveAs(strfilename)

                        If newfolderid IsNot Nothing And newfoldername <> "" Then

                            strmsgvalue = ""

                            If bolProcessing = True Then

                                intRetryCount = 0

                                ' Retries the upload until the status in strmsgvalue is "200" or
                                ' "201", or importretrycount attempts are spent. Example: with
                                ' importretrycount 3 and three failing statuses, the first try
                                ' runs at once and the second and third each wait one second and
                                ' log a retry.
                                Do While strmsgvalue <> "201" And strmsgvalue <> "200" And intRetryCount < importretrycount

                                    Select Case strmsgvalue
                                        ' An empty status means this is the first attempt, so
                                        ' there is no delay or retry message.
                                        Case ""
                                        Case Else
                                            Thread.Sleep(1000)
                                            lvwitem = lvProgress.Items.Add("Retrying email import from PST: " & pstitem.subject)
                                            lvwitem.EnsureVisible()
                                            lvwitem.ForeColor = Color.Red
                                            WriteLog(bolLog, "Status Code: " & strmsgvalue & "...Retrying email import from PST: " & pstitem.subject)
                                    End Select

                                    intRetryCount += 1

                                    opmetadata = New Dictionary(Of String, String)

                                    ' Names longer than 254 characters are cut to their first 254
                                    ' characters.
                                    If pstitem.subject.length > 254 Then
                                        opmetadata.Add("name", pstitem.subject.ToString.Substring(0, 254))
                                    Else
                                        opmetadata.Add("name", pstitem.subject)
                                    End If
                                    opmetadata.Add("type", "MIME")
                                    opmetadata.Add("class", cbEmailDocClass.Text)

                                    bolImportResult = ImportFile(strfilename, newfolderid, "folder", newfoldername, strmsgvalue, "pst", zippedfilecreateddate, 0, 0, 0, opmetadata, "")

                                    If bolImportResult = True Then
                                        totalimporteddocs += 1
                                    End If

                                    ' Exit For leaves both the retry loop and the message loop, so
                                    ' the rest of this folder is skipped. totalimporteddocs counts
                                    ' the whole run, so once the cap is reached each later folder
                                    ' stops after one message attempt, though subfolders are still
                                    ' visited.
                                    If totalimporteddocs >= doclimitimportpro And bolLicensedImportPro = False And bolLicensedImport = True Then
                                        lvwitem = lvProgress.Items.Add("No import pro license: Only 10 emails per folder can be imported")
                                        lvwitem.EnsureVisible()
                                        lvwitem.ForeColor = Color.DarkOrange
                                        WriteLog(bolLog, "No import pro license: Only 10 emails per folder can be imported")
                                        Exit For
                                    End If

                                    If totalimporteddocs >= doclimitimport And bolLicensedImport = False And bolLicensedImportPro = False Then
                                        lvwitem = lvProgress.Items.Add("No import license: Only 10 emails per folder can be imported")
                                        lvwitem.EnsureVisible()
                                        lvwitem.ForeColor = Color.DarkOrange
                                        WriteLog(bolLog, "No import license: Only 10 emails per folder can be imported")
                                        Exit For
                                    End If

                                Loop

                                ' A message counts as failed once, after its retries are spent,
                                ' not once per attempt.
                                If bolImportResult = False Then
                                    totalfailedimportededdocs += 1
                                End If

                            End If

                            ' The stop flag is checked after each message, so a manual stop ends
                            ' the folder after the current upload.
                            If bolProcessing = False Then

                                lvwitem = lvProgress.Items.Add("Importing files from PST manually stopped")
                                lvwitem.EnsureVisible()
                                lvwitem.ForeColor = Color.LightCoral
                                WriteLog(bolLog, "Importing files from PST manually stopped")
                                Exit For

                            End If

                        End If

                    Catch ex As Exception
                        ' An exception in one message counts it as failed and moves on to the next
                        ' message. It does not abort the folder.
                        totalfailedimportededdocs += 1
                        WriteLog(bolLog, "ERROR: in ImportPSTFolder - message import (PST Import): " & ex.Message)
                    Finally
                        ' The temp .msg file is removed whether the upload succeeded, failed or
                        ' threw.
                        If System.IO.File.Exists(strfilename) Then
                            System.IO.File.Delete(strfilename)
                        End If
                    End Try

                    If bolProcessing = False Then
                        Exit For
                    End If

                Next

            End If

            ' Subfolders are imported only if no stop was requested. Each child node's Name holds
            ' the EntryID used to fetch its PST folder.
            If bolProcessing = True Then

                For Each rSubRfolder In thisnode.Nodes
                    pstSubFolder = objPSTStore.GetFolderFromID(rSubRfolder.Name)

                    ImportPSTFolder(pstSubFolder, rSubRfolder, newfolderid, foldertype, False)
                    If bolProcessing = False Then
                        Exit For
                    End If

                Next
            End If

        Catch ex As Exception
            ' Folder-level failures, such as CreateOrFindFolder throwing, are logged. The caller
            ' then goes on with its next sibling folder.
            Dim strline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ImportPSTFolder - Main loop (PST Import): Line number " & strline & " : " & ex.Message)
            WriteException("ERROR: in ImportPSTFolder - Main loop (PST Import) Line number " & strline & " : " & ex.Message)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Clears the zip file list and moves the space between the tree and the list. The list is
    ''' shown only while the box is checked.
    ''' </summary>
    Private Sub chkViewZipFiles_CheckedChanged(sender As Object, e As EventArgs) Handles chkViewZipFiles.CheckedChanged

        lvZipFiles.Items.Clear()
        If chkViewZipFiles.Checked = True Then
            tvZIPFolders.Width = 362
            lvZipFiles.Visible = True
        Else
            tvZIPFolders.Width = 668
            lvZipFiles.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Adds up total bytes and file count under a directory. It walks depth-first with an explicit
    ''' stack, so deep trees need no recursion. Extended-length paths let it reach paths longer than
    ''' the classic Windows limit. Files or folders that cannot be read are only written to debug
    ''' output, so the totals can undercount.
    ''' </summary>
    Public Function GetDirectoryStats(directoryPath As String) As Tuple(Of Long, Integer)

        Dim totalSize As Long = 0
        Dim totalFiles As Integer = 0

        Dim extendedPath As String = ToExtendedPath(directoryPath)
        Dim dirStack As New Stack(Of String)
        dirStack.Push(extendedPath)

        While dirStack.Count > 0
            Dim currentDir As String = dirStack.Pop()

            Try
                ' Process files in the current directory
                For Each filePath In Directory.EnumerateFiles(currentDir)
                    Try
                        totalSize += New FileInfo(filePath).Length
                        totalFiles += 1
                    Catch ex As Exception
                        Debug.WriteLine($"Skipped file: {filePath} — {ex.Message}")
                    End Try
                Next

                ' Queue subdirectories
                For Each subDir In Directory.EnumerateDirectories(currentDir)
                    ' Subdirectory paths keep the extended prefix of their parent, so every later
                    ' level is extended too.
                    dirStack.Push(subDir)
                Next

            Catch ex As UnauthorizedAccessException
                Debug.WriteLine($"Skipped (access denied): {currentDir}")
            Catch ex As Exception
                Debug.WriteLine($"Skipped: {currentDir} — {ex.Message}")
            End Try
        End While

        Return New Tuple(Of Long, Integer)(totalSize, totalFiles)

    End Function

    ''' <summary>
    ''' Examples: "C:\data" becomes "\\?\C:\data", and "\\server\share\x" becomes
    ''' "\\?\UNC\server\share\x". A relative path is resolved against the current directory first.
    ''' Empty or already prefixed input is returned unchanged.
    ''' </summary>
    Private Function ToExtendedPath(inputPath As String) As String

        ' Skip if already extended
        If String.IsNullOrEmpty(inputPath) Then Return inputPath
        If inputPath.StartsWith("\\?\") Then Return inputPath

        ' Get the full resolved path
        Dim fullPath = Path.GetFullPath(inputPath)

        ' If it's a UNC path (e.g. \\Server\Share), use UNC extended format
        If fullPath.StartsWith("\\") Then
            Return "\\?\UNC\" & fullPath.Substring(2)
        Else
            Return "\\?\" & fullPath
        End If

    End Function

    ''' <summary>
    ''' Reverses ToExtendedPath. "\\?\UNC\server\share" loses its 8-character prefix and gets "\\"
    ''' back, giving "\\server\share". "\\?\C:\data" loses 4 characters, giving "C:\data".
    ''' </summary>
    Private Function FromExtendedPath(extendedPath As String) As String
        If String.IsNullOrEmpty(extendedPath) Then Return extendedPath
        If extendedPath.StartsWith("\\?\UNC\") Then
            Return "\\" & extendedPath.Substring(8)
        ElseIf extendedPath.StartsWith("\\?\") Then
            Return extendedPath.Substring(4)
        Else
            Return extendedPath
        End If
    End Function

    ''' <summary>
    ''' Same stack walk without extended paths. GetFiles and GetDirectories build whole arrays per
    ''' level, and errors are skipped without any output.
    ''' </summary>
    Public Function GetDirectoryStats_old1(directoryPath As String) As Tuple(Of Long, Integer)
        Dim totalSize As Long = 0
        Dim totalFiles As Integer = 0

        Try
            Dim dirStack As New Stack(Of String)
            dirStack.Push(directoryPath)

            While dirStack.Count > 0
                Dim currentDir = dirStack.Pop()
                Try
                    ' Add up file sizes in current directory
                    For Each filePath In System.IO.Directory.GetFiles(currentDir)
                        Try
                            Dim fi As New FileInfo(filePath)
                            totalSize += fi.Length
                            totalFiles += 1
                        Catch
                            ' Skip inaccessible files
                        End Try
                    Next

                    ' Push subdirectories onto the stack
                    For Each subDir In System.IO.Directory.GetDirectories(currentDir)
                        dirStack.Push(subDir)
                    Next
                Catch ex As UnauthorizedAccessException
                    ' Skip inaccessible folders
                Catch ex As Exception
                End Try
            End While
        Catch ex As Exception
            Throw New Exception($"Error calculating directory size: {ex.Message}", ex)
        End Try

        Return New Tuple(Of Long, Integer)(totalSize, totalFiles)

    End Function

    ''' <summary>
    ''' Keeps recomputing the percentage from pbarImport and pushing estimates until
    ''' cancelCalculation is set elsewhere. It then clears both labels. An exception ends the loop
    ''' silently.
    ''' </summary>
    Private Sub CalculateProgress()

        Try

            Dim intpercentagecounter As Integer

            Do

                ' Example: Value 25 and Maximum 200 give 12.5, which CInt rounds to even, giving
                ' 12.
                intpercentagecounter = CInt(pbarImport.Value / pbarImport.Maximum * 100)

                UpdateProgress(intpercentagecounter, pbarImport.Value, pbarImport.Maximum)

            Loop While cancelCalculation = False

            UpdateUI("", "")

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Estimates time remaining by straight-line extrapolation from elapsed time and percent
    ''' complete. The clock starts on the first call that finds startTime unset. Example: 20% after
    ''' 60 s is 3 s per percent, times the 80% left, giving 240 s, shown as "Time remaining: 04:00".
    ''' </summary>
    Private Sub UpdateProgress(progressPercentage As Integer, imported As Integer, totalfiles As Integer)

        Dim elapsedTime As TimeSpan, remainingTime As TimeSpan, estimatedTotalTime As Double, remainingMilliseconds As Double
        Dim formattedTime As String, averagetimepercentage As Double, estimatedTotalTimeSeconds As Double, docresults As String

        docresults = $"Imported:{totalimporteddocs} Duplicates:{totalduplicatedocs} Skipped:{totalskippedimportededdocs} Failed:{totalfailedimportededdocs}"

        If startTime = DateTime.MinValue Then startTime = DateTime.Now
        elapsedTime = DateTime.Now - startTime

        ' Estimate total time based on current progress
        If progressPercentage > 0 Then
            averagetimepercentage = 100 - progressPercentage
            estimatedTotalTime = elapsedTime.TotalSeconds / progressPercentage
            estimatedTotalTimeSeconds = estimatedTotalTime * averagetimepercentage
            remainingTime = TimeSpan.FromSeconds(estimatedTotalTimeSeconds)

            ' Format remaining time as Hours:Minutes:Seconds
            If remainingTime.TotalHours >= 1 Then
                formattedTime = $"Time remaining: {remainingTime.Hours:D2}:{remainingTime.Minutes:D2}:{remainingTime.Seconds:D2}"
            Else
                formattedTime = $"Time remaining: {remainingTime.Minutes:D2}:{remainingTime.Seconds:D2}"
            End If

            ' Update the UI with calculated time remaining and document count
            UpdateUI(formattedTime, docresults)

        End If

    End Sub

    ''' <summary>
    ''' Called from both the UI thread and other threads. Off the UI thread it re-invokes itself
    ''' through Invoke, which blocks until the labels are set.
    ''' </summary>
    Private Sub UpdateUI(result As String, doccounts As String)
        If Me.InvokeRequired Then
            ' Use Invoke to update UI from the main thread
            Me.Invoke(New Action(Of String, String)(AddressOf UpdateUI), result, doccounts)
        Else
            ' Update the UI elements
            lblTimeRemaining.Text = result
            lblDocCounts.Text = doccounts
        End If
    End Sub

    ''' <summary>
    ''' Counts file entries whose key begins with the folder path. Nested files count too, so
    ''' "docs/sub/a.txt" counts for "docs". Directory entries and the folder entry itself are
    ''' excluded.
    ''' </summary>
    Public Function CountFilesInZipFolder(zip As IArchive, folderPath As String) As Integer

        Dim fileCount As Integer = 0

        ' Make sure the folder path ends with a slash (to ensure it's treated as a directory)
        If Not folderPath.EndsWith("/") AndAlso Not String.IsNullOrEmpty(folderPath) Then
            folderPath &= "/"
        End If

        ' Loop through the entries in the ZIP archive
        For Each entry In zip.Entries
            ' Check if the entry is within the specified folder
            If entry.Key.StartsWith(folderPath) AndAlso Not entry.IsDirectory AndAlso entry.Key <> folderPath Then
                ' Increment file count for files in the specified folder
                fileCount += 1
            End If
        Next

        ' Return the total number of files in the folder
        Return fileCount

    End Function

End Class
