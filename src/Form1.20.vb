Option Compare Text

Imports System.ComponentModel
Imports System.Net
Imports System.IO
Imports System.Threading
Imports System.Security
Imports System.Runtime.InteropServices
Imports System.Text
Imports IWManager
Imports System.Web.HttpUtility
Imports System.Security.Cryptography
Imports System.Security.Cryptography.SymmetricAlgorithm
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Script.Serialization
Imports Microsoft.WindowsAPICodePack
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Newtonsoft.Json
Imports System.Net.Mime
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports SharpCompress
Imports SharpCompress.Writers
Imports SharpCompress.Common
Imports SharpCompress.Writers.Zip
Imports System.IO.Compression
Imports iw = IWManager.Global.IWCom
Imports SharpCompress.Readers

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' Report icon <img src="data:image/png;base64,...">

    Private Function GetReportImageTag(extension As String, imagename As String) As String

        Dim cacheKey As String
        If extension <> "" Then
            ' Stripping the leading dot gives ".pdf" and "pdf" the same key, "ext:pdf". The "ext:"
            ' and "res:" prefixes keep extensions apart from resource names.
            cacheKey = "ext:" & extension.TrimStart("."c)
        ElseIf imagename <> "" Then
            cacheKey = "res:" & imagename
        Else
            Return ""
        End If

        Dim cached As String = Nothing
        If _reportImageTagCache.TryGetValue(cacheKey, cached) Then
            Return cached
        End If

        Dim imgTag As String = ""

        Try

            If extension <> "" Then
                Dim ext As String = "." & extension.TrimStart("."c)

                Using icon As Bitmap = GetIcon.GetFileIcon(ext, GetIcon.IconSize.SHGFI_LARGEICON)

                    ' Scaling to 60% turns a 32x32 large icon into 19x19 (CInt(19.2) = 19).
                    ' Math.Max keeps each side at least 1 pixel, because a Bitmap with zero width
                    ' or height cannot be created.
                    Dim w As Integer = Math.Max(1, CInt(icon.Width * 0.6))
                    Dim h As Integer = Math.Max(1, CInt(icon.Height * 0.6))

                    Using smallIcon As New Bitmap(w, h)
                        Using g As Graphics = Graphics.FromImage(smallIcon)

                            ' Use Bicubic interpolation for high-quality downsampling.
                            g.InterpolationMode = InterpolationMode.HighQualityBicubic
                            g.SmoothingMode = SmoothingMode.HighQuality
                            g.PixelOffsetMode = PixelOffsetMode.HighQuality
                            g.CompositingQuality = CompositingQuality.HighQuality

                            g.DrawImage(icon, 0, 0, w, h)
                        End Using

                        ' The tag must be built inside this Using, before smallIcon is disposed.
                        imgTag = ImageToImgTag(smallIcon)
                    End Using

                End Using

            Else

                ' Use Image object from resources
                Using img As Image = TryCast(My.Resources.ResourceManager.GetObject(imagename), Image)
                    If img IsNot Nothing Then
                        imgTag = ImageToImgTag(img)
                    End If
                End Using
            End If

        Catch ex As Exception
            ' If anything goes wrong, return empty string and a warning is logged
            WriteLog(bolLog, "WARNING: report icon not available for " & cacheKey & " : " & ex.Message)
        End Try

        ' Failures are cached too, as an empty string, so each key is looked up and warned about
        ' only once per run.
        _reportImageTagCache(cacheKey) = imgTag
        Return imgTag

    End Function

    ' Returns HTML image tag with base64 encoded PNG data.
    Private Shared Function ImageToImgTag(img As Image) As String
        Using ms As New MemoryStream()
            img.Save(ms, ImageFormat.Png)
            ' The alt text is empty and the tag ends with a space, so consecutive icons stay
            ' separated in the report.
            Return "<img src=""data:image/png;base64," & Convert.ToBase64String(ms.ToArray()) & """ alt="""" /> "
        End Using
    End Function

    Private Sub WriteReportEnd(reportfilename As String)

        ' if we are Metadata only, we dont create result file
        ' if we are just calculating size we don't want to do any of this
        If bolJustSize OrElse IsMetadataOnlyExport Then
            Return
        End If

        If (chkExportReport.Checked And bolLicensedExportPro) Then
            Dim reportend As String = "</DIV><HR style=""BORDER-BOTTOM: 0px; BORDER-LEFT: 0px; BACKGROUND-COLOR: #6C6F70; HEIGHT: 10px; COLOR: #6C6F70; BORDER-TOP: 0px; BORDER-RIGHT: 0px""></HR></DIV><!-- Body End--><DIV id=footer></DIV>" & CollapsibleReportScript() + "</BODY></HTML>"
            ' In ZIP mode the report is buffered in _reportLines, not written to disk. It takes
            ' the same lock as the shared archive, so the footer is appended only after any line
            ' another writer is adding.
            If IsZipExport Then ' lock only when shared zipArchive is in play
                SyncLock _zipLock
                    _reportLines.AppendLine(reportend)
                End SyncLock
            Else
                ' In file mode the footer is appended to the report file that was already started.
                Dim objWriter As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(file:=reportfilename, append:=True)
                objWriter.WriteLine(reportend)
                objWriter.Close()
            End If
        End If


    End Sub
    Private Sub ExportAttachments(document As Object, location As String, wsrootpath As String)

        Dim request As HttpWebRequest
        Dim response As HttpWebResponse
        Dim fileout As System.IO.FileStream
        Dim stream As System.IO.Stream
        Dim filename As String
        Dim filetype As String
        Dim endpointstring As String
        Dim objResponse As Object
        Dim attachments As Object
        Dim disposition As String
        Dim contentdispositionheader As ContentDisposition
        Dim NRLResponse As Object

        ' This Catch encloses the whole loop. An exception on one attachment, such as a bad
        ' timeout or a failed download, skips all remaining attachments of this document.
        Try
            ' if we have only attachments specified we want the filename not part of the path
            Dim attachmentname As String

            If document.containskey("name") Then
                attachmentname = document("name")
            Else
                attachmentname = ""
            End If

            WriteLog(bolLog, "Exporting attachments for " & document("document_number") & "." & document("version") & " " & attachmentname)
            Dim item As ListViewItem = lvProgress.Items.Add("Exporting attachments for " & document("document_number") & "." & document("version") & " " & attachmentname)
            item.ForeColor = Color.LightBlue
            item.EnsureVisible()
            ' Getting the attachments
            endpointstring = "/libraries/" + document("database") + "/email/" & document("id")

            objResponse = RestCall(endpointstring, "GET", bolAborted, "", 1, False, "ExportAttachments")

            ' The abort flag is checked right after the call, so an abort stops before any
            ' attachment is written.
            If bolAborted Then
                bolProcessing = False
                Exit Sub
            End If
            ' Has the email - which for some reason is part of this api data
            If objResponse Is Nothing OrElse Not objResponse.containskey("data") Then
                WriteLog(bolLog, "No email data returned for " & document("id") & ", skipping attachment export")
                Return
            End If

            objResponse = objResponse("data")

            If Not objResponse.containskey("attachments") Then
                WriteLog(bolLog, "No attachments present for " & document("id"))
                Return
            End If
            attachments = objResponse("attachments")

            'loop through attachments
            For Each attachment In attachments
                ' attachment is missing a name or id? - skip it
                If Not attachment.containskey("name") OrElse Not attachment.containskey("id") Then
                    WriteLog(bolLog, "Skipping attachment with missing name/id for " & document("id"))
                    Continue For
                End If
                ' Attachments ending in ".nrl" are linked documents. They are exported as the
                ' document they point to rather than saved as files.
                If Not attachment("name").ToString().EndsWith(".nrl") Then

                    filetype = System.IO.Path.GetExtension(attachment("name"))
                    WriteLog(bolLog, "Exporting attachment " & attachment("name"))
                    item = lvProgress.Items.Add("Exporting attachment " & attachment("name"))
                    item.ForeColor = Color.LightBlue
                    item.EnsureVisible()
                    ' Only the last segment of the attachment name goes into the export path, e.g.
                    ' "a\b\c.pdf" becomes "c.pdf".
                    filename = GetExportFilename(txtExportFilenameFormat.Text, document, location, wsrootpath, AttachmentFileName(attachment("name").ToString()))
                    endpointstring = "/libraries/" + document("database") + "/email/" & document("id") & "/attachments/" + attachment("id") + "/download"

                    ' set the request headers
                    ' keep checking token is refreshed
                    RefreshToken()

                    request = HttpWebRequest.CreateHttp(customerendpoint & endpointstring)
                    ' The timeout box holds seconds and the request needs milliseconds, e.g. 30
                    ' becomes 30000. Non-numeric text throws here.
                    request.Timeout = txtTimeout.Text * 1000
                    request.Method = "GET"
                    request.Accept = "application/json"

                    request.Headers("X-Auth-Token") = x_auth_token

                    ' API call to export attachments
                    If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Endpoint=" + customerendpoint & endpointstring)
                    response = request.GetResponse
                    Using response
                    TrafficOptimisation(response)

                    disposition = response.Headers("Content-Disposition")
                    ' A response without a Content-Disposition header throws here and ends the
                    ' loop.
                    contentdispositionheader = New ContentDisposition(disposition)

                    ' changed to use responsestream to avoid errors with get response stream
                    ' The error is "Failed to process response headers.Connection closed unexpectedly", ex=The connection was closed unexpectedly. at System.Net.ConnectStream.ReadHeaders()
                    stream = response.GetResponseStream()

                    If IsZipExport Then
                        ' In ZIP mode the whole attachment is held in memory before it is added.
                        ' Position is reset so AddStreamToZip reads from the start.
                        Using buffer As New MemoryStream()
                            stream.CopyTo(buffer)
                            buffer.Position = 0

                            Dim zipKey As String = ToZipKey(filename)
                            AddStreamToZip(zipKey, buffer)
                        End Using

                        stream.Close()
                        ' Reset token expiry to current time + token_expires_seconds
                        token_expiry = DateAdd(DateInterval.Second, token_expires_seconds, Now)
                    Else ' File system logic
                        Dim directoryPath As String = Path.GetDirectoryName(filename)
                        If Not String.IsNullOrEmpty(directoryPath) AndAlso Not Directory.Exists(directoryPath) Then
                            Directory.CreateDirectory(directoryPath)
                        End If

                        fileout = File.Create(filename)
                        Using fileout
                            stream.CopyTo(fileout)
                        End Using
                        ' Reset token expiry to current time + token_expires_seconds
                        token_expiry = DateAdd(DateInterval.Second, token_expires_seconds, Now)
                        ' The file gets the parent document's create and edit dates, not dates of
                        ' the attachment.
                        UpdateFileTimeStamps(filename, document("create_date"), document("edit_date"), document("edit_date"))
                    End If
                    End Using

                    ' write metadata if requested
                    If chkMetadata.Checked Then
                        WriteMetadata(document, filename, "")
                    End If

                Else
                    'get the actual document for the nrl
                    NRLResponse = GetNRLDoc(document, attachment)
                    If Not NRLResponse Is Nothing Then
                        ' A linked document is exported at its latest version only.
                        Dim bolAllVersions As Boolean = False
                        Dim bolLatestVersion As Boolean = True
                        WriteLog(bolLog, "Exporting NRL for " & NRLResponse("data")("document_number") & "." & NRLResponse("data")("version") & " " & NRLResponse("data")("name"))
                        item = lvProgress.Items.Add("Exporting NRL for " & NRLResponse("data")("document_number") & "." & NRLResponse("data")("version") & " " & NRLResponse("data")("name"))
                        item.ForeColor = Color.LightBlue
                        item.EnsureVisible()
                        filename = GetExportFilename(txtExportFilenameFormat.Text, document, location, wsrootpath, AttachmentFileName(attachment("name").ToString()))
                        ' Every ".nrl" in the path is removed before it is passed to ExportDoc.
                        filename = filename.Replace(".nrl", "")
                        ExportDoc(NRLResponse("data"), location, bolAllVersions, bolLatestVersion, filename, "")
                    End If
                End If
                ' Pumps UI messages between attachments so the progress list repaints during long
                ' exports.
                Application.DoEvents()
            Next
        Catch ex As Exception
            Dim eline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportAttachments: Line number " & eline & " : " & ex.Message)
            WriteException("ERROR: in ExportAttachments: Line number " & eline & " : " & ex.Message, Nothing, Nothing)
        End Try
    End Sub
    ' Returns the attachment name without any directory or drive part
    Private Shared Function AttachmentFileName(name As String) As String
        ' ':' is included so a drive prefix is removed as well, e.g. "C:file.txt" becomes
        ' "file.txt".
        Dim i As Integer = name.LastIndexOfAny(New Char() {"\"c, "/"c, ":"c})
        Return If(i >= 0, name.Substring(i + 1), name)
    End Function
    ' Helper function to extract the first line number from the exception's stack trace
    ' used for error logging and debugging - consumers can use GetErrorLine(ex) to get the line number where the exception occurred in our code
    Private Function GetErrorLine(ex As Exception) As String
        Try
            Dim st = New StackTrace(ex, True)
            ' Look through all frames to find the first one in our code (not .NET framework)
            For i As Integer = 0 To st.FrameCount - 1
                Dim frame As StackFrame = st.GetFrame(i)
                Dim lineNumber As Integer = frame.GetFileLineNumber()
                If lineNumber > 0 Then
                    Return lineNumber.ToString()
                End If
            Next
        Catch
            ' If anything goes wrong getting the line number, just return unknown
        End Try
        Return "unknown"
    End Function
End Class
