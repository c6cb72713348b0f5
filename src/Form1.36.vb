Option Compare Text

Imports System.IO
Imports iwhost
Imports iwinterfaces
Imports System.Web
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Web.Script.Serialization
Imports System.Net.Http.Headers
Imports Microsoft.WindowsAPICodePack.Shell
Imports SharpCompress
Imports System.Data.Common
Imports System.Xml.Linq

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' Cached rows for the virtual PST-messages ListView.
    ' Populated in ShowPSTMessages and consumed by RetrieveVirtualItem.


    ' Helper: safely release COM objects.
    ' The constraint means T must be a reference type (class), so COM proxies such as
    ' Redemption.RDOFolder can be passed in and cleared.
    Private Sub ReleaseCom(Of T As Class)(ByRef o As T)
        ' Errors while releasing are ignored so cleanup in Finally blocks never throws over the
        ' original error.
        Try
            ' Objects that are not COM proxies are only set to Nothing, not released.
            If o IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(o) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(o)
            End If
        Catch
        End Try
        ' The caller's variable is cleared through ByRef, so a second call on the same variable
        ' does nothing; ImportPSTFolder relies on this when it releases rdoitemcollection twice.
        o = Nothing
    End Sub

    ' Close a PST session so that you can open a new session
    Private Sub ClosePSTSession()
        ' Release the store before logging off — cannot log off with tables open
        ReleaseCom(objPSTStore)

        ' The session object itself is kept and reused by ViewPSTFile; only the store is released
        ' and the logon ended.
        If RDOSession IsNot Nothing Then
            ' Forces finalisation of COM wrappers that were never released explicitly, so no
            ' folder or table still holds the store when Logoff runs.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            WriteLog(True, "PST session: store released, logging off")

            Try
                ' Logoff errors are ignored so a broken previous session never blocks opening
                ' another PST.
                If RDOSession.LoggedOn Then RDOSession.Logoff()
            Catch
            End Try

            WriteLog(True, "PST session: logged off")
        End If
    End Sub

    ' View a PST file and its folders
    Private Sub ViewPSTFile(Optional ByRef strPSTFile As String = "")
        Dim objRootFolder As Redemption.RDOFolder = Nothing

        Try
            ' The tree and message list are cleared before the file is checked, so a missing file
            ' leaves both empty rather than showing the previous PST.
            trvPSTFolders.Nodes.Clear()
            ClearPSTMessages()

            If strPSTFile = "" OrElse Not System.IO.File.Exists(strPSTFile) Then
                MessageBox.Show("PST file not found: " & strPSTFile)
                Exit Sub
            End If

            ' Any previously opened store is released and logged off before the new one is logged
            ' on.
            ClosePSTSession()

            ' Logon using the Redemption session
            If RDOSession Is Nothing Then
                RDOSession = New Redemption.RDOSession
            End If

            'Log the store into the session
            objPSTStore = RDOSession.LogonPstStore(strPSTFile)

            ' Navigate store folders...
            objRootFolder = objPSTStore.IPMRootFolder
            ' Backslashes are stripped from the root folder path to give the display text of the
            ' top node.
            Dim strFolderPath As String = CObj(objRootFolder).FolderPath.ToString.Replace("\", "")

            Dim treenode As TreeNode
            ' Node keys hold folder EntryIDs; ShowPSTMessages and the import look folders up with
            ' GetFolderFromID(node.Name), so the key must stay the EntryID.
            treenode = trvPSTFolders.Nodes.Add(objRootFolder.EntryID, strFolderPath, "Personal Folders")
            ' Suppress screen updates while building the tree.
            ' Every Add() call without BeginUpdate/EndUpdate triggers a repaint,
            ' causing a heavy flicker on large PST folder structures.
            trvPSTFolders.BeginUpdate()
            Try
                ' recursively go through the RDOFolder structure to get the folders in the PST file right down the tree...
                RecurseLoadFolders(objRootFolder, treenode)
            Finally
                ' In Finally so the tree is repainted even if loading a folder throws.
                trvPSTFolders.EndUpdate()
            End Try

            treenode.Expand()

        Catch ex As Exception
            WriteLog(bolLog, "PST error: Unable to open the PST file " & strPSTFile & ": " & ex.Message)
            WriteExceptionLog("PST error: Unable to open the PST file " & strPSTFile & ": " & ex.Message)
            MessageBox.Show("Unable to open the PST file. Please make sure 64-bit Outlook is installed on this PC." & vbCrLf & vbCrLf & ex.Message)
        Finally
            ReleaseCom(objRootFolder)
        End Try
    End Sub

    ' Recursively create a treeview of the PST folders
    Public Sub RecurseLoadFolders(ByVal objFolder As Redemption.RDOFolder, ByVal parentnode As System.Windows.Forms.TreeNode)
        ' Root RDOFolder
        ' RDOFolders collection (in a subfolder)
        ' Declare the next level folder as a TreeNode
        Dim rdofoldercollection As Redemption.RDOFolders = Nothing


        Try
            rdofoldercollection = objFolder.Folders
            Dim intFolderCount As Integer
            intFolderCount = rdofoldercollection.Count

            Dim y As Integer
            ' Redemption collections are 1-based, so the loop runs from 1 to Count inclusive; an
            ' empty collection runs zero times.
            For y = 1 To intFolderCount
                Dim thisfolder As Redemption.RDOFolder = Nothing

                Try
                    thisfolder = rdofoldercollection.Item(y)
                    ' Only mail folders are added; a non-mail folder is skipped with its whole
                    ' subtree, including any mail folders under it. Option Compare Text makes this
                    ' comparison case-insensitive.
                    If thisfolder.DefaultMessageClass = "IPM.Note" Then
                        ' Create node for next folder item
                        ' check to make sure this is a mail item
                        Dim thisnode As System.Windows.Forms.TreeNode
                        thisnode = parentnode.Nodes.Add(thisfolder.EntryID, thisfolder.Name, "Folder")

                        ' Do the next level
                        RecurseLoadFolders(thisfolder, thisnode)
                        ' Expanded after its children are added so the loaded tree is shown open.
                        thisnode.Expand()
                    End If
                Finally
                    ReleaseCom(thisfolder)
                End Try
            Next
            ' Keep UI responsive during recursive folder load
            Application.DoEvents()
        Finally
            ReleaseCom(rdofoldercollection)
        End Try
    End Sub

    Private Sub tsmiImportPSTFolders_Click(sender As Object, e As EventArgs) Handles tsmiImportPSTFolders.Click
        ImportPSTFolders()
    End Sub

    ' Select the PST folder that has been right clicked on
    Private Sub trvPSTFolders_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles trvPSTFolders.NodeMouseClick
        ' Selecting on right click makes the context menu import act on the clicked node; the
        ' selection also raises AfterSelect, which can load its messages.
        If e.Button = MouseButtons.Right Then
            ' Get the clicked node
            trvPSTFolders.SelectedNode = e.Node
        End If
    End Sub

    Private Sub trvPSTFolders_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles trvPSTFolders.AfterSelect
        If chkViewPSTMessages.Checked Then
            ShowPSTMessages()
        End If
    End Sub

    Private Sub chkViewPSTMessages_CheckedChanged(sender As Object, e As EventArgs) Handles chkViewPSTMessages.CheckedChanged
        Dim isChecked = chkViewPSTMessages.Checked
        lvPSTMessages.Visible = isChecked
        lblPSTMessageCount.Visible = isChecked
        ' Visibility is set before the panes are laid out so the layout sees the new state.
        LayoutPSTPanes()

        If isChecked Then
            ShowPSTMessages()
        Else
            ClearPSTMessages()
        End If
    End Sub

    ' Clear the message list and reset the count label.
    ' Sets VirtualListSize = 0 instantly with no per-row COM overhead.
    Private Sub ClearPSTMessages()
        ' The list size is set to zero before the rows are cleared so RetrieveVirtualItem is never
        ' asked for an index beyond pstMessageRows.
        lvPSTMessages.VirtualListSize = 0
        pstMessageRows.Clear()
        lblPSTMessageCount.Text = "Select a folder to view its messages"
    End Sub

    ' Load messages for the currently selected PST folder into the virtual ListView.
    ' All COM objects are released in a Finally block — even if an exception is
    ' thrown part-way through.
    Private Sub ShowPSTMessages()
        Dim selectedNode = trvPSTFolders.SelectedNode

        ' Locals declared before the Try so Finally can always reach them.
        Dim objFolder As Redemption.RDOFolder = Nothing
        Dim objItems As Redemption.RDOItems = Nothing
        Dim mapiTable As Object = Nothing
        ' Rows are collected here and copied into pstMessageRows only after the whole table is
        ' read, so a failure part-way leaves an empty list, not a partial one.
        Dim newRows As New List(Of String())
        Dim loadedOK As Boolean = False

        ' Cleared before the null checks so an earlier folder's rows are never left on screen.
        ClearPSTMessages()
        If selectedNode Is Nothing OrElse objPSTStore Is Nothing Then Exit Sub

        Dim savedCursor = Cursor.Current
        Try
            Cursor.Current = Cursors.WaitCursor

            objFolder = objPSTStore.GetFolderFromID(selectedNode.Name)
            objItems = objFolder.Items

            mapiTable = objItems.MAPITable

            ' Configure the table via late binding.
            mapiTable.Columns = "Subject, SenderName, ReceivedTime"
            ' The second argument requests descending order, so the newest message comes first.
            mapiTable.Sort("ReceivedTime", True)
            mapiTable.GoToFirst()

            ' GetRow returns an array as an Object; IsArray is checked before
            ' casting to System.Array.
            Dim [variant] As Object = mapiTable.GetRow()

            ' The loop ends at the first GetRow result that is not an array.
            Do While IsArray([variant])
                Dim vRow As Array = DirectCast([variant], Array)
                ' The column order set above fixes the positions: subject at the lower bound, then
                ' sender, then received time.
                Dim lb As Integer = vRow.GetLowerBound(0)
                Dim rawSubject = vRow.GetValue(lb)
                Dim rawSender = vRow.GetValue(lb + 1)
                Dim rawDate = vRow.GetValue(lb + 2)

                ' Missing or non-string values fall back to display defaults, so every row holds
                ' three strings.
                Dim subject As String = If(TypeOf rawSubject Is String AndAlso CStr(rawSubject) <> "",
                                           CStr(rawSubject), "(no subject)")
                Dim sender As String = If(TypeOf rawSender Is String, CStr(rawSender), "")
                ' "g" gives the current culture's short date and short time.
                Dim receivedTime As String = If(TypeOf rawDate Is Date, CDate(rawDate).ToString("g"), "")

                newRows.Add({subject, sender, receivedTime})
                [variant] = mapiTable.GetRow()
            Loop

            loadedOK = True
        Catch ex As Exception
            Dim exline = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ShowPSTMessages: Line number " + exline + " : " + ex.Message)
            WriteExceptionLog("ERROR: in ShowPSTMessages: Line number " + exline + " : " + ex.Message)
        Finally
            ReleaseCom(Of Object)(mapiTable)
            ReleaseCom(objItems)
            ReleaseCom(objFolder)
            Cursor.Current = savedCursor
        End Try

        If loadedOK Then
            pstMessageRows.AddRange(newRows)
            ' The size is set only after the rows are in place, because the ListView may request
            ' items as soon as the size changes.
            lvPSTMessages.VirtualListSize = pstMessageRows.Count
            lblPSTMessageCount.Text = pstMessageRows.Count.ToString("N0") &
                                      If(pstMessageRows.Count = 1, " message in ", " messages in ") &
                                      selectedNode.Text
        Else
            lblPSTMessageCount.Text = "Unable to read the messages in " & selectedNode.Text
        End If
    End Sub

    ' Called by the virtual ListView whenever it needs to render or hit-test row itemIndex.
    Private Sub lvPSTMessages_RetrieveVirtualItem(sender As Object, e As RetrieveVirtualItemEventArgs) Handles lvPSTMessages.RetrieveVirtualItem
        ' Valid only while VirtualListSize never exceeds pstMessageRows.Count; the clear and load
        ' paths keep that order.
        Dim cols = pstMessageRows(e.ItemIndex)
        e.Item = New ListViewItem(cols) With {.ToolTipText = cols(0)}
    End Sub

    ' Imports the PST folder - this has to be done in sequence so we can set the parent values for the fileparent call
    Private Sub ImportPSTFolders()
        ' The selected PST folder is passed on the context menu click event
        Dim objFolder As Redemption.RDOFolder = Nothing
        Dim selectedNode = trvPSTFolders.SelectedNode
        If selectedNode Is Nothing OrElse objPSTStore Is Nothing Then
            MessageBox.Show("Please open a PST file and select a folder to import")
            Exit Sub
        End If

        ' Validate metadata is present before trying to import..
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

        ' The author and class are checked against the library only after the empty checks, so no
        ' lookup is made for blank values.
        If Not ValidateMetadata(False, "users", cbAuthor.Text, libraryid) Then
            MessageBox.Show("Please select a valid author for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If
        If Not ValidateMetadata(False, "classes", cbEmailDocClass.Text, libraryid) Then
            MessageBox.Show("Please select a valid email doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        SaveSettings()
        ' Emptied at the start of every import run, so lookups from an earlier run are not reused.
        importLookupCache.Clear()

        Dim lvdocprogress As ListViewItem
        ' Start a timer...
        Dim sTime As Stopwatch = Stopwatch.StartNew()

        EnableCommands(False)
        Try
            ' The item and folder loops in ImportPSTFolder stop once this flag turns False.
            bolProcessing = True
            btnStopExport.Visible = True
            WriteLog(bolLog, "Supervised Import Mode (PST file) " & chkSupervisedImport.Checked.ToString)

            SetProgressView("Messages")
            TabControl1.SelectedTab = tabProgress
            WriteLog(bolLog, "Importing into " & lblImportPSTLocation.Text)
            lvdocprogress = lvProgress.Items.Add("Importing into " & lblImportPSTLocation.Text)
            lvdocprogress.ForeColor = Color.DarkBlue
            lvdocprogress.EnsureVisible()

            ' Reset before the recursive import; every folder level adds to the same totals.
            totalfailedimportededdocs = 0
            totalimporteddocs = 0
            totalduplicatedocs = 0
            totalskippedimportededdocs = 0

            ' The folder is fetched by the node's EntryID key; the True argument below makes its
            ' target folder take the tree node's text as its name.
            objFolder = objPSTStore.GetFolderFromID(selectedNode.Name)
            ' Call it with the root flag set so that the folders can be created under the parent folder
            ImportPSTFolder(objFolder, selectedNode, txtPSTRootImportID.Text, txtPSTRootFolderType.Text, True)

            lvdocprogress = lvProgress.Items.Add("Finished")
            lvdocprogress.ForeColor = Color.Green
            lvdocprogress.EnsureVisible()

            ' Finally block will release objFolder

        Catch ex As Exception
            Dim exline = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ImportPSTFolders - Main loop (PST Import): Line number " + exline + " : " + ex.Message)
            WriteException("ERROR: in ImportPSTFolders - Main loop (PST Import) Line number " + exline + " : " + ex.Message)
        Finally
            ' All cleanup runs on every exit path: normal, stop-button, or exception.
            ReleaseCom(objFolder)
            ' Reset here so it is False after a normal end, a stop or an exception.
            bolProcessing = False

            EnableCommands(True)
        End Try

        ' The summary below is written on every path, including after an exception, with whatever
        ' counts were reached.
        sTime.Stop()

        WriteLog(bolLog, "***************** Import Summary *****************")
        WriteLog(bolLog, "Number of emails imported from PST: " + totalimporteddocs.ToString)
        WriteLog(bolLog, "Number of duplicate emails not imported from PST: " + totalduplicatedocs.ToString)
        WriteLog(bolLog, "Total number of emails not imported from PST: " + totalfailedimportededdocs.ToString)
        WriteLog(bolLog, "Time to import from (s): " & Math.Round((sTime.ElapsedMilliseconds / 1000), 3).ToString)
        ' Skipped when nothing was imported, which would otherwise give an infinite or undefined
        ' average. Example: 12,500 ms for 5 emails gives 12.5 / 5 = 2.5 s.
        If totalimporteddocs > 0 Then
            WriteLog(bolLog, "Average import time per email (s): " & Math.Round((sTime.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString)
        End If
        WriteLog(bolLog, "**************************************************")
        lvProgress.Items.Add("***************** Import Summary *****************")
        lvProgress.Items.Add("Number of emails imported from PST: " + totalimporteddocs.ToString)
        lvProgress.Items.Add("Number of duplicate emails not imported from PST: " + totalduplicatedocs.ToString)
        lvdocprogress = lvProgress.Items.Add("Total number of emails not imported from PST: " + totalfailedimportededdocs.ToString)
        If totalimporteddocs > 0 Then
            lvdocprogress = lvProgress.Items.Add("Average import time per email (s): " & Math.Round((sTime.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString)
        End If
        ' Points at the last summary row added, so that row is scrolled into view.
        lvdocprogress.EnsureVisible()
    End Sub

    ' Imports the PST folder - this has to be done in sequence so we can set the parent values for the fileparent call
    Private Sub ImportPSTFolder(ByVal pstFolder As Redemption.RDOFolder, ByVal thisnode As System.Windows.Forms.TreeNode, ByVal parentfolderid As String, ByVal foldertype As String, ByVal pstroot As Boolean)
        Dim strImportFolderID As String = ""
        Dim strImportFolderName As String = ""

        Dim rdoitemcollection As Redemption.RDOItems = Nothing
        Dim strStatusCode As String
        Dim importSuccess As Boolean
        Dim lvdocprogress As ListViewItem
        Dim fileProps As Dictionary(Of String, String)

        Dim objImportFolder As Object
        Dim objImportResult As Object = Nothing
        Try
            If pstroot Then
                ' Create a root folder for the ingestion under the parent folder id
                objImportFolder = CreateOrFindFolder(parentfolderid, thisnode.Text, foldertype, False, True)
            Else
                ' Subfolders take the PST folder name; only the root uses the tree node text.
                objImportFolder = CreateOrFindFolder(parentfolderid, pstFolder.Name, foldertype, False, True)
            End If

            ' If successful you end up with the folder id and name
            strImportFolderID = objImportFolder("id")
            strImportFolderName = objImportFolder("name")
            ' From here on every target is a folder, so subfolders of the created folder are
            ' passed type "folder" instead of the root's type.
            foldertype = "folder"

            Dim intItemCount As Integer
            rdoitemcollection = pstFolder.Items
            intItemCount = rdoitemcollection.Count

            ' Add all of the items in the original folder to the new folder
            Dim y As Integer
            For y = 1 To intItemCount
                ' Checked before each item so a stop takes effect between emails, not during one.
                If Not bolProcessing Then
                    Exit For
                End If

                Dim item As Object = Nothing
                Dim importPath As String = ""
                Dim docTitle As String = ""
                Try
                    item = rdoitemcollection.Item(y)
                    ' If(...) turns a Nothing subject into an empty title.
                    docTitle = If(item.Subject, "").ToString()
                    importPath = GetPSTTempFileName(item)
                    ' The email is written to a temp .msg file, imported from there, and deleted
                    ' in the Finally block below before the next item starts.
                    item.SaveAs(importPath)
                    If strImportFolderID IsNot Nothing And strImportFolderName <> "" Then

                        strStatusCode = ""
                        importSuccess = False
                        Dim cnt As Integer = 0
                        ' If we get a successful status code then exit the loop, or if the retry count has been exceeded....
                        Do While strStatusCode <> "201" And strStatusCode <> "200" And cnt < importretrycount
                            ' Only retries pause, and the one-second wait runs on the calling
                            ' thread, so the form does not respond during it.
                            If strStatusCode <> "" Then
                                ' This means that you've been round the loop at least once and should have a status code.
                                ' If you failed on the first attempt then that will have happened already.
                                Threading.Thread.Sleep(1000)
                                lvdocprogress = lvProgress.Items.Add("Retrying email import from PST: " + docTitle)
                                lvdocprogress.EnsureVisible()
                                lvdocprogress.ForeColor = Color.Red
                                WriteLog(bolLog, "Status Code: " & strStatusCode & "...Retrying email import from PST: " & docTitle)
                            End If

                            ' Call the function that imports the file from disk to the dms
                            cnt = cnt + 1
                            fileProps = New Dictionary(Of String, String)
                            ' The document name is cut to its first 254 characters.
                            fileProps.Add("name", If(docTitle.Length > 254, docTitle.Substring(0, 254), docTitle))
                            fileProps.Add("type", "MIME")
                            fileProps.Add("class", cbEmailDocClass.Text)
                            importSuccess = ImportFile(importPath, strImportFolderID, "folder", strImportFolderName, strStatusCode, "pst", objImportResult, 0, 0, 0, fileProps, "")

                            ' totalimporteddocs is the total for the whole run across all folders,
                            ' not for this folder. Exit For leaves only this folder's item loop;
                            ' subfolders are still visited because bolProcessing stays True.
                            If totalimporteddocs >= doclimitimportpro And Not bolLicensedImportPro And bolLicensedImport = True Then
                                lvdocprogress = lvProgress.Items.Add("No import pro license: Only 10 emails per folder can be imported")
                                lvdocprogress.EnsureVisible()
                                lvdocprogress.ForeColor = Color.DarkOrange
                                WriteLog(bolLog, "No import pro license: Only 10 emails per folder can be imported")
                                Exit For
                            End If

                            ' Applies when neither licence is held, with the same Exit For
                            ' behaviour as above.
                            If totalimporteddocs >= doclimitimport And Not bolLicensedImport And Not bolLicensedImportPro Then
                                lvdocprogress = lvProgress.Items.Add("No import license: Only 10 emails per folder can be imported")
                                lvdocprogress.EnsureVisible()
                                lvdocprogress.ForeColor = Color.DarkOrange
                                WriteLog(bolLog, "No import license: Only 10 emails per folder can be imported")
                                Exit For
                            End If

                        Loop
                        ' An email is counted as failed once, after all attempts, not per failed
                        ' attempt.
                        If Not importSuccess Then
                            totalfailedimportededdocs += 1
                        End If
                    End If
                Catch exfile As Exception
                    ' An error on one email is counted and logged, and the loop moves on to the
                    ' next email.
                    totalfailedimportededdocs += 1
                    WriteLog(bolLog, "ERROR: in ImportPSTFolder - email " & y & " in '" & pstFolder.Name & "' (" & docTitle & "): " + exfile.Message)
                    WriteException("PST email not imported from '" & pstFolder.Name & "': " & docTitle & " - " & exfile.Message)
                Finally
                    ReleaseCom(item)
                    ' The temp file is deleted on every path, including after a failed save or
                    ' import.
                    If importPath <> "" Then TryDeleteFile(importPath)
                End Try
            Next

            If Not bolProcessing Then
                ' User pressed the stop button...
                lvdocprogress = lvProgress.Items.Add("Importing files from PST manually stopped")
                lvdocprogress.EnsureVisible()
                lvdocprogress.ForeColor = Color.LightCoral
                WriteLog(bolLog, "Importing files from PST manually stopped")
            End If

            ' Release Items collection; child folders are fetched one-by-one below
            ReleaseCom(rdoitemcollection)
            ' Call the function again for any subfolders (the strDocCountErrMsg should be populated for the subitems) and this is appended in the function call
            If bolProcessing Then
                ' Subfolders come from the tree nodes, not the PST, so only the mail folders shown
                ' in the tree are imported, in tree order.
                For Each FolderNode As TreeNode In thisnode.Nodes
                    Dim sourceFolder As Redemption.RDOFolder = Nothing
                    Try
                        sourceFolder = objPSTStore.GetFolderFromID(FolderNode.Name)
                        ' Children are created under the folder made for this level, which is why
                        ' the folders are processed in sequence.
                        ImportPSTFolder(sourceFolder, FolderNode, strImportFolderID, foldertype, False)
                    Finally
                        ' OK to release per-iteration: all child processing
                        ' completed synchronously above before this point.
                        ReleaseCom(sourceFolder)
                    End Try
                    If Not bolProcessing Then Exit For
                Next
            End If

        Catch ex As Exception
            Dim exline = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ImportPSTFolder - Main loop (PST Import): Line number " + exline + " : " + ex.Message)
            WriteException("ERROR: in ImportPSTFolder - Main loop (PST Import) Line number " + exline + " : " + ex.Message)
        Finally
            ' rdoitemcollection is released at the end of a successful run; this guards
            ' the exception path.
            ReleaseCom(rdoitemcollection)
        End Try
    End Sub

    ' Gets a temp file name for the PST file to be imported - note that PST emails don't often have the subject name set
    Private Function GetPSTTempFileName(mail As Object) As String
        Dim strSubject As String = ""
        Dim objSubject As Object
        Try
            ' Read inside a Try; any failure leaves the subject empty, which falls back to a GUID
            ' name below.
            objSubject = mail.Fields(&H1035001E)
            If objSubject IsNot Nothing Then strSubject = objSubject.ToString
        Catch
        End Try

        ' Sanitise the file name
        Dim invalidChars() As Char = System.IO.Path.GetInvalidFileNameChars()
        For Each invalidChar As Char In invalidChars
            strSubject = strSubject.Replace(invalidChar, "")
        Next
        ' Apostrophes are allowed in file names but can cause issues with command lines...
        strSubject = strSubject.Replace("'", "")

        ' An empty name, or one over 150 characters, is replaced by a 32-character GUID in "N"
        ' format, keeping the temp path short. Items with the same subject share a path; that
        ' holds only because each file is deleted before the next item is saved.
        If strSubject = "" OrElse strSubject.Length > 150 Then strSubject = Guid.NewGuid.ToString("N")
        Return System.IO.Path.Combine(System.IO.Path.GetTempPath(), strSubject & ".msg")
    End Function


    Private Sub chkViewZipFiles_CheckedChanged(sender As Object, e As EventArgs) Handles chkViewZipFiles.CheckedChanged
        lvZipFiles.Items.Clear()

        ' Set the visiblility and location of the listview
        lvZipFiles.Visible = chkViewZipFiles.Checked

        ' Layout the zip pane (listview, button and check box)
        LayoutZipPanes()
    End Sub

    ''' <summary>
    ''' Returns total bytes (Item1) and file count (Item2) for the directory and all subdirectories.
    ''' Example: two files of 1,024 and 2,048 bytes give (3072, 2). Unreadable files and folders are
    ''' skipped, so the result covers only what could be read; an empty or Nothing path gives (0, 0)
    ''' because the enumeration error is caught.
    ''' </summary>
    Public Function GetDirectoryStats(ByVal directoryPath As String) As Tuple(Of Long, Integer)
        Dim totalSize As Long = 0
        Dim totalCount As Integer = 0
        ' The extended form lets paths longer than MAX_PATH be enumerated.
        Dim rootPath As String = ToExtendedPath(directoryPath)

        ' Use a stack to avoid recursion limits
        Dim folders As New Stack(Of String)
        folders.Push(rootPath)
        Dim currentFolder As String
        Dim filePath As String
        Dim subfolderPath As String
        While folders.Count > 0
            currentFolder = folders.Pop()
            Try
                ' Enumerate files
                For Each filePath In Directory.EnumerateFiles(currentFolder)
                    Try
                        Dim info As New FileInfo(filePath)
                        totalSize += info.Length
                        totalCount += 1
                    Catch ex As Exception
                        Debug.WriteLine($"Skipped file: {filePath} — {ex.Message}")
                    End Try
                Next

                ' Enumerate subfolders
                For Each subfolderPath In Directory.EnumerateDirectories(currentFolder)
                    folders.Push(subfolderPath)
                Next
            Catch uae As UnauthorizedAccessException
                Debug.WriteLine($"Skipped (access denied): {currentFolder}")
            Catch ex As Exception
                Debug.WriteLine($"Skipped: {currentFolder} — {ex.Message}")
            End Try
        End While

        Return New Tuple(Of Long, Integer)(totalSize, totalCount)
    End Function

    ''' <summary>
    ''' Converts a path to the \\?\ form so it is not limited to MAX_PATH. Examples: C:\data becomes
    ''' \\?\C:\data; \\srv\share becomes \\?\UNC\srv\share. Relative paths are resolved against the
    ''' current directory first.
    ''' </summary>
    Private Function ToExtendedPath(ByVal inputPath As String) As String
        ' Empty or Nothing paths, and paths already in extended form, are returned unchanged.
        If String.IsNullOrEmpty(inputPath) Then
            Return inputPath
        ElseIf inputPath.StartsWith("\\?\") OrElse Path.DirectorySeparatorChar <> "\"c Then
            ' Already extended, or not on Windows, where there is no \\?\ form
            Return inputPath
        Else
            ' Get the absolute path
            Dim absolutePath As String = Path.GetFullPath(inputPath)

            ' Add \\?\ prefix
            If absolutePath.StartsWith("\\") Then
                ' UNC path: \\Server\Share -> \\?\UNC\Server\Share
                Return "\\?\UNC\" & absolutePath.Substring(2)
            Else
                ' Regular path: C:\... -> \\?\C:\...
                Return "\\?\" & absolutePath
            End If
        End If
    End Function

    ''' <summary>
    ''' Reverses ToExtendedPath. The UNC prefix is tested first because it also starts with \\?\; 8
    ''' and 4 are the lengths of the two prefixes. Example: \\?\UNC\srv\share becomes \\srv\share.
    ''' </summary>
    Private Function FromExtendedPath(ByVal path As String) As String
        If String.IsNullOrEmpty(path) Then
            Return path
        ElseIf path.StartsWith("\\?\UNC\") Then
            ' Convert UNC path from extended syntax
            Return "\\" & path.Substring(8)
        ElseIf path.StartsWith("\\?\") Then
            ' Convert regular path from extended syntax
            Return path.Substring(4)
        Else
            ' Already a regular path
            Return path
        End If
    End Function

End Class
