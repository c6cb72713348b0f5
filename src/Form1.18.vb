' Exports one document record from a REST document library to a local file or into a compressed
' archive, and reports the outcome to the caller through a return value and ByRef flags. A record
' is screened first by its wstype against the document and email checkboxes and by ExportAllowed.
' If it passes, a target path is built, existing duplicates can be skipped, the content is
' streamed with an auth token and optionally MD5-hashed, and then an export history entry, file
' timestamps, email extras and a metadata row follow in that order. Option Compare Text makes
' every "=" string test here case-insensitive, so a wstype of "Email" matches "email".
Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

Imports System.Web
Imports System.Security.Cryptography
Imports Newtonsoft.Json

Imports Microsoft.Win32

Imports Microsoft.WindowsAPICodePack
Imports Microsoft.WindowsAPICodePack.Dialogs

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Returns True when the content was written, when only sizes are being counted (bolJustSize),
    ''' or when only metadata was recorded. bolRetry tells the caller whether another attempt is
    ''' worthwhile. bolIsDuplicate is set only by the duplicate check. strExportFile is used as
    ''' given when non-empty; otherwise it is built here and handed back, so a retry targets the
    ''' same path.
    ''' </summary>
    Private Function ExportDoc(document As Object, location As String, ByRef bolIsDuplicate As Boolean, ByRef bolRetry As Boolean,
        Optional ByRef strExportFile As String = "", Optional wsrootpath As String = "") As Boolean
        Dim bolExport As Boolean

        Dim process As Boolean = False
        Dim errortext As String = ""
        Dim strMessage As String = ""
        Dim downloadPath As String
        Dim li As ListViewItem
        Dim audittext As String = ""
        Dim documenthash As String = ""

        ' The hash is computed only when metadata rows are written and the MD5 column is chosen;
        ' the hash string is later passed to WriteMetadata.
        Dim bolHashMetadata As Boolean = chkMetadata.Checked AndAlso IsMD5MetadataSelected()
        Dim debug As Boolean
        Dim debugTxt As String

        Try
            ' Reset first so the caller sees False unless a failure path below explicitly asks for
            ' a retry.
            bolRetry = False
            If chkDebug.Checked = True Then debug = True : debugTxt = "DEBUG: Attempting export of document " + document("id") : WriteLog(debug, debugTxt)

            ' A record with no wstype key is always processed; a typed record is processed only if
            ' the checkbox for its type is ticked, and any other wstype value leaves process False
            ' so the function returns False.
            If Not document.containskey("wstype") Then
                process = True
            Else
                If chkDocs.Checked = True And document("wstype") = "document" Then process = True
                If chkEmails.Checked = True And document("wstype") = "email" Then process = True
            End If

            If process = True Then
                ' In size-only mode the record counts as exported with no request, file write or
                ' log line.
                If bolJustSize = True Then
                    bolExport = True
                ElseIf ExportAllowed(document) Then
                    ' errortext holds the document name for display in the log and progress list;
                    ' it is not an error message.
                    If document.containskey("name") Then
                        errortext = document("name")
                    Else
                        errortext = ""
                    End If
                    WriteLog(bolLog, "Exporting " & document("id") & " " & errortext)
                    TrimProgressList()
                    li = lvProgress.Items.Add("Exporting " & document("id") & " " & errortext)
                    li.ForeColor = Color.Black
                    li.EnsureVisible()
                    ' Each id is recorded at most once; the Contains check keeps repeated or
                    ' retried exports from adding duplicates.
                    If chkOrphaned.Checked And bolLicensedExportPro = True Then
                        If Not exportedwsdocs.Contains(document("id")) Then exportedwsdocs.Add(document("id"))
                    End If

                    'possible legacy issue strip backslash from path
                    If location.EndsWith("\") Then
                        ' Only one trailing backslash is removed, e.g. "C:\Export\" becomes
                        ' "C:\Export". This trimmed value is also what ExportNRLs and
                        ' ExportAttachments receive later.
                        location = location.Substring(0, location.Length - 1)
                    End If

                    If strExportFile = "" Then strExportFile = GetExportFilename(txtExportFilenameFormat.Text, document, location, wsrootpath, "")
                    ' When no filename can be built, nothing else runs: the function returns False
                    ' with bolRetry still False, so the caller skips the record.
                    If String.IsNullOrEmpty(strExportFile) Then
                        'could not build export filename for this doc - try skipping it
                    Else
                        ' In metadata-only mode a failed WriteMetadata is logged, yet the record
                        ' is still reported as exported and no hash is supplied.
                        If IsMetadataOnlyExport Then
                            'only interested in metadata - do not export actual document content
                            Try
                                WriteMetadata(document, strExportFile, "")
                            Catch ex As Exception
                                Dim LineNumber As String = GetErrorLine(ex)
                                WriteLog(bolLog, "ERROR: in ExportDoc - metadata-only WriteMetadata: Line number " + LineNumber + " : " + ex.Message)
                                Dim dfe As TreeNode = WriteException("Metadata row not written for - " & document("id"), Nothing, Nothing)
                                WriteException(ex.Message, dfe, Nothing)
                            End Try
                            li.Text = "Metadata recorded " & document("id") & " " & errortext
                            WriteLog(bolLog, "Metadata recorded (document not exported) " & document("id"))
                            bolExport = True
                            Return bolExport
                        End If

                        ' Folders are created only for filesystem exports, because archive entries
                        ' are keyed by path and need no folder on disk. A path with no directory
                        ' part gives an empty or null folder, which is skipped.
                        Dim strFolder As String = Path.GetDirectoryName(strExportFile)
                        If Not IsZipExport AndAlso Not String.IsNullOrEmpty(strFolder) AndAlso Not Directory.Exists(strFolder) Then
                            Directory.CreateDirectory(strFolder)
                        End If

                        ' If the target file exists, IsDuplicateExport compares it using the
                        ' create date and the edit date, with the edit date given for both of the
                        ' last two arguments. A date that CDate cannot convert throws into the
                        ' outer Catch, which sets bolRetry. A duplicate leaves process False, so
                        ' the function returns False with bolIsDuplicate True.
                        If chkIgnoreDuplicateExports.Checked = True Then
                            If File.Exists(strExportFile) Then
                                bolIsDuplicate = IsDuplicateExport(strExportFile, CDate(document("file_create_date")), CDate(document("file_edit_date")), CDate(document("file_edit_date")))
                                If bolIsDuplicate Then
                                    WriteLog(bolLog, "Duplicate document Not exported :   " & strExportFile)
                                    li.Text = "Duplicate document Not exported " & document("id") & " " & errortext
                                    li.ForeColor = Color.Gray
                                    li.EnsureVisible()
                                    process = False
                                Else
                                    process = True
                                End If
                            Else
                                process = True
                            End If
                        End If

                        If process = True Then
                            ' The token is refreshed before the request is built, so the
                            ' X-Auth-Token header below carries the current value.
                            RefreshToken()
                            '//{V3api_root}/libraries/{database}/documents/{id}/download
                            downloadPath = "/libraries/" + document("database") + "/documents/" & document("id") & "/download"
                            Dim downloadRequest As HttpWebRequest = WebRequest.CreateHttp(customerendpoint & downloadPath)
                            ' Timeout is txtTimeout seconds in milliseconds, e.g.
                            ' 60 gives 60000 ms. A non-numeric txtTimeout throws into the
                            ' outer Catch, which sets bolRetry. ReadWriteTimeout gets the same
                            ' limit so slow body reads are bounded too.
                            downloadRequest.Timeout = CInt(txtTimeout.Text) * 1000
                            downloadRequest.ReadWriteTimeout = downloadRequest.Timeout
                            downloadRequest.Method = "GET"
                            downloadRequest.Accept = "application/json"
                            downloadRequest.Headers("X-Auth-Token") = x_auth_token

                            Dim downloadResponse As HttpWebResponse = Nothing
                            Dim dlimpexp As TreeNode
                            Try
                                If chkDebug.Checked = True Then debug = True : debugTxt = "DEBUG: Endpoint=" & customerendpoint & downloadPath : WriteLog(debug, debugTxt)
                                ' GetResponse throws WebException both for non-success HTTP status
                                ' codes and for transport failures such as timeouts, so every
                                ' failed download lands in the Catch below.
                                downloadResponse = CType(downloadRequest.GetResponse(), HttpWebResponse)
                            Catch webEx As WebException
                                ' A failed download defaults to retryable; only a 403 clears
                                ' bolRetry below.
                                bolExport = False
                                process = False
                                bolRetry = True

                                ' Without an HTTP response (timeout, connection failure) TryCast
                                ' gives Nothing and only the exception message is logged. Using
                                ' disposes the error response if there is one.
                                Using errorResponse As HttpWebResponse = TryCast(webEx.Response, HttpWebResponse)
                                    Dim errorCodeText As String = ""
                                    Dim insufficientRights As Boolean = False
                                    If errorResponse IsNot Nothing Then
                                        ' Builds e.g. "404 NotFound" from the numeric code and the
                                        ' enum name.
                                        errorCodeText = CInt(errorResponse.StatusCode).ToString + " " + errorResponse.StatusCode.ToString
                                        ' Forbidden means the user lacks rights to this document,
                                        ' so repeating the request would fail the same way.
                                        insufficientRights = (errorResponse.StatusCode = HttpStatusCode.Forbidden)
                                    End If
                                    WriteLog(bolLog, "ERROR: in ExportDoc: at line response=Request.GetResponse")
                                    If Not errorResponse Is Nothing Then
                                        WriteLog(bolLog, "ERROR: in ExportDoc: Error code = " + errorCodeText)
                                        If insufficientRights Then
                                            WriteLog(bolLog, "ERROR: in ExportDoc: User has insufficient rights to export this document")
                                            'do not retry an abort - as we have insufficient rights to export this document
                                            bolRetry = False
                                        End If
                                    Else
                                        WriteLog(bolLog, "ERROR: in ExportDoc: " + webEx.Message)
                                    End If
                                    WriteLog(bolLog, "ERROR: Export attempt failed: " & document("id"))
                                    WriteLog(bolLog, "ERROR: Document size: " & document("size"))
                                    dlimpexp = WriteException("Export attempt failed: " & document("id"), Nothing, Color.DarkOrange)
                                    WriteException("Export Path: " + strExportFile, dlimpexp, Color.DarkOrange)
                                    WriteException("Document size: " & document("size"), dlimpexp, Color.DarkOrange)
                                    If Not errorResponse Is Nothing Then
                                        WriteException("Error code = " + errorCodeText, dlimpexp, Color.DarkOrange)
                                        If insufficientRights Then WriteException("User has insufficient rights to export this document", dlimpexp, Color.DarkOrange)
                                    Else
                                        WriteException(webEx.Message, dlimpexp, Color.DarkOrange)
                                    End If
                                End Using
                                ' Lets the form repaint after the log and exception nodes are
                                ' written.
                                Application.DoEvents()
                            End Try

                            ' After a failed download process is False, so history, timestamps,
                            ' attachments and metadata are all skipped and False is returned.
                            If process = True Then

                                Dim exportText As String = " Exporting " & document("id") & " " & errortext
                                Dim doExport As Boolean = False
                                Using downloadResponse
                                    TrafficOptimisation(downloadResponse)
                                    ' ContentLength is -1 when the server sends no length; the
                                    ' value is passed to CopyDownload along with the progress item
                                    ' and text.
                                    Dim contentLength As Long = downloadResponse.ContentLength
                                    Using downloadStream As Stream = downloadResponse.GetResponseStream
                                        ' VB allows Using on Nothing and then skips disposal, so
                                        ' when hashing is off CopyDownload receives a Nothing
                                        ' hasher.
                                        Using md5Hasher = If(bolHashMetadata, MD5.Create(), Nothing)
                                            If IsZipExport Then
                                                'EXPORT DIRECTLY INTO A COMPRESSED 7Z FILE
                                                Using tempStream As New FileStream(GetDownloadTempFile(), FileMode.Create, FileAccess.ReadWrite, FileShare.None, 80 * 1024, FileOptions.DeleteOnClose)
                                                    ' The body is first buffered in a temp file that
                                                    ' DeleteOnClose removes when the stream is disposed.
                                                    ' Position is reset to 0 so AddStreamToZip reads the
                                                    ' archive entry from the start rather than from the
                                                    ' end of the copy.
                                                    CopyDownload(downloadStream, tempStream, md5Hasher, contentLength, li, exportText)
                                                    tempStream.Position = 0
                                                    ' doExport here flags a failed archive add, not a
                                                    ' pending export.
                                                    If Not AddStreamToZip(ToZipKey(strExportFile), tempStream) Then
                                                        doExport = True
                                                    End If
                                                End Using
                                            Else
                                                'EXPORT DIRECTLY TO THE FILESYSTEM
                                                Dim downloadSuccess As Boolean = False
                                                ' downloadSuccess is set only after the file stream
                                                ' has closed, so a failure mid-copy deletes the
                                                ' partial file in Finally. The exception then
                                                ' continues to the outer Catch, which sets bolRetry.
                                                Try
                                                    Using outFile As New FileStream(strExportFile, FileMode.Create, FileAccess.Write, FileShare.None, 80 * 1024)
                                                        CopyDownload(downloadStream, outFile, md5Hasher, contentLength, li, exportText)
                                                    End Using
                                                    downloadSuccess = True
                                                Finally
                                                    If Not downloadSuccess Then
                                                        TryDeleteFile(strExportFile)
                                                    End If
                                                End Try
                                            End If
                                            ' TransformFinalBlock with an empty array closes the
                                            ' incremental hash that CopyDownload fed. The bytes
                                            ' become lowercase hex without dashes, e.g. 0xAB 0x01
                                            ' gives "AB-01" and then "ab01". No hash is taken
                                            ' after a failed archive add.
                                            If md5Hasher IsNot Nothing AndAlso Not doExport Then
                                                md5Hasher.TransformFinalBlock(New Byte() {}, 0, 0)
                                                documenthash = BitConverter.ToString(md5Hasher.Hash).Replace("-", "").ToLower()
                                            End If
                                        End Using
                                    End Using
                                End Using

                                ' A failed archive write returns False without retry and skips the
                                ' history entry, metadata and email extras.
                                If doExport Then
                                    'exporting directly into a compressed 7Z file has failed for some reason
                                    WriteLog(bolLog, "ERROR: Export attempt failed (could not write to ZIP): " & document("id"))
                                    dlimpexp = WriteException("Export attempt failed (could not write to ZIP): " & document("id"), Nothing, Color.DarkOrange)
                                    WriteException("Export Path: " + strExportFile, dlimpexp, Color.DarkOrange)
                                    bolRetry = False
                                    bolExport = False
                                    Exit Function
                                End If

                                Try
                                    '//{V3api_root}/libraries/{database}/documents/{id}/history
                                    downloadPath = "/libraries/" + document("database") + "/documents/" & document("id") & "/history"

                                    Dim HistoryData As New Dictionary(Of String, Object)
                                    Dim AuditData As New Dictionary(Of String, Object)
                                    AuditData.Add("activity", "export")
                                    AuditData.Add("activity_code", 18) '' export activity code is 18
                                    AuditData.Add("application_name", "UCExportWork")
                                    AuditData.Add("comments", "UCExportWork")
                                    AuditData.Add("user", userid)

                                    ' Serialises to
                                    ' {"audit":{"activity":"export","activity_code":18,...}}, the
                                    ' body posted to the history endpoint.
                                    HistoryData.Add("audit", AuditData)

                                    Dim ExportEventResult As Boolean
                                    ' A failure to record history is only logged; the document
                                    ' still counts as exported.
                                    RestCall(downloadPath, "POST", ExportEventResult, JsonConvert.SerializeObject(HistoryData), 1, False, "ExportDoc")

                                Catch ex As Exception
                                    Dim LineNumber As String = GetErrorLine(ex)
                                    WriteLog(bolLog, "ERROR: in ExportDoc - Adding History Record: Line number " + LineNumber + " : " + ex.Message)
                                    Dim dfe As TreeNode = WriteException("Export history record not added for - " & document("id"), Nothing, Nothing)
                                    WriteException(ex.Message, dfe, Nothing)
                                End Try

                                ' Timestamps are set only on filesystem exports, because an
                                ' archive export writes no file at strExportFile.
                                If Not IsZipExport Then
                                    Try
                                        Dim fileTimeCreatedStr As String = ""
                                        Dim fileTimeModifiedStr As String = ""

                                        'get the correct file timestamps for EMAILS
                                        If document.containskey("wstype") AndAlso document("wstype") = "email" Then

                                            ' For emails the created time follows the dropdown:
                                            ' sent or received date if present, else
                                            ' file_create_date, else empty. Any other dropdown
                                            ' text uses file_create_date directly.
                                            Select Case cboEmailCreated.Text
                                                Case "Email sent date/time"
                                                    fileTimeCreatedStr = If(document.containskey("sent_date"), document("sent_date"), If(document.containskey("file_create_date"), document("file_create_date"), ""))
                                                Case "Email received date/time"
                                                    fileTimeCreatedStr = If(document.containskey("received_date"), document("received_date"), If(document.containskey("file_create_date"), document("file_create_date"), ""))
                                                Case Else
                                                    fileTimeCreatedStr = If(document.containskey("file_create_date"), document("file_create_date"), "")
                                            End Select

                                            ' The modified time uses the same fallback chain as
                                            ' the created time, ending at file_edit_date.
                                            Select Case cboEmailEdited.Text
                                                Case "Email sent date/time"
                                                    fileTimeModifiedStr = If(document.containskey("sent_date"), document("sent_date"), If(document.containskey("file_edit_date"), document("file_edit_date"), ""))
                                                Case "Email received date/time"
                                                    fileTimeModifiedStr = If(document.containskey("received_date"), document("received_date"), If(document.containskey("file_edit_date"), document("file_edit_date"), ""))
                                                Case Else
                                                    fileTimeModifiedStr = If(document.containskey("file_edit_date"), document("file_edit_date"), "")
                                            End Select

                                        Else

                                            ' Other records get timestamps only when both dates
                                            ' are present; otherwise both strings stay empty and
                                            ' nothing is changed.
                                            If document.containskey("file_create_date") And document.containskey("file_edit_date") Then
                                                fileTimeCreatedStr = document("file_create_date")
                                                fileTimeModifiedStr = document("file_edit_date")
                                            End If

                                        End If

                                        ' Both strings must be non-empty; a value CDate cannot
                                        ' convert throws into the local Catch, which logs it
                                        ' without failing the export.
                                        If fileTimeCreatedStr <> "" And fileTimeModifiedStr <> "" Then

                                            ' The edit time is passed for both of the last two
                                            ' arguments.
                                            UpdateFileTimeStamps(strExportFile, CDate(fileTimeCreatedStr), CDate(fileTimeModifiedStr), CDate(fileTimeModifiedStr))

                                        End If

                                    Catch ex As Exception
                                        Dim LineNumber As String = GetErrorLine(ex)
                                        WriteLog(bolLog, "ERROR: in ExportDoc - Calling UpdateTimeStamp: Line number " + LineNumber + " : " + ex.Message)
                                        Dim dfe As TreeNode = WriteException("Exported file date stamps not updated for - " & document("id"), Nothing, Nothing)
                                        WriteException(ex.Message, dfe, Nothing)
                                    End Try

                                End If

                                Try
                                    If document("wstype") = "email" Then
                                        ' NRLs and attachments are exported only for emails, each
                                        ' needing its checkbox and the Pro licence flag; one
                                        ' failure in this block stops the rest and is only logged.
                                        If chkExportNRLs.Checked = True And bolLicensedExportPro = True Then
                                            ExportNRLs(document, location)
                                        End If

                                        If chkAttachments.Checked = True And bolLicensedExportPro = True Then
                                            ExportAttachments(document, location, wsrootpath)
                                        End If
                                    End If

                                Catch ex As Exception
                                    Dim LineNumber As String = GetErrorLine(ex)
                                    WriteLog(bolLog, "ERROR: in ExportDoc - Calling ExportAttachments: Line number " + LineNumber + " : " + ex.Message)
                                    Dim dfe As TreeNode = WriteException("Email attachments not exported for - " & document("id"), Nothing, Nothing)
                                    WriteException(ex.Message, dfe, Nothing)
                                End Try

                                ' From here the export counts as a success, whatever happened to
                                ' the history entry, timestamps or email extras above.
                                WriteLog(bolLog, "Document exported " & document("id"))
                                bolExport = True
                                Application.DoEvents()

                                Try
                                    ' The metadata row carries the MD5 string, which stays empty
                                    ' when hashing is off.
                                    If chkMetadata.Checked = True Then
                                        WriteMetadata(document, strExportFile, documenthash)
                                    End If
                                Catch ex As Exception
                                    Dim LineNumber As String = GetErrorLine(ex)
                                    WriteLog(bolLog, "ERROR: in ExportDoc - Calling WriteMetadata: Line number " + LineNumber + " : " + ex.Message)
                                    Dim dfe As TreeNode = WriteException("Metadata row not written for - " & document("id"), Nothing, Nothing)
                                    WriteException(ex.Message, dfe, Nothing)
                                End Try
                            End If
                        End If
                    End If
                Else
                    ' ExportAllowed refusing the record returns False without a retry.
                    WriteLog(bolLog, "ERROR: In suffcient rights to export document: " & document("id"))
                    process = False
                    bolExport = False
                    bolRetry = False
                End If
            End If

        Catch ex As Exception
            ' Any other exception, such as a non-numeric timeout, a date conversion error or a
            ' file write error, marks the attempt as failed but retryable. strExportFile may still
            ' be empty here if the failure came before the filename was built.
            Dim LineNumber As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportDoc: Line number " + LineNumber + " : " + ex.Message)
            WriteLog(bolLog, "ERROR: Export attempt failed: " & document("id"))
            WriteLog(bolLog, "ERROR: Document size: " & document("size"))
            Dim exipro As TreeNode = WriteException("Export attempt failed: " & document("id"), Nothing, Color.DarkOrange)
            WriteException("Export Path: " + strExportFile, exipro, Color.DarkOrange)
            WriteException("Document size: " & document("size"), exipro, Color.DarkOrange)
            WriteException(ex.Message, exipro, Color.DarkOrange)
            WriteException("Line Number: " + LineNumber, exipro, Color.DarkOrange)
            bolExport = False
            bolRetry = True

        End Try
        ' This line is skipped by the early-exit paths (metadata-only and ZIP failure), so
        ' those exports log no DEBUG end line.
        If chkDebug.Checked = True Then debug = True : debugTxt = "DEBUG: End of export of document " + document("id") : WriteLog(debug, debugTxt)
        ' Returns False for every skip, duplicate or failure; bolRetry and bolIsDuplicate tell
        ' these cases apart.
        Return bolExport

    End Function

End Class
