Option Compare Text
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports SharpCompress
Imports Newtonsoft.Json
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Microsoft.WindowsAPICodePack
Imports System.Web.Script.Serialization
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Exports every attachment of an email document. It fetches the email record, then handles
    ''' each attachment in turn. Ordinary attachments are downloaded to the zip or to disk. ".nrl"
    ''' attachments are resolved through GetNRLDoc to the document they point at, which ExportDoc
    ''' then exports. Any exception goes to the single Catch at the end, so one failing attachment
    ''' abandons all the attachments after it.
    ''' </summary>
    Private Sub ExportAttachments(document As Object, location As String, wsrootpath As String)
        Dim currentAttachments As FileStream
        Dim extension As String
        Dim source As String
        Dim title As String
        Dim bolabort As Boolean
        Dim item1 As ListViewItem
        Try
            ' A document without a name still gets logged, just with an empty title after the
            ' number and version.
            If document.containskey("name") Then
                title = document("name")
            Else
                title = ""
            End If

            WriteLog(bolLog, "Exporting attachments for " & document("document_number") & "." & document("version") & " " & title)
            item1 = lvProgress.Items.Add("Exporting attachments for " & document("document_number") & "." & document("version") & " " & title)
            item1.ForeColor = Color.LightBlue
            item1.EnsureVisible()

            Dim endpoint As String = "/libraries/" + document("database") + "/email/" & document("id")
            ' The abort state is checked right after the call so that an abort raised while it ran
            ' stops the export and clears bolProcessing before any attachment is touched.
            Dim outputobject = RestCall(endpoint, "GET", (Not bolAborted), "", 1, False, "ExportAttachments")

            If bolAborted Then
                bolProcessing = False
                Exit Sub
            End If

            ' A missing response or a response without "data" only logs and returns, so the caller
            ' carries on with its next document.
            If outputobject Is Nothing OrElse Not outputobject.containskey("data") Then
                WriteLog(bolLog, "No email data returned for " & document("id") & ", skipping attachment export")
                Exit Sub
            Else
                outputobject = outputobject("data")
            End If

            If Not outputobject.containskey("attachments") Then
                WriteLog(bolLog, "No attachments present for " & document("id"))
                Exit Sub
            Else
                Dim attachments = outputobject("attachments")
                ' Each attachment needs both a name (for the target filename) and an id (for the
                ' download endpoint); one lacking either is logged and skipped.
                For Each attachment In attachments
                    If Not attachment.containskey("name") OrElse Not attachment.containskey("id") Then
                        WriteLog(bolLog, "Skipping attachment with missing name/id for " & document("id"))
                        Continue For
                    End If
                    ' String.EndsWith is not affected by Option Compare Text, so this test is
                    ' case-sensitive: "x.NRL" takes the ordinary download path.
                    If Not attachment("name").ToString().EndsWith(".nrl") Then
                        extension = Path.GetExtension(attachment("name"))
                        WriteLog(bolLog, "Exporting attachment " & attachment("name"))
                        item1 = lvProgress.Items.Add("Exporting attachment " & attachment("name"))
                        item1.ForeColor = Color.LightBlue
                        item1.EnsureVisible()
                        ' The target path comes from the user's filename format applied to the
                        ' parent document, with the attachment name supplied as the file part.
                        source = GetExportFilename(txtExportFilenameFormat.Text, document, location, wsrootpath, attachment("name"))
                        endpoint = "/libraries/" + document("database") + "/email/" & document("id") & "/attachments/" + attachment("id") + "/download"
                        ' The token is refreshed before every download because the raw
                        ' HttpWebRequest below sends x_auth_token itself instead of going through
                        ' RestCall.
                        Call RefreshToken()
                        'build the request

                        Dim WebReq As HttpWebRequest = WebRequest.CreateHttp(customerendpoint & endpoint)
                        ' The timeout box holds seconds and is converted to milliseconds, e.g.
                        ' "30" gives 30000; non-numeric text throws into the outer Catch.
                        WebReq.Timeout = txtTimeout.Text * 1000
                        WebReq.Method = "GET"
                        ' Some properties are exposed directly.
                        WebReq.Accept = "application/json"
                        'Add a custom header to the request.
                        WebReq.Headers("X-Auth-Token") = x_auth_token
                        If chkDebug.Checked = True Then
                            WriteLog(True, "DEBUG: Endpoint=" & customerendpoint & endpoint)
                        End If

                        ' GetResponse throws on an HTTP error status, which ends the loop through
                        ' the outer Catch.
                        Dim response1 As HttpWebResponse = WebReq.GetResponse()
                        Call TrafficOptimisation(response1)
                        ' If the response has no Content-Disposition header, the
                        ' ContentDisposition constructor throws on the Nothing value, and that
                        ' exception also ends the loop.
                        Dim header = response1.Headers("Content-Disposition")
                        ' this seems a bit disingenuious, but it will work
                        Dim contentDisposition = New System.Net.Mime.ContentDisposition(header)
                        Dim stream = response1.GetResponseStream()

                        ' Zip mode stores the attachment as a zip entry; otherwise it is written
                        ' as a file at the source path.
                        If IsZipExport() Then
                            ' EXPORT TO ZIP
                            Using ms As New MemoryStream()
                                ' The body is buffered in memory and rewound to position 0 so
                                ' AddStreamToZip reads it from the start.
                                stream.CopyTo(ms)
                                ms.Position = 0
                                Dim zipKey As String = ToZipKey(source)
                                Call AddStreamToZip(zipKey, ms)
                            End Using
                            stream.Close()

                            ' A completed download pushes token_expiry out by
                            ' token_expires_seconds from now, e.g. 3600 gives one hour ahead.
                            token_expiry = DateAdd(DateInterval.Second, token_expires_seconds, Now)
                        Else
                            ' EXPORT TO FILE 
                            'SEP 2020: Need to check if the dir exists
                            Dim targetDir As String = System.IO.Path.GetDirectoryName(source)
                            ' GetDirectoryName returns empty or Nothing for a bare name or a root
                            ' path, so creation is skipped in that case.
                            If Not String.IsNullOrEmpty(targetDir) AndAlso Not Directory.Exists(targetDir) Then
                                Directory.CreateDirectory(targetDir)
                            End If
                            ' File.Create overwrites any existing file at the same path.
                            currentAttachments = File.Create(source)
                            stream.CopyTo(currentAttachments)
                            currentAttachments.Close()

                            token_expiry = DateAdd(DateInterval.Second, token_expires_seconds, Now)
                            'sometimes, the file modified date cannot be less than the creation date on windows OS, so if that happens lets set them both to edit_date
                            Call UpdateFileTimeStamps(source, CDate(document("create_date")), CDate(document("edit_date")), CDate(document("edit_date")))
                        End If
                        response1.Close()

                        ' Metadata is written for each exported attachment, keyed on the
                        ' attachment's own target path.
                        If chkMetadata.Checked = True Then
                            Call WriteMetadata(document, source, "")
                        End If
                    Else
                        ' GetNRLDoc returns Nothing when the link text names no library or
                        ' document, and in that case the attachment is silently passed over.
                        Dim nrldoc = GetNRLDoc(document, attachment)
                        If nrldoc IsNot Nothing Then
                            bolabort = False
                            Dim compressFiles As Boolean = True
                            WriteLog(bolLog, "Exporting NRL for " & nrldoc("data")("document_number") & "." & nrldoc("data")("version") & " " & nrldoc("data")("name"))
                            item1 = lvProgress.Items.Add("Exporting NRL for " & nrldoc("data")("document_number") & "." & nrldoc("data")("version") & " " & nrldoc("data")("name"))
                            item1.ForeColor = Color.LightBlue
                            item1.EnsureVisible()

                            source = GetExportFilename(txtExportFilenameFormat.Text, document, location, wsrootpath, attachment("name"))
                            ' remove the .nrl from the export name
                            source = source.Replace(".nrl", "")

                            ' The linked document's record is exported under the name the link
                            ' attachment would have had.
                            ExportDoc(nrldoc("data"), location, bolabort, compressFiles, source, "")
                        End If
                    End If
                    ' Lets the progress list repaint and UI events run between attachments.
                    Application.DoEvents()
                Next
            End If


        Catch ex As Exception
            ' The line number is found by GetErrorLine and is added to both the log and the
            ' exception record.
            Dim errorline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportAttachments: Line number " & errorline & " : " & ex.Message)
            WriteException("ERROR: in ExportAttachments: Line number " & errorline & " : " & ex.Message, Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the stack frames from the throw point outward and returns the first positive source
    ''' line. Line numbers exist only when debug symbols are present, so without them every frame
    ''' gives 0 and "unknown" is returned.
    ''' </summary>
    Private Function GetErrorLine(ex As System.Exception) As String
        Try
            Dim st As New StackTrace(ex, True)
            For i As Integer = 0 To st.FrameCount - 1
                Dim sf As StackFrame = st.GetFrame(i)
                Dim line As Integer = sf.GetFileLineNumber()
                If line > 0 Then
                    Return line.ToString()
                End If
            Next
        Catch
            ' ignore
        End Try
        Return "unknown"
    End Function
    ''' <summary>
    ''' Exports only the ".nrl" attachments of an email into a subfolder named after the email, e.g.
    ''' number 1234 version 2 gives "location\nrls (1234v2)". Unlike ExportAttachments, it does not
    ''' check for "data" or "attachments", so a missing key throws into the Catch.
    ''' </summary>
    Private Sub ExportNRLs(document As Object, location As String)

        Dim nrl As Object
        Dim outputobject As Object
        Dim attachments As Object
        Dim tmpFolder = System.IO.Path.GetTempPath()
        Dim filename As String
        Dim bolabort As Boolean = False
        Dim compressFiles As Boolean = True
        Dim item1 As ListViewItem
        Dim title As String
        Try
            If document.containskey("name") Then
                title = document("name")
            Else
                title = ""
            End If
            ' ByVal location is extended here, so the caller's path is unchanged.
            location += "\nrls (" & document("document_number") & "v" & document("version") & ")"
            Dim endpoint As String = "/libraries/" + document("database") + "/email/" & document("id")

            outputobject = RestCall(endpoint, "GET", (Not bolAborted), "", 1, False, "ExportNRLs")
            outputobject = outputobject("data")
            attachments = outputobject("attachments")
            For Each attachment In attachments
                If attachment.containskey("name") Then
                    ' The check is case-sensitive for the same reason as in ExportAttachments.
                    If attachment("name").Endswith(".nrl") Then
                        nrl = GetNRLDoc(document, attachment)
                        If nrl IsNot Nothing Then
                            WriteLog(bolLog, "Exporting NRL for " & nrl("data")("document_number") & "." & nrl("data")("version") & " " & nrl("data")("name"))
                            item1 = lvProgress.Items.Add("Exporting NRL for " & nrl("data")("document_number") & "." & nrl("data")("version") & " " & nrl("data")("name"))
                            item1.ForeColor = Color.LightBlue
                            item1.EnsureVisible()
                            ' The "\\?\" prefix is used only to create the folder; the filename
                            ' below is built from the unprefixed location.
                            If chkUseLongFilePaths.Checked Then
                                ' prefix the path string with \\?\ to enable long filepaths
                                If Not Directory.Exists("\\?\" & location) Then
                                    Directory.CreateDirectory("\\?\" & location)
                                End If
                            Else
                                If Not Directory.Exists(location) Then
                                    Directory.CreateDirectory(location)
                                End If
                            End If
                            ' Path.GetFileName drops any folder parts contained in the linked
                            ' document's name, so the file always lands directly in the nrls
                            ' folder.
                            filename = Path.Combine(location, Path.GetFileName(nrl("data")("name") + "." + nrl("data")("extension")))
                            Call ExportDoc(nrl("data"), location, bolabort, compressFiles, filename, "")
                        End If
                    End If
                End If
                Application.DoEvents()
            Next
        Catch ex As Exception
            Dim errorline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportNRLs: Line number " & errorline & " : " & ex.Message)
            WriteException("ERROR: in ExportNRLs: Line number " & errorline & " : " & ex.Message, Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Downloads a ".nrl" link attachment to a temp file and reads it back as text, then deletes
    ''' the file. It pulls the library and document reference out of the text and returns the
    ''' RestCall result for that document, or Nothing if either part is missing. It has no Try, so
    ''' download or parse failures propagate to the calling export's Catch.
    ''' </summary>
    Private Function GetNRLDoc(document As Object, attachment As Object)
        Dim dummyFile As String
        Dim contentDisposition As System.Net.Mime.ContentDisposition

        GetNRLDoc = Nothing

        ' download the attachment to temp dir, read it
        ' then delete it
        dummyFile = System.IO.Path.GetTempFileName()
        ' Uses the same attachment download endpoint as ExportAttachments, so both need the parent
        ' email's database and id plus the attachment id.
        Dim endpoint As String = "/libraries/" + document("database") + "/email/" & document("id") & "/attachments/" + attachment("id") + "/download"
        RefreshToken()
        'build the request

        Dim WebReq As HttpWebRequest = WebRequest.CreateHttp(customerendpoint & endpoint)
        ' Seconds from the timeout box are turned into milliseconds, as in ExportAttachments.
        WebReq.Timeout = txtTimeout.Text * 1000
        WebReq.Method = "GET"
        ' Some properties are exposed directly.
        WebReq.Accept = "application/json"
        'Add a custom header to the request.
        WebReq.Headers("X-Auth-Token") = x_auth_token
        If chkDebug.Checked = True Then
            WriteLog(True, "DEBUG: Endpoint=" & customerendpoint & endpoint)
        End If

        ' An HTTP error status throws out of this function to the caller.
        Dim response1 As HttpWebResponse = WebReq.GetResponse()
        Call TrafficOptimisation(response1)
        Dim header = response1.Headers("Content-Disposition")
        contentDisposition = New System.Net.Mime.ContentDisposition(header)

        ' Save the file to disk.
        Dim fs As FileStream = File.OpenWrite(dummyFile)

        ' Copy the response to the file
        Dim response_stream As Stream = response1.GetResponseStream()
        ' The whole response body is copied to the temp file before the response is closed.
        response_stream.CopyTo(fs)

        ' Close the file stream and the response
        fs.Close()
        response1.Close()

        ' GetTempFileName already created the file, so this normally succeeds even for an empty
        ' body; the text is deleted right after reading.
        If File.Exists(dummyFile) Then
            Dim filetext As String = File.ReadAllText(dummyFile)
            File.Delete(dummyFile)
            ' this is the shadow text for the attachment
            Dim db As String
            Dim id As String
            Dim docnumver As String
            ' Each capture runs to the next colon, or to the end of the text if none follows, e.g.
            ' "!document:1234,2:" gives "1234,2".
            Dim regexMatch = Regex.Match(filetext, "!database:([^:]+)")
            db = If(regexMatch.Success, regexMatch.Groups(1).Value, "")
            regexMatch = Regex.Match(filetext, "!document:([^:]+)")
            id = If(regexMatch.Success, regexMatch.Groups(1).Value, "")
            docnumver = ""
            Dim bolAbort As Boolean = False
            Dim compressFiles As Boolean = True
            Dim restcallAborted = False
            ' Both the library and the document id are required; with either empty the function
            ' keeps its Nothing result.
            If db <> "" And id <> "" Then
                ' get the doc object for the id to compare versions
                docnumver = db + "!" + id.Replace(",", ".")
                endpoint = "/libraries/" & db & "/documents/" & docnumver
                ' A fresh False flag is passed, so this lookup runs regardless of the form's abort
                ' state.
                GetNRLDoc = RestCall(endpoint, "GET", restcallAborted, "", 1, False, "GetNRLDoc")
            End If
        End If
    End Function

End Class
