' Manages the export form's supporting behaviour: it cleans text into names that Windows accepts
' for files and folders, and it appends timestamped lines to log files under the roaming AppData
' folder. It toggles the credential boxes for the login choice and lets the user build and reorder
' a list of metadata fields. It stores that list and the CSV options in the current user's
' registry key and loads them back. It starts an export from a tree's context menu, marks tree
' nodes for export and resets the progress and exception views. The mouse handlers share _itemDnD
' across a press, move and release, and btnSaveMetadata_Click reads the metadataSettingsSaved flag
' that SaveMetadataSettings sets. With Option Compare Text, string comparisons with = in this file
' ignore case, so a stored "y" counts the same as "Y".
Option Compare Text

#Region "Imports"
Imports System.IO
Imports System.IO.Path
Imports System.Security
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports System.Data.Odbc
Imports System.Runtime.InteropServices
Imports System.Net.Http

Imports Newtonsoft.Json
Imports SharpCompress
Imports SharpCompress.Common
Imports SharpCompress.Readers
Imports SharpCompress.Writers

#End Region


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a usable file or folder name from s, which is read but not changed. Example: "a:b*c."
    ''' maps to "a-b c.", then loses its trailing dot to give "a-b c". If an exception occurs, the
    ''' partly built strname is returned.
    ''' </summary>
    Private Function CheckName(ByRef s As String) As String
        Dim strname As String
        Try
            'Check for illegal characters
                        strname = ""
            'Was using GetInvalidPathChars and GetInvalidFileNameChars but did not catch all ...
            'http://msdn.microsoft.com/en-us/library/windows/desktop/aa363412(v=vs.85).aspx
            '            < (less than)
            '            > (greater than)
            '            : (colon)
            '            " (double quote)
            '            / (forward slash)
            '            \ (backslash)
            '            | (vertical bar or pipe)
            '            ? (question mark)
            '            * (asterisk)

            Dim letter As Char
            ' Maps each reserved character to a look-alike. Path separators and colon become "-",
            ' tab, "*" and "?" become a space, angle brackets become square brackets, and a double
            ' quote becomes a single quote.
            For Each letter In s
                Select Case letter
                    Case ":", "/", "\", "|"
                        strname = strname + "-"
                    Case vbTab, "*", "?"
                        strname = strname + " "
                    Case "<"
                        strname = strname + "["
                    Case ">"
                        strname = strname + "]"
                    Case """"
                        strname = strname + "'"
                    Case Else
                        strname = strname + letter
                End Select
            Next letter

            'remove leading and trailing spaces
            strname = strname.Trim

            'Replace all carriage returns and tabs
            strname = strname.Replace(vbLf, "")
            ' Trim ran before this line, so a carriage return inside the name ends up as a space
            ' rather than being dropped the way line feeds are.
            strname = strname.Replace(vbCr, " ")
            strname = strname.Replace(vbTab, " ")

            'Cut out trailing dots
            'Windows will automatically strip them off, during the OS calls.
            'However if you are searching for a directory based on this name, then the search will fail, if the trailing dots have been removed.
            While strname.EndsWith(".")
                ' Loops so that names ending in several dots, such as "draft...", lose every one
                ' of them.
                strname = strname.Substring(0, strname.Length - 1)
            End While

            ' Splits off the extension so that spaces before it can be trimmed. Example: "report
            ' .pdf" gives "report" and ".pdf", which rejoin as "report.pdf". Reserved characters
            ' were already replaced, so the Path calls see no separators here.
            Dim strFileExt As String = System.IO.Path.GetExtension(strname)
            Dim strFileNoExt As String = System.IO.Path.GetFileNameWithoutExtension(strname).TrimEnd()
            strname = strFileNoExt & strFileExt

        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in CheckName: Line number " & GetErrorLine(ex) & " : " & ex.Message)
            WriteException("ERROR: in CheckName: Line number " & GetErrorLine(ex) & " : " & ex.Message, Nothing, Nothing)
        End Try

        Return strname
    End Function

    ''' <summary>
    ''' Appends one timestamped line to the general log when verbose is True. The file and folder
    ''' are still created when it is False, because AppendText opens the file before the flag is
    ''' checked. Any failure is swallowed, so logging can never interrupt the caller.
    ''' </summary>
    Public Sub WriteLog(ByRef verbose As Boolean, ByRef strVal As String)
        Dim sw As StreamWriter = Nothing

        ' The APPDATA environment variable gives the per-user roaming folder, and both log writers
        ' use the same subfolder.
        Dim LogPath As String = Environ("Appdata") & "\MisaTor"
        Dim LogName As String = "MisaTorLog.txt"
        Try
            If Not Directory.Exists(LogPath) Then
                Directory.CreateDirectory(LogPath)
            End If

            sw = File.AppendText(LogPath & "\" & LogName)

            Dim strNow As Date = Now
            If verbose = True Then
                sw.WriteLine((strNow & "  " & strVal))
            End If
        Catch Ex As Exception
        Finally
            ' Closing in Finally releases the file handle even when writing fails.
            If sw IsNot Nothing Then
                sw.Close()
            End If

        End Try

    End Sub


    ''' <summary>
    ''' Always writes a timestamped line to a separate exception log, without a verbose switch.
    ''' AppendText creates the file if it is missing, and errors are ignored.
    ''' </summary>
    Public Sub WriteExceptionLog(ByRef strVal As String)
        Dim sw As StreamWriter

        Dim LogPath As String = Environ("Appdata") & "\MisaTor"
        Dim LogName As String = "MisaTorExceptionLog.txt"
        Try
            If Not Directory.Exists(LogPath) Then
                Directory.CreateDirectory(LogPath)
            End If

            If File.Exists(LogPath & "\" & LogName) Then
                sw = File.AppendText(LogPath & "\" & LogName)
            Else
                sw = File.AppendText(LogPath & "\" & LogName)
            End If

            Dim strNow As Date = Now
            sw.WriteLine((strNow & "  " & strVal))
            sw.Close()
        Catch Ex As Exception
        End Try

    End Sub

    Private Sub rbTrusted_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        LoginOptions()

    End Sub
    ''' <summary>
    ''' With OAuth selected, the user ID and password are cleared and disabled, so no stale
    ''' credentials remain. Otherwise both boxes are enabled again but keep whatever text they hold.
    ''' </summary>
    Private Sub LoginOptions()
        Try
            If rbOAuth.Checked = True Then
                txtiManageUserID.Enabled = False
                txtiManageUserID.Text = ""
                txtiManagePassword.Text = ""
                txtiManagePassword.Enabled = False
            Else
                txtiManageUserID.Enabled = True
                txtiManagePassword.Enabled = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub rbiManage_CheckedChanged(sender As Object, e As EventArgs) Handles rbiManage.CheckedChanged
        LoginOptions()
    End Sub

    ''' <summary>
    ''' Copies each selected row of the available fields into the selected list, with its text and
    ''' second column. Nothing checks for repeats, so adding a field twice gives two rows. A row
    ''' without a second column throws, which ends the loop silently, so later selected rows are not
    ''' copied.
    ''' </summary>
    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        Dim addedItem As ListViewItem
        Dim aitem As ListViewItem
        Try
            For Each aitem In lvAvailable.Items
                If aitem.Selected Then
                    addedItem = lvmSelected.Items.Add(aitem.Text)
                    addedItem.SubItems.Add(aitem.SubItems(1).Text)
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Sub PictureBox2_Click(sender As Object, e As EventArgs) Handles PictureBox2.Click
        Try
            Dim Counter As Int16
            Dim list1item As ListViewItem
            ' Walks backwards so that RemoveAt does not shift the indexes of rows not yet visited.
            ' Counting forwards would skip the row after each removed one.
            For Counter = CShort(lvmSelected.Items.Count - 1) To 0 Step -1
                list1item = lvmSelected.Items(Counter)
                If list1item.Selected Then
                    lvmSelected.Items.RemoveAt(Counter)
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub

	Private Sub lvmSelected_MouseDown(sender As Object, e As MouseEventArgs) Handles lvmSelected.MouseDown
		Try
            ' Remembers the row under the pointer as the drag source. Pressing on empty space
            ' yields Nothing, which makes the move and release handlers do nothing.
            _itemDnD = lvmSelected.GetItemAt(e.X, e.Y)

        Catch ex As Exception
        End Try
	End Sub

	Private Sub lvmSelected_MouseMove(sender As Object, e As MouseEventArgs) Handles lvmSelected.MouseMove
		Try
			If _itemDnD Is Nothing Then
				Return
			End If

			Cursor = Cursors.HSplit
			' Clamps the pointer's Y to just inside the last row's bottom edge, so a pointer below
			' the list still resolves to the last row. On an empty list the index -1 throws, and
			' the catch ignores it.
			Dim indexDrag As Integer = Math.Min(e.Y, lvmSelected.Items(lvmSelected.Items.Count - 1).GetBounds(ItemBoundsPortion.Entire).Bottom - 1)
			Dim _itemMove As ListViewItem = lvmSelected.GetItemAt(0, indexDrag)

		Catch ex As Exception

		End Try
	End Sub

	Private Sub lvmSelected_MouseUp(sender As Object, e As MouseEventArgs) Handles lvmSelected.MouseUp
		Try
			If _itemDnD Is Nothing Then
				Return
			End If

            Try

                ' Clamps the drop point the same way as the move handler. X is fixed at 0 so that
                ' only the vertical position chooses the target row.
                Dim indexDrop As Integer = Math.Min(e.Y, lvmSelected.Items(lvmSelected.Items.Count - 1).GetBounds(ItemBoundsPortion.Entire).Bottom - 1)
                Dim _itemDrop As ListViewItem = lvmSelected.GetItemAt(0, indexDrop)
                Dim rcItem As Rectangle = _itemDrop.GetBounds(ItemBoundsPortion.Entire)

                Dim bAfterItem As Boolean
                ' A drop on the upper half of the target row puts the dragged row in front of it,
                ' and a drop on the lower half puts it behind. Example with A,B,C,D: dropping A on
                ' the lower half of C removes A to give B,C,D, with C at index 1. Inserting at 2
                ' gives B,C,A,D, while the upper half inserts at 1 to give B,A,C,D.
                If e.Y < rcItem.Top + (rcItem.Height / 2) Then
                    bAfterItem = True
                Else
                    bAfterItem = False
                End If

                ' Removal comes before insertion, so _itemDrop.Index is read after the list has
                ' shifted, which is what the trace above depends on.
                If _itemDnD.Index <> _itemDrop.Index Then
                    If bAfterItem Then
                        lvmSelected.Items.Remove(_itemDnD)
                        lvmSelected.Items.Insert(_itemDrop.Index, _itemDnD)
                    Else
                        lvmSelected.Items.Remove(_itemDnD)
                        lvmSelected.Items.Insert(_itemDrop.Index + 1, _itemDnD)
                    End If
                End If
            Catch ex As Exception
            End Try
            ' The inner Try ensures the drag state and cursor are reset even if the drop fails,
            ' for example when GetItemAt finds no row.
            _itemDnD = Nothing

            Cursor = Cursors.Default
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Reports whether the last SaveMetadataSettings call finished. It is set to False on entry and
    ''' True only after every value is written, so an early exit or an error leaves it False.
    ''' </summary>
    Private metadataSettingsSaved As Boolean

    ''' <summary>
    ''' Writes the selected fields and CSV options to the user's registry key. If the key does not
    ''' exist, OpenSubKey returns Nothing and the first SetValue throws, which is logged.
    ''' </summary>
    Private Sub SaveMetadataSettings()

        Dim Metadata As String = ""
        Dim x As Int16
        Dim lvItem As ListViewItem
        Dim regkey As RegistryKey = Nothing
        metadataSettingsSaved = False

        Try
            regkey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)

            ' Checks that a delimiter is chosen before anything is written, so an empty choice
            ' leaves the stored settings untouched. Finally still closes the key.
            If cboDelimiter.Text = "" Then
                MsgBox("Please select a field delimiter")
                Exit Sub
            End If

            ' Encodes rows as name^value joined by commas. Example: rows Author/AUTHOR and
            ' Title/TITLE give "Author^AUTHOR,Title^TITLE". A comma or caret inside a name or
            ' value would split differently when loaded.
            For x = 0 To CShort(lvmSelected.Items.Count - 1)
                lvItem = lvmSelected.Items.Item(x)
                If Metadata = "" Then
                    Metadata = lvItem.Text & "^" & lvItem.SubItems(1).Text
                Else
                    Metadata = Metadata & "," & lvItem.Text & "^" & lvItem.SubItems(1).Text
                End If
            Next

            regkey.SetValue("Metadata", Metadata)
            regkey.SetValue("Delimiter", cboDelimiter.Text)

            ' The Boolean options are stored as "Y" or "N", which are the strings
            ' LoadMetadataSettings tests for.
            If chkQuotes.Checked = True Then
                regkey.SetValue("Quotes", "Y")
            Else
                regkey.SetValue("Quotes", "N")
            End If
            If chkHeader.Checked = True Then
                regkey.SetValue("Header", "Y")
            Else
                regkey.SetValue("Header", "N")
            End If
            If chkMetadata.Checked = True Then
                regkey.SetValue("ExportMetadata", "Y")
            Else
                regkey.SetValue("ExportMetadata", "N")
            End If

            regkey.Close()
            metadataSettingsSaved = True

        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in SaveMetadataSettings: Line number " & GetErrorLine(ex) & " : " & ex.Message)
            WriteExceptionLog("ERROR: in SaveMetadataSettings: Line number " & GetErrorLine(ex) & " : " & ex.Message)
        Finally
            If regkey IsNot Nothing Then regkey.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Rebuilds the selected fields list and the CSV options from the registry, using "," and "N"
    ''' as defaults for missing values. The list is cleared first, so a failure part way leaves it
    ''' partly filled. Options after the failing line also keep their previous values.
    ''' </summary>
    Private Sub LoadMetadataSettings()
        Dim value As String
        Dim aMetadata() As String
        Dim aMetadatafield() As String
        Dim lvlItem As ListViewItem
        Dim x As Int16
        Dim regkey As RegistryKey = Nothing

        Try
            If chkDebug.Checked = True Then
                WriteLog(True, "DEBUG: Start LoadMetadataSettings")
            End If

            lvmSelected.Items.Clear()
            regkey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)

            ' An empty or missing Metadata value leaves the list empty rather than adding a blank
            ' row.
            value = CStr(regkey.GetValue("Metadata", ""))
            If value <> "" Then
                aMetadata = value.Split(","c)
                For x = 0 To CShort(UBound(aMetadata))
                    ' Each entry must contain a caret. Without one, index 1 throws, which stops
                    ' the load and is logged.
                    aMetadatafield = aMetadata(x).Split("^"c)
                    lvlItem = lvmSelected.Items.Add(aMetadatafield(0))
                    lvlItem.SubItems.Add(aMetadatafield(1))
                Next
            End If

            cboDelimiter.Text = CStr(regkey.GetValue("Delimiter", ","))
            cboDelimiterImport.Text = CStr(regkey.GetValue("DelimiterImport", ","))

            value = CStr(regkey.GetValue("Quotes", "N"))
            If value = "Y" Then
                chkQuotes.Checked = True
            Else
                chkQuotes.Checked = False
            End If
            value = CStr(regkey.GetValue("Header", "N"))
            If value = "Y" Then
                chkHeader.Checked = True
            Else
                chkHeader.Checked = False
            End If
            value = CStr(regkey.GetValue("ExportMetadata", "N"))
            If value = "Y" Then
                chkMetadata.Checked = True
            Else
                chkMetadata.Checked = False
            End If
            lvlItem = Nothing
            regkey.Close()
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in LoadMetadataSettings: Line number " & GetErrorLine(ex) & " : " & ex.Message)
            WriteExceptionLog("ERROR: in LoadMetadataSettings: Line number " & GetErrorLine(ex) & " : " & ex.Message)
        Finally
            If regkey IsNot Nothing Then regkey.Close()
        End Try

    End Sub

    Private Sub btnSaveMetadata_Click(sender As Object, e As EventArgs) Handles btnSaveMetadata.Click
        SaveMetadataSettings()
        If metadataSettingsSaved Then
            MessageBox.Show("Metadata settings saved")
        End If
    End Sub

    Private Sub tsmSearchExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmSearchExport.Click
        EnableCommands(False)

        bolJustSize = False

		If txtExportTo.Text = "" Then
			MessageBox.Show("Please select an export location first")
			EnableCommands(True)
			Exit Sub
		End If

		If Not System.IO.Directory.Exists(txtExportTo.Text) Then
			MessageBox.Show("Export directory does not exist")
			EnableCommands(True)
			Exit Sub
		End If

		Dim node As TreeNode = Nothing
        ' The sender is late-bound: its owner's SourceControl is the tree the context menu was
        ' opened on, and that tree's selected node is the export root. Without a selection the
        ' commands are re-enabled and nothing runs.
        If sender.owner.sourcecontrol.SelectedNode IsNot Nothing Then
            node = CType(sender.owner.sourcecontrol.SelectedNode, TreeNode)
        End If
        If node Is Nothing Then
            EnableCommands(True)
            Exit Sub
        End If

		'reset the prev exceptions
		ResetExceptions()

        ' The order here is to save the settings, clear the list of exported folders and the
        ' progress rows, and switch to the progress tab. The metadata settings are then saved, so
        ' the export reads the options currently shown.
        SaveSettings()
        exportedfolders.Clear()
        lvProgress.Items.Clear()

        TabControl1.SelectedTab = tabProgress

        SaveMetadataSettings()

        ' The metadata header is written only when both export metadata and header are checked.
        If chkMetadata.Checked = True And chkHeader.Checked Then
            WriteMetadataHeader()
        End If

        If bolLicensedExport Or bolLicensedExportPro Then
            ' Licensed exports take their document limit from the batch size box, which must hold
            ' an integer.
            doclimitexport = CInt(txtBatchSize.Text)
        End If

        bolProcessing = True
        btnStopExport.Visible = True

        If chkExportToZip.Checked Then
            ' The ZIP file name carries the current local time to the second, so separate runs
            ' normally produce separate archives in the export folder.
            Dim sZipFileFullPath As String = Path.Combine(txtExportTo.Text, "export_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".zip")
            OpenZipArchive(sZipFileFullPath)
            WriteLog(bolLog, "ZIP export started: " & sZipFileFullPath)
        End If
        ' bolProcessing stays True while ExportFromHere runs, and the archive is closed only after
        ' the export returns.
        ExportFromHere(sender)
        bolProcessing = False
        If chkExportToZip.Checked Then
            CloseZipArchive()
		End If

		EnableCommands(True)

	End Sub

    Private Sub tslSearchMark_Click(sender As Object, e As EventArgs) Handles tslSearchMark.Click
        AddSearchWSToMarked()
    End Sub
    ''' <summary>
    ''' Adds the search tree's selected node to the marked list unless a row with the same Tag is
    ''' already there. With no selection, node is Nothing and the resulting error is logged.
    ''' </summary>
    Private Sub AddSearchWSToMarked()

        Dim wsid As String = ""
        Dim wsname As String = ""
        Dim wsimage As String = ""

        Dim lvItem As ListViewItem
        Dim bolfound As Boolean

        Try
            Dim node As TreeNode
            node = tvSearch.SelectedNode
            wsid = CStr(node.Tag)
            wsname = CStr(node.Text)
            wsimage = CStr(node.ImageKey)

            bolfound = False
            For Each lvItem In lvMarkedForExport.Items
                If lvItem.Tag = wsid Then
                    'already marked for export
                    bolfound = True
                    Exit For
                End If
            Next

            If bolfound = False Then
                lvItem = lvMarkedForExport.Items.Add(wsname, wsimage)
                lvItem.Tag = wsid
                lvItem.ToolTipText = wsname
            End If

        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in AddSearchWSToMarked: Line number " & GetErrorLine(ex) & " : " & ex.Message)
            WriteExceptionLog("ERROR: in AddSearchWSToMarked: Line number " & GetErrorLine(ex) & " : " & ex.Message)
        End Try

    End Sub

    Private Sub MarkForExportToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        AddtoMarked()
    End Sub

    ''' <summary>
    ''' Marks the selected matter tree node, skipping it if its Tag already appears in the marked
    ''' list. The tooltip shows the name of the enclosing workspace.
    ''' </summary>
    Private Sub AddtoMarked()

        Dim wsid As String = ""
        Dim wsname As String = ""
        Dim wsimage As String = ""

        Dim lvItem As ListViewItem
        Dim bolfound As Boolean

        Try
            If tvMyMatters.SelectedNode IsNot Nothing Then

                wsid = CStr(tvMyMatters.SelectedNode.Tag)
                wsname = CStr(tvMyMatters.SelectedNode.Text)
                wsimage = CStr(tvMyMatters.SelectedNode.ImageKey)

                bolfound = False
                For Each lvItem In lvMarkedForExport.Items
                    If lvItem.Tag = wsid Then
                        'already marked for export
                        bolfound = True
                        Exit For
                    End If
                Next

                If bolfound = False Then
                    lvItem = lvMarkedForExport.Items.Add(wsname, wsimage)
                    lvItem.Tag = wsid
                    Dim nodeT As TreeNode = tvMyMatters.SelectedNode
                    ' Climbs toward the root and stops at the first node whose ImageKey is
                    ' "workspace", or at the root itself. Example: selecting a subfolder inside a
                    ' folder inside a workspace yields the workspace's text.
                    While Not (nodeT.Parent Is Nothing)
                        If nodeT.ImageKey = "workspace" Then
                            Exit While
                        End If
                        nodeT = nodeT.Parent
                    End While
                    lvItem.ToolTipText = nodeT.Text
                End If

            End If

        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in AddToMarked: Line number " & GetErrorLine(ex) & " : " & ex.Message)
            WriteExceptionLog("ERROR: in AddToMarked: Line number " & GetErrorLine(ex) & " : " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Rebuilds the progress list as one column that fills its width. A view type other than the
    ''' two handled leaves the list with no columns and its view unchanged.
    ''' </summary>
    Private Sub SetProgressView(ByVal viewtype As String)
        lvProgress.Columns.Clear()
        lvProgress.Items.Clear()
        Select Case viewtype
            Case "Messages"
                lvProgress.Columns.Add("Message", lvProgress.Width)
                lvProgress.View = View.Details
            Case "CSVImport"
                lvProgress.Columns.Add("CSV Data", lvProgress.Width)
                lvProgress.View = View.Details
        End Select

    End Sub
    ''' <summary>
    ''' Zeroes the exception counter, empties the exceptions tree and resets the tab caption to
    ''' plain "Exceptions", so a new export starts with no earlier entries.
    ''' </summary>
    Private Sub ResetExceptions()

        exceptioncount = 0
        trvExceptions.Nodes.Clear()

        tabExceptions.Text = "Exceptions"

    End Sub

End Class
