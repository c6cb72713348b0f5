' Holds the form's handlers for import menu commands on the matters tree and the search tree,
' type-ahead REST lookups of document classes and users, metadata and custom-value validation,
' pane layout on resize, choosing the export folder, and shutdown. Node Tag, Text and
' SelectedImageKey carry a folder's id, name and kind into ImportHere and the access checks. REST
' helpers all build URLs from customerendpoint plus a library id and read the "data" member of the
' response. Option Compare Text makes every string "=" and Select Case here case-insensitive,
' including the image-key switches and the id matches in validation.
Option Compare Text

Imports System.ComponentModel
Imports Microsoft.Win32

Partial Public Class Form1
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' One-second WinForms timer; Form1_Closing stops it before the zip, logout and PST teardown
	''' run.
	''' </summary>
	Private WithEvents tmrProgress As New System.Windows.Forms.Timer With {.Interval = 1000}

#Region "Import"

	''' <summary>
	''' Requires a selected node, since Tag, Text and SelectedImageKey are read before any check.
	''' Only "folder" nodes start a file import; root, workspace, subscription and unlisted kinds
	''' fall through without action.
	''' </summary>
	Private Sub ImportFilesToolStripMenuItem_Click(sender As Object, e As EventArgs)
		Dim FolderID As String
		Dim FolderName As String
		Dim FolderSelectedImage As String

		FolderID = tvMyMatters.SelectedNode.Tag
		FolderName = tvMyMatters.SelectedNode.Text
		FolderSelectedImage = tvMyMatters.SelectedNode.SelectedImageKey

		Select Case FolderSelectedImage
			Case "mymatters", "recentmatters", "myfavorites"
				Exit Sub
			Case "folder"
				ImportHere(FolderID, FolderName, False, tvMyMatters.SelectedNode.SelectedImageKey, "files")
			Case "workspace"
				Exit Sub
			Case "subscriptions", "subscription"
				Exit Sub
			Case Else
		End Select



	End Sub

	''' <summary>
	''' Same routing as the matters-tree file import, but reads the node selected in the search
	''' tree.
	''' </summary>
	Private Sub tsmiSearchImportFiles_Click(sender As Object, e As EventArgs) Handles tsmiSearchImportFiles.Click
		Dim FolderID As String
		Dim FolderName As String
		Dim FolderSelectedImage As String

		FolderID = tvSearch.SelectedNode.Tag
		FolderName = tvSearch.SelectedNode.Text
		FolderSelectedImage = tvSearch.SelectedNode.SelectedImageKey

		Select Case FolderSelectedImage
			Case "mymatters", "recentmatters", "myfavorites"
				Exit Sub
			Case "folder"
				ImportHere(FolderID, FolderName, False, tvSearch.SelectedNode.SelectedImageKey, "files")
			Case "workspace"
				Exit Sub
			Case "subscriptions", "subscription"
				Exit Sub
			Case Else
		End Select
	End Sub

	''' <summary>
	''' Folder import is broader than file import: "folder", "tab" and "workspace" nodes all call
	''' ImportHere with "folders"; other kinds do nothing.
	''' </summary>
	Private Sub ImportFoldersToolStripMenuItem_Click(sender As Object, e As EventArgs)
		Dim FolderID As String
		Dim FolderName As String
		Dim FolderSelectedImage As String

		FolderID = tvMyMatters.SelectedNode.Tag
		FolderName = tvMyMatters.SelectedNode.Text
		FolderSelectedImage = tvMyMatters.SelectedNode.SelectedImageKey

		Select Case FolderSelectedImage
			Case "mymatters", "recentmatters", "myfavorites"
				Exit Sub
			Case "folder", "tab", "workspace"
				ImportHere(FolderID, FolderName, False, tvMyMatters.SelectedNode.SelectedImageKey, "folders")
			Case "subscriptions", "subscription"
				Exit Sub
			Case Else
		End Select

	End Sub

	''' <summary>
	''' Search-tree counterpart of the folder import routing.
	''' </summary>
	Private Sub tsmiSearchImportFolders_Click(sender As Object, e As EventArgs) Handles tsmiSearchImportFolders.Click
		Dim FolderID As String
		Dim FolderName As String
		Dim FolderSelectedImage As String

		FolderID = tvSearch.SelectedNode.Tag
		FolderName = tvSearch.SelectedNode.Text
		FolderSelectedImage = tvSearch.SelectedNode.SelectedImageKey

		Select Case FolderSelectedImage
			Case "mymatters", "recentmatters", "myfavorites"
				Exit Sub
			Case "folder", "tab", "workspace"
				ImportHere(FolderID, FolderName, False, tvSearch.SelectedNode.SelectedImageKey, "folders")
			Case "subscriptions", "subscription"
				Exit Sub
			Case Else
		End Select

	End Sub

	''' <summary>
	''' Re-queries classes on every key release, then puts the caret at the end of the typed text
	''' with no selection so further typing appends.
	''' </summary>
	Private Sub cbDocClass_KeyUp(sender As Object, e As KeyEventArgs) Handles cbDocClass.KeyUp
		SearchDocClasses(cbDocClass.Text, cbDocClass)
		If cbDocClass.Text <> "" Then
			cbDocClass.Select(cbDocClass.Text.Length, 0)
		End If
	End Sub

	Private Sub cbEmailDocClass_KeyUp(sender As Object, e As KeyEventArgs) Handles cbEmailDocClass.KeyUp
		SearchDocClasses(cbEmailDocClass.Text, cbEmailDocClass)
		If cbEmailDocClass.Text <> "" Then
			cbEmailDocClass.Select(cbEmailDocClass.Text.Length, 0)
		End If
	End Sub

	Private Sub cbAuthor_KeyUp(sender As Object, e As KeyEventArgs) Handles cbAuthor.KeyUp
		SearchUsers(cbAuthor.Text)
		If cbAuthor.Text <> "" Then
			cbAuthor.Select(cbAuthor.Text.Length, 0)
		End If
	End Sub

	''' <summary>
	''' Fills the given combo with the ids of up to 250 classes matching s, which is URL-escaped.
	''' Typing "Ag" requests ".../classes?query=Ag&amp;limit=250". Items are cleared only after
	''' RestCall returns, so a thrown call leaves the old list in place, while a response without
	''' "data" leaves it empty.
	''' </summary>
	Private Sub SearchDocClasses(ByVal s As String, ByVal cb As ComboBox)
		Dim strRestURL As String
		Dim jsonResponse As Object
		Dim profile

		strRestURL = ""

		Try
			strRestURL = customerendpoint & "/libraries/" & libraryid & "/classes?query=" & Uri.EscapeDataString(s) & "&limit=250"
			jsonResponse = RestCall(strRestURL, "GET", bolAborted, "", 1, False, "SearchDocClasses")

			cb.Items.Clear()
			If jsonResponse IsNot Nothing Then
				If jsonResponse.containskey("data") Then
					jsonResponse = jsonResponse("data")
					For Each profile In jsonResponse
						cb.Items.Add(profile("id"))
					Next

				End If
			End If

		Catch ex As Exception
			Dim strLine As String = GetErrorLine(ex)
			WriteLog(bolLog, "ERROR: in SearchDocClasses: Line number " & strLine & " : " & ex.Message)
			WriteExceptionLog("ERROR: in SearchDocClasses: Line number " & strLine & " : " & ex.Message)
		End Try


	End Sub

	''' <summary>
	''' Same lookup against the users endpoint, always filling cbAuthor regardless of which control
	''' triggered it.
	''' </summary>
	Private Sub SearchUsers(ByVal s As String)
		Dim strRestURL As String
		Dim jsonResponse As Object
		Dim profile

		strRestURL = ""

		Try
			strRestURL = customerendpoint & "/libraries/" & libraryid & "/users?query=" & Uri.EscapeDataString(s) & "&limit=250"
			jsonResponse = RestCall(strRestURL, "GET", bolAborted, "", 1, False, "SearchUsers")

			cbAuthor.Items.Clear()
			If jsonResponse IsNot Nothing Then
				If jsonResponse.containskey("data") Then
					jsonResponse = jsonResponse("data")
					For Each profile In jsonResponse
						cbAuthor.Items.Add(profile("id"))
					Next

				End If
			End If

		Catch ex As Exception
			Dim strLine As String = GetErrorLine(ex)
			WriteLog(bolLog, "ERROR: in SearchUsers: Line number " & strLine & " : " & ex.Message)
			WriteExceptionLog("ERROR: in SearchUsers: Line number " & strLine & " : " & ex.Message)
		End Try

	End Sub

	''' <summary>
	''' Returns True only when some record in the response's "data" list has an id equal to the
	''' given id, compared case-insensitively. With bolTest set, a failed match also adds a red line
	''' to lvProgress and a warning to the log. Field "authors", id "jsmith", db "LIB" requests
	''' ".../libraries/LIB/authors?alias=jsmith". Any exception is logged and yields False.
	''' </summary>
	Private Function ValidateMetadata(ByVal bolTest As Boolean, ByVal field As String, ByVal id As String, ByVal db As String) As Boolean
		Dim strRestURL As String
		Dim jsonResponse As Object
		Dim profile
		Dim bolValid As Boolean

		strRestURL = ""
		bolValid = False
		Dim lvItem As ListViewItem

		Try

			strRestURL = customerendpoint & "/libraries/" & db & "/" & field & "?alias=" & id
			jsonResponse = RestCall(strRestURL, "GET", bolAborted, "", 1, False, "ValidateMetadata")

			If jsonResponse IsNot Nothing Then
				If jsonResponse.containskey("data") Then
					jsonResponse = jsonResponse("data")
					For Each profile In jsonResponse
						If profile("id") = id Then
							bolValid = True
							Exit For
						End If
					Next

				End If
			End If
			' "And" evaluates both sides, but both are plain Booleans, so this only reports when
			' validation failed and reporting was asked for.
			If bolValid = False And bolTest Then
				lvItem = lvProgress.Items.Add(field & " value " & id & " is invalid in database " & db)
				lvItem.ForeColor = Color.Red
				WriteLog(bolLog, "METADATA WARNING: " & field & " value " & id & " is invalid in database " & db)
			End If

		Catch ex As Exception
			Dim strLine As String = GetErrorLine(ex)
			WriteLog(bolLog, "ERROR: in ValidateMetadata: Line number " & strLine & " : " & ex.Message)
			WriteExceptionLog("ERROR: in ValidateMetadata: Line number " & strLine & " : " & ex.Message)
		End Try

		Return bolValid
	End Function

	''' <summary>
	''' Checks one custom value by fetching it directly; the optional parent adds "?parent_alias="
	''' for values that depend on a parent. "data" here is a single object, not a list, and its id
	''' must equal customid. Errors are logged and return False.
	''' </summary>
	Private Function ValidateCustom(ByVal customfield As String, ByVal customid As String, ByVal db As String, Optional ByVal parent As String = "") As Boolean
		Dim strRestURL As String
		Dim jsonResponse As Object
		Dim bolValid As Boolean

		strRestURL = ""
		bolValid = False

		Try

			strRestURL = customerendpoint & "/libraries/" & db & "/customs/" & customfield & "/" & customid
			If parent <> "" Then
				strRestURL = strRestURL & "?parent_alias=" & parent
			End If
			jsonResponse = RestCall(strRestURL, "GET", bolAborted, "", 1, False, "ValidateCustom")

			If jsonResponse IsNot Nothing Then
				If jsonResponse.containskey("data") Then
					jsonResponse = jsonResponse("data")
					If jsonResponse("id") = customid Then
						bolValid = True
					End If

				End If
			End If

		Catch ex As Exception
			Dim strLine As String = GetErrorLine(ex)
			WriteLog(bolLog, "ERROR: in ValidateCustom: Line number " & strLine & " : " & ex.Message)
			WriteExceptionLog("ERROR: in ValidateCustom: Line number " & strLine & " : " & ex.Message)
		End Try

		Return bolValid
	End Function

	''' <summary>
	''' Refreshes the author list when the drop-down opens, so it reflects the current text even
	''' without a key press.
	''' </summary>
	Private Sub cbAuthor_DropDown(sender As Object, e As EventArgs) Handles cbAuthor.DropDown
		SearchUsers(cbAuthor.Text)
	End Sub

	''' <summary>
	''' Makes one column absorb the spare width of a list view. The PST list stretches its subject
	''' column; every other list stretches its last column.
	''' </summary>
	Private Sub ListView_FillColumn(sender As Object, e As EventArgs) _
	Handles lvAvailable.Resize, lvmSelected.Resize,
			lvMarkedForExport.Resize, lvCSVImportFieldMappings.Resize,
			lvCSVFolderMappings.Resize,
			lvPSTMessages.Resize, lvProgress.Resize, lvBatchImports.Resize

		' A list with no columns is left alone, since there is no column to stretch.
		Dim lv As ListView = CType(sender, ListView)
		If lv.Columns.Count = 0 Then Return

		' Subject column is the one that absorbs extra width on PST list
		Dim fillerCol As ColumnHeader =
			If(lv Is lvPSTMessages, chPSTSubject, lv.Columns(lv.Columns.Count - 1))

		' Sum the width of every column except the filler
		Dim used As Integer = 0
		' Width 500, scrollbar 17 and other columns totalling 300 give 500 - 17 - 4 - 300 = 179.
		' The result never drops below 60.
		For Each ch As ColumnHeader In lv.Columns
			If ch IsNot fillerCol Then used += ch.Width
		Next

		' -4 offsets the border on each side
		fillerCol.Width = Math.Max(60, lv.Width - SystemInformation.VerticalScrollBarWidth - 4 - used)
	End Sub

	' Splits tree + list into non-overlapping panes: the tree takes a given share of the
	' shared width and the list fills the rest. When the list is hidden the tree fills the whole
	' shared width.
	Private Sub LayoutTreeAndList(ByVal tree As Control, ByVal list As Control,
								  ByVal listShown As Boolean, ByVal treeShare As Double,
								  ByVal rightMargin As Integer)
		' Width is measured from the tree's left edge to the parent's right edge less the margin.
		' Parent 1000, margin 15, tree left 10 give 975. A share of 0.38 gives CInt(370.5) = 370
		' (banker's rounding); the list starts 6 px after the tree and is 975 - 370 - 6 = 599
		' wide. A hidden list is not moved or resized.
		Dim totalWidth As Integer = tree.Parent.ClientSize.Width - rightMargin - tree.Left
		If listShown Then
			tree.Width = CInt(totalWidth * treeShare)
			list.Left = tree.Right + 6
			list.Width = totalWidth - tree.Width - 6
		Else
			tree.Width = totalWidth
		End If
	End Sub

	''' <summary>
	''' Places the PST tree and message list, then lines the count label up with the list's left
	''' edge and width.
	''' </summary>
	Private Sub LayoutPSTPanes()
		LayoutTreeAndList(trvPSTFolders, lvPSTMessages, chkViewPSTMessages.Checked, 0.38, 15)
		lblPSTMessageCount.Left = lvPSTMessages.Left
		lblPSTMessageCount.Width = lvPSTMessages.Width
	End Sub

	''' <summary>
	''' Zip view uses a larger tree share and smaller right margin than the PST view.
	''' </summary>
	Private Sub LayoutZipPanes()
		LayoutTreeAndList(tvZIPFolders, lvZipFiles, chkViewZipFiles.Checked, 0.54, 9)
	End Sub

	Private Sub TabPST_Resize(sender As Object, e As EventArgs) Handles TabPST.Resize
		LayoutPSTPanes()
	End Sub

	Private Sub TabImportFromZIP_Resize(sender As Object, e As EventArgs) Handles TabImportFromZIP.Resize
		LayoutZipPanes()
	End Sub

	' Keep the two top pickers stretching together: widen both lists equally and shift everything
	' right of the left list (pictures, save button, right list) to preserve the gap between them.
	Private Sub tabMetadata_Resize(sender As Object, e As EventArgs) Handles tabMetadata.Resize
		' The gap and old right edge are captured before resizing so the shift can be measured.
		' Client width 800, left 10 and gap 40 give (800 - 20 - 40) \ 2 = 370 per list; integer
		' division drops any odd pixel.
		Dim gap As Integer = lvmSelected.Left - lvAvailable.Right
		Dim oldRight As Integer = lvAvailable.Right
		lvAvailable.Width = (tabMetadata.ClientSize.Width - lvAvailable.Left * 2 - gap) \ 2
		Dim shift As Integer = lvAvailable.Right - oldRight
		PictureBox1.Left += shift
		PictureBox2.Left += shift
		btnSaveMetadata.Left += shift
		lvmSelected.Left = lvAvailable.Right + gap
		lvmSelected.Width = lvAvailable.Width
	End Sub

	''' <summary>
	''' Seeds the folder dialog with the current path and, on OK, shows the new path. It saves the
	''' path as LastExportLocation only if the registry key already exists, because OpenSubKey does
	''' not create it.
	''' </summary>
	Private Sub btnExportLocation_Click_1(sender As Object, e As EventArgs) Handles btnExportLocation.Click

		Try

			If txtExportTo.Text <> "" Then
				FolderBrowserDialog1.SelectedPath = txtExportTo.Text
			End If

			If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
				txtExportTo.Text = FolderBrowserDialog1.SelectedPath
				Using regkey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
					If regkey IsNot Nothing Then
						regkey.SetValue("LastExportLocation", txtExportTo.Text, RegistryValueKind.String)
					End If
				End Using
			End If

		Catch ex As Exception
			Dim strLine As String = GetErrorLine(ex)
			WriteLog(bolLog, "ERROR: in btnExportLocation_Click: Line number " & strLine & " : " & ex.Message)
			WriteExceptionLog("ERROR: in btnExportLocation_Click: Line number " & strLine & " : " & ex.Message)
		End Try

	End Sub

	''' <summary>
	''' Enables the import menu items from server permissions for the clicked node. The library id
	''' is the Tag text before the first "!", while the whole Tag is the object id in the operations
	''' URL. Workspaces and tabs can only accept folders; folders are checked separately for
	''' "add_content" and "add_folders"; any other kind disables both.
	''' </summary>
	Private Sub tvSearch_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvSearch.NodeMouseDoubleClick
		Dim strDB As String = ""
		Dim strPostURL As String = ""

		Try
			If e.Button = MouseButtons.Right Then
				' Select the clicked node
				tvSearch.SelectedNode = e.Node
			End If
			strDB = e.Node.Tag.Split("!")(0)

			Select Case e.Node.ImageKey
				Case "workspace"
					strPostURL = "/libraries/" + strDB + "/workspaces/" + e.Node.Tag + "/operations"
					ImportFilesToolStripMenuItem.Enabled = False
					If FolderAccessAllowed(strPostURL, e.Node.Tag, "add_folders") Then
						ImportFoldersToolStripMenuItem.Enabled = True
					Else
						ImportFoldersToolStripMenuItem.Enabled = False

					End If
				Case "tab"
					strPostURL = "/libraries/" + strDB + "/folders/" + e.Node.Tag + "/operations"
					ImportFilesToolStripMenuItem.Enabled = False
					If FolderAccessAllowed(strPostURL, e.Node.Tag, "add_folders") Then
						ImportFoldersToolStripMenuItem.Enabled = True
					Else
						ImportFoldersToolStripMenuItem.Enabled = False

					End If

				Case "folder"
					strPostURL = "/libraries/" + strDB + "/folders/" + e.Node.Tag + "/operations"
					If FolderAccessAllowed(strPostURL, e.Node.Tag, "add_content") Then
						ImportFilesToolStripMenuItem.Enabled = True
					Else
						ImportFilesToolStripMenuItem.Enabled = False
					End If
					If FolderAccessAllowed(strPostURL, e.Node.Tag, "add_folders") Then
						ImportFoldersToolStripMenuItem.Enabled = True
					Else
						ImportFoldersToolStripMenuItem.Enabled = False
					End If
				Case Else
					ImportFilesToolStripMenuItem.Enabled = False
					ImportFoldersToolStripMenuItem.Enabled = False
			End Select

			' Applied last so a global import lock overrides whatever the permission checks
			' enabled.
			If bolDisableImport Then
				DisableImport()
			End If


		Catch ex As Exception
			Dim strLine As String = GetErrorLine(ex)
			WriteLog(bolLog, "ERROR: in tvSearch_NodeMouseClick: Line number " & strLine & " : " & ex.Message)
			WriteExceptionLog("ERROR: in tvSearch_NodeMouseClick: Line number " & strLine & " : " & ex.Message)
		End Try

	End Sub

	''' <summary>
	''' Passes the current selection, not the clicked node, to TreeDoubleClick; a double-click with
	''' nothing selected passes Nothing.
	''' </summary>
	Private Sub tvSearch_DoubleClick(sender As Object, e As EventArgs) Handles tvSearch.DoubleClick
		Dim SelectedNode As TreeNode

		Try
			SelectedNode = tvSearch.SelectedNode
			TreeDoubleClick(SelectedNode)

		Catch ex As Exception
			Dim strLine As String = GetErrorLine(ex)
			WriteLog(bolLog, "ERROR: in tvSearch_DoubleClick: Line number " & strLine & " : " & ex.Message)
			WriteExceptionLog("ERROR: in tvSearch_DoubleClick: Line number " & strLine & " : " & ex.Message)
		End Try

	End Sub

	Private Sub LogoutToolStripMenuItem_Click(sender As Object, e As EventArgs)
		Logout()
	End Sub

	''' <summary>
	''' Autocomplete histories are flattened into "|"-joined strings before any registry access.
	''' </summary>
	Private Sub Form1_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing

		Dim combinedURLString = String.Join("|", txtServerURL.AutoCompleteCustomSource.Cast(Of String))
		Dim combinedUserIDString = String.Join("|", txtiManageUserID.AutoCompleteCustomSource.Cast(Of String))
		' The registry save, zip close and logout each sit in their own empty Catch so a failure
		' in one does not stop the remaining shutdown steps or block closing.
		Try
			Using regkey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
				If regkey IsNot Nothing Then
					regkey.SetValue("ServerURLHistory", combinedURLString, RegistryValueKind.String)
					regkey.SetValue("UserIDHistory", combinedUserIDString, RegistryValueKind.String)
					SaveWindowSize(regkey)
				End If
			End Using
		Catch
		End Try

		' Clears the processing flag and sets batch abort so running loops that test these flags
		' can stop.
		bolProcessing = False
		bolBatchAbort = True

		tmrProgress.Stop()
		Try
			CloseZipArchive()
		Catch
		End Try

		WriteLog(True, "Closing: logging out of iManage")
		Try
			Logout()
		Catch
		End Try

		' With a PST session open, the window is hidden and the watchdog started before
		' ClosePSTSession, so a hang while closing that session ends after about five seconds.
		If Me.RDOSession IsNot Nothing Then
			Me.Hide()
			StartExitWatchdog()
		End If

		WriteLog(True, "Closing: closing the PST session")
		ClosePSTSession()
		WriteLog(True, "Closing: finished")
	End Sub

	''' <summary>
	''' Runs on a background thread so it never keeps the process alive by itself. After 5000 ms it
	''' logs and kills the current process if the process is still running.
	''' </summary>
	Private Sub StartExitWatchdog()
		Dim t As New System.Threading.Thread(Sub()
												 System.Threading.Thread.Sleep(5000)
												 WriteLog(True, "Closing: shutdown did not finish, ending the process")
												 System.Diagnostics.Process.GetCurrentProcess().Kill()
											 End Sub)
		t.IsBackground = True
		t.Start()
	End Sub


	''' <summary>
	''' When the window is minimized or maximized, RestoreBounds supplies its normal size, so a
	''' maximized close still stores a usable width and height. Only width, height and a "Y"/"N"
	''' maximized flag are written.
	''' </summary>
	Private Sub SaveWindowSize(regkey As RegistryKey)
		' Save the current size of the window to the registry.
		' Registry values are stored under HKEY_CURRENT_USER.
		Dim r As Rectangle
		' Save the position of the window.
		If WindowState = FormWindowState.Normal Then
			' Save the position of a normal sized window.
			r = Me.Bounds
		Else
			' Save the position of a minimized or maximized window.
			r = RestoreBounds
		End If
		regkey.SetValue("WindowWidth", r.Width, RegistryValueKind.DWord)
		regkey.SetValue("WindowHeight", r.Height, RegistryValueKind.DWord)
		regkey.SetValue("WindowMaximized", If(WindowState = FormWindowState.Maximized, "Y", "N"))


	End Sub

	''' <summary>
	''' Missing values fall back to the form's current size.
	''' </summary>
	Private Sub RestoreWindowSize(regkey As RegistryKey)
		' Restore previously saved form size from the registry.
		' Registry values are stored under HKEY_CURRENT_USER.

		Try
			' Uses the work area of the screen holding the form, which excludes the taskbar.
			Dim workArea = Screen.FromControl(Me).WorkingArea ' Visible area, accounts for taskbar

			' Default to the design-time values if nothing is in the registry.
			Dim savedWidth As Integer = regkey.GetValue("WindowWidth", Me.Width)
			Dim savedHeight As Integer = regkey.GetValue("WindowHeight", Me.Height)

			' Cap width/height to the attached monitor's work area so the
			' window is never restored bigger than the screen it belongs to.
			Me.Size = New Size(
				Math.Min(savedWidth, workArea.Width),
				Math.Min(savedHeight, workArea.Height))

			' Maximize if it was maximized when the form was closed.
			If regkey.GetValue("WindowMaximized", "N").ToString().ToUpper() = "Y" Then
				' The saved size is applied first, so un-maximizing returns to the clamped size. A
				' saved 2500×1400 on a 1920×1040 work area restores as 1920×1040. A stored value
				' that cannot convert to Integer throws, is logged, and leaves the design size.
				WindowState = FormWindowState.Maximized
			End If
		Catch ex As Exception
			' Ignore any exception and use the design-time values instead.
			WriteLog(bolLog, "ERROR: in RestoreWindowSize: " & ex.Message)
		End Try
	End Sub


	''' <summary>
	''' Lets the user pick the CSV file for a search import; exceptions are swallowed silently.
	''' </summary>
	Private Sub btnCSVFile_Click(sender As Object, e As EventArgs) Handles btnCSVFile.Click

		Dim fdOpenDialog As New OpenFileDialog

		Try
			fdOpenDialog.Title = "Select csv file with search data"
			' Both filter entries are identical, so FilterIndex 2, which is 1-based, still shows
			' all files.
			fdOpenDialog.Filter = "All files (*.*)|*.*|" &
			"All files (*.*)|*.*"
			' Set the filter index.
			fdOpenDialog.FilterIndex = 2
			' Restores the process's current directory after the dialog closes, so browsing does
			' not change relative paths elsewhere.
			fdOpenDialog.RestoreDirectory = True
			' Show the dialog and process the result.
			If fdOpenDialog.ShowDialog() = DialogResult.OK Then
				txtCSVFile.Text = fdOpenDialog.FileName
			End If
		Catch ex As Exception

		End Try


	End Sub


#End Region

End Class
