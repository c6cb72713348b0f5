' Exports the documents of one folder of a document library to a local location through the REST
' API. It tallies exported, failed and duplicate documents in counters the caller passes by
' reference. Ordinary folders are read either through the cursor-paged documents endpoint or
' through the folder children endpoint paged by document number, while search folders are handed
' to ExportSearchFolder. Each document goes to ExportDoc inside a retry loop of up to ten
' attempts, each success adds a report row through WriteDocReportRow, and the report list is
' closed once at the end. Shared form state such as bolProcessing, bolAborted, the license flags
' and the option checkboxes steers paging and cancellation, and Option Compare Text makes the
' string tests on folder type and wstype case-insensitive.
Option Compare Text

Imports System.Security.Cryptography
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Net
Imports MisaTor.IWTypes
Imports MisaTor.IWTools
Imports System.Xml
Imports System.Xml.XPath
Imports System.Web
Imports System.Web.Script.Serialization
Imports MisaTor.[shared]

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' The three ByRef counters are zeroed below and then only incremented, while totaldocsinfolder
    ''' is not changed here and is only passed on to ExportSearchFolder. wsrootpath reaches
    ''' ExportDoc only on the children-endpoint path; the cursor path passes an empty string
    ''' instead.
    ''' </summary>
    Private Sub ExportDocs(ByVal db As String, ByVal folderid As String, ByVal location As String, ByRef exporteddocs As Integer, ByRef faileddocs As Integer, ByRef duplicatedocs As Integer, ByRef totaldocsinfolder As Integer, ByVal foldertype As String, ByVal wsrootpath As String)
        Dim tlist As New List(Of String)
        Dim endpt As String
        ' Base URL of the current page sequence; each next page is this plus a cursor, and after a
        ' timeout the restart filters are appended to it.
        Dim lastendpt As String = ""
        Dim skipbaseendpt As String = "" 'hold the endpoint to continue from when skipping by document number
        Dim usecursor As Boolean = True
        Dim cursor As String = ""
        Dim docsObj As Object
        Dim doc As Object
        Dim folderdocsObj As Object
        Dim doc2 As Object
        Dim item As ListViewItem
        Dim otherversions As Boolean = False
        ' Document number and version of the last document exported on the cursor path, used to
        ' build the restart URL after a timeout; on the children path maxDocnum only tracks the
        ' highest number seen.
        Dim maxDocnum As Integer = 0
        Dim maxVersion As Integer = 0
        ' Smallest document number seen on the children path; zero means no page has been read
        ' yet, so the first request carries no document_number filter.
        Dim endpt_index As Integer = 0
        ' Set after a timeout when all versions are wanted: the page sequence then covers only the
        ' remaining versions of maxDocnum, so a short page must not end paging.
        Dim doSkipByPath As Boolean = False
        ' Result of the last export attempt, checked after each retry loop to report a failure; it
        ' is not reset between documents.
        Dim foldersuccess As Boolean
        Dim docsuccess As Boolean = True
        ' Failed attempts for the current document; the retry loop gives up once a failure arrives
        ' with this at 9.
        Dim docretry As Integer = 0
        Dim docFails As String = ""
        ' Number of report rows written; it is passed to WriteDocReportRow, and a nonzero value at
        ' the end triggers closing the report list.
        Dim docsInReportQty As Integer = 0
        'initialize parameters
        exporteddocs = 0
        faileddocs = 0
        duplicatedocs = 0

        Try
            ' The cursor path runs whenever the folder-endpoint option is off, and for search
            ' folders even when it is on; the children path in the Else branch is reached only
            ' with the option on and an ordinary folder.
            If rbExportUsingFolderEndpoint.Checked = False Or (rbExportUsingFolderEndpoint.Checked = True And (foldertype = "search" Or foldertype = "searchfolder")) Then
                WriteLog(bolLog, "Exporting from folder using documents endpoint and cursor - " & folderid)
                'Call folder /documents endpoint supporting cursor (ws v9)
                If foldertype = "search" Or foldertype = "searchfolder" Then
                    '   CALL SEARCH FOLDER
                    ExportSearchFolder(db, folderid, location, exporteddocs, faileddocs, duplicatedocs, totaldocsinfolder)
                    ' For search folders tlist stays empty, so the endpoint loop below runs zero
                    ' times and only the report trailer check follows.
                    Console.WriteLine("done")
                Else
                    ' One endpoint for the folder: ascending order, immediate contents only, page
                    ' size from doclimitexport; the cursor is added per page below.
                    tlist.Add("/libraries/" & db & "/documents?paging_mode=standard_cursor&sort_order=asc&include_subtree=false&limit=" & doclimitexport.ToString & "&container_id=" & folderid)
                End If

                'iterate thru doc enum object
                Dim endptIndex As Integer = 0

                For Each endpt In tlist

                    '### Iterating across endpoints for each folder if export folder using document endpoint (default)
                    lastendpt = endpt
                    usecursor = True 'enable pagination
                    cursor = "" 'reset cursor for each endpoint
                    ' Each pass fetches one page; paging ends on a short or empty page, an
                    ' unlicensed run, a failed request, or when the user stops processing.
                    While usecursor = True And bolProcessing = True


                        '### Iterating across docs in endpoint batch
                        If bolLicensedExport = True Or bolLicensedExportPro = True Then
                            ' With an empty cursor endpt is left as already set: the tlist entry
                            ' on the first pass, or the restart URL after a timeout.
                            If cursor <> "" Then
                                If chkDebug.Checked = True Then WriteLog(True, "DEBUG: cursor=" & cursor)
                                endpt = lastendpt & "&cursor=" & cursor ' add the cursor to the original endpoint to start with the next page
                            End If
                        Else
                            ' Unlicensed runs request one fixed page without a cursor, and paging
                            ' is switched off once the response arrives, so only a single page is
                            ' read.
                            item = lvProgress.Items.Add("No export license: Only 10 documents per folder can be export")
                            item.EnsureVisible()
                            item.ForeColor = Color.DarkOrange
                            endpt = "/libraries/" & db & "/documents?sort_order=asc&include_subtree=false&total=true&limit=" & doclimitexport.ToString & "&container_id=" & folderid
                        End If

                        ' Without the latest-only option the request asks for every version, not
                        ' just the newest.
                        If chkLatestVersionsOnly.Checked = False Then
                            endpt &= "&latest=false"
                        End If

                        ' Failure is signalled by Nothing, with the details left in LastRestError
                        ' for the two blocks below.
                        docsObj = RestCall(endpt, "GET", Not bolAborted, "", 1, True, "ExportDocs")

                        If docsObj Is Nothing AndAlso LastRestError.HasError Then
                            item = lvProgress.Items.Add("Failed to retrieve documents for folder " & folderid & " (HTTP " & LastRestError.StatusCode & "): " & LastRestError.Message)
                            item.ForeColor = Color.Red
                            item.EnsureVisible()
                            WriteLog(bolLog, "ERROR: RestCall failed in " & LastRestError.CallerName & ": " & LastRestError.StatusCode & " for " & LastRestError.Endpoint & " : " & LastRestError.Message)
                            WriteException("ExportDocs: could not list documents for folder " & folderid & " (HTTP " & LastRestError.StatusCode & ")", Nothing, Nothing)
                            ' Every status code ends paging for this endpoint; the timeout case in
                            ' the next block can still switch paging back on.
                            Select Case LastRestError.StatusCode
                                Case 403
                                    usecursor = False
                                Case 429
                                    usecursor = False
                                Case Else
                                    usecursor = False
                            End Select
                        End If

                        If docsObj Is Nothing Then
                            Select Case LastRestError.Message.ToLower
                                ' A timeout restarts after the last exported document instead of
                                ' abandoning the folder. Example with latest-only off, maxDocnum
                                ' 120 and maxVersion 3: the next request adds
                                ' document_number=120&document_version=>3 to fetch the rest of
                                ' document 120, and once that comes back empty the saved base URL
                                ' gets document_number=>120.
                                Case "the operation has timed out"
                                    'Instead of recursively calling back into ExportDocs (which aliases with the active caller),
                                    'adjust browsing parameters and exit to outer loop based on cursor mode
                                    item = lvProgress.Items.Add($"Restarting export from document number > {maxDocnum}v{maxVersion}")
                                    item.ForeColor = Color.Red
                                    item.EnsureVisible()
                                    WriteLog(bolLog, $"Restarting export from document number > {maxDocnum}v{maxVersion}")
                                    If chkLatestVersionsOnly.Checked = True Then
                                        'latest version (doc num > largest doc num processed, save since it should be a high number
                                        doSkipByPath = False
                                        skipbaseendpt = ""
                                        lastendpt = $"{lastendpt}&document_number=>{maxDocnum}"
                                    Else
                                        doSkipByPath = True
                                        ' The URL without the version filter is kept so the
                                        ' empty-page branch can move on to higher document
                                        ' numbers.
                                        skipbaseendpt = lastendpt
                                        lastendpt = $"{lastendpt}&document_number={maxDocnum}&document_version=>{maxVersion}"
                                    End If
                                    ' Clearing the cursor makes the next pass request the restart
                                    ' URL from its first page.
                                    endpt = lastendpt
                                    cursor = ""
                                    usecursor = True
                                Case Else
                                    ' Any other failure stops paging for this endpoint; on abort
                                    ' processing is stopped and the method returns before the
                                    ' report trailer is written.
                                    usecursor = False
                                    If bolAborted = True Then
                                        bolProcessing = False
                                        Return
                                    End If
                            End Select
                        Else

                            Try
                                If bolLicensedExport = True Or bolLicensedExportPro = True Then
                                    ' The cursor for the next page comes from the response; if the
                                    ' key is absent the previous value stays, and errors here are
                                    ' ignored so the page is still processed.
                                    If docsObj.containskey("cursor") Then
                                        cursor = docsObj("cursor")
                                    End If
                                    If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Next Cursor=" & cursor)

                                Else
                                    usecursor = False
                                    If chkDebug.Checked = True Then WriteLog(True, "DEBUG: No Cursor")
                                End If
                            Catch ex As Exception

                            End Try

                            ' Only the results array is kept and it replaces the response object,
                            ' so the cursor has to be read before this line.
                            docsObj = docsObj("data")("results")
                            If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Documents found this batch=" & docsObj.length.ToString)
                            If docsObj.length > 0 Then
                                'use a folder document count >= page size to indicate more results on next page
                                Try
                                    ' A page shorter than the page size is taken as the last one.
                                    ' Example: limit 100 and 37 results ends paging after this
                                    ' page, unless a version restart is active, where the
                                    ' empty-page branch still has to run to move on to higher
                                    ' document numbers.
                                    If docsObj.length < doclimitexport Then
                                        If doSkipByPath = False Then
                                            usecursor = False
                                        End If
                                    End If
                                Catch ex As Exception
                                    usecursor = False
                                End Try

                                '### Iterating across documents from payload
                                For Each doc In docsObj
                                    Try
                                        endptIndex += 1
                                        WriteLog(True, "Exporting Doc=" & doc("id"))
                                        '### Exporting files with retry logic
                                        docsuccess = True
                                        docFails = ""
                                        docretry = 0
                                        otherversions = False
                                        ' The loop runs while docsuccess stays True; the failure
                                        ' branches clear it, and on success this code does not, so
                                        ' the loop ends there only through the value docsuccess
                                        ' holds after the ExportDoc call.
                                        While docsuccess = True
                                            If docretry > 0 Then
                                                item = lvProgress.Items.Add(doc("id") & " ...Retrying export (" & docretry.ToString & ")")
                                                item.EnsureVisible()
                                                item.ForeColor = Color.DarkOrange
                                                WriteLog(bolLog, doc("id") & " ...Retrying export (" & docretry.ToString & ")")
                                                WriteException(doc("id") & " ...Retrying export (" & docretry.ToString & ")", Nothing, Color.DarkOrange)
                                            End If
                                            docFails = ""
                                            If ExportDoc(doc, location, otherversions, docsuccess, docFails, "") = True Then
                                                ' Recording the last exported number and version
                                                ' lets a timeout restart resume right after this
                                                ' document.
                                                maxDocnum = doc("document_number")
                                                maxVersion = doc("version")
                                                foldersuccess = True
                                                exporteddocs += 1
                                                ' totalsize and workspacesize are shared running
                                                ' sums; only the cursor path adds to workspacesize.
                                                totalsize += doc("size")
                                                workspacesize += doc("size")
                                                docsInReportQty += 1
                                                WriteDocReportRow(doc, docFails, docsInReportQty)
                                            Else
                                                If otherversions = True Then '< means doc error belongs to previously processed version
                                                    ' A document whose error belongs to an already
                                                    ' exported version counts as a duplicate and is not
                                                    ' retried.
                                                    duplicatedocs += 1
                                                    docsuccess = False
                                                    foldersuccess = True
                                                Else
                                                    ' docretry is 0 on the first call and grows by one
                                                    ' per failure, so the failure that arrives with
                                                    ' docretry 9, the tenth call, is final and counts
                                                    ' the document as failed.
                                                    If docretry >= 9 Then
                                                        faileddocs += 1
                                                        docsuccess = False
                                                        foldersuccess = False
                                                    Else
                                                        docretry += 1
                                                    End If
                                                End If
                                            End If
                                            ' Pumps UI messages so the progress list refreshes and
                                            ' a stop request can clear bolProcessing; Exit For
                                            ' then leaves the document loop, and the outer While
                                            ' ends on the same flag.
                                            Application.DoEvents()
                                            If bolProcessing = False Then
                                                Exit For
                                            End If
                                        End While
                                        ' False here means the last document's attempts all
                                        ' failed.
                                        If foldersuccess = False Then
                                            item = lvProgress.Items.Add("Export failed for document: " & doc("id"))
                                            item.EnsureVisible()
                                            item.ForeColor = Color.Red
                                            WriteLog(bolLog, "ERROR: Export failed for document: " & doc("id"))
                                            WriteException("ERROR: Export failed for document: " & doc("id"), Nothing, Nothing)
                                        End If
                                    Catch ex As Exception
                                        ' The line number is cut from the stack trace text after
                                        ' the first ":line " marker; the error is logged and the
                                        ' loop moves on to the next document.
                                        Dim st As StackTrace = New StackTrace(ex, True)
                                        Dim line As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
                                        line = line.Replace(ControlChars.CrLf, "")
                                        WriteLog(bolLog, "ERROR: in ExportDocs, doc loop : Line number " & line & " : " & ex.Message)

                                        ' Writing the object keys and values to console.
                                        For Each key As String In doc.Keys
                                            ' Dumps the failing document's fields to the console
                                            ' for diagnosis.
                                            Console.WriteLine("{0}: {1}", key, doc(key))
                                        Next
                                        WriteException("ERROR: in ExportDocs, doc loop: Line number " & line & " : " & ex.Message, Nothing, Nothing)
                                    End Try
                                Next
                            Else
                                ' An empty page during a version restart means the remaining
                                ' versions of maxDocnum are done; paging resumes on the saved base
                                ' URL, limited to higher document numbers.
                                If doSkipByPath = True Then
                                    'Instead of recursively calling back into ExportDocs (which aliases with the active caller),
                                    'adjust browsing parameters and exit to outer loop based on cursor mode
                                    doSkipByPath = False
                                    lastendpt = $"{skipbaseendpt}&document_number=>{maxDocnum}"
                                    endpt = lastendpt
                                    usecursor = True
                                    cursor = ""
                                    doSkipByPath = False
                                Else
                                    ' An empty page otherwise ends paging for this endpoint.
                                    usecursor = False
                                End If
                            End If
                        End If

                    End While


                Next

            Else
                'CALL Latest Document version limited by skipping path for previous versions, if this document is not the latest version then
                ' ensure the latest version is exported instead.
                Dim docs_processed As Integer = 0
                ' Counts shortcut entries in the current page; a page made only of shortcuts ends
                ' the Do loop.
                Dim docCount As Integer

                ' Pages downwards by document number: each request after the first asks only for
                ' numbers below the smallest seen so far. Example: a page holding numbers 500, 480
                ' and 455 sets endpt_index to 455, so the next request adds document_number=<455.
                Do
                    If bolLicensedExport = True Or bolLicensedExportPro = True Then
                        If endpt_index = 0 Then
                            endpt = $"/libraries/{db}/folders/{folderid}/children?limit={doclimitexport.ToString}&total=true&include_folders=false&exclude_shortcuts=true&group_by_conversation=false"
                        Else
                            endpt = $"/libraries/{db}/folders/{folderid}/children?document_number=<{endpt_index.ToString}&limit={doclimitexport.ToString}&total=true&include_folders=false&exclude_shortcuts=true&group_by_conversation=false"
                        End If
                        ' Emails are excluded unless that option is on; with documents off and
                        ' emails on, only emails are requested.
                        If chkEmails.Checked = False Then
                            endpt &= "&exclude_emails=true"
                        End If
                        If chkDocs.Checked = False And chkEmails.Checked = True Then
                            endpt &= "&email_only=true"
                        End If
                    Else
                        ' Unlicensed runs reuse the first-page URL, and the Loop Until condition
                        ' stops after that one page.
                        item = lvProgress.Items.Add("No export license: Only 10 documents per folder can be export")
                        item.EnsureVisible()
                        item.ForeColor = Color.DarkOrange
                        endpt = "/libraries/" & db & "/folders/" & folderid & "/children?limit=" & doclimitexport.ToString & "&total=true&include_folders=false&exclude_shortcuts=true&group_by_conversation=false"
                        If chkEmails.Checked = False Then
                            endpt &= "&exclude_emails=true"
                        End If
                        If chkDocs.Checked = False And chkEmails.Checked = True Then
                            endpt &= "&email_only=true"
                        End If
                    End If

                    ' Only latest versions are listed; older versions are fetched per document
                    ' further down when needed.
                    endpt &= "&latest=true"
                    docsObj = RestCall(endpt, "GET", Not bolAborted, "", 1, False, "ExportDocs")
                    ' Checked right after the call so an abort during the request ends the export
                    ' without closing the report.
                    If bolAborted = True Then
                        bolProcessing = False
                        Return
                    End If

                    ' A Nothing response is only logged, and only in debug mode.
                    If docsObj Is Nothing Then
                        If chkDebug.Checked = True Then WriteLog(True, "DEBUG: documents object returned as nothing from REST call")
                    Else
                        ' Here the data member itself is the array, unlike the results member read
                        ' on the cursor path.
                        docsObj = docsObj("data") 'remove data foundation
                        If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Documents found this batch=" & docsObj.length.ToString)
                        If docsObj.length > 0 Then

                            docCount = 0
                            For Each doc In docsObj
                                Try
                                    ' Shortcuts are counted instead of exported.
                                    If doc("wstype") = "document_shortcut" Then
                                        docCount += 1
                                    Else
                                        'check if doc is max or min doc number returned
                                        If doc("document_number") > maxDocnum Then
                                            maxDocnum = doc("document_number")
                                        End If
                                        ' maxDocnum keeps the highest and endpt_index the lowest
                                        ' number across the pages read; the lowest one drives the
                                        ' next request.
                                        If endpt_index = 0 Then
                                            'first doc in list
                                            endpt_index = doc("document_number")
                                        Else
                                            'check if doc number is less
                                            If doc("document_number") < endpt_index Then
                                                endpt_index = doc("document_number")
                                            End If
                                        End If
                                        docs_processed = docs_processed + 1

                                        'check if doc is the latest version to be exported
                                        If chkLatestVersionsOnly.Checked = True Or doc("version") = 1 Then
                                            If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Exporting Doc=" & doc("id"))

                                            'EXPORT LOGIC : EXPORT doc by doc until the latest doc version is exported

                                            docsuccess = True
                                            docretry = 0
                                            '### Exporting files with retry logic
                                            While docsuccess = True
                                                If docretry > 0 Then
                                                    item = lvProgress.Items.Add("Error exporting " & doc("id") & "...Retrying export (" & docretry.ToString & ")")
                                                    item.EnsureVisible()
                                                    item.ForeColor = Color.DarkOrange
                                                    WriteLog(bolLog, "Error exporting " & doc("id") & "...Retrying export (" & docretry.ToString & ")")
                                                    WriteException("Error exporting " & doc("id") & "...Retrying export (" & docretry.ToString & ")", Nothing, Nothing)
                                                End If
                                                docFails = ""
                                                ' Same ten-attempt retry as the cursor path, but
                                                ' wsrootpath is passed and neither maxVersion nor
                                                ' workspacesize is updated.
                                                If ExportDoc(doc, location, otherversions, docsuccess, docFails, wsrootpath) = True Then
                                                    foldersuccess = True
                                                    exporteddocs += 1
                                                    totalsize += doc("size")
                                                    docsInReportQty += 1
                                                    WriteDocReportRow(doc, docFails, docsInReportQty)
                                                Else
                                                    If otherversions = True Then '< means doc error belongs to previously processed version
                                                        docsuccess = False
                                                        duplicatedocs += 1
                                                        foldersuccess = True
                                                    Else
                                                        If docretry >= 9 Then
                                                            faileddocs += 1
                                                            docsuccess = False
                                                            foldersuccess = False
                                                        Else
                                                            docretry += 1
                                                        End If
                                                    End If
                                                End If
                                            End While

                                            If foldersuccess = False Then
                                                item = lvProgress.Items.Add("Export failed for document: " & doc("id"))
                                                item.EnsureVisible()
                                                item.ForeColor = Color.Red
                                                WriteLog(bolLog, "ERROR: Export failed for document: " & doc("id"))
                                                WriteException("ERROR: Export failed for document: " & doc("id"), Nothing, Nothing)
                                            End If
                                        Else
                                            'export not latest version, so export the latest version
                                            'get the latest version of the document
                                            endpt = "/libraries/" & db & "/folders/" & folderid & "/children?document_number=" & doc("document_number").ToString & "&latest=false&limit=" & doclimitexport.ToString & "&total=true&include_folders=false&group_by_conversation=false"
                                            If chkEmails.Checked = False Then
                                                endpt &= "&exclude_emails=true"
                                            End If
                                            If chkDocs.Checked = False And chkEmails.Checked = True Then
                                                endpt &= "&email_only=true"
                                            End If
                                            folderdocsObj = RestCall(endpt, "GET", Not bolAborted, "", 1, False, "ExportDocs")
                                            ' An abort during this request stops processing and
                                            ' leaves without closing the report.
                                            If bolAborted = True Then
                                                bolProcessing = False
                                                Return
                                            End If

                                            If Not folderdocsObj Is Nothing Then
                                                folderdocsObj = folderdocsObj("data")
                                                If folderdocsObj.length > 0 Then

                                                    For Each doc2 In folderdocsObj

                                                        If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Exporting Doc=" & doc("id"))
                                                        '### Exporting other version doc by doc, file by file
                                                        docsuccess = True
                                                        docretry = 0
                                                        '### Exporting files with retry logic
                                                        While docsuccess = True
                                                            If docretry > 0 Then
                                                                item = lvProgress.Items.Add("Error exporting " & doc("id") & "...Retrying export (" & docretry.ToString & ")")
                                                                item.EnsureVisible()
                                                                item.ForeColor = Color.DarkOrange
                                                                WriteLog(bolLog, "Error exporting " & doc("id") & "...Retrying export (" & docretry.ToString & ")")
                                                                WriteException("Error exporting " & doc("id") & "...Retrying export (" & docretry.ToString & ")", Nothing, Nothing)
                                                            End If
                                                            docFails = ""
                                                            If ExportDoc(doc2, location, otherversions, docsuccess, docFails, wsrootpath) = True Then
                                                                foldersuccess = True
                                                                exporteddocs += 1
                                                                totalsize += doc2("size")
                                                                docsInReportQty += 1
                                                                WriteDocReportRow(doc2, docFails, docsInReportQty)
                                                            Else
                                                                If otherversions = True Then '< means doc error belongs to previously processed version
                                                                    docsuccess = False
                                                                    duplicatedocs += 1
                                                                    foldersuccess = True
                                                                Else
                                                                    If docretry >= 9 Then
                                                                        faileddocs += 1
                                                                        docsuccess = False
                                                                        foldersuccess = False
                                                                    Else
                                                                        docretry += 1
                                                                    End If
                                                                End If
                                                            End If
                                                        End While

                                                        If foldersuccess = False Then
                                                            item = lvProgress.Items.Add("Export failed for document: " & doc("id"))
                                                            item.EnsureVisible()
                                                            item.ForeColor = Color.Red
                                                            WriteLog(bolLog, "ERROR: Export failed for document: " & doc("id"))
                                                            WriteException("ERROR: Export failed for document: " & doc("id"), Nothing, Nothing)
                                                        End If
                                                    Next

                                                End If
                                            End If

                                        End If

                                        ' Stopping is checked once per listed document, after all
                                        ' of its versions have been processed.
                                        If bolProcessing = False Then
                                            Exit For
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' Errors for one document are logged with the parsed line
                                    ' number, and the loop continues with the next document.
                                    Dim line As String = GetErrorLine(ex)
                                    WriteLog(bolLog, "ERROR: in ExportDocs, doc loop 2: Line number " & line & " : " & ex.Message)

                                    ' Writing the object keys and values to console.
                                    For Each key As String In doc.Keys
                                        Console.WriteLine("{0}: {1}", key, doc(key))
                                    Next
                                    WriteException("ERROR: in ExportDocs, doc loop 2: Line number " & line & " : " & ex.Message, Nothing, Nothing)
                                End Try
                            Next
                        Else
                            If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Documents.Length=0")
                        End If
                    End If
                Loop Until docsObj.length = 0 Or bolProcessing = False Or docCount = docsObj.length Or (bolLicensedExport = False And bolLicensedExportPro = False)

            End If

            ' Report rows form an HTML ordered list whose closing tag is added once, only if this
            ' call wrote at least one row; the workspace report gets the same tag when that option
            ' is on and its file name is set.
            If docsInReportQty > 0 Then
                'update the trailing html formatting in documents report
                WriteReportRow(reportfilename, AllowedLevelValues.Value4, "</OL>", "", "", "")
                If chkWorkspaceReports.Checked = True And reportWSfilename <> "" Then
                    WriteReportRow(reportWSfilename, AllowedLevelValues.Value4, "</OL>", "", "", "")
                End If
            End If

        Catch ex As Exception
            ' Any error outside the per-document handlers ends this folder's export, and the
            ' counters keep the values reached so far.
            Dim line As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportDocs: Line number " & line & " : " & ex.Message)
            WriteException("ERROR: in ExportDocs: Line number " & line & " : " & ex.Message, Nothing, Nothing)
        End Try

    End Sub


End Class
