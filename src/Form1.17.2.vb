' Downloads one document from the REST service and saves it either as a file on disk or as an
' entry in a zip archive, then records the export against the document's history. Control runs
' through a series of gates: the document-type checkboxes, a size-only mode, the ExportAllowed
' rights check, file-name resolution and an optional duplicate check, then the streamed download
' with progress reporting and optional MD5 hashing. After the download, the history record, file
' timestamps, email NRLs and attachments, and the metadata row each run in their own Try, so a
' failure there is logged but does not undo the export. The routine reads shared form state such
' as the checkboxes, customerendpoint, x_auth_token, IsZipExport, bolJustSize and exportedwsdocs.
' It reports back to the caller through its Boolean result and the ByRef flags bolRetry,
' bolIsDuplicate and strExportFile. Option Compare Text makes every = and Select Case string
' comparison in this file case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Web
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Windows.Forms.ListView
Imports System.Threading.Thread
Imports System.Security.AccessControl
Imports FileHelper
Imports SharpCompress
Imports SharpCompress.Archive
Imports SharpCompress.Common

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when the document was downloaded, or when bolJustSize makes this a sizing
    ''' pass. A document skipped by the type filter, an empty export name or a duplicate returns
    ''' False with bolRetry False, and the duplicate case also sets bolIsDuplicate True.
    ''' strExportFile is ByRef, so a name generated here flows back to the caller. bolIsDuplicate is
    ''' written only when the duplicate check actually runs; otherwise it keeps the caller's value.
    ''' </summary>
    Private Function ExportDoc(document As Object, location As String, ByRef bolIsDuplicate As Boolean, ByRef bolRetry As Boolean, Optional ByRef strExportFile As String = "", Optional ByVal wsrootpath As String = "") As Boolean

        Dim blnSuccess As Boolean
        Dim bolExport As Boolean = False
        Dim bolDebug As Boolean
        Dim Request As Net.HttpWebRequest
        Dim response As Net.HttpWebResponse
        Dim strDocType As String
        Dim strDocName As String = ""
        Dim strRestURL As String
        Dim responsestream As IO.Stream
        Dim webException As System.Net.WebException
        Dim NewExportItem As ListViewItem
        Dim errorLineNumber As String
        Dim strParent As String = ""
        Dim bolIsZip As Boolean
        Dim zipKey As String
        Dim strMD5 As String = ""
        Dim strMetadataMD5 As String = ""
        ' Evaluated once before any download, so the hash is computed only when a metadata row
        ' will be written and the MD5 column is selected; otherwise neither copy loop pays the
        ' hashing cost.
        Dim bolGetMD5 As Boolean = chkMetadata.Checked AndAlso IsMD5MetadataSelected()

        Try
            ' Cleared first so that only the failure paths below can raise it: the WebException
            ' handler and the outer Catch set it True, and a 403 or an ExportAllowed refusal set
            ' it back to False.
            bolRetry = False
            If chkDebug.Checked Then
                Dim DebugMsg As String = "DEBUG: Attempting export of document " + document("id")
                bolDebug = True
                WriteLog(bolDebug, DebugMsg)
            End If

            'Before we export a document, check if it is on the choose criteria
            'If it is then don't export it if the relevent choice is unchecked
            If document.containskey("wstype") Then ' Older docs don't have this, so export them anyway
                ' With Option Compare Text, a wstype of "Document" also matches. Any wstype other
                ' than document or email leaves bolExport False, so the document is silently
                ' skipped and the function returns False.
                If chkDocs.Checked And document("wstype") = "document" Then
                    bolExport = True
                End If

                If chkEmails.Checked And document("wstype") = "email" Then
                    bolExport = True
                End If
            Else
                ' If the destination only allows export of documents the we do not get the wstype, however we can
                ' assume it is a document as they can't be emails
                bolExport = True
            End If

            If bolExport Then
                ' The sizing pass goes through the same type filter as a real export but stops
                ' here and reports success, so no request is made and no file is written.
                If bolJustSize Then 'only interested in sizes and not exporting them
                    blnSuccess = True
                Else
                    ' When this is False, control jumps to the rights branch near the end, which
                    ' logs the refusal and turns retry off.
                    If ExportAllowed(document) Then
                        If document.containskey("name") Then strDocName = document("name") Else strDocName = ""

                        WriteLog(bolLog, "Exporting " & document("id") & " " & strDocName)
                        ' This list item is later greyed out for a duplicate and receives progress
                        ' updates through ProcessExportProgress during the download.
                        NewExportItem = lvProgress.Items.Add("Exporting " & document("id") & " " & strDocName)
                        NewExportItem.ForeColor = Color.Black
                        NewExportItem.EnsureVisible()

                        'If we are tracking orphaned nodes, set up an entry in the hash for the document we are about to export
                        If chkOrphaned.Checked And bolLicensedExportPro Then
                            ' The ID is recorded before the download is attempted, so it stays in
                            ' the list even if the download later fails. The Contains test keeps a
                            ' single entry per ID across retries.
                            If Not exportedwsdocs.Contains(document("id")) Then
                                exportedwsdocs.Add(document("id"))
                            End If
                        End If

                        ' Make sure no trailing \ so we don't escape trailing " when calling a command
                        If location.EndsWith("\") Then
                            ' Only one trailing backslash is removed, so "C:\Out\" becomes
                            ' "C:\Out". The trimmed value is also what ExportNRLs and
                            ' ExportAttachments receive later.
                            location = location.Substring(0, location.Length - 1)
                        End If
                        ' Decide on the export file name where not already specified, caller usually resolves name to cope with duplicates
                        If strExportFile = "" Then strExportFile = GetExportFilename(txtExportFilenameFormat.Text, document, location, wsrootpath, "")
                        If Not String.IsNullOrEmpty(strExportFile) Then
                            Dim Dir As String = Path.GetDirectoryName(strExportFile)
                            If Not IsZipExport Then
                                'Need to make destination directory when exporting normally. Zip files will create the directory by default when needed.
                                If Not String.IsNullOrEmpty(Dir) Then
                                    If Not Directory.Exists(Dir) Then Directory.CreateDirectory(Dir)
                                End If
                            End If

                            If chkIgnoreDuplicateExports.Checked Then
                                If IO.File.Exists(strExportFile) Then
                                    ' The file_edit_date value is passed for the last two date
                                    ' arguments. A duplicate ends this document here with a grey
                                    ' status line; a missing file or a non-duplicate falls through
                                    ' to the download.
                                    bolIsDuplicate = IsDuplicateExport(strExportFile, document("file_create_date"), document("file_edit_date"), document("file_edit_date"))
                                    If bolIsDuplicate Then
                                        WriteLog(bolLog, "Duplicate document Not exported :   " & strExportFile)
                                        NewExportItem.Text = "Duplicate document Not exported " & document("id") & " " & strDocName
                                        NewExportItem.ForeColor = Color.Gray
                                        NewExportItem.EnsureVisible()
                                        bolExport = False
                                    Else
                                        bolExport = True
                                    End If
                                Else bolExport = True
                                End If
                            End If

                            If bolExport Then
                                ' The token is refreshed before the request is built because its
                                ' current value is copied into the X-Auth-Token header below.
                                RefreshToken()
                                ' For a database value "LIB1" and id "123", this builds
                                ' "/libraries/LIB1/documents/123/download", which is appended to
                                ' customerendpoint.
                                strRestURL = "/libraries/" + document("database") + "/documents/" & document("id") & "/download"
                                Request = WebRequest.CreateHttp(customerendpoint + strRestURL)
                                ' The text box holds seconds and the request needs milliseconds,
                                ' so "30" becomes 30000 and "1.5" becomes 1500. Text that CDbl
                                ' cannot parse throws, and the outer Catch then reports failure
                                ' with retry on.
                                Request.Timeout = CInt(CDbl(txtTimeout.Text) * 1000)
                                Request.Method = "GET"
                                Request.Accept = "application/json"
                                Request.Headers.Item("X-Auth-Token") = x_auth_token
                                Try
                                    If chkDebug.Checked Then
                                        Dim DebugMsg As String = "DEBUG: Endpoint=" & customerendpoint + strRestURL
                                        bolDebug = True
                                        WriteLog(bolDebug, DebugMsg)
                                    End If
                                    ' GetResponse throws a WebException for error status codes,
                                    ' which is why the handler below reads the status from
                                    ' ex.Response rather than from a returned response.
                                    response = Request.GetResponse
                                Catch ex As System.Net.WebException
                                    'Write to the log if, for example, user doesn't have rights to access the document
                                    Dim errorMsg As String
                                    Dim webTrace As New System.Diagnostics.StackTrace(ex, True)
                                    Dim httpResponse As System.Net.HttpWebResponse = ex.Response
                                    blnSuccess = False
                                    bolExport = False
                                    ' Network and server failures are treated as retryable by
                                    ' default. A 403 turns retry off again below, because
                                    ' repeating the request would not change the user's rights.
                                    bolRetry = True

                                    WriteLog(bolLog, "ERROR: in ExportDoc: at line response=Request.GetResponse")
                                    If httpResponse IsNot Nothing Then
                                        WriteLog(bolLog, "ERROR: in ExportDoc: Error code = " & CInt(httpResponse.StatusCode).ToString & " " & httpResponse.StatusCode.ToString)
                                        If httpResponse.StatusCode = Net.HttpStatusCode.Forbidden Then
                                            WriteLog(bolLog, "ERROR: in ExportDoc: User has insufficient rights to export this document")
                                            bolRetry = False
                                        End If
                                    End If
                                    WriteLog(bolLog, "ERROR: Export attempt failed: " & document("id"))
                                    WriteLog(bolLog, "ERROR: Document size: " & document("size"))
                                    Dim NewExceptionItem As TreeNode = WriteException("Export attempt failed: " & document("id"), Nothing, Color.DarkOrange)
                                    WriteException("Export Path: " & strExportFile, NewExceptionItem, Color.DarkOrange)
                                    WriteException("Document size: " & document("size"), NewExceptionItem, Color.DarkOrange)
                                    If httpResponse IsNot Nothing Then
                                        WriteException("Error code = " & CInt(httpResponse.StatusCode).ToString & " " & httpResponse.StatusCode.ToString, NewExceptionItem, Color.DarkOrange)
                                        If httpResponse.StatusCode = Net.HttpStatusCode.Forbidden Then
                                            WriteException("User has insufficient rights to export this document", NewExceptionItem, Color.DarkOrange)
                                        End If
                                        ' The error response is closed so that its connection is
                                        ' released before the caller moves on or retries.
                                        httpResponse.Close()
                                    End If
                                    ' Lets the form repaint the log and exception tree while this
                                    ' work continues on the UI thread.
                                    Application.DoEvents()
                                End Try

                                If bolExport Then
                                    TrafficOptimisation(response)
                                    responsestream = response.GetResponseStream()
                                    ' ContentLength is -1 when the server sends no length. The
                                    ' totalLength > 0 guard in the loops then reports 0%
                                    ' throughout instead of dividing by a negative number.
                                    Dim totalLength As Double = response.ContentLength

                                    If IsZipExport Then
                                        ' Export to zip file by reading the download stream into a memory stream
                                        ' which we can then rewind and add to the zip file. If it transpires this
                                        ' is slow due to compression then we can change that to a direct write
                                        Using msStream As New MemoryStream
                                            ' The upper bound is length minus one in VB, so the
                                            ' buffer holds exactly 65536 * 20 = 1,310,720 bytes,
                                            ' the same count asked of each Read.
                                            Dim buffer As Byte() = New Byte(65536 * 20 - 1) {}
                                            Dim bytesReceived As Int32 = responsestream.Read(buffer, 0, 65536 * 20)
                                            Dim totalReceived As Double = 0
                                            Dim previousProgressPercent As Integer = -1
                                            ' The Int32 is converted to Boolean, so the loop runs
                                            ' until Read returns 0 at the end of the stream. Read
                                            ' may return fewer bytes than requested, which is why
                                            ' only bytesReceived bytes are written.
                                            Do While bytesReceived
                                                totalReceived += bytesReceived
                                                msStream.Write(buffer, 0, bytesReceived)

                                                ' With totalLength 4,000,000, the first full chunk
                                                ' gives 1,310,720 / 4,000,000 * 100 = 32.768, which
                                                ' CInt rounds to 33. The UI is posted only when this
                                                ' whole-number percentage changes, so there are at
                                                ' most about 101 updates per document.
                                                Dim progressPercent As Integer = If(totalLength > 0, CInt((totalReceived / totalLength) * 100), 0)
                                                If progressPercent <> previousProgressPercent Then
                                                    Me.BeginInvoke(New GeneratedVoidHandler(Sub() ProcessExportProgress(NewExportItem, progressPercent)))
                                                    previousProgressPercent = progressPercent
                                                End If
                                                bytesReceived = responsestream.Read(buffer, 0, 65536 * 20)
                                            Loop
                                            responsestream.Close()

                                            msStream.Position = 0 ' rewind the stream so that AddStreamToZip reads from the start of our memory stream  
                                            If bolGetMD5 Then
                                                Using hasher As MD5 = MD5.Create()
                                                    'Get MD5 for metadata file
                                                    strMetadataMD5 = BitConverter.ToString(hasher.ComputeHash(msStream)).Replace("-", "").ToLower()
                                                End Using
                                                'Reset position to zero so we can read it again to add to zip
                                                msStream.Position = 0
                                            End If
                                            ' The archive entry key is derived from the full
                                            ' export path by ToZipKey, so the folder layout from
                                            ' the file-name format is carried into the zip.
                                            zipKey = ToZipKey(strExportFile)
                                            AddStreamToZip(zipKey, msStream)
                                        End Using
                                    Else
                                        ' FileMode.Create overwrites an existing file of the same
                                        ' name. That happens whenever the duplicate check is off
                                        ' or judged the existing file not to be a duplicate.
                                        Dim fs As New FileStream(strExportFile, FileMode.Create)
                                        Dim buffer As Byte() = New Byte(65536 * 20 - 1) {}
                                        ' The hash is built incrementally over the same chunks as
                                        ' they are written, so the file is hashed in a single pass
                                        ' without reading it back from disk.
                                        Dim hasher As MD5 = If(bolGetMD5, MD5.Create(), Nothing)
                                        Try

                                        Dim bytesReceived As Int32 = responsestream.Read(buffer, 0, 65536 * 20)
                                        Dim totalReceived As Double = 0
                                        Dim previousProgressPercent As Integer = -1
                                        Do While bytesReceived
                                            totalReceived += bytesReceived
                                            fs.Write(buffer, 0, bytesReceived)

                                            If hasher IsNot Nothing Then
                                                ' Passing Nothing as the output buffer updates the
                                                ' hash state without copying the bytes anywhere.
                                                hasher.TransformBlock(buffer, 0, bytesReceived, Nothing, 0)
                                            End If

                                            Dim progressPercent As Integer = If(totalLength > 0, CInt((totalReceived / totalLength) * 100), 0)
                                            If progressPercent <> previousProgressPercent Then
                                                Me.BeginInvoke(New GeneratedVoidHandler(Sub() ProcessExportProgress(NewExportItem, progressPercent)))
                                                previousProgressPercent = progressPercent
                                            End If
                                            bytesReceived = responsestream.Read(buffer, 0, 65536 * 20)
                                        Loop
                                        responsestream.Close()
                                        fs.Close()

                                        If hasher IsNot Nothing Then
                                            ' An empty final block completes the hash. Formatting
                                            ' then matches the zip branch: bytes 0A FF become
                                            ' "0A-FF" and then "0aff".
                                            hasher.TransformFinalBlock(New Byte() {}, 0, 0)
                                            strMetadataMD5 = BitConverter.ToString(hasher.Hash).Replace("-", "").ToLower()
                                            hasher.Dispose()
                                        End If
                                        Finally
                                            ' The Finally block releases the file handle, the
                                            ' response stream and the hasher even when Read or
                                            ' Write throws partway through. The exception then
                                            ' reaches the outer Catch, which reports failure with
                                            ' retry on, and the partly written file is left on
                                            ' disk.
                                            fs.Close()
                                            responsestream.Close()
                                            If hasher IsNot Nothing Then hasher.Dispose()
                                        End Try
                                    End If

                                    ' File now exported (everything below is after export logic)
                                    Try
                                        ' The audit body serialises as {"audit":{...}} with the
                                        ' five fields below. It is posted only after the bytes are
                                        ' saved, and a failure here is logged without affecting
                                        ' the result.
                                        strRestURL = "/libraries/" + document("database") + "/documents/" & document("id") & "/history"
                                        Dim LogData As New Dictionary(Of String, Object)
                                        Dim Audit As New Dictionary(Of String, Object)
                                        Audit.Add("activity", "export")
                                        Audit.Add("activity_code", 18)
                                        Audit.Add("application_name", "UCExportWork")
                                        Audit.Add("comments", "UCExportWork")
                                        Audit.Add("user", userid)
                                        LogData.Add("audit", Audit)
                                        RestCall(strRestURL, "POST", Not bolAborted, JsonConvert.SerializeObject(LogData), 1, False, "ExportDoc")
                                    Catch ex As Exception
                                        'Attempt to log an error and continue
                                        Dim errorMsg As String
                                        errorLineNumber = GetErrorLine(ex)
                                        WriteLog(bolLog, "ERROR: in ExportDoc - Adding History Record: Line number " & errorLineNumber & " : " & ex.Message)
                                        errorMsg = "Export history record not added for - " & document("id")
                                        Dim NewExceptionItem As TreeNode = WriteException(errorMsg, Nothing)
                                        errorMsg = ex.Message
                                        WriteException(errorMsg, NewExceptionItem)
                                    End Try

                                    If Not IsZipExport Then
                                        ' File system specific functionality re dates. Not relevant to archive export
                                        Try
                                            Dim strcreatedate As String = ""
                                            Dim stredittedate As String = ""
                                            ' The combo text chooses which email date becomes the
                                            ' file's created and modified times. For example,
                                            ' "Email sent date/time" with no sent_date key falls
                                            ' back to file_create_date, and if that key is also
                                            ' missing the date becomes "".
                                            If document("wstype") = "email" Then
                                                Select Case cboEmailCreated.Text
                                                    Case "Email sent date/time"
                                                        strcreatedate = If(document.containskey("sent_date"), document("sent_date"), _
                                                                           If(document.containskey("file_create_date"), document("file_create_date"), ""))
                                                    Case "Email received date/time"
                                                        strcreatedate = If(document.containskey("received_date"), document("received_date"), _
                                                                           If(document.containskey("file_create_date"), document("file_create_date"), ""))
                                                    Case Else
                                                        strcreatedate = If(document.containskey("file_create_date"), document("file_create_date"), "")
                                                End Select
                                                Select Case cboEmailEdited.Text
                                                    Case "Email sent date/time"
                                                        stredittedate = If(document.containskey("sent_date"), document("sent_date"), _
                                                                           If(document.containskey("file_edit_date"), document("file_edit_date"), ""))
                                                    Case "Email received date/time"
                                                        stredittedate = If(document.containskey("received_date"), document("received_date"), _
                                                                           If(document.containskey("file_edit_date"), document("file_edit_date"), ""))
                                                    Case Else
                                                        stredittedate = If(document.containskey("file_edit_date"), document("file_edit_date"), "")
                                                End Select

                                            Else
                                                ' Non-email documents get timestamps only when both
                                                ' file dates are present, because the check below
                                                ' skips the update if either value is empty.
                                                If document.containskey("file_create_date") And document.containskey("file_edit_date") Then
                                                    strcreatedate = document("file_create_date")
                                                    stredittedate = document("file_edit_date")
                                                End If
                                            End If
                                            If strcreatedate <> "" And stredittedate <> "" Then
                                                ' The edit date is supplied for both of the last two
                                                ' timestamp arguments.
                                                UpdateFileTimeStamps(strExportFile, strcreatedate, stredittedate, stredittedate)
                                            End If
                                        Catch ex As Exception
                                            'Attempt to log an error and continue
                                            Dim errorMsg As String
                                            errorLineNumber = GetErrorLine(ex)
                                            WriteLog(bolLog, "ERROR: in ExportDoc - Calling UpdateTimeStamp: Line number " & errorLineNumber & " : " & ex.Message)
                                            errorMsg = "Exported file date stamps not updated for - " & document("id")
                                            Dim NewExceptionItem As TreeNode = WriteException(errorMsg, Nothing)
                                            errorMsg = ex.Message
                                            WriteException(errorMsg, NewExceptionItem)
                                        End Try
                                    End If

                                    Try
                                        ' NRLs and attachments are handled only for emails, and
                                        ' only when the matching option is checked and the pro
                                        ' licence flag is set. Both receive the location with its
                                        ' trailing backslash removed.
                                        If document("wstype") = "email" Then
                                            If chkExportNRLs.Checked And bolLicensedExportPro Then
                                                ExportNRLs(document, location)
                                            End If
                                            If chkAttachments.Checked And bolLicensedExportPro Then
                                                ExportAttachments(document, location, wsrootpath)
                                            End If
                                        End If
                                    Catch ex As Exception
                                        'Attempt to log an error and continue
                                        Dim errorMsg As String
                                        errorLineNumber = GetErrorLine(ex)
                                        WriteLog(bolLog, "ERROR: in ExportDoc - Calling ExportAttachments: Line number " & errorLineNumber & " : " & ex.Message)
                                        errorMsg = "Email attachments not exported for - " & document("id")
                                        Dim NewExceptionItem As TreeNode = WriteException(errorMsg, Nothing)
                                        errorMsg = ex.Message
                                        WriteException(errorMsg, NewExceptionItem)
                                    End Try

                                    WriteLog(bolLog, "Document exported " & document("id"))
                                    ' Success is set after the history, timestamp and attachment
                                    ' steps no matter whether they failed, since each one catches
                                    ' its own errors. It is set before the metadata step, so a
                                    ' metadata failure cannot change the return value either.
                                    blnSuccess = True
                                    Application.DoEvents()

                                    Try
                                        If chkMetadata.Checked Then
                                            ' strMetadataMD5 is still empty here unless bolGetMD5
                                            ' was True and the download completed.
                                            WriteMetadata(document, strExportFile, strMetadataMD5)
                                        End If
                                    Catch ex As Exception
                                        'Attempt to log an error and continue
                                        Dim errorMsg As String
                                        errorLineNumber = GetErrorLine(ex)
                                        WriteLog(bolLog, "ERROR: in ExportDoc - Calling WriteMetadata: Line number " & errorLineNumber & " : " & ex.Message)
                                        errorMsg = "Metadata row not written for - " & document("id")
                                        Dim NewExceptionItem As TreeNode = WriteException(errorMsg, Nothing)
                                        errorMsg = ex.Message
                                        WriteException(errorMsg, NewExceptionItem)
                                    End Try

                                End If
                            End If
                        End If
                    Else
                        ' A rights refusal is final for this document, so retry is off and the
                        ' caller should not queue it again.
                        WriteLog(bolLog, "ERROR: In suffcient rights to export document: " & document("id"))
                        bolExport = False
                        blnSuccess = False
                        bolRetry = False
                    End If
                End If
            End If
        Catch ex As Exception
            'Attempt to log an error and continue
            Dim errorMsg As String
            ' Any unexpected exception, including stream failures from the copy loops, lands here.
            ' It is reported as a failed export with retry on, and the export path is included in
            ' the exception tree so a partial file can be located.
            errorLineNumber = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportDoc: Line number " & errorLineNumber & " : " & ex.Message)
            WriteLog(bolLog, "ERROR: Export attempt failed: " & document("id"))
            WriteLog(bolLog, "ERROR: Document size: " & document("size"))
            Dim NewExceptionItem As TreeNode = WriteException("Export attempt failed: " & document("id"), Nothing, Color.DarkOrange)
            WriteException("Export Path: " & strExportFile, NewExceptionItem, Color.DarkOrange)
            WriteException("Document size: " & document("size"), NewExceptionItem, Color.DarkOrange)
            errorMsg = ex.Message
            WriteException(errorMsg, NewExceptionItem, Color.DarkOrange)
            errorMsg = "Line Number: " & errorLineNumber
            WriteException(errorMsg, NewExceptionItem, Color.DarkOrange)
            blnSuccess = False
            bolRetry = True
        End Try
        ' This runs on every path, including skipped, duplicate and failed documents, so each
        ' debug start line has a matching end line.
        If chkDebug.Checked Then
            Dim DebugMsg As String = "DEBUG: End of export of document " + document("id")
            bolDebug = True
            WriteLog(bolDebug, DebugMsg)
        End If
        Return blnSuccess


    End Function


End Class
