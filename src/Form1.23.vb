' Builds paged workspace queries against a REST library endpoint from the search fields and lists
' the results in tvSearch, either from the typed values or once per row of a CSV file. In CSV
' mode, "%csvN" tokens in the search fields are replaced with column N of the current row. The
' file also stores a search definition in the marked-for-export list, inserts field tokens into
' the search box, and handles tree double-click expansion and a few form events. RestCall reports
' an abort through bolAborted and reports failures through LastRestError, and the search loop
' reads both after each request. Because of Option Compare Text, string =/<> comparisons here
' ignore case, so "%CSV2" passes the Substring test in GetCSVString.
Option Compare Text

Imports System.Text
Imports System.IO

Partial Public Class Form1

	Inherits System.Windows.Forms.Form

#Region "Search             -------------------------()"

	''' <summary>
	''' Pages through workspace results one request at a time and adds a node for each one. Paging
	''' stops when the response has no cursor, when a page is shorter than the limit, when the
	''' response is Nothing, when the user answers No, or when RestCall aborts.
	''' </summary>
	Private Sub SearchWorkspacesCursor()
		Dim objJSON As Object
		Dim objWorkspace As Object
		Dim strEndPoint As String = ""
		Dim bolMoreData As Boolean = True
		Dim strLastCursor As String = ""
		Dim bolCursor As Boolean = False
		Dim colWorkspace2 As TreeNode
		Dim Matches As Text.RegularExpressions.Match
		' Lazily captures the text inside the first pair of parentheses, so a field label such as
		' "Client (custom1)" yields the parameter name "custom1".
		Dim oRegEx As New System.Text.RegularExpressions.Regex("(?<=\().*?(?=\))")
		Dim intWorkspace As Integer = 0
		Dim strMessage As String = ""
		Dim bolCSVSearchFound As Boolean = False
		Dim strCSVLine As String()

		Try
			If cbxDatabases.Text = "" Then
				MessageBox.Show("Please select a database")
				Return
			End If

			' A database given as a CSV column token can only be resolved against a CSV row, so it
			' is rejected when no file is given.
			If cbxDatabases.Text.StartsWith("%csv") And txtCSVFile.Text = "" Then
				MessageBox.Show("%csv values can only be used for Database when used in conjunction with a csv file")
				Return
			End If

			Cursor = Cursors.WaitCursor
			tvSearch.Nodes.Clear()

			lblSearchCount.Text = "searching..."

			'No CSV file
			If txtCSVFile.Text = "" Then
				While bolMoreData
					' The first request goes out without asking; every later page needs the user
					' to confirm with Yes.
					If bolCursor Then
						If MessageBox.Show("Load next " & txtNonDocItemLimit.Text.ToString & "?", "Searching workspaces",
						MessageBoxButtons.YesNo) = DialogResult.No Then Exit While
					Else
						bolCursor = True
					End If

					' The endpoint is rebuilt from scratch on each pass, so only the newest cursor
					' is appended and earlier ones do not pile up.
					strEndPoint = ("/libraries/" & cbxDatabases.Text & "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=" & txtNonDocItemLimit.Text.ToString)

					' With no criteria at all, a bare wildcard is sent so that every workspace in
					' the library is listed.
					If txtSearch.Text = "" And txtSearchField1.Text = "" And txtSearchField2.Text = "" And txtSearchField3.Text = "" Then
						strEndPoint &= ("&name_or_description=*")
					Else
						'Name and/or Description
						If txtSearch.Text <> "" Then strEndPoint &= ("&name_or_description=*" & txtSearch.Text & "*")

						'Additional Fields
						If txtSearchField1.Text <> "" And cboSearchField1.Text <> "" Then
							' If the field label holds parenthesised text, that text is the query
							' parameter; otherwise the whole label is used as the parameter name.
							If oRegEx.Match(cboSearchField1.Text).Length > 0 Then
								Matches = oRegEx.Match(cboSearchField1.Text)
								strEndPoint = strEndPoint & "&" & Matches.Value.ToString & "=" & txtSearchField1.Text
							Else
								strEndPoint = strEndPoint & "&" & cboSearchField1.Text & "=" & txtSearchField1.Text
							End If
						End If

						If txtSearchField2.Text <> "" And cboSearchField2.Text <> "" Then
							If oRegEx.Match(cboSearchField2.Text).Length > 0 Then
								Matches = oRegEx.Match(cboSearchField2.Text)
								strEndPoint = strEndPoint & "&" & Matches.Value.ToString & "=" & txtSearchField2.Text
							Else
								strEndPoint = strEndPoint & "&" & cboSearchField2.Text & "=" & txtSearchField2.Text
							End If
						End If

						If txtSearchField3.Text <> "" And cboSearchField3.Text <> "" Then
							If oRegEx.Match(cboSearchField3.Text).Length > 0 Then
								Matches = oRegEx.Match(cboSearchField3.Text)
								strEndPoint = strEndPoint & "&" & Matches.Value.ToString & "=" & txtSearchField3.Text
							Else
								strEndPoint = strEndPoint & "&" & cboSearchField3.Text & "=" & txtSearchField3.Text
							End If
						End If
					End If

					' The cursor comes from the previous response and is empty on the first pass.
					If strLastCursor <> "" Then strEndPoint &= ("&cursor=" & strLastCursor)

					' On abort, Exit Try skips the remaining pages and the final count, and the
					' wait cursor is restored after the Try block.
					objJSON = RestCall(strEndPoint, "GET", bolAborted, "", 1, False, "SearchWorkspacesCursor")
					If bolAborted Then
						bolProcessing = False
						Exit Try
					End If

					' A Nothing response ends paging in every case; the label and logs are only
					' updated when LastRestError records a failure.
					If objJSON Is Nothing Then
						bolMoreData = False
						If LastRestError.HasError Then
							lblSearchCount.Text = "Search failed (HTTP " & LastRestError.StatusCode & ")"
							WriteLog(bolLog, "ERROR: SearchWorkspacesCursor failed " & LastRestError.StatusCode & " for " & LastRestError.Endpoint & " : " & LastRestError.Message)
							WriteException("SearchWorkspacesCursor: workspace search failed (HTTP " & LastRestError.StatusCode & "): " & LastRestError.Message)
						End If
					Else
						'cursor for next batch
						strLastCursor = ""
						' A missing or empty cursor marks the last page.
						If objJSON.containskey("cursor") Then strLastCursor = objJSON("cursor")
						If strLastCursor = "" Then bolMoreData = False

						objJSON = objJSON("data")("results")
						Try
							' The late-bound comparison converts the limit text to a number. For
							' example, with limit "100", a page of 37 results ends paging. A
							' non-numeric limit throws here, and the Catch also ends paging.
							If objJSON.length < txtNonDocItemLimit.Text Then bolMoreData = False
						Catch ex As Exception
							bolMoreData = False
						End Try

						For Each objWorkspace In objJSON
							' The node text is the workspace name, and the Tag holds its id;
							' NodeExists depends on the Tag being the id. This plain mode adds
							' nodes without checking for duplicates.
							colWorkspace2 = tvSearch.Nodes.Add(objWorkspace("name"))
							colWorkspace2.ToolTipText = objWorkspace("id")
							colWorkspace2.Tag = objWorkspace("id")
							colWorkspace2.ImageKey = ("workspace")
							colWorkspace2.SelectedImageKey = ("workspace")
							lblSearchCount.Text = "searching (" & tvSearch.Nodes.Count.ToString & ")"
							' Lets the form repaint the growing tree and the running count while a
							' page is being added.
							Application.DoEvents()
						Next
					End If
				End While
				lblSearchCount.Text = "Found: " & tvSearch.Nodes.Count.ToString
			Else
				If File.Exists(txtCSVFile.Text) Then
					WriteLog(bolLog, "Searching for workspaces using CSV File " & txtCSVFile.Text)
					Dim csvReader As FileIO.TextFieldParser = OpenCSVParser(txtCSVFile.Text)
					csvReader.Delimiters = New String() {","}
					csvReader.TextFieldType = FileIO.FieldType.Delimited
					While Not csvReader.EndOfData
						intWorkspace += 1

						strCSVLine = csvReader.ReadFields
						WriteLog(bolLog, "CSV data row " & intWorkspace.ToString & " : " & String.Join(",", strCSVLine))

						' Paging state is reset for each CSV row, so every row starts at the first
						' page of its own query.
						bolMoreData = True
						bolCursor = False
						strLastCursor = ""
						While bolMoreData
							If bolCursor Then
								If MessageBox.Show("Load next " & txtNonDocItemLimit.Text.ToString & "?", "Searching workspaces",
								MessageBoxButtons.YesNo) = DialogResult.No Then Exit While
							Else
								bolCursor = True
							End If

							'Construct endpoint for each csv row (marked or checked loop) for each search iteration (cursor loop)
							'An ep is created when the cursor is 1. If cursor >1 then the existing ep is appended with cursor=strLastCursor
							If cbxDatabases.Text.StartsWith("%csv") Then
								bolCSVSearchFound = False
								' An unresolved token comes back unchanged and still starts with
								' "%csv", which is how a missing column is detected here.
								strMessage = GetCSVString(cbxDatabases.Text, strCSVLine, bolCSVSearchFound)
								If strMessage <> "" And Not strMessage.StartsWith("%csv") Then
									strEndPoint = ("/libraries/" & strMessage & "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=" & txtNonDocItemLimit.Text.ToString)
								Else
									MessageBox.Show("Database value not found in CSV file")
									Cursor = Cursors.Default
									' Exit Sub skips the cursor reset at the end, which is why the
									' cursor is restored just above. Nodes already added for
									' earlier rows are kept.
									Exit Sub
								End If

							Else
								'No csv string in database field
								strEndPoint = ("/libraries/" & cbxDatabases.Text & "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=" & txtNonDocItemLimit.Text.ToString)
							End If

							bolCSVSearchFound = False
							' GetCSVString returns non-token text unchanged, so a literal search
							' value is applied to every row. An empty result falls back to the
							' wildcard.
							strMessage = GetCSVString(txtSearch.Text, strCSVLine, bolCSVSearchFound)
							If strMessage <> "" Then
								strEndPoint &= ("&name_or_description=*" & strMessage & "*")
							Else
								strEndPoint &= ("&name_or_description=*")
							End If

							' The flag is left unchanged here, so the row qualifies if the search
							' text or any of the three fields resolved a CSV column.
							strMessage = GetCSVString(txtSearchField1.Text, strCSVLine, bolCSVSearchFound)
							If strMessage <> "" Then
								' As in the plain search, a field name with no parentheses is sent
								' as the parameter name itself.
								Matches = oRegEx.Match(cboSearchField1.Text)
								strEndPoint = strEndPoint & "&" & If(Matches.Length > 0, Matches.Value.ToString, cboSearchField1.Text) & "=" & strMessage
							End If

							strMessage = GetCSVString(txtSearchField2.Text, strCSVLine, bolCSVSearchFound)
							If strMessage <> "" Then
								Matches = oRegEx.Match(cboSearchField2.Text)
								strEndPoint = strEndPoint & "&" & If(Matches.Length > 0, Matches.Value.ToString, cboSearchField2.Text) & "=" & strMessage
							End If

							strMessage = GetCSVString(txtSearchField3.Text, strCSVLine, bolCSVSearchFound)
							If strMessage <> "" Then
								Matches = oRegEx.Match(cboSearchField3.Text)
								strEndPoint = strEndPoint & "&" & If(Matches.Length > 0, Matches.Value.ToString, cboSearchField3.Text) & "=" & strMessage
							End If

							If bolCSVSearchFound Then
								If strLastCursor <> "" Then strEndPoint &= ("&cursor=" & strLastCursor)
								objJSON = RestCall(strEndPoint, "GET", bolAborted, "", 1, False, "SearchWorkspacesCursor")
								If bolAborted Then
									bolProcessing = False
									Exit Try
								End If

								If objJSON Is Nothing Then
									bolMoreData = False
									If LastRestError.HasError Then
										lblSearchCount.Text = "Search failed (HTTP " & LastRestError.StatusCode & ")"
										WriteLog(bolLog, "ERROR: SearchWorkspacesCursor (CSV) failed " & LastRestError.StatusCode & " for " & LastRestError.Endpoint & " : " & LastRestError.Message)
										WriteException("SearchWorkspacesCursor (CSV): workspace search failed (HTTP " & LastRestError.StatusCode & "): " & LastRestError.Message)
									End If
								Else
									'cursor for next batch
									strLastCursor = ""
									If objJSON.containskey("cursor") Then strLastCursor = objJSON("cursor")
									If strLastCursor = "" Then bolMoreData = False

									objJSON = objJSON("data")("results")
									Try
										If objJSON.length < txtNonDocItemLimit.Text Then bolMoreData = False
									Catch ex As Exception
										bolMoreData = False
									End Try

									For Each objWorkspace In objJSON
										' Different CSV rows can return the same workspace, so a
										' node is added only if no existing node has that id.
										If Not NodeExists(objWorkspace("id")) Then
											colWorkspace2 = tvSearch.Nodes.Add(objWorkspace("name"))
											colWorkspace2.ToolTipText = objWorkspace("id")
											colWorkspace2.Tag = objWorkspace("id")
											colWorkspace2.ImageKey = ("workspace")
											colWorkspace2.SelectedImageKey = ("workspace")
										End If
										lblSearchCount.Text = "searching (" & tvSearch.Nodes.Count.ToString & ")"
										Application.DoEvents()
									Next
								End If
							Else
								bolMoreData = False
							End If
						End While
					End While
					' The count covers the distinct workspaces found across all CSV rows.
					lblSearchCount.Text = "Found: " & tvSearch.Nodes.Count.ToString
				Else
					WriteLog(bolLog, "CSV File " & txtCSVFile.Text & " does not exist")
				End If
			End If
		Catch ex As Exception
			Dim strLineNumber As String = GetErrorLine(ex)
			WriteLog(bolLog, "ERROR: in btnWorkspaceSearch_Click: Line number " & strLineNumber & " : " & ex.Message)
			WriteException("ERROR: in btnWorkspaceSearch_Click: Line number " & strLineNumber & " : " & ex.Message)
			' After a failure the label is cleared instead of showing a partial count.
			lblSearchCount.Text = ""
		End Try

		' Reached on normal completion, on abort, and after exceptions.
		Cursor = Cursors.Default
	End Sub

	''' <summary>
	''' Scans only the top-level nodes of tvSearch and compares each Tag, which holds the workspace
	''' id, with the given value. The cost grows with the number of nodes already present.
	''' </summary>
	Private Function NodeExists(Text As String) As Boolean
		Dim childNode As TreeNode

		NodeExists = False
		For Each childNode In tvSearch.Nodes
			If Text = childNode.Tag Then
				NodeExists = True
				Exit For
			End If
		Next
	End Function

	''' <summary>
	''' Resolves a "%csv" token followed by a 1-based column number against the row. For example,
	''' "%csv3" on a five-field row returns csvdata(2) and sets the flag. Anything else is returned
	''' unchanged and the flag is left as it was: plain text, "%csv" with no number, a non-numeric
	''' suffix, or a column past the end of the row, such as "%csv7" on five fields.
	''' </summary>
	Private Function GetCSVString(fieldtext As String, csvdata As String(), ByRef bolCSVSearchFound As Boolean) As String
		Dim strCSVNumber As String = ""
		Dim strSearchtext As String = ""

		GetCSVString = fieldtext

		If fieldtext.Length > 4 Then
			If fieldtext.Substring(0, 4) = "%csv" Then
				strCSVNumber = fieldtext.Substring(4, fieldtext.Length - 4)
				If IsNumeric(strCSVNumber) Then
					' GetUpperBound(0) + 1 is the field count, so the highest allowed column
					' equals the number of fields.
					If CInt(strCSVNumber) <= (csvdata.GetUpperBound(0) + 1) Then
						'This will enable workspace folder search using csv
						strSearchtext = csvdata(CInt(strCSVNumber) - 1)
						bolCSVSearchFound = True
						GetCSVString = strSearchtext
					End If
				End If
			End If
		End If
	End Function

	''' <summary>
	''' Appends "&amp;&lt;menu item caption&gt;=" to the search box and moves the caret to the end
	''' so the value can be typed straight away. Any error is ignored.
	''' </summary>
	Private Sub UpdateSearchText(sender As Object)
		Try
			txtSearch.Text = txtSearch.Text + "&" + sender.text + "="
			txtSearch.Focus()
			txtSearch.SelectionStart = txtSearch.Text.Length
			txtSearch.SelectionLength = txtSearch.Text.Length + 1
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Each of these menu handlers passes its own menu item, so the caption of the clicked item
	''' becomes the parameter name.
	''' </summary>
	Private Sub Custom1ToolStripMenuItem1_Click(sender As Object, e As EventArgs)
		UpdateSearchText(sender)
	End Sub

	Private Sub Custom2ToolStripMenuItem_Click(sender As Object, e As EventArgs)
		UpdateSearchText(sender)
	End Sub

	Private Sub Custom3ToolStripMenuItem_Click(sender As Object, e As EventArgs)
		UpdateSearchText(sender)
	End Sub

	Private Sub Custom4ToolStripMenuItem_Click(sender As Object, e As EventArgs)
		UpdateSearchText(sender)
	End Sub

	Private Sub CustomToolStripMenuItem_Click(sender As Object, e As EventArgs)
		UpdateSearchText(sender)
	End Sub

	Private Sub DescriptionToolStripMenuItem_Click(sender As Object, e As EventArgs)
		UpdateSearchText(sender)
	End Sub

	Private Sub AnywhereToolStripMenuItem_Click(sender As Object, e As EventArgs)
		UpdateSearchText(sender)
	End Sub

	Private Sub OwnerToolStripMenuItem_Click(sender As Object, e As EventArgs)
		UpdateSearchText(sender)
	End Sub

	''' <summary>
	''' Saves the current criteria as one "~"-delimited key=value string, for example
	''' "database=lib~csvfile=~name_or_description=*acme*". It adds the string to lvMarkedForExport
	''' unless a matching entry already exists. Tokens are stored unresolved.
	''' </summary>
	Private Sub btnAddSearchToMarked_Click(sender As Object, e As EventArgs) Handles btnAddSearchToMarked.Click
		Dim colItem As ListViewItem
		Dim bolMatch As Boolean = False
		Dim strField As String = ""
		Dim oRegEx As New System.Text.RegularExpressions.Regex("(?<=\().*?(?=\))")
		Dim Matches As Text.RegularExpressions.Match
		Dim strDelimter As String = "~"
		Try
			If cbxDatabases.Text = "" Then
				MessageBox.Show("Please select a database")
				Return
			End If

			strField = "database=" & cbxDatabases.Text
			' The CSV path is always stored, even when empty, so the saved definition keeps its
			' place in the string.
			strField &= strDelimter & "csvfile=" & txtCSVFile.Text

			If txtSearch.Text = "" And txtSearchField1.Text = "" And txtSearchField2.Text = "" And txtSearchField3.Text = "" Then
				strField &= strDelimter & "name_or_description=*"
			Else
				' A single "*" is stored as a bare wildcard rather than "***".
				If txtSearch.Text = "*" Then
					strField &= strDelimter & "name_or_description=*"
				ElseIf txtSearch.Text <> "" Then
					strField &= strDelimter & "name_or_description=*" & txtSearch.Text & "*"
				End If

				If cboSearchField1.Text <> "" And txtSearchField1.Text <> "" Then
					Matches = oRegEx.Match(cboSearchField1.Text)
					' Uses the same label-to-parameter rule as the search, but here the label is
					' checked before the regex runs.
					strField &= strDelimter & If(Matches.Length > 0, Matches.Value, cboSearchField1.Text) & "=" & txtSearchField1.Text
				End If

				If cboSearchField2.Text <> "" And txtSearchField2.Text <> "" Then
					Matches = oRegEx.Match(cboSearchField2.Text)
					strField &= strDelimter & If(Matches.Length > 0, Matches.Value, cboSearchField2.Text) & "=" & txtSearchField2.Text
				End If

				If cboSearchField3.Text <> "" And txtSearchField3.Text <> "" Then
					Matches = oRegEx.Match(cboSearchField3.Text)
					strField &= strDelimter & If(Matches.Length > 0, Matches.Value, cboSearchField3.Text) & "=" & txtSearchField3.Text
				End If

			End If

			For Each colItem In lvMarkedForExport.Items
				' Entries are compared in upper case, so a definition that differs from an
				' existing one only in case is treated as a duplicate.
				If colItem.Text.ToUpper = strField.ToUpper Then
					bolMatch = True
					Exit For
				End If
			Next

			If Not bolMatch Then
				' The image key "search" marks the entry as a saved search, and the Tag holds the
				' same string as the text.
				colItem = lvMarkedForExport.Items.Add(strField, "search")
				colItem.Tag = strField
			End If

			TabControl1.SelectedTab = TabMarked
		Catch ex As Exception
			Dim strLineNumber As String = GetErrorLine(ex)
			WriteLog(bolLog, "ERROR: in btnAddSearchToMarked_Click: Line number " & strLineNumber & " : " & ex.Message)
			WriteExceptionLog("ERROR: in btnAddSearchToMarked_Click: Line number " & strLineNumber & " : " & ex.Message)

		End Try
	End Sub

	''' <summary>
	''' Removes every selected entry from the marked list; any error is ignored.
	''' </summary>
	Private Sub RemoveFromListToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveFromListToolStripMenuItem.Click
		Try
			For Each LV As Object In lvMarkedForExport.SelectedItems
				lvMarkedForExport.Items.Remove(LV)
			Next
		Catch ex As Exception

		End Try
	End Sub

#End Region

#Region "Buttons            -------------------------()"

	Private Sub tvMyMatters_DoubleClick(sender As Object, e As EventArgs) Handles tvMyMatters.DoubleClick
		Try
			Dim selectedNode As TreeNode = tvMyMatters.SelectedNode
			TreeDoubleClick(selectedNode)
		Catch ex As Exception
			Dim strLineNumber As String = GetErrorLine(ex)
			WriteLog(bolLog, "ERROR: in tvMyMatters_DoubleClick: Line number " & strLineNumber & " : " & ex.Message)
			WriteExceptionLog("ERROR: in tvMyMatters_DoubleClick: Line number " & strLineNumber & " : " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Loads children only for a node that has none yet and whose image key is one of the
	''' expandable types. ExpandNode receives the node's Tag, which is its id. A node that already
	''' has children is not reloaded and is simply left as it is.
	''' </summary>
	Private Sub TreeDoubleClick(selectedNode As TreeNode)
		Dim strType As String

		Try
			'Workspaces should be re-expendable
			If selectedNode IsNot Nothing Then
				If selectedNode.Nodes.Count = 0 Then
					strType = selectedNode.ImageKey
					If strType = "workspace" OrElse strType = "folder" OrElse strType = "regular" OrElse strType = "tab" OrElse strType = "subscription" OrElse strType = "category" Then

						Cursor = Cursors.WaitCursor
						'remove exists node just in case
						selectedNode.Nodes.Clear()

						ExpandNode(selectedNode.Tag, selectedNode, False)
					End If
					' Also runs for leaf nodes of other types, where it has no visible effect.
					selectedNode.Expand()
				End If
				Cursor = Cursors.Default
			End If
		Catch ex As Exception
			Dim strLineNumber As String = GetErrorLine(ex)
			WriteLog(bolLog, "ERROR: in TreeDoubleClick: Line number " & strLineNumber & " : " & ex.Message)
			WriteExceptionLog("ERROR: in TreeDoubleClick: Line number " & strLineNumber & " : " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Selects the whole stored password when the box gets focus, so typing replaces it.
	''' </summary>
	Private Sub txtiManagePassword_Enter(sender As Object, e As EventArgs) Handles txtiManagePassword.Enter
		Try
			If txtiManagePassword.Text <> "" Then
				txtiManagePassword.SelectionStart = 0
				txtiManagePassword.SelectionLength = txtiManagePassword.Text.Length
			End If

		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Re-applies the login option layout whenever the OAuth choice changes.
	''' </summary>
	Private Sub rbOAuth_CheckedChanged(sender As Object, e As EventArgs) Handles rbOAuth.CheckedChanged
		LoginOptions()
	End Sub

	''' <summary>
	''' Only sets the two flags and does not interrupt anything itself; the search loops in this
	''' file read neither flag.
	''' </summary>
	Private Sub btnStopExport_Click(sender As Object, e As EventArgs) Handles btnStopExport.Click
		bolProcessing = False
		bolBatchAbort = True
	End Sub


#End Region

End Class
