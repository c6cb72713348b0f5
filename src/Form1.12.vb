' Exports documents and workspaces found through REST calls to the document service, writing
' progress to the lvProgress list and to the log. ExportOrphanDocs reads a workspace's custom1 and
' custom2 values, then pages through the library's documents that share those values and hands
' each one to ExportDoc, retrying failed items. ExportSearch turns a "~"-delimited search string
' into workspace queries, either direct or driven row by row from a CSV file, and hands each
' workspace found to ExportFolder. Both methods page with the service cursor, call RefreshToken
' before each later page, and stop when the shared bolProcessing flag is cleared or bolAborted is
' set by RestCall. With Option Compare Text, the = and <> string comparisons in this file ignore
' case.
Option Compare Text

Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading.Thread

Imports iw = IWInterfaces

Imports Microsoft.WindowsAPICodePack.Dialogs
Imports SharpCompress
Imports Newtonsoft.Json
Imports System.Web.HttpUtility

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Exports documents in the workspace's library whose custom1 and custom2 match the workspace,
    ''' skipping any id already in exportedwsdocs. Errors in any step are caught at the bottom and
    ''' logged with the line number from GetErrorLine.
    ''' </summary>
    Private Sub ExportOrphanDocs(folderid As String, foldername As String, exportpath As String)

        Dim wsitem As ListViewItem
        Dim wsitemid As String = ""
        Dim customer As String = ""
        Dim database As String = ""
        Dim endpointurl As String = ""

        Dim objFolder As Object = Nothing
        Dim objDocs As Object = Nothing
        Dim objItem As Object = Nothing

        Dim bolGetDocs As Boolean = True
        Dim strCursor As String = ""
        Dim bolFirstItem As Boolean = False
        Dim bolBatchCompleted As Boolean = False
        Dim intBatchCounter As Integer = 0
        Dim bolExportDocComplete As Boolean
        Dim bolExportDocSuccess As Boolean

        Try

            ' Only the licensed build lists and exports these documents; otherwise a grey progress
            ' line and a log entry are written and nothing is exported.
            If bolLicensedExportPro = True Then

                ' get workspace custom fields:
                wsitemid = folderid.Substring(0, folderid.IndexOf("!"))
                ' The library id is the part of folderid before the first "!". For example,
                ' "LIB!123" gives "LIB". A folderid with no "!" makes Substring throw, and the
                ' outer handler logs it.
                endpointurl = "/libraries/" & wsitemid & "/workspaces/" & folderid
                objFolder = RestCall(endpointurl, "GET", bolAborted, "", 1, False, "ExportOrphanDocs")
                ' An aborted call clears bolProcessing, so any caller loops that check the flag
                ' also stop.
                If bolAborted = True Then
                    bolProcessing = False
                    Exit Sub
                End If

                objFolder = objFolder("data")
                customer = objFolder("custom1")
                database = objFolder("custom2")

                ' Both values are needed because they become the custom1 and custom2 filters of
                ' the document query. If either is missing, the method leaves before any progress
                ' line is added.
                If customer = "" Or database = "" Then
                    WriteLog(bolLog, "Cannot export orphaned docs where there is no custom1 or custom2 value for workspace " & foldername)
                    Exit Sub
                End If

                ' create export folder if it does not exist:
                If IsMetadataOnlyExport = False AndAlso Directory.Exists(exportpath) = False Then Directory.CreateDirectory(exportpath)

                wsitem = lvProgress.Items.Add("Exporting orphaned docs for workspace " & foldername)
                wsitem.ForeColor = Color.DarkGray
                wsitem.EnsureVisible()

                WriteLog(bolLog, "Exporting orphaned docs for workspace " & foldername)

                ' Paging continues until a page marks itself last or the user's stop clears
                ' bolProcessing.
                Do While bolGetDocs = True And bolProcessing = True

                    ' get docs in workspace:
                    endpointurl = "/libraries/" & wsitemid & "/documents?paging_mode=standard_cursor&sort_order=asc&include_subtree=false&total=true&limit=" & doclimitexport.ToString

                    ' Only pages after the first carry a cursor. The token is refreshed before
                    ' each of them so a long export does not run on an expired token.
                    If strCursor <> "" Then
                        If chkDebug.Checked = True Then WriteLog(True, "DEBUG: cursor=" & strCursor)
                        RefreshToken()
                        endpointurl = endpointurl & "&cursor=" & strCursor
                    End If

                    ' When the latest-versions box is unchecked, the query asks for all versions,
                    ' so older versions are exported too.
                    If chkLatestVersionsOnly.Checked = False Then endpointurl = endpointurl & "&latest=false"
                    If customer <> "" Then endpointurl = endpointurl & "&custom1=" & Uri.EscapeDataString(customer)
                    If database <> "" Then endpointurl = endpointurl & "&custom2=" & Uri.EscapeDataString(database)

                    objDocs = RestCall(endpointurl, "GET", bolAborted, "", 1, False, "ExportOrphanDocs")
                    If bolAborted = True Then
                        bolProcessing = False
                        Exit Sub
                    End If

                    ' A failed listing is reported in red in the progress list and in both logs,
                    ' and paging is switched off for this workspace.
                    If objDocs Is Nothing AndAlso LastRestError.HasError Then
                        wsitem = lvProgress.Items.Add("Failed to retrieve orphaned docs for workspace " &
                                                      foldername & " (HTTP " & CStr(LastRestError.StatusCode) & "): " & LastRestError.Message)
                        wsitem.ForeColor = Color.Red
                        wsitem.EnsureVisible()
                        WriteLog(bolLog, "ERROR: ExportOrphanDocs RestCall failed " & CStr(LastRestError.StatusCode) & " for " & LastRestError.Endpoint & " : " & LastRestError.Message)
                        WriteException("ExportOrphanDocs: could not list documents for workspace " &
                                       foldername & " (HTTP " & CStr(LastRestError.StatusCode) & ")")
                        bolGetDocs = False
                    End If

                    ' The cursor is read in its own Try so that a malformed page does not abort
                    ' the export. A page without a cursor is the last one.
                    Try
                        ' The cursor is cleared before it is read, so a page that omits it ends
                        ' paging instead of repeating the previous cursor.
                        If bolLicensedExportPro = True Then
                            strCursor = ""
                            If objDocs.containskey("cursor") = True Then strCursor = objDocs("cursor")
                            If strCursor = "" Then bolGetDocs = False
                        Else
                            bolGetDocs = False
                        End If
                    Catch ex As Exception
                    End Try

                    ' The documents of this page replace the whole response, so only the cursor
                    ' read above is kept from it.
                    objDocs = objDocs("data")("results")

                    If objDocs.length > 0 Then
                        Try
                            ' A page shorter than the limit is the last one. For example, with
                            ' doclimitexport = 100, a page of 37 documents stops the loop after
                            ' these 37 are exported.
                            If objDocs.length < doclimitexport Then bolGetDocs = False
                        Catch ex As Exception
                            bolGetDocs = False
                        End Try

                        ' One version cursor is shared by every ExportDoc call on this page and
                        ' starts empty for each new page.
                        Dim versionCursor As String = ""
                        For Each objItem In objDocs
                            ' Documents already exported as workspace documents are skipped, so
                            ' they are not written twice.
                            If exportedwsdocs.Contains(objItem("id")) = False Then

                                ' set export flags:
                                bolBatchCompleted = True
                                ' Each document starts with its retry state reset. The While loop
                                ' runs while bolBatchCompleted is True, and this method clears it
                                ' only after the last failed attempt.
                                intBatchCounter = 0

                                ' call export doc sub
                                ' the final bit in ExportDoc handles workspace docs
                                While bolBatchCompleted
                                    ' in case this bails with errors, try X batches
                                    If intBatchCounter > 0 Then
                                        ' Retry notices appear only from the second attempt on, in
                                        ' orange, and are written to the progress list, the log
                                        ' and the exception log.
                                        wsitem = lvProgress.Items.Add("Error exporting " + objItem("id") + "...Retrying export (" + intBatchCounter.ToString + ")")
                                        wsitem.EnsureVisible()
                                        wsitem.ForeColor = Color.DarkOrange
                                        WriteLog(bolLog, "Error exporting " + objItem("id") + "...Retrying export (" + intBatchCounter.ToString + ")")
                                        WriteException("Error exporting " + objItem("id") + "...Retrying export (" + intBatchCounter.ToString + ")")
                                    End If

                                    ' ExportDoc receives bolBatchCompleted and versionCursor as
                                    ' arguments. After a success the loop ends only if ExportDoc
                                    ' clears bolBatchCompleted through its argument.
                                    bolExportDocSuccess = ExportDoc(objItem, exportpath, bolFirstItem, bolBatchCompleted, versionCursor, "")
                                    If bolExportDocSuccess = True Then
                                        bolExportDocComplete = True
                                    Else
                                        ' Attempts are counted from 0. Failures at counts 0 to 8
                                        ' raise the count and retry; a failure at count 9 ends the
                                        ' loop. That gives ten attempts in all and nine retry
                                        ' notices.
                                        If intBatchCounter >= 9 Then
                                            bolBatchCompleted = False
                                            bolExportDocComplete = False
                                        Else
                                            intBatchCounter = intBatchCounter + 1
                                        End If
                                    End If
                                    ' Pending UI events run between attempts, so a stop request
                                    ' that clears bolProcessing is seen by the check after this
                                    ' document.
                                    Application.DoEvents()
                                End While

                                ' A document that used up its retries is reported in red and
                                ' logged. The export then goes on with the next document.
                                If bolExportDocComplete = False Then
                                    wsitem = lvProgress.Items.Add("Export failed for document: " + objItem("id"))
                                    wsitem.EnsureVisible()
                                    wsitem.ForeColor = Color.Red
                                    WriteLog(bolLog, "ERROR: Export failed for document: " + objItem("id"))
                                    WriteException("ERROR: Export failed for document: " + objItem("id"))
                                End If

                            End If

                            ' Stopping takes effect between documents, never in the middle of one.
                            If bolProcessing = False Then Exit For
                        Next

                    Else
                        ' An empty page ends paging.
                        bolGetDocs = False
                    End If

                Loop

            Else
                wsitem = lvProgress.Items.Add("Cannot export orphaned docs in unlicensed app for workspace " & foldername)
                wsitem.ForeColor = Color.DarkGray
                wsitem.EnsureVisible()
                WriteLog(bolLog, "Cannot export orphaned docs in unlicensed app for workspace" & foldername)
            End If

        Catch ex As Exception
            Dim strLineNum As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportOrphanDocs: Line number " & strLineNum & " : " & ex.Message)
            WriteException("ERROR: in ExportOrphanDocs: Line number " & strLineNum & " : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Exports workspaces matched by searchstring, whose "~"-separated parts are name=value pairs.
    ''' The value of the first part is the library, and the second part is either empty or a CSV
    ''' file path. Later parts become query parameters, and each workspace found goes to
    ''' ExportFolder with the export root as both paths.
    ''' </summary>
    Private Sub ExportSearch(ByVal searchstring As String)
        Dim customer As String
        Dim database As String
        Dim bolSearching As Boolean = True
        Dim strCursor As String = ""
        Dim param As String
        Dim value As String
        Dim intIndex As Integer = 0
        Dim intDataRow As Integer
        Dim bolHasMoreRows As Boolean      'checks if using csv file that there are more rows to search; false = last row.
        Dim strCSVValue As String = ""
        Dim bolReadCSVField As Boolean = False
        Dim strDelimiter As String = "~"

        Dim endpointurl As String
        Dim objResults As Object
        Dim objItem As Object

        Try

            ' Settings are saved, and processing is flagged on before the stop button appears, so
            ' the stop button can cancel this run.
            SaveSettings()
            bolProcessing = True

            btnStopExport.Visible = True

            ' A string with no "~" does nothing beyond the setup above.
            If searchstring.Contains(strDelimiter) Then
                WriteLog(bolLog, "Exporting search : " & searchstring)

                ' Each part keeps only the text after its first "=". For example,
                ' "a=LIB~b=~name=X" gives customer "LIB" and database "". A part with no "="
                ' throws, and the outer handler logs it.
                Dim strArray() As String = searchstring.Split(New Char() {strDelimiter})
                customer = strArray(0).Split(New Char() {"="c})(1)
                database = strArray(1).Split(New Char() {"="c})(1)

                ' With no CSV path, a single workspace search runs in the named library.
                If database = "" Then        'we have a combined search and CSV so no database is specified

                    Do While bolSearching = True

                        ' The URL is rebuilt on each page. The extra parameters are appended
                        ' without escaping, unlike in the CSV branch.
                        endpointurl = "/libraries/" & customer & "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=" & txtNonDocItemLimit.Text.ToString

                        For intIndex = 2 To strArray.Length - 1
                            param = strArray(intIndex).Split(New Char() {"="c})(0)
                            value = strArray(intIndex).Split(New Char() {"="c})(1)
                            endpointurl = endpointurl & "&" & param & "=" & value
                        Next

                        ' Later pages add the cursor after a token refresh, as in
                        ' ExportOrphanDocs.
                        If strCursor <> "" Then
                            If chkDebug.Checked = True Then WriteLog(True, "DEBUG: cursor=" & strCursor)
                            RefreshToken()
                            endpointurl = endpointurl & "&cursor=" & strCursor
                        End If

                        ' An aborted call ends the whole search and clears bolProcessing.
                        objResults = RestCall(endpointurl, "GET", bolAborted, "", 1, False, "ExportSearch")
                        If bolAborted = True Then
                            bolProcessing = False
                            Exit Sub
                        End If

                        If objResults Is Nothing AndAlso LastRestError.HasError Then
                            WriteLog(bolLog, "ERROR: ExportSearch workspace search failed " & CStr(LastRestError.StatusCode) & " for " & LastRestError.Endpoint & " : " & LastRestError.Message)
                            WriteException("ExportSearch: workspace search failed (HTTP " & CStr(LastRestError.StatusCode) & "): " & LastRestError.Message)
                            bolSearching = False
                        End If

                        ' Missing "data" or "results" keys skip the export of that page, but the
                        ' cursor read first still decides whether paging continues.
                        If Not objResults Is Nothing Then


                            strCursor = ""
                            If objResults.containskey("cursor") = True Then strCursor = objResults("cursor")
                            If strCursor = "" Then bolSearching = False

                            If objResults.containskey("data") = True Then
                                objResults = objResults("data")
                                If objResults.containskey("results") = True Then
                                    objResults = objResults("results")

                                    Try
                                        ' The page length is compared with the limit text box's
                                        ' value. A shorter page ends paging, and a value that
                                        ' cannot be compared also ends it, through the Catch.
                                        If objResults.length < txtNonDocItemLimit.Text Then bolSearching = False
                                    Catch ex As Exception
                                        bolSearching = False
                                    End Try

                                    For Each objItem In objResults
                                        If bolProcessing = True Then
                                            ' Each workspace is exported through ExportFolder. A
                                            ' stop request is checked before each one.
                                            ExportFolder(objItem("id"), objItem("name"), txtExportTo.Text, txtExportTo.Text, True, False, "workspace")
                                        Else
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If

                        Else
                            ' A null result ends the search loop.
                            bolSearching = False
                        End If

                    Loop

                Else
                    ' do a CSV search without combination of a folder search
                    ' test if the csv file exists
                    If File.Exists(database) Then

                        ' Here the second part is treated as a CSV file path, and each row of that
                        ' file drives its own paged search.
                        WriteLog(bolLog, "Searching for workspaces using CSV File " & database)

                        ' parse CSV file
                        Using MyReader As Microsoft.VisualBasic.FileIO.TextFieldParser = OpenCSVParser(database)

                        ' define the parse rules.
                        MyReader.Delimiters = New String() {","}
                        MyReader.TextFieldType = FileIO.FieldType.Delimited
                        'search for docfolders in each row of the CSV file
                        'Continue until the end of the file


                        Do While Not MyReader.EndOfData

                            'search for each set of DOCFOLDERS listed in the CSV; the first is reserved for the CUSTOM1 database name

                            intDataRow += 1
                            ' The row counter starts at zero and is raised before each read, so
                            ' the first row is logged as row 1.
                            Dim currentrow() As String = MyReader.ReadFields()

                            WriteLog(bolLog, "CSV data row " & intDataRow.ToString & " : " & String.Join(strDelimiter, currentrow))

                            ' Each row starts its own search from the first page, with no cursor.
                            bolSearching = True       'this is used to break out of document search loop with the cursor
                            bolHasMoreRows = False
                            strCursor = ""

                            Do While bolSearching
                                ' From the second page of a row on, the user is asked whether to
                                ' load more. Answering No moves on to the next CSV row rather than
                                ' ending the export.
                                If bolHasMoreRows = True Then
                                    If MessageBox.Show("Load next " & txtNonDocItemLimit.Text.ToString & "?",
                                                       "Searching workspaces", MessageBoxButtons.YesNo) = DialogResult.No Then
                                        Exit Do
                                    End If
                                Else
                                    bolHasMoreRows = True
                                End If

                                'Build search string to request document information from Content Server, for each workspace or document to search
                                If customer.StartsWith("%csv") Then
                                    ' A library given as a "%csv" reference is resolved from the
                                    ' current row.
                                    bolReadCSVField = False
                                    strCSVValue = GetCSVString(customer, currentrow, bolReadCSVField)
                                    If strCSVValue <> "" And strCSVValue.StartsWith("%csv") = False Then
                                        endpointurl = "/libraries/" & strCSVValue & "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=" & txtNonDocItemLimit.Text.ToString

                                    Else
                                        ' An unresolved library stops the whole search. Leaving
                                        ' the Using block disposes the CSV parser.
                                        MessageBox.Show("Database value not found in CSV file")
                                        Me.Cursor = Cursors.Default
                                        Exit Sub
                                    End If

                                Else

                                    endpointurl = "/libraries/" & customer & "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=" & txtNonDocItemLimit.Text.ToString
                                End If

                                ' The flag is reset after the library lookup, so only parameters
                                ' resolved from the row can enable the query below.
                                bolReadCSVField = False
                                For intIndex = 2 To strArray.Length - 1
                                    param = strArray(intIndex).Split(New Char() {"="c})(0)
                                    value = strArray(intIndex).Split(New Char() {"="c})(1)
                                    ' Each parameter value is resolved against the row and
                                    ' escaped. Parameters that resolve to an empty string are left
                                    ' out of the URL.
                                    strCSVValue = GetCSVString(value, currentrow, bolReadCSVField)
                                    If strCSVValue <> "" Then
                                        endpointurl = endpointurl & "&" & param & "=" & Uri.EscapeDataString(strCSVValue)
                                    End If
                                Next

                                ' If no parameter read a CSV field, the row is skipped without any
                                ' REST call.
                                If bolReadCSVField = True Then   ' search lookup column
                                    If strCursor <> "" Then
                                        If chkDebug.Checked = True Then WriteLog(True, "DEBUG: cursor=" & strCursor)
                                        RefreshToken()
                                        endpointurl = endpointurl & "&cursor=" & strCursor
                                    End If

                                    objResults = RestCall(endpointurl, "GET", bolAborted, "", 1, False, "ExportSearch")
                                    If bolAborted = True Then
                                        bolProcessing = False
                                        Exit Sub
                                    End If

                                    If objResults Is Nothing AndAlso LastRestError.HasError Then
                                        WriteLog(bolLog, "ERROR: ExportSearch (CSV) workspace search failed " & CStr(LastRestError.StatusCode) & " for " & LastRestError.Endpoint & " : " & LastRestError.Message)
                                        WriteException("ExportSearch (CSV): workspace search failed (HTTP " & CStr(LastRestError.StatusCode) & "): " & LastRestError.Message)
                                        bolSearching = False
                                    End If

                                    If Not objResults Is Nothing Then

                                        strCursor = ""
                                        If objResults.containskey("cursor") = True Then strCursor = objResults("cursor")
                                        If strCursor = "" Then bolSearching = False

                                        If objResults.containskey("data") = True Then
                                            objResults = objResults("data")
                                            If objResults.containskey("results") = True Then
                                                objResults = objResults("results")

                                                Try
                                                    ' The same short-page rule as above ends paging for
                                                    ' this row.
                                                    If objResults.length < txtNonDocItemLimit.Text Then bolSearching = False
                                                Catch ex As Exception
                                                    bolSearching = False
                                                End Try

                                                For Each objItem In objResults
                                                    If bolProcessing = True Then
                                                        ExportFolder(objItem("id"), objItem("name"), txtExportTo.Text, txtExportTo.Text, True, False, "workspace")
                                                    Else
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                        End If

                                    End If

                                Else
                                    ' Ends this row's search loop so the next row can start.
                                    bolSearching = False
                                End If

                            Loop

                        Loop
                        End Using
                        ' The count shown is the number of nodes in tvSearch, not the number of
                        ' workspaces exported here.
                        lblSearchCount.Text = "Found: " & tvSearch.Nodes.Count.ToString

                    Else
                        ' Logged when the CSV path does not exist; nothing is exported.
                        WriteLog(bolLog, "CSV File " & txtCSVFile.Text & " does not exist")
                    End If

                    ' end CSV search
                End If
            End If

        Catch ex As Exception
            ' Errors from parsing, the REST calls or the exports end the search and are written to
            ' both logs with the line number from GetErrorLine.
            Dim strLineNum As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportSearch: Line number " & strLineNum & " : " & ex.Message)
            WriteException("ERROR: in ExportSearch: Line number " & strLineNum & " : " & ex.Message)
        End Try

    End Sub

#Region "Fields and Components"

#End Region

End Class
