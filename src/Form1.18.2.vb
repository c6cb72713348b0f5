' Helpers that turn export progress into output: debug logging of HTTP rate-limit headers, entries
' in the exception tree, a delimited metadata file and the start and rows of an HTML report.
' WriteMetadataHeader and WriteMetadata both read the same registry field list, so header and data
' columns come out in the same order, and both hand finished lines to WriteMetadataLine. In ZIP
' export mode, metadata and report headings are buffered in shared StringBuilders under _zipLock;
' otherwise they are written straight to disk. WriteReportStart resets the indent counters that
' WriteReportRow1 later moves up and down. Option Compare Text makes every string "=" test here
' case-insensitive, so "tab", "y" or ".SVG" also match.
Option Compare Text

Imports IWManLib
Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports System.Net
Imports MisaTor.Form1
Imports iw2json
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Threading
Imports System.Net.Http.Headers
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Win32

Partial Public Class Form1
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Runs only when the debug checkbox is ticked and a response exists. It writes one log line,
	''' for example "Status Code: 429 TooManyRequests | x-ratelimit-remaining: n/a | ...", and uses
	''' "n/a" for any header the server did not send.
	''' </summary>
	Private Sub TrafficOptimisation(response As HttpWebResponse)
		If chkDebug.Checked AndAlso response IsNot Nothing Then
			Dim debugLines As New List(Of String) From {
		   "Status Code: " & CInt(response.StatusCode).ToString & " " & response.StatusCode.ToString,
		   "x-ratelimit-remaining: " & If(response.Headers("x-ratelimit-remaining"), "n/a"),
		   "x-ratelimit-reset: " & If(response.Headers("x-ratelimit-reset"), "n/a"),
		   "x-ratelimit-limit: " & If(response.Headers("x-ratelimit-limit"), "n/a")
			}

			WriteLog(bolLog, "DEBUG: " & String.Join(" | ", debugLines))
		End If
	End Sub

	Public Function WriteException(ByVal msg As String, Optional ByVal parentnode As TreeNode = Nothing, Optional ByVal c As Color = Nothing) As TreeNode
		'if sent, writes an exception to the form exceptioon tree, otherwise returns the new exception node object so can be sent as a parentnode for a sub-node.
		Dim tn As TreeNode

		' Only root entries raise exceptioncount and the tab caption; child nodes add detail under
		' an entry that was already counted, and their log line is indented with a tab.
		If IsNothing(parentnode) Then
			exceptioncount += 1
			tabExceptions.Text = "Exceptions (" & exceptioncount.ToString & ")"
			tn = trvExceptions.Nodes.Add(msg)
			WriteExceptionLog(msg)
		Else
			tn = parentnode.Nodes.Add(msg)
			WriteExceptionLog(vbTab & msg)
		End If

		' The optional Color defaults to Nothing, which is Color.Empty, so callers that pass no
		' colour get red text.
		If c.IsEmpty Then
			tn.ForeColor = Color.Red
		Else
			tn.ForeColor = c
		End If

		WriteException = tn
	End Function

	Public Sub WriteMetadataLine(ByRef strVal As String)
		'Writes a string as a new line to metadata file.
		'Will retry whilst file is locked by another user for up to 10 seconds.
		If IsZipExport Then
			' In ZIP export mode nothing touches disk; the line goes into the shared
			' _metadataLines buffer under _zipLock so parallel callers cannot interleave, and the
			' method returns before the file logic.
			SyncLock _zipLock
				Try
					Dim lineBytes = Encoding.UTF8.GetBytes(strVal & vbCrLf)
					_metadataLines.AppendLine(strVal)
				Catch ex As Exception
					WriteLog(bolLog, "ERROR: in WriteMetadataLine (ZIP): " & ex.Message)
				End Try
			End SyncLock
			Return
		End If

		' The export folder comes from the textbox on each call; when it is blank the line is
		' logged as skipped and dropped.
		Dim md As String = txtExportTo.Text
		Dim filename As String
		Dim sw As StreamWriter

		If String.IsNullOrWhiteSpace(md) Then
			WriteLog(bolLog, "ERROR: in WriteMetadataLine: Export location is empty, skipping metadata write")
			Return
		Else
			filename = Path.Combine(md, "metadata.txt")
		End If

		Dim blnWritten As Boolean = False
		Dim intLoop As Integer = 0

		' Allows up to 10 attempts. The first runs at once and attempts 2 to 10 each sleep 1000 ms
		' first, so the longest wait is about 9 seconds. Each failed attempt logs and adds its own
		' exception node. After the tenth failure the line is dropped without raising.
		While (blnWritten = False And intLoop < 10)
			Try
				intLoop += 1
				If intLoop > 1 Then
					WriteLog(bolLog, "RETRYING....")
					Thread.Sleep(1000)
				End If

				' The folder is checked on every attempt, so it is created again if it disappears
				' between attempts.
				If IO.Directory.Exists(md) = False Then
					IO.Directory.CreateDirectory(md)
				End If

				' AppendText creates metadata.txt if needed and opens it for this one line; the
				' Finally block closes it after each attempt, releasing the file between lines and
				' retries.
				sw = File.AppendText(filename)
				sw.AutoFlush = True
				sw.WriteLine(strVal)

				blnWritten = True
			Catch ex As Exception
				Dim strErrorLineNo As String = GetErrorLine(ex)
				WriteLog(bolLog, "ERROR: in WriteMetadataLine: Line number " & strErrorLineNo & " : " & ex.Message)
				WriteException("ERROR: in WriteMetadataLine: Line number " & strErrorLineNo & " : " & ex.Message)
			Finally
				If sw IsNot Nothing Then sw.Close() : sw = Nothing
			End Try
		End While
	End Sub

	''' <summary>
	''' Builds one delimited row for a document. Registry settings: Delimiter (default ",", the word
	''' "Tab" becomes a tab character), Quotes ("Y" wraps every value in double quotes) and
	''' Metadata, a comma-separated list of "key^Header" entries. Only the key before "^" is used
	''' here, and a key matched by no Case below adds no column. The document is used late-bound and
	''' must offer containskey and an indexer.
	''' </summary>
	Private Sub WriteMetadata(ByRef document As Object, ByRef strFilename As String, Optional md5hash As String = "")
		'Writes a document to the metadata file.
		Dim strMetadataVal As String = ""
		Dim strVal As String

		Try
			If chkMetadata.Checked Then
				' If this key does not exist, OpenSubKey returns Nothing, the GetValue call
				' raises, and the Catch at the end logs the error; no row is written.
				Dim registrykey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)
				Dim strDelim As String = registrykey.GetValue("Delimiter", ",")
				If strDelim = "Tab" Then
					strDelim = vbTab
				End If
				Dim strFields As String = registrykey.GetValue("Metadata", "")
				Dim bolHasQuotes As Boolean
				Dim strQt As String
				Dim strActiveWorkspacePath As String = ""
				If registrykey.GetValue("Quotes", "N") = "Y" Then
					bolHasQuotes = True
					strQt = """"
				Else
					bolHasQuotes = False
					strQt = ""
				End If
				registrykey.Close()

				Dim strMdArr() As String
				strMdArr = Regex.Split(strFields, ",")
				Dim x As Int16
				Dim strFieldParts() As String
				' Example: Metadata "docnum^Doc No,name^Title", Delimiter "Tab", Quotes "Y", with
				' document_number 1234 and name Contract, gives the row "1234"<tab>"Contract" with
				' each value in quotes.
				For x = LBound(strMdArr) To UBound(strMdArr)
					strFieldParts = strMdArr(x).Split("^")
					Select Case strFieldParts(0).ToLower
						Case "filename"
							If strMetadataVal = "" Then
								strMetadataVal = strQt & strFilename & strQt
							Else
								strMetadataVal = strMetadataVal & strDelim & strQt & strFilename & strQt
							End If
						Case "md5"
							If strMetadataVal = "" Then
								strMetadataVal = strQt & md5hash & strQt
							Else
								strMetadataVal = strMetadataVal & strDelim & strQt & md5hash & strQt
							End If
						' A placeholder goes into the row and the real path text is kept aside; it
						' is expanded after the loop, because one document can produce several
						' path lines.
						Case "imanagepath"
							strActiveWorkspacePath = GetiManagePath(document)
							If strMetadataVal = "" Then
								strMetadataVal = strQt & "<<imanagepath>>" & strQt
							Else
								strMetadataVal = strMetadataVal & strDelim & strQt & "<<imanagepath>>" & strQt
							End If
						Case "comments", "comment"
							' Comment text has CRLF, LF and tab replaced with spaces so one
							' document always stays on one line and cannot add stray delimiter
							' tabs.
							If document.containskey("comment") Then
								strVal = document("comment").replace(vbCrLf, " ").replace(vbLf, " ").replace(ControlChars.Tab, " ")
							Else
								strVal = ""
							End If
							' When quoting is on, embedded double quotes are removed so a value
							' cannot close its own quotes early.
							If bolHasQuotes = True Then strVal = strVal.Replace("""", "")
							If strMetadataVal = "" Then
								strMetadataVal = strQt & strVal & strQt
							Else
								strMetadataVal = strMetadataVal & strDelim & strQt & strVal & strQt
							End If
						' For these keys the field name, lowercased, is also the dictionary key,
						' and a missing key gives an empty column.
						Case "database", "version", "name", "author", "operator", "type", "class", "default_security", "custom1", "custom2", "custom3", "custom4", "custom5", "custom6", "custom7", "custom8", "custom9", "custom10", "custom11", "custom12", "custom13", "custom14", "custom15", "custom16", "custom17", "custom18", "custom19", "custom20", "custom21", "custom22", "custom23", "custom24", "custom25", "custom26", "custom27", "custom28", "custom29", "custom30", "custom31", "extension"
							If document.containskey(strFieldParts(0).ToLower) Then
								strVal = document(strFieldParts(0).ToLower)
							Else
								strVal = ""
							End If
							If bolHasQuotes = True Then strVal = strVal.Replace("""", "")
							If strMetadataVal = "" Then
								strMetadataVal = strQt & strVal & strQt
							Else
								strMetadataVal = strMetadataVal & strDelim & strQt & strVal & strQt
							End If
						Case "docnum"
							If document.containskey("document_number") Then
								strVal = document("document_number")
							Else
								strVal = ""
							End If
							If strMetadataVal = "" Then
								strMetadataVal = strQt & strVal & strQt
							Else
								strMetadataVal = strMetadataVal & strDelim & strQt & strVal & strQt
							End If
						Case "editdate"
							If document.containskey("edit_date") Then
								strVal = document("edit_date")
							Else
								strVal = ""
							End If
							If strMetadataVal = "" Then
								' A missing date key leaves strVal empty, so CDate("") raises and
								' the Catch drops the whole row. Present values are parsed and
								' then re-formatted with GeneralDate in the current culture.
								strMetadataVal = strQt & FormatDateTime(CDate(strVal), DateFormat.GeneralDate) & strQt
							Else
								strMetadataVal = strMetadataVal & strDelim & strQt & FormatDateTime(CDate(strVal), DateFormat.GeneralDate) & strQt
							End If
						Case "createdate"
							If document.containskey("create_date") Then
								strVal = document("create_date")
							Else
								strVal = ""
							End If
							If strMetadataVal = "" Then
								strMetadataVal = strQt & FormatDateTime(CDate(strVal), DateFormat.GeneralDate) & strQt
							Else
								strMetadataVal = strMetadataVal & strDelim & strQt & FormatDateTime(CDate(strVal), DateFormat.GeneralDate) & strQt
							End If
						Case "docsize"
							If document.containskey("size") Then
								strVal = document("size")
							Else
								strVal = ""
							End If
							If strMetadataVal = "" Then
								strMetadataVal = strQt & strVal & strQt
							Else
								strMetadataVal = strMetadataVal & strDelim & strQt & strVal & strQt
							End If
						Case "last_user"
							If document.containskey("last_user") Then
								strVal = document("last_user")
							Else
								strVal = ""
							End If
							If strMetadataVal = "" Then
								strMetadataVal = strQt & strVal & strQt
							Else
								strMetadataVal = strMetadataVal & strDelim & strQt & strVal & strQt
							End If
						Case "filecreatedate"
							If document.containskey("file_create_date") Then
								strVal = document("file_create_date")
							Else
								strVal = ""
							End If
							If strMetadataVal = "" Then
								strMetadataVal = strQt & FormatDateTime(CDate(strVal), DateFormat.GeneralDate) & strQt
							Else
								strMetadataVal = strMetadataVal & strDelim & strQt & FormatDateTime(CDate(strVal), DateFormat.GeneralDate) & strQt
							End If
						Case "filemodifydate"
							If document.containskey("file_edit_date") Then
								strVal = document("file_edit_date")
							Else
								strVal = ""
							End If
							If strMetadataVal = "" Then
								strMetadataVal = strQt & FormatDateTime(CDate(strVal), DateFormat.GeneralDate) & strQt
							Else
								strMetadataVal = strMetadataVal & strDelim & strQt & FormatDateTime(CDate(strVal), DateFormat.GeneralDate) & strQt
							End If
					End Select
				Next

				' GetiManagePath returns paths joined by "~". Example: "A\B~C\D" writes two rows
				' that differ only in the path column. Without a path field a single row is
				' written.
				If strActiveWorkspacePath = "" Then
					WriteMetadataLine(strMetadataVal)
				Else
					Dim arrActiveWorkspacePaths() As String
					arrActiveWorkspacePaths = strActiveWorkspacePath.Split("~")
					For Each annotation In arrActiveWorkspacePaths
						Dim strtempmd As String
						strtempmd = strMetadataVal.Replace("<<imanagepath>>", annotation)
						WriteMetadataLine(strtempmd)
					Next
				End If
			End If
		Catch ex As Exception
			Dim strErrorLineNo As String = GetErrorLine(ex)
			WriteLog(bolLog, "ERROR: in WriteMetadata: Line number " & strErrorLineNo & " : " & ex.Message)
			WriteException("ERROR: in WriteMetadata: Line number " & strErrorLineNo & " : " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Builds the header from the text after "^" in each field entry. An entry with no "^" makes
	''' strFieldParts(1) go out of range, and the Catch then logs it and writes no header.
	''' </summary>
	Private Sub WriteMetadataHeader()
		'Writes the header row to the metadata file. 
		'This is the name of each field.
		Dim strMetadataVal As String = ""

		Try
			If chkMetadata.CheckState = CheckState.Checked Then
				'First let's get the fields and the delimiter from registry
				Dim registrykey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)
				Dim strDelim As String = registrykey.GetValue("Delimiter", ",")
				If strDelim = "Tab" Then
					strDelim = vbTab
				End If
				Dim strFields As String = registrykey.GetValue("Metadata", "")
				Dim strQt As String
				If registrykey.GetValue("Quotes", "N") = "Y" Then
					strQt = """"
				Else
					strQt = ""
				End If

				Dim strMdArr() As String
				strMdArr = Regex.Split(strFields, ",")
				Dim x As Int16
				Dim strFieldParts() As String
				For x = LBound(strMdArr) To UBound(strMdArr)
					strFieldParts = strMdArr(x).Split("^")
					If strMetadataVal = "" Then
						strMetadataVal = strQt & strFieldParts(1) & strQt
					Else
						strMetadataVal = strMetadataVal & strDelim & strQt & strFieldParts(1) & strQt
					End If
				Next

				WriteMetadataLine(strMetadataVal)
			End If
		Catch ex As Exception
			Dim strErrorLineNo As String = GetErrorLine(ex)
			WriteLog(bolLog, "ERROR: in WriteMetadataHeader: Line number " & strErrorLineNo & " : " & ex.Message)
			WriteException("ERROR: in WriteMetadataHeader: Line number " & strErrorLineNo & " : " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Opens a report: fills the {highlightcolour}, {fontfamily} and {textcolour} placeholders in
	''' the HTML template, adds the logo and table-of-contents heading, and writes it out. Nothing
	''' happens when only sizes are being measured (bolJustSize) or when report export is unticked
	''' or unlicensed.
	''' </summary>
	Private Sub WriteReportStart(reportfilename As String, title As String, Optional overwrite As Boolean = False)
		'Writes the start of the report - this is the header row and the logo and table of contents header etc etc.
		Dim strHTMLHeading As String
		Dim strLogo As String = txtReportLogo.Text
		Dim objReportWriter As StreamWriter
		Dim strSVGText As String = ""
		Dim objTargetLogo As String

		Dim strReportDir = Path.GetDirectoryName(reportfilename)

		Try
			strHTMLHeading = txtHTMLHeader.Text.Replace("{highlightcolour}", txtHighlightColour.Text)
			strHTMLHeading = strHTMLHeading.Replace("{fontfamily}", lblFontPreview.Text)
			strHTMLHeading = strHTMLHeading.Replace("{textcolour}", txtPrimaryColour.Text)

			If bolJustSize = False Then
				If chkExportReport.Checked = True And bolLicensedExportPro Then
					If IsZipExport = False Then
						If IO.Directory.Exists(strReportDir) = False Then
							IO.Directory.CreateDirectory(strReportDir)
						End If

						' Unless overwrite is True, an existing report on disk prompts the user,
						' and answering No leaves the file untouched and ends the method.
						If overwrite = False Then
							If File.Exists(reportfilename) = True Then
								If MessageBox.Show("An existing report is already in the export location, do you wish to continue and overwrite this report ?", "Previous Report Found", MessageBoxButtons.YesNo) = DialogResult.No Then
									Exit Sub
								End If
							End If
						End If
					End If

					' When this is the workspace report file, only its own counter is reset; any
					' other file resets both counters, so row nesting starts from zero.
					If reportWSfilename <> "" Then
						If reportfilename = reportWSfilename Then
							reportWSindentcount = 0
						Else
							reportindentcount = 0
							reportWSindentcount = 0
						End If
					Else
						reportindentcount = 0
						reportWSindentcount = 0
					End If

					' An SVG logo is inlined in the HTML. Other image types are referenced by bare
					' file name, and on disk the file is copied next to the report (overwriting)
					' so that relative link resolves.
					If File.Exists(txtReportLogo.Text) = True Then
						If Path.GetExtension(txtReportLogo.Text) = ".svg" Then
							strSVGText &= SvgHelper.AddSvgToHtml(strLogo, txtWidth.Text & "px", "0px", "", "")
							strHTMLHeading = strHTMLHeading & strSVGText
						Else
							If IsZipExport Then
								strHTMLHeading = strHTMLHeading & "<img src=""" & Path.GetFileName(txtReportLogo.Text) & """ width=""" & txtWidth.Text & """>"
							Else
								If strReportDir.EndsWith("\") = True Then
									objTargetLogo = strReportDir & Path.GetFileName(txtReportLogo.Text)
								Else
									objTargetLogo = strReportDir & "\" & Path.GetFileName(txtReportLogo.Text)
								End If
								File.Copy(txtReportLogo.Text, objTargetLogo, True)

								strHTMLHeading = strHTMLHeading & "<img src=""" & Path.GetFileName(txtReportLogo.Text) & """ width=""" & txtWidth.Text & """>"
							End If
						End If
					End If
					strHTMLHeading = strHTMLHeading & "</body></html>"

					strHTMLHeading = strHTMLHeading & "<BR><HR style=""BORDER-BOTTOM: 0px; BORDER-LEFT: 0px; BACKGROUND-COLOR: #6C6F70; HEIGHT: 20px; COLOR: #6C6F70; BORDER-TOP: 0px; BORDER-RIGHT: 0px""></HR><BR><H1>Table of Contents </H1><BR>"
					' The title is HTML-encoded so characters such as "<" or "&" in it cannot
					' change the markup.
					strHTMLHeading = strHTMLHeading & "<H2>" & HttpUtility.HtmlEncode(title) & "</H2>"
					strHTMLHeading = strHTMLHeading & "<BR><H3>Content </H3><HR style = ""BORDER-BOTTOM: 0px; BORDER-LEFT: 0px; BACKGROUND-COLOR: #6C6F70; HEIGHT: 10px; COLOR: #6C6F70; BORDER-TOP: 0px; BORDER-RIGHT: 0px"" ></HR>"
					strHTMLHeading = strHTMLHeading & CollapsibleReportHead()
					strHTMLHeading = strHTMLHeading & CollapsibleReportToolbar()
					strHTMLHeading = strHTMLHeading & "<DIV id=tableofcontent>"

					' In ZIP mode _reportLines is cleared first, so the buffer holds only this
					' report. On disk the file is opened with append False, replacing any earlier
					' content.
					If IsZipExport Then
						SyncLock _zipLock
							_reportLines.Clear()
							_reportLines.AppendLine(strHTMLHeading)
						End SyncLock
					Else
						objReportWriter = My.Computer.FileSystem.OpenTextFileWriter(reportfilename, False)
						objReportWriter.WriteLine(strHTMLHeading)
						objReportWriter.Close()
					End If
				End If
			End If
		Catch ex As Exception
			Dim strErrorLineNo As String = GetErrorLine(ex)
			WriteLog(bolLog, "ERROR: in WriteReportStart: Line number " & strErrorLineNo & " : " & ex.Message)
			WriteException("ERROR: in WriteReportStart: Line number " & strErrorLineNo & " : " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Appends one row to the report file on disk; unlike the other writers it has no ZIP-buffer
	''' branch. The level sets the nesting: Value1 closes the current list and decrements
	''' reportindentcount, Value2 adds a sibling item, Value3 opens a nested list and increments it,
	''' and Value4 writes displaytext as raw, unencoded HTML. Link text and URLs are encoded, and
	''' the literal sequence "\?\\" is removed from doclink first.
	''' </summary>
	Private Sub WriteReportRow1(reportfilename As String, level As AllowedLevelValues, displaytext As String, doclink As String, Optional imagename As String = "", Optional extension As String = "")
		'Writes a row of information into the report. 
		Dim reportline As String
		If chkExportReport.Checked = True And bolLicensedExportPro Then
			Dim objReportWriter As StreamWriter

			Select Case level
				Case AllowedLevelValues.Value1
					If doclink <> "" Then
						reportline = "</OL><LI><a href=""" & HttpUtility.HtmlAttributeEncode(doclink.Replace("\?\\", "")) & """>" & HttpUtility.HtmlEncode(displaytext) & "</a>"
					Else
						reportline = "</OL><LI>" & HttpUtility.HtmlEncode(displaytext)
					End If
					reportindentcount -= 1
				Case AllowedLevelValues.Value2
					If doclink <> "" Then
						reportline = "<LI><a href=""" & HttpUtility.HtmlAttributeEncode(doclink.Replace("\?\\", "")) & """>" & HttpUtility.HtmlEncode(displaytext) & "</a>"
					Else
						reportline = "<LI>" & HttpUtility.HtmlEncode(displaytext)
					End If
				Case AllowedLevelValues.Value3
					If doclink <> "" Then
						reportline = "<OL><LI><a href=""" & HttpUtility.HtmlAttributeEncode(doclink.Replace("\?\\", "")) & """>" & HttpUtility.HtmlEncode(displaytext) & "</a>"
					Else
						reportline = "<OL><LI>" & HttpUtility.HtmlEncode(displaytext)
					End If
					reportindentcount += 1
				Case AllowedLevelValues.Value4
					reportline = displaytext
			End Select

			' The file is opened in append mode and closed again for each row, so rows land after
			' the heading that WriteReportStart wrote.
			objReportWriter = My.Computer.FileSystem.OpenTextFileWriter(reportfilename, True)
			objReportWriter.WriteLine(reportline)
			objReportWriter.Close()
		End If
	End Sub
End Class
