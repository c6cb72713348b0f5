Option Compare Text
Option Strict Off
Imports System.IO
Imports iwto
Imports System.Net
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports iw931.work
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web.Script.Serialization
Imports System.Web
Imports System.Net.Http
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Export"

    Private Sub OldExportDocs(ByVal db As String, ByVal folderid As String, ByVal location As String, ByRef exporteddocs As Integer, ByRef faileddocs As Integer, ByRef duplicatedocs As Integer, ByRef totaldocsinfolder As Integer, ByVal foldertype As String, ByVal wsrootpath As String)
        Dim docs As Object
        Dim doc As Object
        Dim url As String

        Dim revisiondoc As Object
        Dim revdoc As Object

        Dim listrevisions As New List(Of String)
        Dim docpath As String = ""
        Dim exportdoc As Boolean = True
        Dim newlocation As String = ""
        Dim li As ListViewItem
        Dim li_retry As ListViewItem = Nothing   'item used to indicate to user that a retry attempt is taking place
        Dim duplicatedoc As Boolean = False
        Dim lastcreatedate As Integer = 0 'highest document number seen so far in the folder
        Dim lastdocno As Integer = 0  'last doc number - used to track location in multiple calls to get the full set of documents in folder
        Dim errortext As String
        Dim firstcallindex As Integer = 0   'number of shortcuts returned in the current batch
        Dim exportdocready As Boolean = True  'flag to indicate that the doc is ready to be exported
        Dim exportdocsuccess As Boolean '  flag to indicate whether a doc has been successfully exported
        Dim exportretry_count As Integer = 0 'export attempt counter
        ' The counter starts at 0 and failure is recorded once it reaches 9, so a document gets 10
        ' attempts in total: the first try plus 9 retries, logged as retry 1 to 9.
        Dim exportretry_max As Integer = 9
        Dim response As Object
        Dim folder_path As String = ""  'string variable used to hold temp string value

        Try

            'reset counters
            exporteddocs = 0
            ' exporteddocs, faileddocs and duplicatedocs start at zero for each folder;
            ' totaldocsinfolder is not reset here.
            faileddocs = 0
            duplicatedocs = 0

            ' Searches always take the documents endpoint path, even when the folder endpoint
            ' option is selected, because they are handed to ExportSearchFolder there. Option
            ' Compare Text makes these string tests case-insensitive.
            If rbExportUsingFolderEndpoint.Checked = False Or (rbExportUsingFolderEndpoint.Checked = True And (foldertype = "search" Or foldertype = "searchfolder")) Then
                'Use documents aspx call to get contents of a folder ..by default
                ' Export multiple documents for each call using a cursor to track movement through large folders in multiple documents calls
                ' cursor is tracked by using the last doc number. Subsequent calls start from the document after the last docno.

                'get documents in folder
                'get docs in batches until reach end of folder
                WriteLog(bolLog, "Exporting from folder using documents endpoint and cursor - " & folderid)

                'Exporting from a search is a special case due to the requirement to pass the search object into the documents call.
                If foldertype = "search" Or foldertype = "searchfolder" Then
                    ' Searches do not use the cursor loop below; the counters are handed to
                    ' ExportSearchFolder instead.
                    ExportSearchFolder(db, folderid, location, exporteddocs, faileddocs, duplicatedocs, totaldocsinfolder)
                    Console.WriteLine("done")
                Else
                    ' Exporting a normal folder using getfolders endpoint and documents collection
                    Dim docsfoundcount As Integer = 0
                    Do
                        'fix for ws changed date sorting when using doc no as cursor
                        If (bolLicensedExport = True Or bolLicensedExportPro = True) Then
                            ' A lastdocno of zero marks the first call, so the cursor filter is
                            ' left out; every later call adds it.
                            If lastdocno = 0 Then
                                'first call
                                url = String.Format("/libraries/{0}/documents?total=true&include_subtree=false&limit={1}&container_id={2}", db, doclimitexport.ToString, folderid)
                            Else
                                'for subsequent calls that are part of the cursor process use filter of document number less than the last document processed in the last call
                                url = String.Format("/libraries/{0}/documents?&total=true&include_subtree=false&limit={1}&container_id={2}&document_number=<{3}", db, doclimitexport.ToString, folderid, lastdocno.ToString)
                            End If

                            ' Emails are excluded when their box is unchecked. email_only is added
                            ' only when documents are unchecked and emails are checked; with both
                            ' unchecked, only exclude_emails is sent.
                            If chkEmails.Checked = False Then
                                'if not exporting (or importing) emails .exclude emails
                                url = url & "&exclude_emails=true"
                            End If

                            If chkDocs.Checked = False And chkEmails.Checked = True Then
                                'only exporting emails
                                url = url & "&email_only=true"
                            End If
                        Else
                            'no export licence only get max 10 docs
                            li = lvProgress.Items.Add("No export license: Only 10 documents per folder can be export")
                            ' This message is added on every pass, but without a license the loop
                            ' makes only one pass, so it appears once per folder.
                            li.EnsureVisible()
                            li.ForeColor = Color.DarkOrange
                            ' Without a license this is one request in ascending sort order with
                            ' no cursor. The loop exits after this batch however many documents
                            ' remain.
                            url = "/libraries/" & db & "/documents?sort_order=asc&include_subtree=false&total=true&limit=" & doclimitexport.ToString & "&container_id=" & folderid
                            If chkEmails.Checked = False Then
                                'if not exporting (or importing) emails .exclude emails
                                url = url & "&exclude_emails=true"
                            End If

                            If chkDocs.Checked = False And chkEmails.Checked = True Then
                                'only exporting emails
                                url = url & "&email_only=true"
                            End If
                        End If
                        'only get latest version
                        url = url & "&latest=true"
                        ' The abort flag is checked after every REST call. Leaving here skips the
                        ' end-of-loop checks, but the ByRef counters already hold the counts
                        ' reached so far.
                        docs = RestCall(url, "GET", bolAborted, "", 1, False, "OldExportDocs")
                        If bolAborted = True Then
                            bolProcessing = False
                            Exit Sub
                        End If
                        If docs Is Nothing Then
                            'error with REST call
                            If chkDebug.Checked = True Then
                                'log this error if debugging 
                                WriteLog(True, "DEBUG: documents object returned as nothing from REST call")
                            End If
                        Else
                            ' The documents endpoint wraps the list in "data", and the batch is
                            ' then read from its "results".
                            docs = docs("data")
                            If chkDebug.Checked = True Then
                                WriteLog(True, "DEBUG: Documents found this batch=" & docs("results").length.ToString)
                            End If
                            'Get details of each document in result and add to listview
                            If docs("results").length > 0 Then
                                'for each doc in results, get the document properties and download to location defined in slocation.text
                                firstcallindex = 0 'init
                                For Each doc In docs("results")
                                    ' The Try covers one document, so an error there is logged and
                                    ' the loop moves on to the next document. The cursor is
                                    ' updated before the export, so a document that throws while
                                    ' exporting still moves the cursor past it.
                                    Try
                                        ' Shortcuts are counted but not exported and do not move
                                        ' the cursor. Option Compare Text makes this match
                                        ' case-insensitive.
                                        If doc("wstype") = "document_shortcut" Then
                                            'skip shortcuts
                                            'firstcallindex tracks the number of shortcuts so that we can tell if no docs but only shortcuts are in the batch
                                            'this helps prevent premature end of folder flagging when only shortcuts returned after the end 
                                            ' end of documents while using the cursor
                                            firstcallindex = firstcallindex + 1

                                        Else
                                            'keep track of highest document number seen so far in folder
                                            If doc("document_number") > lastcreatedate Then
                                                lastcreatedate = doc("document_number")
                                            End If
                                            'keep track of lowest document number seen so far in folder for cursor control
                                            'cursor used to control the movement through large numbers of docs or in large numbers of calls , in processing the folder in manageable chunks 
                                            If lastdocno = 0 Then
                                                ' lastdocno holds the lowest document number seen so
                                                ' far and is the cursor for the next call. For
                                                ' example, if a batch of 500 holds numbers 701 to
                                                ' 1200, lastdocno ends at 701 and the next request
                                                ' asks for document_number=<701, so each page moves
                                                ' strictly downward and a document is not fetched
                                                ' twice.
                                                lastdocno = doc("document_number")
                                            Else
                                                If doc("document_number") < lastdocno Then
                                                    ' Keeps the minimum over the whole batch, so the
                                                    ' cursor is right whatever order the results come
                                                    ' back in.
                                                    lastdocno = doc("document_number")
                                                End If
                                            End If
                                            docsfoundcount = docsfoundcount + 1
                                            'export the document when only latest versions are required
                                            '   or this is the first version
                                            If chkLatestVersionsOnly.Checked = True Or doc("version") = 1 Then
                                                If chkDebug.Checked = True Then
                                                    WriteLog(True, "DEBUG: Exporting Doc=" + doc("id"))
                                                End If
                                                'set up doc full path and add to listview

                                                exportdocready = True
                                                ' The counter is reset for every document, so each
                                                ' one gets its own full set of attempts.
                                                exportretry_count = 0
                                                ' The loop only stops when exportdocready is False.
                                                ' Every branch below that ends the attempts clears
                                                ' it; otherwise the counter rises and ExportDoc is
                                                ' called again.
                                                Do While exportdocready = True
                                                    'keep retrying until doc is successfully exported or the retry limit is reached
                                                    If exportretry_count > 0 Then
                                                        'indicate that an export retry is taking place
                                                        li = lvProgress.Items.Add("Error exporting " + doc("id") + "...Retrying export (" + exportretry_count.ToString + ")")
                                                        li.EnsureVisible()
                                                        li.ForeColor = Color.DarkOrange
                                                        WriteLog(bolLog, "Error exporting " + doc("id") + "...Retrying export (" + exportretry_count.ToString + ")")
                                                        WriteException("Error exporting " + doc("id") + "...Retrying export (" + exportretry_count.ToString + ")")
                                                    End If

                                                    If Me.ExportDoc(doc, location, duplicatedoc, exportdocready, "", "") Then
                                                        exportdocsuccess = True
                                                        exporteddocs = exporteddocs + 1
                                                        ' totalsize is not reset in this method, so it keeps
                                                        ' growing across every call.
                                                        totalsize = totalsize + doc("size")

                                                    Else
                                                        ' reset exportdocready flag
                                                        ' this was a failure but the exportdocready is set to false by the export doc as its a workflow failure
                                                        ' don't want to retry
                                                        If duplicatedoc = True Then
                                                            exportdocready = False   'don't retry with a duplicate document 
                                                            ' A duplicate is counted apart and marked as a
                                                            ' success, so it gets no failure message and is
                                                            ' added to neither faileddocs nor exporteddocs.
                                                            duplicatedocs = duplicatedocs + 1
                                                            exportdocsuccess = True
                                                        Else
                                                            ' Failure is recorded only once the limit is hit.
                                                            ' Until then the loop simply goes round again, and
                                                            ' this loop adds no wait between attempts.
                                                            If exportretry_count >= exportretry_max Then
                                                                'max retries reached
                                                                'indicate that export failed
                                                                faileddocs = faileddocs + 1
                                                                exportdocready = False
                                                                exportdocsuccess = False
                                                            Else
                                                                exportretry_count = exportretry_count + 1
                                                            End If
                                                        End If
                                                    End If
                                                Loop
                                                ' One failure entry per document, written only after
                                                ' the attempts have ended.
                                                If exportdocsuccess = False Then
                                                    'indicate that export failed
                                                    li = lvProgress.Items.Add("Export failed for document: " + doc("id"))
                                                    li.EnsureVisible()
                                                    li.ForeColor = Color.Red
                                                    WriteLog(bolLog, "ERROR: Export failed for document: " + doc("id"))
                                                    WriteException("ERROR: Export failed for document: " + doc("id"))
                                                End If
                                            Else
                                                'Find the doc revisions with url=location      /libraries/{DB}/folders/{folderid}/children?document_number={docnumber}&latest=false
                                                'get doc revisions
                                                url = "/libraries/" & db & "/folders/" & folderid & "/children?document_number=" & doc("document_number").ToString & "&latest=false&limit=" & doclimitexport.ToString & "&total=true&include_folders=false"

                                                If chkEmails.Checked = False Then
                                                    'if not exporting (or importing) emails .exclude emails
                                                    url = url & "&exclude_emails=true"
                                                End If

                                                If chkDocs.Checked = False And chkEmails.Checked = True Then
                                                    'only exporting emails
                                                    url = url & "&email_only=true"
                                                End If

                                                ' Aborting while fetching versions leaves the whole
                                                ' method, not just this document.
                                                revisiondoc = RestCall(url, "GET", bolAborted, "", 1, False, "OldExportDocs")
                                                If bolAborted = True Then
                                                    bolProcessing = False
                                                    Exit Sub
                                                End If
                                                If revisiondoc Is Nothing Then
                                                    'error with REST call

                                                Else
                                                    revisiondoc = revisiondoc("data")
                                                    If chkDebug.Checked = True Then
                                                        WriteLog(True, "DEBUG: Documents found this batch=" & revisiondoc.length.ToString)
                                                    End If
                                                    'Get details of each document in result and add to listview
                                                    If revisiondoc.length > 0 Then
                                                        'for each doc in results, get the document properties and download to location defined in slocation.text
                                                        For Each revdoc In revisiondoc
                                                            If chkDebug.Checked = True Then
                                                                WriteLog(True, "DEBUG: Exporting Doc=" + doc("id"))
                                                            End If
                                                            'set up doc full path and add to listview

                                                            exportdocready = True
                                                            exportretry_count = 0
                                                            ' Same retry rules as for a single document: 10
                                                            ' attempts, and duplicates end the loop at once.
                                                            Do While exportdocready = True
                                                                'keep retrying until doc is successfully exported or the retry limit is reached
                                                                If exportretry_count > 0 Then
                                                                    'indicate that an export retry is taking place
                                                                    li = lvProgress.Items.Add("Error exporting " + doc("id") + "...Retrying export (" + exportretry_count.ToString + ")")
                                                                    li.EnsureVisible()
                                                                    li.ForeColor = Color.DarkOrange
                                                                    WriteLog(bolLog, "Error exporting " + doc("id") + "...Retrying export (" + exportretry_count.ToString + ")")
                                                                    WriteException("Error exporting " + doc("id") + "...Retrying export (" + exportretry_count.ToString + ")")
                                                                End If

                                                                ' Each version is exported as its own item with its
                                                                ' own retries and counts, so a document with three
                                                                ' versions can add three to exporteddocs.
                                                                If Me.ExportDoc(revdoc, location, duplicatedoc, exportdocready, "", "") Then
                                                                    exportdocsuccess = True
                                                                    exporteddocs = exporteddocs + 1
                                                                    totalsize = totalsize + revdoc("size")

                                                                Else
                                                                    ' reset exportdocready flag
                                                                    ' this was a failure but the exportdocready is set to false by the export doc as its a workflow failure
                                                                    ' don't want to retry
                                                                    If duplicatedoc = True Then
                                                                        exportdocready = False   'don't retry with a duplicate document 
                                                                        duplicatedocs = duplicatedocs + 1
                                                                        exportdocsuccess = True
                                                                    Else
                                                                        If exportretry_count >= exportretry_max Then
                                                                            'max retries reached
                                                                            'indicate that export failed
                                                                            faileddocs = faileddocs + 1
                                                                            exportdocready = False
                                                                            exportdocsuccess = False
                                                                        Else
                                                                            exportretry_count = exportretry_count + 1
                                                                        End If
                                                                    End If
                                                                End If
                                                            Loop
                                                            If exportdocsuccess = False Then
                                                                'indicate that export failed
                                                                li = lvProgress.Items.Add("Export failed for document: " + doc("id"))
                                                                li.EnsureVisible()
                                                                li.ForeColor = Color.Red
                                                                WriteLog(bolLog, "ERROR: Export failed for document: " + doc("id"))
                                                                WriteException("ERROR: Export failed for document: " + doc("id"))

                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' Checked after each document so an abort stops the batch
                                        ' at once; the test at the end of the loop then ends the
                                        ' folder.
                                        If bolProcessing = False Then Exit For
                                    Catch ex As Exception
                                        ' Only this document is skipped; the batch and the cursor
                                        ' loop carry on.
                                        errortext = GetErrorLine(ex)
                                        ' if just accessing an invalid Dictionary key , then skip the doc 
                                        WriteLog(bolLog, "ERROR: in ExportDocs, doc loop 2: Line number " & errortext & " : " & ex.Message)
                                        'enumerate directory to show keys
                                        For Each key As String In doc.Keys
                                            ' The key dump goes only to the console, not to the
                                            ' log.
                                            Console.WriteLine(String.Format("{0}: {1}", key, doc(key)))
                                        Next
                                        WriteException("ERROR: in ExportDocs, doc loop 2: Line number " & errortext & " : " & ex.Message)
                                    End Try
                                Next
                            Else
                                If chkDebug.Checked = True Then
                                    WriteLog(True, "DEBUG: Documents.Length=0")
                                End If
                            End If
                        End If

                        ' The loop ends on an empty batch, an abort, a batch made only of
                        ' shortcuts, or after the first batch when there is no export license. The
                        ' shortcut test matters because shortcuts never move lastdocno, so a batch
                        ' of only shortcuts would rebuild the same URL and fetch the same batch
                        ' forever.
                        If docs("results").length = 0 Or bolProcessing = False Or firstcallindex = docs("results").length Or (bolLicensedExport = False And bolLicensedExportPro = False) Then
                            'getting zero docs back means end of folder as cursor moves past last doc
                            'not processing means process aborted so exit
                            'getting only shortcuts back means end of folder
                            'without an export license only one batch is exported
                            Exit Do
                        End If
                    Loop
                End If

            Else
                'Get docs using folder_children api calL
                'Get docs in folder using folder children aspx
                'Use cursor to handle large folders 
                Dim docsfoundcount As Integer = 0
                Do
                    'fix for ws changed date sorting when using doc no as cursor
                    If (bolLicensedExport = True Or bolLicensedExportPro = True) Then
                        ' Same cursor scheme as the documents endpoint branch: the first call has
                        ' no filter, and later calls ask for numbers below lastdocno.
                        If lastdocno = 0 Then
                            'first call
                            url = "/libraries/" & db & "/folders/" & folderid & "/children?limit=" & doclimitexport.ToString & "&total=true&include_folders=false&exclude_shortcuts=true"
                        Else
                            ' exclude_shortcuts=true asks the server to leave shortcuts out of
                            ' this endpoint's results.
                            url = "/libraries/" & db & "/folders/" & folderid & "/children?document_number=<" & lastdocno.ToString & "&limit=" & doclimitexport.ToString & "&total=true&include_folders=false&exclude_shortcuts=true"
                        End If

                        If chkEmails.Checked = False Then
                            'if not exporting (or importing) emails .exclude emails
                            url = url & "&exclude_emails=true"
                        End If

                        If chkDocs.Checked = False And chkEmails.Checked = True Then
                            'only exporting emails
                            url = url & "&email_only=true"
                        End If
                    Else
                        'no export licence only get max 10 docs
                        li = lvProgress.Items.Add("No export license: Only 10 documents per folder can be export")
                        li.EnsureVisible()
                        li.ForeColor = Color.DarkOrange
                        url = "/libraries/" & db & "/folders/" & folderid & "/children?limit=" & doclimitexport.ToString & "&total=true&include_folders=false&exclude_shortcuts=true"

                        If chkEmails.Checked = False Then
                            'if not exporting (or importing) emails .exclude emails
                            url = url & "&exclude_emails=true"
                        End If

                        If chkDocs.Checked = False And chkEmails.Checked = True Then
                            'only exporting emails
                            url = url & "&email_only=true"
                        End If
                    End If
                    'only get latest version
                    url = url & "&latest=true"
                    ' As in the other branch, an abort during the call leaves the method before
                    ' the end-of-loop checks.
                    docs = RestCall(url, "GET", bolAborted, "", 1, False, "OldExportDocs")
                    If bolAborted = True Then
                        bolProcessing = False
                        Exit Sub
                    End If
                    If docs Is Nothing Then
                        'error with REST call
                        If chkDebug.Checked = True Then
                            'log this error if debugging 
                            WriteLog(True, "DEBUG: documents object returned as nothing from REST call")
                        End If
                    Else
                        docs = docs("results")
                        If chkDebug.Checked = True Then
                            WriteLog(True, "DEBUG: Documents found this batch=" & docs.length.ToString)
                        End If
                        'Get details of each document in result and add to listview
                        If docs.length > 0 Then
                            'for each doc in results, get the document properties and download to location defined in slocation.text
                            firstcallindex = 0 'init
                            For Each doc In docs
                                Try
                                    ' The request already asks to leave shortcuts out; this check
                                    ' still counts any that come back, so the all-shortcuts exit
                                    ' keeps working.
                                    If doc("wstype") = "document_shortcut" Then
                                        'skip shortcuts
                                        'firstcallindex tracks the number of shortcuts so that we can tell if no docs but only shortcuts are in the batch
                                        'this helps prevent premature end of folder flagging when only shortcuts returned after the end 
                                        ' end of documents while using the cursor
                                        firstcallindex = firstcallindex + 1

                                    Else
                                        'keep track of highest document number seen so far in folder
                                        If doc("document_number") > lastcreatedate Then
                                            lastcreatedate = doc("document_number")
                                        End If
                                        'keep track of lowest document number seen so far in folder for cursor control
                                        'cursor used to control the movement through large numbers of docs or in large numbers of calls , in processing the folder in manageable chunks 
                                        If lastdocno = 0 Then
                                            lastdocno = doc("document_number")
                                        Else
                                            If doc("document_number") < lastdocno Then
                                                lastdocno = doc("document_number")
                                            End If
                                        End If
                                        docsfoundcount = docsfoundcount + 1
                                        'export the document when only latest versions are required
                                        '   or this is the first version
                                        If chkLatestVersionsOnly.Checked = True Or doc("version") = 1 Then
                                            If chkDebug.Checked = True Then
                                                WriteLog(True, "DEBUG: Exporting Doc=" + doc("id"))
                                            End If
                                            'set up doc full path and add to listview

                                            exportdocready = True
                                            exportretry_count = 0
                                            ' 10 attempts per document, as in the documents
                                            ' endpoint branch.
                                            Do While exportdocready = True
                                                'keep retrying until doc is successfully exported or the retry limit is reached
                                                If exportretry_count > 0 Then
                                                    'indicate that an export retry is taking place
                                                    li = lvProgress.Items.Add("Error exporting " + doc("id") + "...Retrying export (" + exportretry_count.ToString + ")")
                                                    li.EnsureVisible()
                                                    li.ForeColor = Color.DarkOrange
                                                    WriteLog(bolLog, "Error exporting " + doc("id") + "...Retrying export (" + exportretry_count.ToString + ")")
                                                    WriteException("Error exporting " + doc("id") + "...Retrying export (" + exportretry_count.ToString + ")")
                                                End If

                                                If Me.ExportDoc(doc, location, duplicatedoc, exportdocready, "", "") Then
                                                    exportdocsuccess = True
                                                    exporteddocs = exporteddocs + 1
                                                    totalsize = totalsize + doc("size")

                                                Else
                                                    ' reset exportdocready flag
                                                    ' this was a failure but the exportdocready is set to false by the export doc as its a workflow failure
                                                    ' don't want to retry
                                                    If duplicatedoc = True Then
                                                        exportdocready = False   'don't retry with a duplicate document 
                                                        duplicatedocs = duplicatedocs + 1
                                                        exportdocsuccess = True
                                                    Else
                                                        If exportretry_count >= exportretry_max Then
                                                            'max retries reached
                                                            'indicate that export failed
                                                            faileddocs = faileddocs + 1
                                                            exportdocready = False
                                                            exportdocsuccess = False
                                                        Else
                                                            exportretry_count = exportretry_count + 1
                                                        End If
                                                    End If
                                                End If
                                            Loop
                                            If exportdocsuccess = False Then
                                                'indicate that export failed
                                                li = lvProgress.Items.Add("Export failed for document: " + doc("id"))
                                                li.EnsureVisible()
                                                li.ForeColor = Color.Red
                                                WriteLog(bolLog, "ERROR: Export failed for document: " + doc("id"))
                                                WriteException("ERROR: Export failed for document: " + doc("id"))
                                            End If
                                        Else
                                            'Find the doc revisions with url=location      /libraries/{DB}/folders/{folderid}/children?document_number={docnumber}&latest=false
                                            'get doc revisions
                                            url = "/libraries/" & db & "/folders/" & folderid & "/children?document_number=" & doc("document_number").ToString & "&latest=false&limit=" & doclimitexport.ToString & "&total=true&include_folders=false"

                                            If chkEmails.Checked = False Then
                                                'if not exporting (or importing) emails .exclude emails
                                                url = url & "&exclude_emails=true"
                                            End If

                                            If chkDocs.Checked = False And chkEmails.Checked = True Then
                                                'only exporting emails
                                                url = url & "&email_only=true"
                                            End If

                                            revisiondoc = RestCall(url, "GET", bolAborted, "", 1, False, "OldExportDocs")
                                            If bolAborted = True Then
                                                bolProcessing = False
                                                Exit Sub
                                            End If
                                            If revisiondoc Is Nothing Then
                                                'error with REST call

                                            Else
                                                revisiondoc = revisiondoc("data")
                                                If chkDebug.Checked = True Then
                                                    WriteLog(True, "DEBUG: Documents found this batch=" & docs.length.ToString)
                                                End If
                                                'Get details of each document in result and add to listview
                                                If revisiondoc.length > 0 Then
                                                    'for each doc in results, get the document properties and download to location defined in slocation.text
                                                    For Each revdoc In revisiondoc
                                                        If chkDebug.Checked = True Then
                                                            WriteLog(True, "DEBUG: Exporting Doc=" + doc("id"))
                                                        End If
                                                        'set up doc full path and add to listview

                                                        exportdocready = True
                                                        exportretry_count = 0
                                                        ' Each version gets its own retry loop and counts,
                                                        ' as in the other branch.
                                                        Do While exportdocready = True
                                                            'keep retrying until doc is successfully exported or the retry limit is reached
                                                            If exportretry_count > 0 Then
                                                                'indicate that an export retry is taking place
                                                                li = lvProgress.Items.Add("Error exporting " + doc("id") + "...Retrying export (" + exportretry_count.ToString + ")")
                                                                li.EnsureVisible()
                                                                li.ForeColor = Color.DarkOrange
                                                                WriteLog(bolLog, "Error exporting " + doc("id") + "...Retrying export (" + exportretry_count.ToString + ")")
                                                                WriteException("Error exporting " + doc("id") + "...Retrying export (" + exportretry_count.ToString + ")")
                                                            End If

                                                            If Me.ExportDoc(revdoc, location, duplicatedoc, exportdocready, "", "") Then
                                                                exportdocsuccess = True
                                                                exporteddocs = exporteddocs + 1
                                                                totalsize = totalsize + revdoc("size")

                                                            Else
                                                                ' reset exportdocready flag
                                                                ' this was a failure but the exportdocready is set to false by the export doc as its a workflow failure
                                                                ' don't want to retry
                                                                If duplicatedoc = True Then
                                                                    exportdocready = False   'don't retry with a duplicate document 
                                                                    duplicatedocs = duplicatedocs + 1
                                                                    exportdocsuccess = True
                                                                Else
                                                                    If exportretry_count >= exportretry_max Then
                                                                        'max retries reached
                                                                        'indicate that export failed
                                                                        faileddocs = faileddocs + 1
                                                                        exportdocready = False
                                                                        exportdocsuccess = False
                                                                    Else
                                                                        exportretry_count = exportretry_count + 1
                                                                    End If
                                                                End If
                                                            End If
                                                        Loop
                                                        If exportdocsuccess = False Then
                                                            'indicate that export failed
                                                            li = lvProgress.Items.Add("Export failed for document: " + doc("id"))
                                                            li.EnsureVisible()
                                                            li.ForeColor = Color.Red
                                                            WriteLog(bolLog, "ERROR: Export failed for document: " + doc("id"))
                                                            WriteException("ERROR: Export failed for document: " + doc("id"))

                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                    End If
                                    If bolProcessing = False Then Exit For
                                Catch ex As Exception
                                    errortext = GetErrorLine(ex)
                                    ' if just accessing an invalid Dictionary key , then skip the doc 
                                    WriteLog(bolLog, "ERROR: in ExportDocs, doc loop 2: Line number " & errortext & " : " & ex.Message)
                                    'enumerate directory to show keys
                                    For Each key As String In doc.Keys
                                        Console.WriteLine(String.Format("{0}: {1}", key, doc(key)))
                                    Next
                                    WriteException("ERROR: in ExportDocs, doc loop 2: Line number " & errortext & " : " & ex.Message)
                                End Try
                            Next
                        Else
                            If chkDebug.Checked = True Then
                                WriteLog(True, "DEBUG: Documents.Length=0")
                            End If
                        End If
                    End If

                    ' Same exit rules as the documents endpoint branch: an empty batch, an abort,
                    ' only shortcuts, or no export license.
                    If docs.length = 0 Or bolProcessing = False Or firstcallindex = docs.length Or (bolLicensedExport = False And bolLicensedExportPro = False) Then
                        'getting zero docs back means end of folder as cursor moves past last doc
                        'not processing means process aborted so exit
                        'getting only shortcuts back means end of folder
                        'without an export license only one batch is exported
                        Exit Do
                    End If
                Loop
            End If

        Catch ex As Exception
            ' Any error outside the per-document Try ends the export of this folder; the counters
            ' keep the values they had reached.
            errortext = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportDocs: Line number " & errortext & " : " & ex.Message)
            WriteException("ERROR: in ExportDocs: Line number " & errortext & " : " & ex.Message)
        End Try


    End Sub

#End Region

End Class
