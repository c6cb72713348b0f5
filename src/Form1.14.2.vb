Option Compare Text
#Disable Warning IDE1006 ' Naming Styles
#Disable Warning BC42020 ' Late Binding
#Disable Warning BC42016 ' Conversion
#Disable Warning BC42322 ' Runtime Errors
#Disable Warning BC42353 ' Function not all paths return value

Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Exports the documents of one folder to location and returns the exported, failed and
    ''' duplicate counts through ByRef arguments. Progress goes to lvProgress and the log.
    ''' </summary>
    Private Sub OldExportDocs(db As String, folderid As String, location As String, ByRef exporteddocs As Integer, ByRef faileddocs As Integer, ByRef duplicatedocs As Integer, ByRef totaldocsinfolder As Integer, foldertype As String, wsrootpath As String)
        ' docs first holds the parsed response of each listing call. It is then narrowed to its
        ' data node on the documents path, or to its results array on the folder path. The Until
        ' test at the end of each loop reads it in that narrowed form. Values are late bound, so
        ' keys such as "results" and "document_number" are looked up at run time.
        Dim docs As Object
        Dim doc As Object
        ' newdocs holds the version list of a document with more than one version. newdoc is each
        ' entry in that list, and it is passed to ExportDoc in place of the listed entry.
        Dim newdocs As Object
        Dim newdoc As Object
        ' resturl is rebuilt at the top of every pass and is also reused for the version requests,
        ' so no listing URL carries over from one pass to the next.
        Dim resturl As String
        Dim reportpath As New List(Of String)
        Dim exportoverrideloc As String = ""
        Dim disallowduplicatefilenames As Boolean = True
        Dim dataString As String = ""
        ' litem is the progress line added most recently. Each one is scrolled into view and
        ' coloured orange for warnings or red for failures.
        Dim litem As ListViewItem
        Dim item As ListViewItem = Nothing
        Dim duplicateerror As Boolean = False
        ' doccursor tracks the largest document number seen across all pages of this folder. It is
        ' updated by the mirror image of the test used for docnumbercursor.
        Dim doccursor As Integer = 0
        ' docnumbercursor is the paging key. It stays zero until the first non-shortcut entry,
        ' then holds the smallest document number seen, and every later request asks only for
        ' numbers below it.
        Dim docnumbercursor As Integer = 0
        ' current_doc counts the shortcut entries on the current page only. It is reset at the
        ' start of each non-empty page and compared with the page length in the Until test.
        Dim current_doc As Integer
        ' count is the running number of non-shortcut entries handled across all pages of this
        ' folder.
        Dim count As Integer = 0
        ' doexportretry and tretryexportcount drive the retry loop for each document. They are set
        ' again before each document or version is exported. doexportretry is also handed to
        ' ExportDoc.
        Dim doexportretry As Boolean = True
        Dim tretryexportcount As Integer = 0
        ' exportsuccess carries the outcome of the last retry loop to the red error line that
        ' follows it.
        Dim exportsuccess As Boolean
        Dim wsdupfolderpath As String = ""

        ' Only these three counters are reset; totaldocsinfolder is left as the caller passed it.
        ' Because they are ByRef, the caller sees the counts reached so far even after an abort or
        ' an exception.
        exporteddocs = 0
        faileddocs = 0
        duplicatedocs = 0

        ' This outer Try covers URL building, the REST calls and both paging loops. Errors on a
        ' single entry are caught further in and do not reach it.
        Try
            ' The documents endpoint is used unless the folder endpoint option is chosen and the
            ' folder is not a search folder. Search folders always go this way. With Option
            ' Compare Text, foldertype is matched without regard to case.
            If rbExportUsingFolderEndpoint.Checked = False Or (rbExportUsingFolderEndpoint.Checked = True And (foldertype = "search" Or foldertype = "searchfolder")) Then
                WriteLog(bolLog, "Exporting from folder using documents endpoint and cursor - " & folderid)
                ' Search folders are recognised by foldertype alone, so the folder endpoint option
                ' has no effect on how they are exported.
                If foldertype = "search" Or foldertype = "searchfolder" Then
                    ' Search folders are exported as a whole by ExportSearchFolder. It is the only
                    ' path here that receives totaldocsinfolder.
                    ExportSearchFolder(db, folderid, location, exporteddocs, faileddocs, duplicatedocs, totaldocsinfolder)
                    ' After ExportSearchFolder returns, the counters hold whatever it set through
                    ' the ByRef arguments, and no paging is done here.
                    Console.WriteLine("done")
                Else
                    count = 0
                    ' Each pass builds one page request, exports that page's entries and then runs
                    ' the Until test. docnumbercursor carries over from one pass to the next.
                    Do
                        ' Either license flag turns on paging by document number. With neither
                        ' flag set, only one page is fetched.
                        If bolLicensedExport = True Or bolLicensedExportPro = True Then
                            ' A cursor of zero means the first page. Later pages only ask for
                            ' numbers below the smallest one already seen.
                            If docnumbercursor = 0 Then
                                resturl = String.Format("/libraries/{0}/documents?total=true&include_subtree=false&limit={1}&container_id={2}", db, doclimitexport.ToString, folderid)
                            Else
                                ' Apart from the cursor filter, this query matches the first-page
                                ' query. Each pass can therefore only return documents numbered
                                ' below every one already handled.
                                resturl = String.Format("/libraries/{0}/documents?&total=true&include_subtree=false&limit={1}&container_id={2}&document_number=<{3}", db, doclimitexport.ToString, folderid, docnumbercursor.ToString)
                            End If
                            ' Filter rules: emails unchecked adds exclude_emails, and documents
                            ' unchecked with emails checked adds email_only. With both unchecked
                            ' only exclude_emails is sent.
                            If chkEmails.Checked = False Then
                                resturl = resturl & "&exclude_emails=true"
                            End If
                            If chkDocs.Checked = False And chkEmails.Checked = True Then
                                resturl = resturl & "&email_only=true"
                            End If
                        Else
                            ' This warning is added once per folder, because the unlicensed path
                            ' runs for one page only.
                            litem = lvProgress.Items.Add("No export license: Only 10 documents per folder can be export")
                            litem.EnsureVisible()
                            litem.ForeColor = Color.DarkOrange
                            ' Without a license there is no cursor and the list is sorted
                            ' ascending. The Until condition ends the loop after this single page,
                            ' so only the first doclimitexport documents in the folder are
                            ' exported.
                            resturl = "/libraries/" & db & "/documents?sort_order=asc&include_subtree=false&total=true&limit=" & doclimitexport.ToString & "&container_id=" & folderid
                            ' The unlicensed URL applies the same email and document filters as
                            ' the licensed one.
                            If chkEmails.Checked = False Then
                                resturl = resturl & "&exclude_emails=true"
                            End If
                            If chkDocs.Checked = False And chkEmails.Checked = True Then
                                resturl = resturl & "&email_only=true"
                            End If
                        End If
                        ' Every listing request ends with latest=true, so each page holds one
                        ' entry per document. The version fetch below sends latest=false.
                        resturl = resturl & "&latest=true"
                        ' RestCall receives Not bolAborted as its third argument and the method
                        ' name as a caller tag. Its result is late bound and may be Nothing.
                        docs = RestCall(resturl, "GET", Not bolAborted, "", 1, False, "OldExportDocs")
                        ' An abort during the call clears bolProcessing and leaves at once. The
                        ' counters keep the values reached so far.
                        If bolAborted = True Then
                            bolProcessing = False
                            Exit Sub
                        End If
                        ' A Nothing response exports nothing on this pass. Only a debug line is
                        ' written, and only when debug is on.
                        If docs Is Nothing Then
                            If chkDebug.Checked = True Then
                                WriteLog(True, "DEBUG: documents object returned as nothing from REST call")

                            End If
                        Else
                            ' The documents endpoint nests the page under data.results.
                            docs = docs("data")
                            If chkDebug.Checked = True Then
                                WriteLog(True, "DEBUG: Documents found this batch=" & docs("results").length.ToString)
                            End If
                            ' An empty page skips the For, and the Until test then sees a length
                            ' of zero and stops paging.
                            If docs("results").length > 0 Then
                                ' Resetting here makes the shortcut count compare against this
                                ' page only, not against all pages so far.
                                current_doc = 0
                                For Each doc In docs("results")
                                    Try
                                        ' Shortcuts are not exported and do not move either
                                        ' cursor. They are only counted, for the all-shortcuts
                                        ' stop test.
                                        If doc("wstype") = "document_shortcut" Then
                                            current_doc = current_doc + 1
                                        Else
                                            ' Cursors are updated before the export is tried. A
                                            ' document that fails or throws still moves paging
                                            ' forward and is not requested again.
                                            If doc("document_number") > doccursor Then
                                                doccursor = doc("document_number")
                                            End If
                                            ' docnumbercursor keeps the smallest document number
                                            ' seen so far, whatever the order within the page.
                                            ' Example: a page with 500, 480 and 470 leaves it at
                                            ' 470, so the next request asks for
                                            ' document_number=<470. A number equal to the cursor
                                            ' is never fetched again.
                                            If docnumbercursor = 0 Then
                                                docnumbercursor = doc("document_number")
                                            Else
                                                If doc("document_number") < docnumbercursor Then
                                                    docnumbercursor = doc("document_number")
                                                End If
                                            End If
                                            count = count + 1


                                            ' With latest versions only, or when the document has
                                            ' a single version, the listed entry is exported
                                            ' directly. Otherwise every version is fetched and
                                            ' exported below.
                                            If chkLatestVersionsOnly.Checked = True Or doc("version") = 1 Then
                                                If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Exporting Doc=" + doc("id"))
                                                ' Both retry variables are reset before each
                                                ' document, so the retry count of the previous
                                                ' document never carries over.
                                                doexportretry = True
                                                tretryexportcount = 0
                                                ' This allows ten attempts in all. The first runs at
                                                ' tretryexportcount 0 with no warning. Failures at 0
                                                ' to 8 raise the count to 1 to 9 and show a warning
                                                ' before each retry. A failure at 9 counts the
                                                ' document as failed.
                                                Do While doexportretry = True

                                                    If tretryexportcount > 0 Then
                                                        litem = lvProgress.Items.Add("Error exporting " + doc("id") + "...Retrying export (" + tretryexportcount.ToString + ")")
                                                        litem.EnsureVisible()
                                                        litem.ForeColor = Color.DarkOrange
                                                        WriteLog(bolLog, "Error exporting " + doc("id") + "...Retrying export (" + tretryexportcount.ToString + ")")
                                                        WriteException("Error exporting " + doc("id") + "...Retrying export (" + tretryexportcount.ToString + ")", Nothing, Nothing)
                                                    End If
                                                    ' The success branch never clears doexportretry. The
                                                    ' loop ends after a success only if ExportDoc
                                                    ' changes it.
                                                    If ExportDoc(doc, location, duplicateerror, doexportretry, "", "") = True Then
                                                        exportsuccess = True
                                                        exporteddocs = exporteddocs + 1
                                                        ' totalsize grows by the listed size of each
                                                        ' exported document.
                                                        totalsize = totalsize + doc("size")
                                                    Else
                                                        ' A duplicate is never retried. It counts as a
                                                        ' duplicate, not a failure, and sets exportsuccess
                                                        ' so no red error line is added.
                                                        If duplicateerror = True Then
                                                            doexportretry = False
                                                            duplicatedocs = duplicatedocs + 1
                                                            exportsuccess = True

                                                        Else
                                                            ' retry to export the document if not able to export now
                                                            If tretryexportcount >= 9 Then
                                                                ' faileddocs rises once per document, not once per
                                                                ' failed attempt.
                                                                faileddocs = faileddocs + 1
                                                                doexportretry = False
                                                                exportsuccess = False
                                                            Else
                                                                tretryexportcount = tretryexportcount + 1
                                                            End If

                                                        End If


                                                    End If

                                                Loop
                                                ' exportsuccess is False only when all ten attempts
                                                ' failed without a duplicate.
                                                If exportsuccess = False Then
                                                    litem = lvProgress.Items.Add("Export failed for document: " + doc("id"))
                                                    litem.EnsureVisible()
                                                    litem.ForeColor = Color.Red
                                                    WriteLog(bolLog, "ERROR: Export failed for document: " + doc("id"))
                                                    WriteException("ERROR: Export failed for document: " + doc("id"), Nothing, Nothing)
                                                End If
                                            Else
                                                ' This asks for the children of this folder with
                                                ' this exact document number and latest=false. Each
                                                ' entry returned is exported on its own, with its
                                                ' own retry loop.
                                                resturl = "/libraries/" & db & "/folders/" & folderid & "/children?document_number=" & doc("document_number").ToString & "&latest=false&limit=" & doclimitexport.ToString & "&total=true&include_folders=false"
                                                If chkEmails.Checked = False Then
                                                    resturl = resturl & "&exclude_emails=true"
                                                End If
                                                If chkDocs.Checked = False And chkEmails.Checked = True Then
                                                    resturl = resturl & "&email_only=true"
                                                End If
                                                ' Only one request is made for the versions, with no
                                                ' cursor, so at most doclimitexport versions are
                                                ' fetched and exported.
                                                newdocs = RestCall(resturl, "GET", Not bolAborted, "", 1, False, "OldExportDocs")
                                                ' An abort during the version call leaves the method
                                                ' the same way as an abort during the listing call:
                                                ' bolProcessing is cleared and the counters keep
                                                ' their values.
                                                If bolAborted = True Then
                                                    bolProcessing = False
                                                    Exit Sub
                                                End If
                                                If newdocs IsNot Nothing Then
                                                    ' The version entries sit directly in the data node
                                                    ' and are iterated as a list. The listing on this
                                                    ' path keeps its entries under data.results instead.
                                                    newdocs = newdocs("data")
                                                    If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Documents found this batch=" & docs.length.ToString)
                                                    If newdocs.length > 0 Then
                                                        ' Each version gets its own retry counter and its
                                                        ' own outcome. A failure on one version does not
                                                        ' stop the others, and each success counts once in
                                                        ' exporteddocs.
                                                        For Each newdoc In newdocs
                                                            If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Exporting Doc=" + doc("id"))
                                                            doexportretry = True
                                                            tretryexportcount = 0
                                                            Do While doexportretry = True

                                                                If tretryexportcount > 0 Then
                                                                    litem = lvProgress.Items.Add("Error exporting " + doc("id") + "...Retrying export (" + tretryexportcount.ToString + ")")
                                                                    litem.EnsureVisible()
                                                                    litem.ForeColor = Color.DarkOrange
                                                                    WriteLog(bolLog, "Error exporting " + doc("id") + "...Retrying export (" + tretryexportcount.ToString + ")")
                                                                    WriteException("Error exporting " + doc("id") + "...Retrying export (" + tretryexportcount.ToString + ")", Nothing, Nothing)
                                                                End If
                                                                ' The version entry, not the listed entry, is passed
                                                                ' to ExportDoc, so ExportDoc works from that
                                                                ' version's record.
                                                                If ExportDoc(newdoc, location, duplicateerror, doexportretry, "", "") = True Then
                                                                    exportsuccess = True
                                                                    exporteddocs = exporteddocs + 1
                                                                    totalsize = totalsize + doc("size")
                                                                Else
                                                                    If duplicateerror = True Then
                                                                        doexportretry = False
                                                                        duplicatedocs = duplicatedocs + 1
                                                                        exportsuccess = True
                                                                    Else
                                                                        ' retry to export the document if not able to export now
                                                                        If tretryexportcount >= 9 Then
                                                                            faileddocs = faileddocs + 1
                                                                            doexportretry = False
                                                                            exportsuccess = False
                                                                        Else
                                                                            tretryexportcount = tretryexportcount + 1
                                                                        End If

                                                                    End If


                                                                End If

                                                            Loop
                                                            ' Each version that fails all ten attempts adds its
                                                            ' own red line, so one document can produce several.
                                                            If exportsuccess = False Then
                                                                litem = lvProgress.Items.Add("Export failed for document: " + doc("id"))
                                                                litem.EnsureVisible()
                                                                litem.ForeColor = Color.Red
                                                                WriteLog(bolLog, "ERROR: Export failed for document: " + doc("id"))
                                                                WriteException("ERROR: Export failed for document: " + doc("id"), Nothing, Nothing)
                                                            End If
                                                        Next
                                                    End If

                                                End If
                                            End If
                                            ' This is checked after each non-shortcut entry.
                                            ' Leaving the For makes the Until condition see
                                            ' bolProcessing cleared and stop paging.
                                            If bolProcessing = False Then
                                                Exit For
                                            End If
                                        End If

                                    Catch ex As Exception
                                        ' The catch is per document, so one bad record or failed
                                        ' call is logged and the loop goes on with the next entry
                                        ' in the page. The record's keys and values are written to
                                        ' the console to help find the bad field.
                                        Dim line As String = GetErrorLine(ex)
                                        WriteLog(bolLog, "ERROR: in ExportDocs, doc loop 2: Line number " & line & " : " & ex.Message)
                                        For Each key As String In doc.Keys
                                            Console.WriteLine($"{key}: {doc(key)}")
                                        Next
                                        WriteException("ERROR: in ExportDocs, doc loop 2: Line number " & line & " : " & ex.Message, Nothing, Nothing)
                                    End Try

                                Next

                            Else
                                ' The Until test then stops the loop, because the results length
                                ' is zero.
                                If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Documents.Length=0")

                            End If
                        End If
                    Loop Until (docs("results").length = 0 Or bolProcessing = False Or current_doc = docs("results").length Or (bolLicensedExport = False And bolLicensedExportPro = False))
                End If
            Else
                ' This folder path lists the folder's children directly. It pages with the same
                ' docnumbercursor scheme as the documents path and shares its counters and retry
                ' rules.
                count = 0
                Do
                    ' As on the documents path, either license flag turns on cursor paging.
                    If bolLicensedExport = True Or bolLicensedExportPro = True Then
                        If docnumbercursor = 0 Then
                            ' exclude_shortcuts is sent on this endpoint, but the shortcut test
                            ' below is still applied to each entry.
                            resturl = "/libraries/" & db & "/folders/" & folderid & "/children?limit=" & doclimitexport.ToString & "&total=true&include_folders=false&exclude_shortcuts=true"
                        Else
                            ' Later pages add document_number=< followed by the cursor, so each
                            ' request only returns documents below the smallest number already
                            ' handled.
                            resturl = "/libraries/" & db & "/folders/" & folderid & "/children?document_number=<" & docnumbercursor.ToString & "&limit=" & doclimitexport.ToString & "&total=true&include_folders=false&exclude_shortcuts=true"
                        End If
                        If chkEmails.Checked = False Then
                            resturl = resturl & "&exclude_emails=true"
                        End If
                        If chkDocs.Checked = False And chkEmails.Checked = True Then
                            resturl = resturl & "&email_only=true"
                        End If
                    Else
                        ' This warning is added once per call, because the unlicensed pass ends
                        ' the loop after one page.
                        litem = lvProgress.Items.Add("No export license: Only 10 documents per folder can be export")
                        litem.EnsureVisible()
                        litem.ForeColor = Color.DarkOrange
                        ' Unlike the unlicensed documents URL, this one sends no sort_order.
                        resturl = "/libraries/" & db & "/folders/" & folderid & "/children?limit=" & doclimitexport.ToString & "&total=true&include_folders=false&exclude_shortcuts=true"
                        If chkEmails.Checked = False Then
                            resturl = resturl & "&exclude_emails=true"
                        End If
                        If chkDocs.Checked = False And chkEmails.Checked = True Then
                            resturl = resturl & "&email_only=true"
                        End If
                    End If
                    ' latest=true is added on both license paths, just as on the documents path.
                    resturl = resturl & "&latest=true"
                    docs = RestCall(resturl, "GET", Not bolAborted, "", 1, False, "OldExportDocs")
                    ' Abort handling matches the documents path: bolProcessing is cleared and the
                    ' method returns with the counts reached so far.
                    If bolAborted = True Then
                        bolProcessing = False
                        Exit Sub
                    End If
                    ' A Nothing response does nothing on this pass apart from the optional debug
                    ' line.
                    If docs Is Nothing Then
                        If chkDebug.Checked = True Then
                            WriteLog(True, "DEBUG: documents object returned as nothing from REST call")

                        End If
                    Else
                        ' The folder children endpoint returns results at the top level. The
                        ' documents endpoint above nests them under data.
                        docs = docs("results")
                        If chkDebug.Checked = True Then
                            WriteLog(True, "DEBUG: Documents found this batch=" & docs.length.ToString)
                        End If
                        ' An empty page skips the For, and the Until test then ends paging on the
                        ' zero length.
                        If docs.length > 0 Then
                            current_doc = 0
                            For Each doc In docs
                                Try
                                    ' A shortcut moves neither cursor. A page made only of
                                    ' shortcuts is therefore caught by the current_doc test in the
                                    ' Until condition.
                                    If doc("wstype") = "document_shortcut" Then
                                        current_doc = current_doc + 1
                                    Else
                                        ' Cursors move before the export is attempted, so a
                                        ' document whose export throws is not requested again on a
                                        ' later page.
                                        If doc("document_number") > doccursor Then
                                            doccursor = doc("document_number")
                                        End If
                                        ' The first non-shortcut entry seeds the cursor, and after
                                        ' that only a smaller number replaces it. Example: entries
                                        ' 900, 905 and 880 leave it at 880.
                                        If docnumbercursor = 0 Then
                                            docnumbercursor = doc("document_number")
                                        Else
                                            If doc("document_number") < docnumbercursor Then
                                                docnumbercursor = doc("document_number")
                                            End If
                                        End If
                                        count = count + 1

                                        ' Example: with latest-only off, an entry whose version is
                                        ' 3 takes the Else branch and its versions are fetched. An
                                        ' entry whose version is 1 is exported here.
                                        If chkLatestVersionsOnly.Checked = True Or doc("version") = 1 Then
                                            If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Exporting Doc=" + doc("id"))
                                            doexportretry = True
                                            tretryexportcount = 0
                                            ' The loop ends on a duplicate, after the tenth failed
                                            ' attempt, or whenever doexportretry is cleared.
                                            ' ExportDoc receives that flag and can clear it.
                                            Do While doexportretry = True

                                                ' The first attempt runs with no warning. Each retry
                                                ' adds an orange progress line, a log line and an
                                                ' exception record showing its retry number.
                                                If tretryexportcount > 0 Then
                                                    litem = lvProgress.Items.Add("Error exporting " + doc("id") + "...Retrying export (" + tretryexportcount.ToString + ")")
                                                    litem.EnsureVisible()
                                                    litem.ForeColor = Color.DarkOrange
                                                    WriteLog(bolLog, "Error exporting " + doc("id") + "...Retrying export (" + tretryexportcount.ToString + ")")
                                                    WriteException("Error exporting " + doc("id") + "...Retrying export (" + tretryexportcount.ToString + ")", Nothing, Nothing)
                                                End If
                                                If ExportDoc(doc, location, duplicateerror, doexportretry, "", "") = True Then

                                                    exportsuccess = True
                                                    exporteddocs = exporteddocs + 1
                                                    totalsize = totalsize + doc("size")
                                                Else
                                                    ' A duplicate stops retrying at once and is counted
                                                    ' in duplicatedocs, not in faileddocs.
                                                    If duplicateerror = True Then
                                                        doexportretry = False
                                                        duplicatedocs = duplicatedocs + 1
                                                        exportsuccess = True
                                                    Else
                                                        ' retry to export the document if not able to export now
                                                        If tretryexportcount >= 9 Then
                                                            faileddocs = faileddocs + 1
                                                            doexportretry = False
                                                            exportsuccess = False
                                                        Else
                                                            tretryexportcount = tretryexportcount + 1
                                                        End If

                                                    End If

                                                End If

                                            Loop
                                            ' Only a document that used up all its retries without
                                            ' a duplicate gets the red line and the error records.
                                            If exportsuccess = False Then
                                                litem = lvProgress.Items.Add("Export failed for document: " + doc("id"))
                                                litem.EnsureVisible()
                                                litem.ForeColor = Color.Red
                                                WriteLog(bolLog, "ERROR: Export failed for document: " + doc("id"))
                                                WriteException("ERROR: Export failed for document: " + doc("id"), Nothing, Nothing)
                                            End If
                                        Else
                                            ' A document with more than one version is fetched
                                            ' again from this folder's children with latest=false,
                                            ' filtered by its document number.
                                            resturl = "/libraries/" & db & "/folders/" & folderid & "/children?document_number=" & doc("document_number").ToString & "&latest=false&limit=" & doclimitexport.ToString & "&total=true&include_folders=false"
                                            If chkEmails.Checked = False Then
                                                resturl = resturl & "&exclude_emails=true"
                                            End If
                                            If chkDocs.Checked = False And chkEmails.Checked = True Then
                                                resturl = resturl & "&email_only=true"
                                            End If
                                            ' One request with no cursor is made, so at most
                                            ' doclimitexport versions are returned and exported.
                                            newdocs = RestCall(resturl, "GET", Not bolAborted, "", 1, False, "OldExportDocs")
                                            If bolAborted = True Then
                                                bolProcessing = False
                                                Exit Sub
                                            End If
                                            If newdocs IsNot Nothing Then
                                                ' Versions are read from the data node, whereas the
                                                ' listing on this path is read from results.
                                                newdocs = newdocs("data")
                                                If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Documents found this batch=" & docs.length.ToString)
                                                If newdocs.length > 0 Then
                                                    ' Each version is exported with its own retry loop
                                                    ' and is counted separately in exporteddocs,
                                                    ' duplicatedocs or faileddocs.
                                                    For Each newdoc In newdocs
                                                        If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Exporting Doc=" + doc("id"))
                                                        doexportretry = True
                                                        tretryexportcount = 0
                                                        Do While doexportretry = True

                                                            If tretryexportcount > 0 Then
                                                                litem = lvProgress.Items.Add("Error exporting " + doc("id") + "...Retrying export (" + tretryexportcount.ToString + ")")
                                                                litem.EnsureVisible()
                                                                litem.ForeColor = Color.DarkOrange
                                                                WriteLog(bolLog, "Error exporting " + doc("id") + "...Retrying export (" + tretryexportcount.ToString + ")")
                                                                WriteException("Error exporting " + doc("id") + "...Retrying export (" + tretryexportcount.ToString + ")", Nothing, Nothing)
                                                            End If
                                                            If ExportDoc(newdoc, location, duplicateerror, doexportretry, "", "") = True Then
                                                                exportsuccess = True
                                                                exporteddocs = exporteddocs + 1
                                                                totalsize = totalsize + doc("size")
                                                            Else
                                                                If duplicateerror = True Then
                                                                    doexportretry = False
                                                                    duplicatedocs = duplicatedocs + 1
                                                                    exportsuccess = True
                                                                Else
                                                                    ' retry to export the document if not able to export now
                                                                    If tretryexportcount >= 9 Then
                                                                        faileddocs = faileddocs + 1
                                                                        doexportretry = False
                                                                        exportsuccess = False
                                                                    Else
                                                                        tretryexportcount = tretryexportcount + 1
                                                                    End If

                                                                End If


                                                            End If

                                                        Loop
                                                        If exportsuccess = False Then
                                                            litem = lvProgress.Items.Add("Export failed for document: " + doc("id"))
                                                            litem.EnsureVisible()
                                                            litem.ForeColor = Color.Red
                                                            WriteLog(bolLog, "ERROR: Export failed for document: " + doc("id"))
                                                            WriteException("ERROR: Export failed for document: " + doc("id"), Nothing, Nothing)
                                                        End If
                                                    Next
                                                End If

                                            End If
                                        End If
                                        ' bolProcessing is checked after each non-shortcut entry.
                                        ' Once it is False the For ends, and the Until test stops
                                        ' paging as well.
                                        If bolProcessing = False Then
                                            Exit For
                                        End If
                                    End If

                                Catch ex As Exception
                                    ' A failing entry is logged with the line of the error and its
                                    ' fields are printed to the console. The For then moves on to
                                    ' the next entry on the page.
                                    Dim line As String = GetErrorLine(ex)
                                    WriteLog(bolLog, "ERROR: in ExportDocs, doc loop 2: Line number " & line & " : " & ex.Message)
                                    For Each key As String In doc.Keys
                                        Console.WriteLine($"{key}: {doc(key)}")
                                    Next
                                    WriteException("ERROR: in ExportDocs, doc loop 2: Line number " & line & " : " & ex.Message, Nothing, Nothing)
                                End Try

                            Next

                        Else
                            If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Documents.Length=0")

                        End If
                    End If
                Loop Until (docs.length = 0 Or bolProcessing = False Or current_doc = docs.length Or (bolLicensedExport = False And bolLicensedExportPro = False))
            End If

        Catch ex As Exception
            ' An error outside the per-document catch ends the whole folder export. Only a log
            ' line and an exception record are written.
            Dim line As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportDocs: Line number " & line & " : " & ex.Message)
            WriteException("ERROR: in ExportDocs: Line number " & line & " : " & ex.Message, Nothing, Nothing)
        End Try

    End Sub

End Class
