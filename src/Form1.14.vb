' Exports every document in one folder over the REST API and returns the exported, failed and
' duplicate counts through ByRef arguments. Search folders, and the case where the folder-endpoint
' option is off, use the documents endpoint with cursor paging; search folders are handed on to
' ExportSearchFolder. Otherwise the folder children endpoint is paged by falling document number,
' and older versions are fetched per document when needed. Each document goes to ExportDoc with up
' to ten attempts, and each success adds a report row. The method shares form state with the rest
' of the class: bolProcessing, bolAborted, LastRestError, totalsize, workspacesize and the
' checkbox options.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Export Methods
    Private Sub ExportDocs(ByVal db As String,
                           ByVal folderid As String,
                           ByVal location As String,
                           ByRef exporteddocs As Integer,
                           ByRef faileddocs As Integer,
                           ByRef duplicatedocs As Integer,
                           ByRef totaldocsinfolder As Integer,
                           ByVal foldertype As String,
                           ByVal wsrootpath As String)
        ' The outer Try logs and swallows any error, so the ByRef counters keep whatever partial
        ' values they had reached. In the code shown, totaldocsinfolder is only passed on to
        ' ExportSearchFolder and is never set here.
        Try
            ' Holds the starting URLs for cursor paging. It stays empty for search folders, so the
            ' For Each below runs zero times after ExportSearchFolder has already done the work.
            Dim reslist As Collections.Generic.List(Of String) = New List(Of String)       'use "results" as children array for top information objects
            Dim url As String
            Dim urlnext As String = ""
            Dim urlpage As String = ""
            Dim more As Boolean = True
            Dim nextcursor As String = ""
            Dim docsuccess As Boolean = True
            Dim bolDocSuccess As Boolean
            Dim restaborted As Boolean
            Dim lvItem As ListViewItem
            Dim docexists As Boolean = False
            ' lastfetched and highestdocnum hold the number and version of the last document
            ' exported, and they set where a timed-out listing resumes. lowestdocnum drives the
            ' descending paging of the children endpoint, where 0 means no document has been seen
            ' yet.
            Dim lastfetched As Integer = 0
            Dim highestdocnum As Integer = 0
            Dim lowestdocnum As Integer = 0
            ' True after a version-level restart. A short batch then no longer ends paging; only
            ' an empty batch does, and that switches back to document-number paging.
            Dim usepagemode As Boolean = False
            Dim retrycount As Integer = 0
            Dim retryreason As String = ""
            Dim reportrow As Integer = 0

            ' The counters are ByRef, so they are cleared here to report only this folder's
            ' results.
            exporteddocs = 0
            faileddocs = 0
            duplicatedocs = 0

            ' The documents endpoint is used whenever the folder-endpoint option is off.
            ' Search-type folders also take this branch even when the option is on, because they
            ' have no children listing to page.
            If rbExportUsingFolderEndpoint.Checked = False Or (rbExportUsingFolderEndpoint.Checked = True And (foldertype = "search" Or foldertype = "searchfolder")) Then

                WriteLog(bolLog, "Exporting from folder using documents endpoint and cursor - " & folderid)

                If foldertype = "search" Or foldertype = "searchfolder" Then
                    Call ExportSearchFolder(db, folderid, location, exporteddocs, faileddocs, duplicatedocs, totaldocsinfolder)
                    Console.WriteLine("done")
                Else
                    ' With db "L", folderid "F" and doclimitexport 100 this gives
                    ' "/libraries/L/documents?paging_mode=standard_cursor&sort_order=asc&include_subtree=false&limit=100&container_id=F",
                    ' in ascending order so that highestdocnum grows as documents export.
                    reslist.Add("/libraries/" & db & "/documents?" & "paging_mode=standard_cursor&sort_order=asc&include_subtree=false&limit=" & doclimitexport.ToString & "&container_id=" & folderid)
                End If

                Dim doccount As Integer = 0

                For Each url In reslist
                    'first request has folder id and version
                    urlnext = url
                    more = True
                    nextcursor = ""

                    ' Paging continues until a batch marks the end, an error stops it, or the user
                    ' clears bolProcessing.
                    While more And bolProcessing

                        If bolLicensedExport = True Or bolLicensedExportPro = True Then
                            'next cursor not null, use as cursor
                            If nextcursor <> "" Then
                                If chkDebug.Checked Then WriteLog(True, "DEBUG: cursor=" & nextcursor)
                                url = urlnext & "&cursor=" & nextcursor
                            End If
                        Else
                            lvItem = lvProgress.Items.Add("No export license: Only 10 documents per folder can be export")
                            lvItem.EnsureVisible()
                            lvItem.ForeColor = Color.DarkOrange
                            url = "/libraries/" & db & "/documents?" & "sort_order=asc&include_subtree=false&total=true&limit=" & doclimitexport.ToString & "&container_id=" & folderid
                        End If

                        ' The email and document filters and the version filter go onto the URL
                        ' for every request, after the cursor.
                        If chkEmails.Checked = False Then url += "&exclude_emails=true"
                        If chkDocs.Checked = False And chkEmails.Checked = True Then url += "&email_only=true"
                        If chkLatestVersionsOnly.Checked = False Then
                            url = url & "&latest=false"
                        End If
                        ' RestCall returns Nothing on failure and fills LastRestError. restaborted
                        ' receives the abort flag for this call.
                        Dim results As Object = RestCall(url, "GET", restaborted, "", 1, True, "ExportDocs")
                        ' A failed listing is reported in the progress list, the log and the
                        ' exception list. Each Select branch ends paging for this folder, so a 403
                        ' or 429 skips the rest of the folder and the caller moves on.
                        If results Is Nothing AndAlso LastRestError.HasError Then
                            lvItem = lvProgress.Items.Add("Failed to retrieve documents for folder " & CStr(folderid) & " (HTTP " & CStr(LastRestError.StatusCode) & "): " & LastRestError.Message)
                            lvItem.ForeColor = Color.Red
                            lvItem.EnsureVisible()
                            WriteLog(bolLog, "ERROR: RestCall failed in " & LastRestError.CallerName & ": " & CStr(LastRestError.StatusCode) & " for " & LastRestError.Endpoint & " : " & LastRestError.Message)
                            WriteException("ExportDocs: could not list documents for folder " & CStr(folderid) & " (HTTP " & CStr(LastRestError.StatusCode) & ")")

                            Select Case LastRestError.StatusCode
                                Case 403
                                    more = False
                                Case 429
                                    more = False ' exit folder, record not exported, and move to next folder
                                Case Else
                                    more = False
                            End Select
                        End If

                        'need to restart export if it fails, have to look at what the dcument_number is up to to know where to restart

                        If results Is Nothing Then
                            If LastRestError.Message.ToLower = "the operation has timed out" Then
                                lvItem = lvProgress.Items.Add(String.Format("Restarting export from document number > {0}v{1}", highestdocnum, lastfetched))
                                lvItem.ForeColor = Color.Red
                                lvItem.EnsureVisible()
                                WriteLog(bolLog, String.Format("Restarting export from document number > {0}v{1}", highestdocnum, lastfetched))
                                ' If only latest versions are exported, resuming by document
                                ' number is enough. For example, with highestdocnum 500 the URL
                                ' gains "&document_number=>500".
                                If chkLatestVersionsOnly.Checked Then
                                    usepagemode = False
                                    urlpage = ""
                                    urlnext = String.Format("{0}&document_number=>{1}", urlnext, highestdocnum)
                                Else
                                    usepagemode = True
                                    urlpage = urlnext
                                    urlnext = String.Format("{0}&document_number={1}&document_version=>{2}", urlnext, highestdocnum, lastfetched)
                                End If
                                url = urlnext
                                ' The old cursor belongs to the failed query, so it is dropped and
                                ' the restart URL is used alone.
                                nextcursor = ""
                                more = True
                            Else
                                ' A Nothing result that is not a timeout ends the folder. A user
                                ' abort also stops the whole run.
                                more = False
                                If bolAborted Then
                                    bolProcessing = False
                                    Exit Sub
                                End If
                            End If
                        Else

                            'get the cursor if it exists
                            Try
                                ' Licensed responses carry a cursor for the next page. Any error
                                ' while reading it is swallowed, which leaves nextcursor at its
                                ' previous value.
                                If bolLicensedExport = True Or bolLicensedExportPro = True Then
                                    If results.containskey("cursor") Then nextcursor = results("cursor")
                                    If chkDebug.Checked Then WriteLog(True, "DEBUG: Next Cursor=" & nextcursor)
                                Else
                                    more = False
                                    If chkDebug.Checked Then WriteLog(True, "DEBUG: No Cursor")
                                End If
                            Catch ex As Exception
                            End Try

                            ' From here on, results is the array of document objects under
                            ' data.results, accessed late-bound.
                            results = results("data")("results")


                            If chkDebug.Checked Then WriteLog(True, "DEBUG: Documents found this batch=" & results.length.ToString)

                            If results.length > 0 Then
                                'iterate returned docs
                                Try
                                    'Reached the end of documents for this call
                                    If results.length < doclimitexport Then
                                        If usepagemode = False Then
                                            more = False
                                        End If
                                    End If
                                Catch ex As Exception
                                    more = False
                                End Try

                                For Each doc As Object In results
                                    Try

                                        doccount = doccount + 1
                                        WriteLog(True, "Exporting Doc=" + doc("id"))

                                        ' docsuccess means keep trying and is passed to ExportDoc.
                                        ' The branches below clear it on a duplicate or on the
                                        ' final failure. retrycount runs from 0 to 9, which gives
                                        ' at most ten attempts before the document counts as
                                        ' failed.
                                        docsuccess = True
                                        retryreason = ""
                                        retrycount = 0
                                        docexists = False
                                        While docsuccess
                                            If retrycount > 0 Then
                                                lvItem = lvProgress.Items.Add(doc("id") + " ...Retrying export (" + retrycount.ToString + ")")
                                                lvItem.EnsureVisible()
                                                lvItem.ForeColor = Color.DarkOrange
                                                WriteLog(bolLog, doc("id") + " ...Retrying export (" + retrycount.ToString + ")")
                                                WriteException(doc("id") + " ...Retrying export (" + retrycount.ToString + ")", Nothing, Color.DarkOrange)
                                            End If
                                            retryreason = ""
                                            ' An empty workspace root path is passed here. The
                                            ' children branch passes wsrootpath instead.
                                            If ExportDoc(doc, location, docexists, docsuccess, retryreason, "") = True Then
                                                ' Only successful exports move the restart position,
                                                ' so a timeout resumes after the last document
                                                ' actually written.
                                                highestdocnum = doc("document_number")
                                                lastfetched = doc("version")
                                                bolDocSuccess = True
                                                exporteddocs = exporteddocs + 1
                                                ' Both shared size totals grow here. The children
                                                ' branch adds only to totalsize.
                                                totalsize += doc("size")
                                                workspacesize += doc("size")
                                                reportrow = reportrow + 1
                                                WriteDocReportRow(doc, retryreason, reportrow)

                                            Else
                                                'Failed but dont count as failed if its a duplicate
                                                If docexists = True Then
                                                    duplicatedocs = duplicatedocs + 1
                                                    docsuccess = False
                                                    bolDocSuccess = True
                                                Else
                                                    If retrycount < 9 Then
                                                        retrycount += 1
                                                    Else
                                                        faileddocs += 1
                                                        docsuccess = False
                                                        bolDocSuccess = False
                                                    End If
                                                End If
                                            End If

                                            ' DoEvents lets the form handle a stop request, which
                                            ' clears bolProcessing. Exit For then leaves the whole
                                            ' batch loop, not just the retry loop.
                                            Application.DoEvents()
                                            If bolProcessing = False Then Exit For
                                        End While

                                        ' Every branch that ends the retry loop sets
                                        ' bolDocSuccess, so it reflects this document's final
                                        ' outcome.
                                        If bolDocSuccess = False Then
                                            lvItem = lvProgress.Items.Add("Export failed for document: " + doc("id"))
                                            lvItem.EnsureVisible()
                                            lvItem.ForeColor = Color.Red
                                            WriteLog(bolLog, "ERROR: Export failed for document: " + doc("id"))
                                            WriteException("ERROR: Export failed for document: " + doc("id"))
                                        End If

                                    Catch ex As Exception
                                        ' The line number is the text after the first ":line " in
                                        ' the stack trace. If no such marker exists, IndexOf
                                        ' returns -1 and the substring starts at index 5.
                                        Dim st As New StackTrace(ex, True)
                                        Dim line As String = st.ToString().Substring(st.ToString().IndexOf(":line ") + 6)
                                        line = line.Replace(vbCrLf, "")
                                        WriteLog(bolLog, "ERROR: in ExportDocs, doc loop : Line number " & line & " : " & ex.Message)

                                        ' The failing document's fields are dumped to the console
                                        ' to help diagnose it. The next document in the batch is
                                        ' still processed.
                                        For Each kvp As String In doc.Keys
                                            Console.WriteLine(String.Format("{0}: {1}", kvp, doc(kvp)))
                                        Next
                                        WriteException("ERROR: in ExportDocs, doc loop: Line number " & line & " : " & ex.Message)
                                    End Try
                                Next

                            Else
                                'no results
                                If usepagemode Then
                                    usepagemode = False
                                    urlnext = String.Format("{0}&document_number=>{1}", urlpage, highestdocnum)
                                    url = urlnext
                                    more = True
                                    nextcursor = ""
                                    usepagemode = False
                                Else
                                    ' An empty batch in normal mode means the folder is finished.
                                    more = False
                                End If
                            End If

                        End If

                    End While

                Next

            Else
                Dim docs As Object = Nothing
                Dim latestdocs As Object = Nothing
                ' shortcutcount lets the Do loop stop when a batch holds only shortcuts, since
                ' such a batch would not move lowestdocnum.
                Dim shortcutcount As Integer
                Dim totaldocs As Integer = 0

                ' The children endpoint is paged downward. The first request has no bound, and
                ' each later one asks for document_number below the smallest number seen so far;
                ' for example, a batch of numbers 120 to 101 leads to "document_number=<101". The
                ' loop ends on an empty batch, a stop, an all-shortcut batch, or after one pass
                ' when unlicensed.
                Do
                    If bolLicensedExport = True Or bolLicensedExportPro = True Then
                        If lowestdocnum = 0 Then
                            url = String.Format("/libraries/{0}/folders/{1}/children?limit={2}&total=true&include_folders=false&exclude_shortcuts=true&group_by_conversation=false", db, folderid, doclimitexport.ToString)
                        Else
                            url = String.Format("/libraries/{0}/folders/{1}/children?document_number=<{2}&limit={3}&total=true&include_folders=false&exclude_shortcuts=true&group_by_conversation=false", db, folderid, lowestdocnum.ToString, doclimitexport.ToString)
                        End If
                        If chkEmails.Checked = False Then url += "&exclude_emails=true"
                        If chkDocs.Checked = False And chkEmails.Checked = True Then url += "&email_only=true"
                    Else
                        ' Without a license the same unbounded first page is requested, and the
                        ' licence term of the Loop Until condition ends the loop after it.
                        lvItem = lvProgress.Items.Add("No export license: Only 10 documents per folder can be export")
                        lvItem.EnsureVisible()
                        lvItem.ForeColor = Color.DarkOrange
                        url = "/libraries/" & db & "/folders/" & folderid & "/children?limit=" & doclimitexport.ToString & "&total=true&include_folders=false&exclude_shortcuts=true&group_by_conversation=false"
                        If chkEmails.Checked = False Then url += "&exclude_emails=true"
                        If chkDocs.Checked = False And chkEmails.Checked = True Then url += "&email_only=true"
                    End If

                    url += "&latest=true"
                    ' Here bolAborted itself receives the abort flag, and it is checked straight
                    ' after the call.
                    docs = RestCall(url, "GET", bolAborted, "", 1, False, "ExportDocs")

                    If bolAborted Then
                        bolProcessing = False
                        Exit Sub
                    End If
                    ' A Nothing result is only logged in debug mode. No counters change.
                    If docs Is Nothing Then
                        If chkDebug.Checked Then WriteLog(True, "DEBUG: documents object returned as nothing from REST call")

                    Else
                        docs = docs("data")
                        If chkDebug.Checked Then WriteLog(True, "DEBUG: Documents found this batch=" & docs.length.ToString)

                        If docs.length > 0 Then
                            shortcutcount = 0
                            For Each doc As Object In docs
                                Try
                                    ' The wstype comparison is subject to Option Compare Text.
                                    ' Shortcuts are counted but neither exported nor used for
                                    ' paging bounds.
                                    If doc("wstype") = "document_shortcut" Then
                                        shortcutcount = shortcutcount + 1
                                    Else
                                        'calculate the highest doc_num
                                        If doc("document_number") > highestdocnum Then highestdocnum = doc("document_number")
                                        'calculate the lowest doc_num
                                        If lowestdocnum = 0 Then
                                            lowestdocnum = doc("document_number")
                                        Else
                                            If doc("document_number") < lowestdocnum Then
                                                lowestdocnum = doc("document_number")
                                            End If
                                        End If
                                        totaldocs = totaldocs + 1

                                        ' A document is exported directly when only latest
                                        ' versions are wanted or when it is version 1 and so has
                                        ' no earlier versions. Otherwise every version is listed
                                        ' and exported; for example, a version 3 document leads to
                                        ' a query on its document_number with latest=false.
                                        If chkLatestVersionsOnly.Checked = True Or doc("version") = 1 Then

                                            If chkDebug.Checked Then WriteLog(True, "DEBUG: Exporting Doc=" + doc("id"))

                                            docsuccess = True
                                            retrycount = 0
                                            While docsuccess
                                                If retrycount > 0 Then
                                                    lvItem = lvProgress.Items.Add("Error exporting " + doc("id") + "...Retrying export (" + retrycount.ToString + ")")
                                                    lvItem.EnsureVisible()
                                                    lvItem.ForeColor = Color.DarkOrange
                                                    WriteLog(bolLog, "Error exporting " + doc("id") + "...Retrying export (" + retrycount.ToString + ")")
                                                    WriteException("Error exporting " + doc("id") + "...Retrying export (" + retrycount.ToString + ")")
                                                End If

                                                retryreason = ""
                                                ' This retry loop follows the same rules as the
                                                ' cursor branch: up to ten attempts, duplicates
                                                ' counted apart, and docsuccess cleared to end it.
                                                If ExportDoc(doc, location, docexists, docsuccess, retryreason, wsrootpath) = True Then
                                                    bolDocSuccess = True
                                                    exporteddocs = exporteddocs + 1
                                                    totalsize += doc("size")
                                                    reportrow = reportrow + 1
                                                    WriteDocReportRow(doc, retryreason, reportrow)

                                                Else
                                                    'Failed but dont count as failed if its a duplicate
                                                    If docexists = True Then
                                                        docsuccess = False
                                                        duplicatedocs = duplicatedocs + 1
                                                        bolDocSuccess = True
                                                    Else
                                                        If retrycount < 9 Then
                                                            retrycount += 1
                                                        Else
                                                            faileddocs += 1
                                                            docsuccess = False
                                                            bolDocSuccess = False
                                                        End If
                                                    End If
                                                End If
                                            End While
                                            If bolDocSuccess = False Then
                                                lvItem = lvProgress.Items.Add("Export failed for document: " + doc("id"))
                                                lvItem.EnsureVisible()
                                                lvItem.ForeColor = Color.Red
                                                WriteLog(bolLog, "ERROR: Export failed for document: " + doc("id"))
                                                WriteException("ERROR: Export failed for document: " + doc("id"))
                                            End If
                                        Else
                                            'Get every version of the document
                                            url = "/libraries/" & db & "/folders/" & folderid & "/children?document_number=" & doc("document_number").ToString & "&latest=false&limit=" & doclimitexport.ToString & "&total=true&include_folders=false&group_by_conversation=false"
                                            If chkEmails.Checked = False Then url += "&exclude_emails=true"
                                            If chkDocs.Checked = False And chkEmails.Checked = True Then url += "&email_only=true"

                                            ' This call uses the same abort handling as the page
                                            ' request. An abort ends the whole method without
                                            ' writing the report's closing tag.
                                            latestdocs = RestCall(url, "GET", bolAborted, "", 1, False, "ExportDocs")

                                            If bolAborted Then
                                                bolProcessing = False
                                                Exit Sub
                                            End If

                                            If Not latestdocs Is Nothing Then
                                                latestdocs = latestdocs("data")
                                                If latestdocs.length > 0 Then
                                                    ' Each returned version is exported on its own, with
                                                    ' its own retry loop and counters. The messages
                                                    ' still show the latest document's id.
                                                    For Each latestdoc As Object In latestdocs

                                                        If chkDebug.Checked Then WriteLog(True, "DEBUG: Exporting Doc=" + doc("id"))

                                                        docsuccess = True
                                                        retrycount = 0
                                                        While docsuccess
                                                            If retrycount > 0 Then
                                                                lvItem = lvProgress.Items.Add("Error exporting " + doc("id") + "...Retrying export (" + retrycount.ToString + ")")
                                                                lvItem.EnsureVisible()
                                                                lvItem.ForeColor = Color.DarkOrange
                                                                WriteLog(bolLog, "Error exporting " + doc("id") + "...Retrying export (" + retrycount.ToString + ")")
                                                                WriteException("Error exporting " + doc("id") + "...Retrying export (" + retrycount.ToString + ")")
                                                            End If
                                                            retryreason = ""
                                                            If ExportDoc(latestdoc, location, docexists, docsuccess, retryreason, wsrootpath) = True Then
                                                                bolDocSuccess = True
                                                                exporteddocs = exporteddocs + 1
                                                                totalsize += latestdoc("size")
                                                                reportrow = reportrow + 1
                                                                WriteDocReportRow(latestdoc, retryreason, reportrow)

                                                            Else
                                                                'Failed but dont count as failed if its a duplicate
                                                                If docexists = True Then
                                                                    docsuccess = False
                                                                    duplicatedocs = duplicatedocs + 1
                                                                    bolDocSuccess = True
                                                                Else
                                                                    If retrycount < 9 Then
                                                                        retrycount += 1
                                                                    Else
                                                                        faileddocs += 1
                                                                        docsuccess = False
                                                                        bolDocSuccess = False
                                                                    End If
                                                                End If
                                                            End If
                                                        End While
                                                        If bolDocSuccess = False Then
                                                            lvItem = lvProgress.Items.Add("Export failed for document: " + doc("id"))
                                                            lvItem.EnsureVisible()
                                                            lvItem.ForeColor = Color.Red
                                                            WriteLog(bolLog, "ERROR: Export failed for document: " + doc("id"))
                                                            WriteException("ERROR: Export failed for document: " + doc("id"))
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' A stop request ends the batch. The Loop Until condition then
                                    ' ends paging too.
                                    If bolProcessing = False Then Exit For
                                Catch ex As Exception
                                    ' Errors on one document are logged with the source line, and
                                    ' the document's fields are printed. The loop then carries on
                                    ' with the next document.
                                    Dim errline As String = GetErrorLine(ex)
                                    WriteLog(bolLog, "ERROR: in ExportDocs, doc loop 2: Line number " & errline & " : " & ex.Message)
                                    For Each kvp As String In doc.Keys
                                        Console.WriteLine(String.Format("{0}: {1}", kvp, doc(kvp)))
                                    Next
                                    WriteException("ERROR: in ExportDocs, doc loop 2: Line number " & errline & " : " & ex.Message)
                                End Try
                            Next
                        Else
                            If chkDebug.Checked Then WriteLog(True, "DEBUG: Documents.Length=0")
                        End If
                    End If

                Loop Until docs.length = 0 Or bolProcessing = False Or shortcutcount = docs.length Or (bolLicensedExport = False And bolLicensedExportPro = False)
            End If

            ' Write end-of-folder if we wrote a document row
            If reportrow > 0 Then
                ' The closing tag is written only when at least one document row was written, so
                ' folders with no rows get no closing tag. The workspace report gets the same tag
                ' when that option is on and a workspace file is set.
                WriteReportRow(reportfilename, AllowedLevelValues.Value4, "</OL>", "", "", "")
                If chkWorkspaceReports.Checked And reportWSfilename <> "" Then
                    WriteReportRow(reportWSfilename, AllowedLevelValues.Value4, "</OL>", "", "", "")
                End If
            End If

        Catch ex As Exception
            ' Errors outside the per-document loops end the folder's export here. They are
            ' recorded in both the log and the exception list.
            Dim errline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportDocs: Line number " & errline & " : " & ex.Message)
            WriteException("ERROR: in ExportDocs: Line number " & errline & " : " & ex.Message)
        End Try
    End Sub


End Class
