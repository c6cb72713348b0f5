' Exports content from a library-based document service over REST, reporting progress in the
' lvProgress list and the log. ExportOrphanDocs reads a workspace's custom1 and custom2 values,
' then pages through the library's documents that carry those values and exports each one not yet
' in exportedwsdocs through ExportDoc, with retries. ExportSearch takes a tilde-separated search
' string and either pages through matching workspaces directly or runs one paged workspace search
' per row of a CSV file, handing each workspace to ExportFolder. Both methods share form state:
' bolProcessing is checked to stop loops, bolAborted is checked after every RestCall,
' LastRestError describes a failed call, and RefreshToken runs before each cursor page. Option
' Compare Text makes the VB "=" string comparisons below case-insensitive.
Option Compare Text

Imports Microsoft.VisualBasic.FileIO
Imports System.IO

Imports System.Net
Imports System.Text
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq
Imports System.Web.Script.Serialization
Imports Microsoft.WindowsAPICodePack.Shell
Imports Microsoft.WindowsAPICodePack.Shell.PropertySystem
Imports SharpCompress
Imports System.Net.Mail
Imports iw_interfaces_import_export_live
Imports System.Security.Policy

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Export"

    ''' <summary>
    ''' Export is attempted only in the licensed build. Any exception ends the whole method in the
    ''' outer handler, including those raised mid-page.
    ''' </summary>
    Private Sub ExportOrphanDocs(folderid As String, foldername As String, exportpath As String)

        Dim item As ListViewItem
        Dim custom1 As String = ""
        Dim custom2 As String = ""
        Dim searchurl As String = ""
        Dim libid As String = ""
        Dim data As Object
        Dim item2 As Object
        Dim logexportdoc As Boolean = True
        Dim cursor As String = ""
        Dim searchaftercursor As Boolean = False
        Dim novaliditems As Boolean = True
        Dim docstatus As String

        Try

            If bolLicensedExportPro Then

                ' The library id is the text before the first "!" in the workspace id, e.g.
                ' "LIB1!123" gives "LIB1". An id with no "!" makes IndexOf return -1, so Substring
                ' throws and the outer handler logs it.
                libid = folderid.Substring(0, folderid.IndexOf("!"))

                searchurl = "/libraries/" & libid & "/workspaces/" & folderid

                'getSearch returns custom1 custom2
                data = RestCall(searchurl, "GET", Not bolAborted, "", 1, False, "ExportOrphanDocs")
                ' An abort during the call clears bolProcessing, so callers looping on that flag
                ' stop too.
                If bolAborted Then
                    bolProcessing = False
                    Exit Sub
                End If
                data = data("data")
                custom1 = data("custom1")
                custom2 = data("custom2")

                ' Both values are required. If either is empty, only a log line is written and no
                ' document query is made.
                If custom1 = "" Or custom2 = "" Then
                    WriteLog(bolLog, "Cannot export orphaned docs where there is no custom1 or custom2 value for workspace " & foldername)
                Else

                    If Not Directory.Exists(exportpath) Then
                        Directory.CreateDirectory(exportpath)
                    End If

                    item = lvProgress.Items.Add("Exporting orphaned docs for workspace " & foldername)
                    item.ForeColor = Color.DarkGray
                    item.EnsureVisible()
                    WriteLog(bolLog, "Exporting orphaned docs for workspace " & foldername)

                    Dim exportdocbool As Boolean
                    Dim iterationcount As Integer

                    ' Each pass fetches and exports one page. The loop ends on a short or empty
                    ' page, a failed call, or when bolProcessing is cleared.
                    While logexportdoc And bolProcessing

                        ' The URL is rebuilt from scratch on every page, so the cursor and filters
                        ' are appended exactly once per request.
                        searchurl = "/libraries/" & libid & "/documents?paging_mode=standard_cursor&sort_order=asc&include_subtree=false&total=true&limit=" & doclimitexport.ToString

                        ' The first page is requested without a cursor. Later pages send the
                        ' cursor returned by the previous response, after refreshing the token.
                        If Not cursor = "" Then

                            If chkDebug.Checked Then
                                WriteLog(True, "DEBUG: cursor=" & cursor)
                            End If

                            RefreshToken()

                            searchurl = searchurl & "&cursor=" & cursor

                        End If
                        ' With the checkbox unchecked, latest=false is added, so results are not
                        ' limited to latest versions.
                        If Not chkLatestVersionsOnly.Checked Then
                            searchurl = searchurl & "&latest=false"
                        End If
                        If Not custom1 = "" Then
                            ' Values are percent-encoded, e.g. a space becomes %20, so they can't
                            ' break the query string.
                            searchurl = searchurl & "&custom1=" & Uri.EscapeDataString(custom1)
                        End If
                        If Not custom2 = "" Then
                            searchurl = searchurl & "&custom2=" & Uri.EscapeDataString(custom2)
                        End If

                        data = RestCall(searchurl, "GET", Not bolAborted, "", 1, False, "ExportOrphanDocs")
                        If bolAborted Then
                            bolProcessing = False
                            Exit Sub
                        End If

                        ' A null response logs the details when LastRestError is set and stops
                        ' paging after this pass.
                        If data Is Nothing Then
                            If LastRestError.HasError Then
                                item = lvProgress.Items.Add("Failed to retrieve orphaned docs for workspace " & foldername & " (HTTP " & LastRestError.StatusCode & "): " & LastRestError.Message)
                                item.ForeColor = Color.Red
                                item.EnsureVisible()
                                WriteLog(bolLog, "ERROR: ExportOrphanDocs RestCall failed " & LastRestError.StatusCode & " for " & LastRestError.Endpoint & " : " & LastRestError.Message)
                                WriteException("ExportOrphanDocs: could not list documents for workspace " & foldername & " (HTTP " & LastRestError.StatusCode & ")", Nothing, Nothing)
                            End If
                            logexportdoc = False
                        End If

                        ' Errors while reading the cursor are swallowed. The previous cursor then
                        ' stays in place for the next request.
                        Try
                            If bolLicensedExportPro Then
                                If data.containskey("cursor") Then
                                    cursor = data("cursor")
                                End If
                            Else
                                logexportdoc = False
                            End If
                        Catch ex As Exception
                        End Try

                        ' From here on, data is the array of document results for this page.
                        data = data("data")("results")
                        If data.length > 0 Then
                            Try
                                ' A page shorter than the limit is treated as the last one. For
                                ' example, with a limit of 100, a page of 37 ends the loop after
                                ' these documents are exported. A failed comparison also ends
                                ' paging.
                                If data.length < doclimitexport Then
                                    logexportdoc = False
                                End If
                            Catch ex As Exception
                                logexportdoc = False
                            End Try

                            ' docstatus is reset once per page and passed to each ExportDoc call.
                            docstatus = ""
                            For Each item2 In data

                                ' Documents already listed in exportedwsdocs are skipped, so one
                                ' exported earlier is not exported again.
                                If Not exportedwsdocs.Contains(item2("id")) Then

                                    novaliditems = True
                                    iterationcount = 0

                                    ' Retry loop for one document. iterationcount counts failed
                                    ' attempts, and attempts run at counts 0 through 9, so a
                                    ' document gets at most ten tries. Only the tenth failure
                                    ' clears novaliditems in this method. Leaving the loop after a
                                    ' success depends on how ExportDoc treats the novaliditems
                                    ' argument it receives.
                                    While novaliditems
                                        ' Attempts after the first are reported in orange in the
                                        ' list, in the log and through WriteException.
                                        If iterationcount > 0 Then
                                            item = lvProgress.Items.Add("Error exporting " + item2("id") + "...Retrying export (" + iterationcount.ToString + ")")
                                            item.EnsureVisible()
                                            item.ForeColor = Color.DarkOrange
                                            WriteLog(bolLog, "Error exporting " + item2("id") + "...Retrying export (" + iterationcount.ToString + ")")
                                            WriteException("Error exporting " + item2("id") + "...Retrying export (" + iterationcount.ToString + ")", Nothing, Nothing)
                                        End If
                                        If ExportDoc(item2, exportpath, searchaftercursor, novaliditems, docstatus, "") Then
                                            'Mark as successful export - stops retries later
                                            exportdocbool = True
                                        Else
                                            ' Giving up marks the document as failed. Otherwise
                                            ' the count rises and the export is tried again.
                                            If iterationcount >= 9 Then
                                                novaliditems = False
                                                exportdocbool = False
                                            Else
                                                iterationcount += 1
                                            End If
                                        End If
                                        ' Lets pending UI events, such as clicks, be processed
                                        ' between attempts, so the form stays responsive during
                                        ' long exports.
                                        Application.DoEvents()
                                    End While

                                    ' Reports a document whose attempts all failed. The page then
                                    ' continues with the next document.
                                    If exportdocbool = False Then
                                        item = lvProgress.Items.Add("Export failed for document: " + item2("id"))
                                        item.EnsureVisible()
                                        item.ForeColor = Color.Red
                                        WriteLog(bolLog, "ERROR: Export failed for document: " + item2("id"))
                                        WriteException("ERROR: Export failed for document: " + item2("id"), Nothing, Nothing)
                                    End If

                                End If

                                ' The stop flag is checked after each document, so a stop takes
                                ' effect between documents rather than mid-export.
                                If Not bolProcessing Then Exit For

                            Next
                        Else
                            logexportdoc = False
                        End If

                    End While
                End If

            Else
                ' Unlicensed path: nothing is exported and only a notice is shown and logged.
                item = lvProgress.Items.Add("Cannot export orphaned docs in unlicensed app for workspace " & foldername)
                item.ForeColor = Color.DarkGray
                item.EnsureVisible()
                WriteLog(bolLog, "Cannot export orphaned docs in unlicensed app for workspace" & foldername)
            End If
        Catch myerror As Exception

            ' The handler records the failing line from GetErrorLine with the message in both the
            ' log and the exception record.
            Dim errorline As String = GetErrorLine(myerror)
            WriteLog(bolLog, "ERROR: in ExportOrphanDocs: Line number " & errorline & " : " & myerror.Message)
            WriteException("ERROR: in ExportOrphanDocs: Line number " & errorline & " : " & myerror.Message, Nothing, Nothing)

        End Try

    End Sub

    ''' <summary>
    ''' searchstring holds "name=value" conditions separated by "~". The first condition gives the
    ''' library id and the second gives custom1, each taken as the text after the first "=". For
    ''' example, "lib=L1~custom1=~status=Open" yields library L1, an empty custom1 and one extra
    ''' condition, status=Open.
    ''' </summary>
    Private Sub ExportSearch(searchstring As String)

        Dim libid As String
        Dim custom1 As String
        Dim conditionsarr() As String
        Dim searchurl As String
        Dim logexportfunction As Boolean = True
        Dim cursor As String = ""
        Dim data As Object
        Dim name As String
        Dim value As String
        Dim i As Integer
        Dim displayedresults = 0
        Dim csvstring As String = ""
        Dim csvvaluefound As Boolean = False
        Dim csvdelimiter = "~"
        Dim bolReachDocLimit As Boolean

        Try

            ' Settings are saved before the export starts. bolProcessing is then raised and the
            ' stop button shown, so the loops below can be interrupted.
            SaveSettings()
            bolProcessing = True
            btnStopExport.Visible = True

            ' A string without "~" produces no export at all.
            If searchstring.Contains(csvdelimiter) Then

                WriteLog(bolLog, "Exporting search : " & searchstring)
                conditionsarr = searchstring.Split(csvdelimiter)

                ' Fewer than two conditions, or a condition with no "=", makes the indexing throw,
                ' which the outer handler logs.
                libid = conditionsarr(0).Split("=")(1)
                custom1 = conditionsarr(1).Split("=")(1)

                ' An empty custom1 means a direct workspace search. Otherwise custom1 is treated
                ' as the path of a CSV file.
                If custom1 = "" Then

                    While logexportfunction

                        ' The page size comes from the txtNonDocItemLimit text box and is used
                        ' both in the URL and in the short-page test below.
                        searchurl = "/libraries/" & libid & "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=" & Me.txtNonDocItemLimit.Text.ToString

                        'add additional criteria to remaining conditions

                        For i = 2 To conditionsarr.Length - 1

                            name = conditionsarr(i).Split("=")(0)
                            value = conditionsarr(i).Split("=")(1)

                            searchurl = searchurl & "&" & name & "=" & value

                        Next

                        ' Later pages send the cursor from the previous response and refresh the
                        ' token first.
                        If Not cursor = "" Then

                            If chkDebug.Checked Then
                                WriteLog(True, "DEBUG: cursor=" & cursor)
                            End If

                            RefreshToken()

                            searchurl = searchurl & "&cursor=" & cursor

                        End If

                        data = RestCall(searchurl, "GET", Not bolAborted, "", 1, False, "ExportSearch")
                        If bolAborted Then
                            bolProcessing = False
                            Exit Sub
                        End If
                        ' A null response logs any recorded error and ends paging.
                        If data Is Nothing Then
                            If LastRestError.HasError Then
                                WriteLog(bolLog, "ERROR: ExportSearch workspace search failed " & LastRestError.StatusCode & " for " & LastRestError.Endpoint & " : " & LastRestError.Message)
                                WriteException("ExportSearch: workspace search failed (HTTP " & LastRestError.StatusCode & "): " & LastRestError.Message, Nothing, Nothing)
                            End If
                            logexportfunction = False
                        End If

                        If Not data Is Nothing Then

                            If data.containskey("cursor") Then
                                cursor = data("cursor")
                            End If
                            If data.containskey("data") Then
                                data = data("data")
                                If data.containskey("results") Then
                                    data = data("results")
                                    Try
                                        ' The limit text is converted to a number at run time.
                                        ' Non-numeric text throws, and the catch ends paging after
                                        ' this page.
                                        If data.length < Me.txtNonDocItemLimit.Text Then
                                            logexportfunction = False
                                        End If
                                    Catch ex As Exception
                                        logexportfunction = False
                                    End Try
                                    ' Each workspace is exported by ExportFolder, with txtExportTo
                                    ' used for both path arguments. The loop stops early once
                                    ' bolProcessing is cleared.
                                    For Each ws In data
                                        If bolProcessing Then
                                            ExportFolder(ws("id"), ws("name"), Me.txtExportTo.Text, Me.txtExportTo.Text, True, False, "workspace")
                                        Else
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        Else
                            logexportfunction = False
                        End If
                    End While
                Else
                    'Search using CSV file
                    If File.Exists(custom1) Then
                        ' custom1 is treated here as a CSV file path. Each row drives its own
                        ' search.
                        WriteLog(bolLog, "Searching for workspaces using CSV File " & custom1)

                        ' The parser reads the file as UTF-8 and splits on commas. Each record
                        ' becomes a string array passed to GetCSVString.
                        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(custom1, System.Text.Encoding.UTF8)
                        MyReader.Delimiters = New String() {","}
                        MyReader.TextFieldType = FieldType.Delimited
                        Dim CurrentRow As String()

                        ' displayedresults counts CSV rows and is used only in the log line for
                        ' each row.
                        While Not MyReader.EndOfData
                            displayedresults += 1
                            CurrentRow = MyReader.ReadFields()
                            WriteLog(bolLog, "CSV data row " & displayedresults.ToString & " : " & Join(CurrentRow, csvdelimiter))

                            ' Paging state is reset per row, so every row starts its search at the
                            ' first page.
                            logexportfunction = True
                            bolReachDocLimit = False
                            cursor = ""

                            While logexportfunction

                                'Check whether paging is required
                                If bolReachDocLimit Then
                                    ' From the second page of a row on, the user must confirm.
                                    ' Answering No leaves this row's paging and moves on to the
                                    ' next row.
                                    If MessageBox.Show("Load next " & Me.txtNonDocItemLimit.Text.ToString & "?", "Searching workspaces", MessageBoxButtons.YesNo) = DialogResult.No Then
                                        Exit While
                                    End If
                                Else
                                    bolReachDocLimit = True
                                End If

                                ' A library id starting with "%csv" is resolved against the
                                ' current row by GetCSVString. An empty or still-"%csv" result
                                ' shows a message and leaves the whole method, skipping the
                                ' remaining rows.
                                If libid.StartsWith("%csv") Then

                                    'first condition is a csv value, check for csv condition
                                    csvvaluefound = False
                                    csvstring = GetCSVString(libid, CurrentRow, csvvaluefound)
                                    If Not csvstring = "" And Not csvstring.StartsWith("%csv") Then
                                        searchurl = "/libraries/" & csvstring & "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=" & Me.txtNonDocItemLimit.Text.ToString
                                    Else
                                        MessageBox.Show("Database value not found in CSV file")
                                        Me.Cursor = Cursors.Default
                                        Exit Sub
                                    End If
                                Else
                                    searchurl = "/libraries/" & libid & "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=" & Me.txtNonDocItemLimit.Text.ToString
                                End If

                                ' csvvaluefound is reset here, so the library lookup above does
                                ' not count toward it. It is passed to GetCSVString only for the
                                ' extra conditions.
                                csvvaluefound = False
                                For i = 2 To conditionsarr.Length - 1
                                    name = conditionsarr(i).Split("=")(0)
                                    value = conditionsarr(i).Split("=")(1)
                                    csvstring = GetCSVString(value, CurrentRow, csvvaluefound)
                                    ' Only conditions whose resolved value is non-empty are added,
                                    ' and each value is percent-encoded.
                                    If Not csvstring = "" Then
                                        searchurl = searchurl & "&" & name & "=" & Uri.EscapeDataString(csvstring)
                                    End If
                                Next

                                If csvvaluefound Then
                                    'only run search if db and profile have been found in csv
                                    If Not cursor = "" Then

                                        If chkDebug.Checked Then
                                            WriteLog(True, "DEBUG: cursor=" & cursor)
                                        End If

                                        RefreshToken()

                                        searchurl = searchurl & "&cursor=" & cursor

                                    End If
                                    ' The same abort handling as the direct search applies.
                                    data = RestCall(searchurl, "GET", Not bolAborted, "", 1, False, "ExportSearch")
                                    If bolAborted Then
                                        bolProcessing = False
                                        Exit Sub
                                    End If
                                    ' A failure with a recorded error ends paging for this row
                                    ' only. The next CSV row is still processed.
                                    If data Is Nothing Then
                                        If LastRestError.HasError Then
                                            WriteLog(bolLog, "ERROR: ExportSearch (CSV) workspace search failed " & LastRestError.StatusCode & " for " & LastRestError.Endpoint & " : " & LastRestError.Message)
                                            WriteException("ExportSearch (CSV): workspace search failed (HTTP " & LastRestError.StatusCode & "): " & LastRestError.Message, Nothing, Nothing)
                                            logexportfunction = False
                                        End If
                                    End If

                                    If Not data Is Nothing Then

                                        If data.containskey("cursor") Then
                                            cursor = data("cursor")
                                        End If
                                        If data.containskey("data") Then
                                            data = data("data")
                                            If data.containskey("results") Then
                                                data = data("results")
                                                Try
                                                    ' The same short-page rule as the direct search ends
                                                    ' this row's paging.
                                                    If data.length < Me.txtNonDocItemLimit.Text Then
                                                        logexportfunction = False
                                                    End If
                                                Catch ex As Exception
                                                    logexportfunction = False
                                                End Try
                                                ' Workspaces from each row are exported exactly as
                                                ' in the direct search.
                                                For Each ws In data
                                                    If bolProcessing Then
                                                        ExportFolder(ws("id"), ws("name"), Me.txtExportTo.Text, Me.txtExportTo.Text, True, False, "workspace")
                                                    Else
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If

                                Else
                                    ' When no extra condition resolved from the row, no request is
                                    ' sent and the row is finished.
                                    logexportfunction = False
                                End If

                            End While

                        End While
                        End Using

                        ' After all rows, the label shows the number of nodes in tvSearch.
                        Me.lblSearchCount.Text = "Found: " & Me.tvSearch.Nodes.Count.ToString
                    Else
                        WriteLog(bolLog, "CSV File " & txtCSVFile.Text & " does not exist")
                    End If

                End If

            End If
        Catch myerror As Exception

            ' Errors from parsing, file access or the REST calls end the search here and are
            ' logged with their line.
            Dim errorline As String = GetErrorLine(myerror)
            WriteLog(bolLog, "ERROR: in ExportSearch: Line number " & errorline & " : " & myerror.Message)
            WriteException("ERROR: in ExportSearch: Line number " & errorline & " : " & myerror.Message, Nothing, Nothing)

        End Try

    End Sub

#End Region


End Class
