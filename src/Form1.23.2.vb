' Searches a library's workspaces over REST with cursor paging and lists the results as tree nodes
' whose Tag holds the workspace id. It runs either once from the form's search fields, or once per
' row of a CSV file where "%csvN" tokens pull values from columns through GetCSVString. NodeExists
' keeps rows from adding the same workspace twice. The same search inputs can also be saved as a
' "~"-joined string in the marked-for-export list, and the file also handles removing marked
' entries, loading tree nodes on double-click, password focus and menu clicks that add parameter
' names to the search text. Option Compare Text makes the "=" and "<>" string tests here
' case-insensitive, but it does not change String.StartsWith.
Option Compare Text

Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Net
Imports System.IO
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports SharpCompress
Imports System.IO.Compression
Imports System.Security
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Runtime.InteropServices
Imports System.Text
Imports IWInterfaces.Dataset
Imports System.Text.RegularExpressions
Imports System.Web.UI

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs in one of two modes. With no CSV file it builds one endpoint from the form and pages
    ''' through the results. With a CSV file it builds an endpoint for each row and queries only
    ''' when a search token resolved against that row. Each page after the first asks before loading
    ''' more.
    ''' </summary>
    Private Sub SearchWorkspacesCursor()
        Dim bolMoreItems As Boolean = True
        Dim eResults As Object
        Dim eResult As Object
        Dim strEndpoints As String
        ' Holds the cursor returned by the previous page; empty means the next request fetches the
        ' first page.
        Dim strCursor As String = ""
        Dim node As TreeNode
        ' False for the first page so it loads without a prompt; it is set true once that page
        ' starts, so every later page asks first.
        Dim bolConfirm As Boolean = False
        ' Captures the text inside the first pair of parentheses, lazily: "Label (abc)" gives
        ' "abc". With no parentheses there is no match, Length is 0, and the whole combo text is
        ' used as the parameter name.
        Dim fieldRegex As Regex = New Regex("(?<=\().*?(?=\))")
        Dim fieldMatch As Match
        Dim intCSVLineNo As Integer = 0
        Dim csvtext As String = ""
        ' Set ByRef by GetCSVString when a "%csvN" token resolves; it decides whether a CSV row is
        ' queried at all.
        Dim bolCSVSearchField As Boolean = False

        Try
            'check that a database is selected
            If cbxDatabases.Text = "" Then
                MessageBox.Show("Please select a database")
                Exit Sub
            End If

            ' StartsWith ignores Option Compare Text and compares case-sensitively, so only a
            ' lowercase "%csv" prefix triggers this check.
            If cbxDatabases.Text.StartsWith("%csv") And txtCSVFile.Text = "" Then
                MessageBox.Show("%csv values can only be used for Database when used in conjunction with a csv file")
                Exit Sub
            End If

            'set the cursor
            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

            'clear the list
            tvSearch.Nodes.Clear()

            lblSearchCount.Text = "searching..."

            If txtCSVFile.Text = "" Then
                Do While bolMoreItems
                    If bolConfirm Then

                        ' Answering No ends paging and keeps the nodes already added; the count
                        ' label is still updated below.
                        If MessageBox.Show("Load next " & txtNonDocItemLimit.Text.ToString & "?", "Searching workspaces", MessageBoxButtons.YesNo) = vbNo Then
                            Exit Do
                        End If

                    Else
                        bolConfirm = True
                    End If

                    'get the endpoint
                    strEndpoints = "/libraries/" & cbxDatabases.Text & "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=" & txtNonDocItemLimit.Text.ToString

                    'get the search value
                    If txtSearch.Text = "" And txtSearchField1.Text = "" And txtSearchField2.Text = "" And txtSearchField3.Text = "" Then
                        ' With no criteria at all, a bare wildcard is sent so the search lists
                        ' every workspace in the library.
                        strEndpoints = strEndpoints & "&name_or_description=*"
                    Else
                        'append to endpoint name or description
                        If txtSearch.Text <> "" Then
                            ' The text is wrapped in asterisks, so "abc" becomes "*abc*". Values
                            ' are appended as typed, with no URL encoding.
                            strEndpoints = strEndpoints & "&name_or_description=*" & txtSearch.Text & "*"
                        End If

                        'do field 1
                        If txtSearchField1.Text <> "" And cboSearchField1.Text <> "" Then
                            fieldMatch = fieldRegex.Match(cboSearchField1.Text)
                            If fieldMatch.Length > 0 Then
                                strEndpoints = strEndpoints & "&" & fieldMatch.Value.ToString & "=" & txtSearchField1.Text
                            Else
                                strEndpoints = strEndpoints & "&" & cboSearchField1.Text & "=" & txtSearchField1.Text
                            End If
                        End If

                        'do field 2
                        If txtSearchField2.Text <> "" And cboSearchField2.Text <> "" Then
                            fieldMatch = fieldRegex.Match(cboSearchField2.Text)
                            If fieldMatch.Length > 0 Then
                                strEndpoints = strEndpoints & "&" & fieldMatch.Value.ToString & "=" & txtSearchField2.Text
                            Else
                                strEndpoints = strEndpoints & "&" & cboSearchField2.Text & "=" & txtSearchField2.Text
                            End If
                        End If

                        'do field 3
                        If txtSearchField3.Text <> "" And cboSearchField3.Text <> "" Then
                            fieldMatch = fieldRegex.Match(cboSearchField3.Text)

                            If fieldMatch.Length > 0 Then
                                strEndpoints = strEndpoints & "&" & fieldMatch.Value.ToString & "=" & txtSearchField3.Text
                            Else
                                strEndpoints = strEndpoints & "&" & cboSearchField3.Text & "=" & txtSearchField3.Text
                            End If
                        End If
                    End If

                    ' Passing back the cursor from the last response makes the server return the
                    ' next page instead of repeating the first.
                    If strCursor <> "" Then strEndpoints = strEndpoints & "&cursor=" & strCursor

                    'get the json
                    eResults = RestCall(strEndpoints, "GET", Not bolAborted, "", 1, False, "SearchWorkspacesCursor")
                    ' An abort ends the whole search at once and clears bolProcessing, leaving the
                    ' nodes that are already listed.
                    If bolAborted Then
                        bolProcessing = False
                        Exit Sub
                    End If
                    ' Nothing means no data came back; LastRestError tells a failed request apart
                    ' from an empty one, and only a failure is reported.
                    If eResults Is Nothing Then
                        bolMoreItems = False
                        If LastRestError.HasError Then
                            lblSearchCount.Text = "Search failed (HTTP " & LastRestError.StatusCode & ")"
                            WriteLog(bolLog, "ERROR: SearchWorkspacesCursor failed " & LastRestError.StatusCode & " for " & LastRestError.Endpoint & " : " & LastRestError.Message)
                            WriteException("SearchWorkspacesCursor: workspace search failed (HTTP " & LastRestError.StatusCode & "): " & LastRestError.Message, Nothing, Nothing)
                        End If
                    Else
                        ' The cursor is read before eResults is replaced by the results array,
                        ' because the array no longer holds it.
                        If eResults.containskey("cursor") Then strCursor = eResults("cursor")

                        eResults = eResults("data")("results")

                        'if the remaining items are < the limit then set moreItems to false
                        Try
                            ' Late-bound comparison that converts the limit text to a number. With
                            ' a limit of 100, a page of 37 means it was the last page. A
                            ' non-numeric limit throws, and paging stops after this page. A full
                            ' final page leads to one more request, whose empty result then stops
                            ' the loop.
                            If eResults.length < txtNonDocItemLimit.Text Then bolMoreItems = False
                        Catch ex As Exception
                            bolMoreItems = False
                        End Try

                        'process the results
                        For Each eResult In eResults
                            ' The name becomes the node text, and the id becomes the tooltip and
                            ' the Tag. NodeExists matches on that Tag, and TreeDoubleClick passes
                            ' it to ExpandNode.
                            node = tvSearch.Nodes.Add(eResult("name"))

                            node.ToolTipText = eResult("id")

                            node.Tag = eResult("id")

                            node.ImageKey = "workspace"
                            node.SelectedImageKey = "workspace"

                            lblSearchCount.Text = "searching (" & tvSearch.Nodes.Count.ToString & ")"
                            ' Lets the form repaint the running count and respond to input while
                            ' the results are added.
                            Application.DoEvents()
                        Next
                    End If
                Loop

                lblSearchCount.Text = "Found: " & tvSearch.Nodes.Count.ToString
            Else
                If File.Exists(txtCSVFile.Text) Then
                    WriteLog(bolLog, "Searching for workspaces using CSV File " & txtCSVFile.Text)

                    Dim csvfile As String = txtCSVFile.Text
                    ' TextFieldParser splits each line on commas and handles quoted fields; the
                    ' Using block closes the file even when an Exit Sub leaves early.
                    Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(csvfile, System.Text.Encoding.UTF8)
                    parser.Delimiters = New String() {","}
                    parser.TextFieldType = FileIO.FieldType.Delimited

                    While Not parser.EndOfData
                        intCSVLineNo = intCSVLineNo + 1
                        Dim csvdata() As String = parser.ReadFields

                        WriteLog(bolLog, "CSV data row " & intCSVLineNo.ToString & " : " & String.Join(",", csvdata))
                        ' These are reset for each row so every row starts at its own first page
                        ' with no prompt.
                        bolMoreItems = True
                        bolConfirm = False
                        strCursor = ""

                        Do While bolMoreItems
                            If bolConfirm Then
                                If MessageBox.Show("Load next " & txtNonDocItemLimit.Text.ToString & "?", "Searching workspaces", MessageBoxButtons.YesNo) = vbNo Then
                                    Exit Do
                                End If
                            Else
                                bolConfirm = True
                            End If

                            'get the endpoint
                            If cbxDatabases.Text.StartsWith("%csv") Then
                                bolCSVSearchField = False

                                csvtext = GetCSVString(cbxDatabases.Text, csvdata, bolCSVSearchField)
                                If csvtext <> "" And Not csvtext.StartsWith("%csv") Then
                                    strEndpoints = "/libraries/" & csvtext & "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=" & txtNonDocItemLimit.Text.ToString
                                Else
                                    'don't search if the database is not specified
                                    MessageBox.Show("Database value not found in CSV file")
                                    ' The cursor is restored here because this exit skips the
                                    ' reset at the end of the method.
                                    Me.Cursor = System.Windows.Forms.Cursors.Default
                                    Exit Sub
                                End If
                            Else
                                strEndpoints = "/libraries/" & cbxDatabases.Text & "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=" & txtNonDocItemLimit.Text.ToString
                            End If

                            ' Cleared after the database lookup so that a database token alone
                            ' never counts as a search criterion for the row.
                            bolCSVSearchField = False

                            ' Plain text with no token comes back unchanged and still filters the
                            ' search, but it does not set the flag.
                            csvtext = GetCSVString(txtSearch.Text, csvdata, bolCSVSearchField)
                            If csvtext <> "" Then
                                strEndpoints = strEndpoints & "&name_or_description=*" & csvtext & "*"
                            Else
                                strEndpoints = strEndpoints & "&name_or_description=*"
                            End If

                            'do field 1
                            csvtext = GetCSVString(txtSearchField1.Text, csvdata, bolCSVSearchField)
                            ' A field is added only when its resolved value is non-empty, so a
                            ' blank CSV cell drops that filter for the row.
                            If csvtext <> "" And cboSearchField1.Text <> "" Then
                                fieldMatch = fieldRegex.Match(cboSearchField1.Text)
                                strEndpoints = strEndpoints & "&" & If(fieldMatch.Length > 0, fieldMatch.Value.ToString, cboSearchField1.Text) & "=" & csvtext
                            End If

                            'do field 2
                            csvtext = GetCSVString(txtSearchField2.Text, csvdata, bolCSVSearchField)
                            If csvtext <> "" And cboSearchField2.Text <> "" Then
                                fieldMatch = fieldRegex.Match(cboSearchField2.Text)
                                strEndpoints = strEndpoints & "&" & If(fieldMatch.Length > 0, fieldMatch.Value.ToString, cboSearchField2.Text) & "=" & csvtext
                            End If

                            'do field 3
                            csvtext = GetCSVString(txtSearchField3.Text, csvdata, bolCSVSearchField)
                            If csvtext <> "" And cboSearchField3.Text <> "" Then
                                fieldMatch = fieldRegex.Match(cboSearchField3.Text)
                                strEndpoints = strEndpoints & "&" & If(fieldMatch.Length > 0, fieldMatch.Value.ToString, cboSearchField3.Text) & "=" & csvtext
                            End If

                            ' A row is queried only if the search text or a search field used a
                            ' "%csvN" token that resolved. For example, txtSearch "%csv2" on row
                            ' "a,b" sends "*b*". Rows with no resolved token are skipped by ending
                            ' their paging loop.
                            If bolCSVSearchField Then
                                If strCursor <> "" Then strEndpoints = strEndpoints & "&cursor=" & strCursor

                                'get the json
                                eResults = RestCall(strEndpoints, "GET", Not bolAborted, "", 1, False, "SearchWorkspacesCursor")
                                If bolAborted Then
                                    bolProcessing = False
                                    Exit Sub
                                End If
                                If eResults Is Nothing Then
                                    bolMoreItems = False
                                    If LastRestError.HasError Then
                                        lblSearchCount.Text = "Search failed (HTTP " & LastRestError.StatusCode & ")"
                                        WriteLog(bolLog, "ERROR: SearchWorkspacesCursor (CSV) failed " & LastRestError.StatusCode & " for " & LastRestError.Endpoint & " : " & LastRestError.Message)
                                        WriteException("SearchWorkspacesCursor (CSV): workspace search failed (HTTP " & LastRestError.StatusCode & "): " & LastRestError.Message, Nothing, Nothing)
                                    End If
                                Else
                                    If eResults.containskey("cursor") Then strCursor = eResults("cursor")

                                    eResults = eResults("data")("results")

                                    'if the remaining items are < the limit then set moreItems to false
                                    Try
                                        If eResults.length < txtNonDocItemLimit.Text Then bolMoreItems = False
                                    Catch ex As Exception
                                        bolMoreItems = False
                                    End Try

                                    'process the results
                                    For Each eResult In eResults
                                        ' Different rows can return the same workspace, so an id
                                        ' already in the tree is skipped; the comparison is
                                        ' case-insensitive under Option Compare Text.
                                        If Not NodeExists(eResult("id")) Then
                                            node = tvSearch.Nodes.Add(eResult("name"))

                                            node.ToolTipText = eResult("id")

                                            node.Tag = eResult("id")

                                            node.ImageKey = "workspace"
                                            node.SelectedImageKey = "workspace"
                                        End If

                                        lblSearchCount.Text = "searching (" & tvSearch.Nodes.Count.ToString & ")"
                                        Application.DoEvents()
                                    Next
                                End If
                            Else
                                bolMoreItems = False
                            End If
                        Loop
                    End While
                    End Using
                    lblSearchCount.Text = "Found: " & tvSearch.Nodes.Count.ToString
                Else
                    ' The file is checked only here, so a path that becomes missing later fails
                    ' inside the parser and is handled by the Catch below.
                    WriteLog(bolLog, "CSV File " & txtCSVFile.Text & " does not exist")
                    MessageBox.Show("CSV File " & txtCSVFile.Text & " does not exist")
                    lblSearchCount.Text = ""
                End If
            End If
        Catch ex As Exception
            ' Any exception in either mode lands here; GetErrorLine supplies the failing line for
            ' both the log and the exception record.
            Dim strError As String = GetErrorLine(ex)

            WriteLog(bolLog, "ERROR: in btnWorkspaceSearch_Click: Line number " & strError & " : " & ex.Message)
            WriteException("ERROR: in btnWorkspaceSearch_Click: Line number " & strError & " : " & ex.Message, Nothing, Nothing)

            lblSearchCount.Text = ""
        End Try

        ' Reached after normal completion and after a caught exception, but not after the early
        ' Exit Sub paths, which return before this point.
        Me.Cursor = System.Windows.Forms.Cursors.Default
    End Sub

    ''' <summary>
    ''' Linear scan of the top-level nodes only, comparing the id against each late-bound Tag. Under
    ''' Option Compare Text the match ignores case. Called once per result, so the cost grows with
    ''' the square of the node count.
    ''' </summary>
    Private Function NodeExists(Text As String) As Boolean
        Dim node As TreeNode
        Dim bolNodeExists As Boolean = False

        For Each node In tvSearch.Nodes
            If Text = node.Tag Then
                bolNodeExists = True
                Exit For
            End If
        Next
        NodeExists = bolNodeExists
    End Function

    ''' <summary>
    ''' Returns fieldtext unchanged unless it is "%csv" followed by a number from 1 to the column
    ''' count; that number is a 1-based column index. For a row "x,y,z" (upper bound 2), "%csv3"
    ''' passes 3 &lt;= 3 and returns "z", while "%csv4" comes back as "%csv4". It only ever sets the
    ''' flag to True, so callers must reset it themselves.
    ''' </summary>
    Private Function GetCSVString(fieldtext As String, csvdata() As String, ByRef bolCSVSearchFound As Boolean) As String
        Dim csvtext As String = ""
        Dim strCSVFieldNo As String = ""

        GetCSVString = fieldtext

        ' Length must exceed 4, so a bare "%csv" is returned as is. The "=" test below ignores
        ' case under Option Compare Text, so "%CSV2" resolves here even though the caller's
        ' StartsWith check would not treat it as a token.
        If fieldtext.Length > 4 Then
            If fieldtext.Substring(0, 4) = "%csv" Then
                strCSVFieldNo = fieldtext.Substring(4, fieldtext.Length - 4)

                'is the value a number ?
                If IsNumeric(strCSVFieldNo) Then
                    'yes, is the number < cs value array size?
                    If CInt(strCSVFieldNo) <= csvdata.GetUpperBound(0) + 1 Then
                        'get the csv array value
                        GetCSVString = csvdata(CInt(strCSVFieldNo) - 1)
                        bolCSVSearchFound = True
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Appends "&amp;" plus the clicked item's text plus "=" to the search box, so "abc" and an
    ''' item "owner" give "abc&amp;owner=". The search later wraps the whole text in
    ''' name_or_description=*...*, so the added pair reaches the query as an extra parameter, with
    ''' the closing asterisk attached to its value.
    ''' </summary>
    Private Sub UpdateSearchText(ByVal sender As Object)
        Try
            txtSearch.Text = txtSearch.Text + "&" + sender.text + "="

            txtSearch.Focus()
            ' Puts the caret at the end so the user types the value straight after "="; a
            ' SelectionLength beyond the end is clamped, so nothing ends up selected.
            txtSearch.SelectionStart = txtSearch.Text.Length
            txtSearch.SelectionLength = txtSearch.Text.Length + 1
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each of these menu handlers passes its own item, so that item's Text becomes the parameter
    ''' name added by UpdateSearchText.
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
    ''' Saves the current search as a single "~"-separated key=value string instead of running it.
    ''' Database "LIB", no CSV file and search "abc" give
    ''' "database=LIB~csvfile=~name_or_description=*abc*". "%csvN" tokens are stored unresolved, and
    ''' field names are taken from the parentheses as in the live search.
    ''' </summary>
    Private Sub btnAddSearchToMarked_Click(sender As Object, e As EventArgs) Handles btnAddSearchToMarked.Click
        Dim alreadyadded As Boolean = False
        Dim searchstring As String = ""
        Dim fieldRegex As Regex = New Regex("(?<=\().*?(?=\))")
        Dim fieldMatch As Match
        Dim cs As String = "~"
        Dim newitem As ListViewItem

        Try
            'check that a database is selected
            If cbxDatabases.Text = "" Then
                MessageBox.Show("Please select a database")
                Exit Sub
            End If

            searchstring = "database=" & cbxDatabases.Text

            ' The csvfile pair is always written, even when empty, so the first two keys keep a
            ' fixed order.
            searchstring = searchstring & cs & "csvfile=" & txtCSVFile.Text

            'get the search value
            If txtSearch.Text = "" And txtSearchField1.Text = "" And txtSearchField2.Text = "" And txtSearchField3.Text = "" Then
                searchstring = searchstring & cs & "name_or_description=*"
            Else
                'append to endpoint name or description
                If txtSearch.Text = "*" Then
                    searchstring = searchstring & cs & "name_or_description=*"
                ElseIf txtSearch.Text <> "" Then
                    searchstring = searchstring & cs & "name_or_description=*" & txtSearch.Text & "*"
                End If

                'do field 1
                If cboSearchField1.Text <> "" And txtSearchField1.Text <> "" Then
                    fieldMatch = fieldRegex.Match(cboSearchField1.Text)
                    searchstring = searchstring & cs & If(fieldMatch.Length > 0, fieldMatch.Value, cboSearchField1.Text) & "=" & txtSearchField1.Text
                End If

                'do field 2
                If cboSearchField2.Text <> "" And txtSearchField2.Text <> "" Then
                    fieldMatch = fieldRegex.Match(cboSearchField2.Text)
                    searchstring = searchstring & cs & If(fieldMatch.Length > 0, fieldMatch.Value, cboSearchField2.Text) & "=" & txtSearchField2.Text
                End If

                'do field 3
                If cboSearchField3.Text <> "" And txtSearchField3.Text <> "" Then
                    fieldMatch = fieldRegex.Match(cboSearchField3.Text)
                    searchstring = searchstring & cs & If(fieldMatch.Length > 0, fieldMatch.Value, cboSearchField3.Text) & "=" & txtSearchField3.Text
                End If
            End If

            'check to see if search already exists
            For Each lv As ListViewItem In lvMarkedForExport.Items
                ' A case-insensitive match on the whole string prevents adding the same search
                ' twice; the item's text and Tag both hold the string.
                If lv.Text.ToUpper = searchstring.ToUpper Then
                    'the search already exists
                    alreadyadded = True
                    Exit For
                End If
            Next

            If Not alreadyadded Then
                newitem = lvMarkedForExport.Items.Add(searchstring, "search")
                newitem.Tag = searchstring
            End If

            ' Switches to the marked tab even when the search was a duplicate, so the user sees
            ' the existing entry.
            TabControl1.SelectedTab = TabMarked
        Catch ex As Exception
            Dim strError As String = GetErrorLine(ex)

            WriteLog(bolLog, "ERROR: in btnAddSearchToMarked_Click: Line number " & strError & " : " & ex.Message)
            WriteExceptionLog("ERROR: in btnAddSearchToMarked_Click: Line number " & strError & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the selected entries from the marked list; any exception is swallowed, so the menu
    ''' action never shows an error.
    ''' </summary>
    Private Sub RemoveFromListToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveFromListToolStripMenuItem.Click
        Try
            For Each item In lvMarkedForExport.SelectedItems

                lvMarkedForExport.Items.Remove(item)
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Forwards the selected node; a double-click with nothing selected passes Nothing, which
    ''' TreeDoubleClick ignores.
    ''' </summary>
    Private Sub tvMyMatters_DoubleClick(sender As Object, e As EventArgs) Handles tvMyMatters.DoubleClick
        Try
            Dim selectedNode As TreeNode = tvMyMatters.SelectedNode
            TreeDoubleClick(selectedNode)
        Catch ex As Exception
            Dim strError As String = GetErrorLine(ex)

            WriteLog(bolLog, "ERROR: in tvMyMatters_DoubleClick: Line number " & strError & " : " & ex.Message)
            WriteExceptionLog("ERROR: in tvMyMatters_DoubleClick: Line number " & strError & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Loads children only for a node that has none yet. The types listed are expanded through
    ''' ExpandNode using the node's Tag as the id. Nodes that already have children are left to the
    ''' tree's normal expand and collapse.
    ''' </summary>
    Private Sub TreeDoubleClick(selectedNode As TreeNode)
        Try
            If selectedNode Is Nothing Then Exit Sub

            If selectedNode.Nodes.Count = 0 Then
                Select Case selectedNode.ImageKey
                    Case "workspace", "folder", "regular", "tab", "subscription", "category"
                        Cursor = Cursors.WaitCursor

                        selectedNode.Nodes.Clear()
                        ExpandNode(selectedNode.Tag, selectedNode, False)
                End Select

                ' Runs for any leaf, so a leaf of another type is just expanded, and nothing shows
                ' under it.
                selectedNode.Expand()
            End If

            Cursor = Cursors.Default

        Catch ex As Exception
            Dim strError As String = GetErrorLine(ex)

            WriteLog(bolLog, "ERROR: in TreeDoubleClick: Line number " & strError & " : " & ex.Message)
            WriteExceptionLog("ERROR: in TreeDoubleClick: Line number " & strError & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the whole stored password on entry, so typing replaces it instead of adding to it.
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
    ''' CheckedChanged fires both when the button gains and when it loses its check, so LoginOptions
    ''' reruns on either change.
    ''' </summary>
    Private Sub rbOAuth_CheckedChanged(sender As Object, e As EventArgs) Handles rbOAuth.CheckedChanged
        LoginOptions()
    End Sub

End Class
