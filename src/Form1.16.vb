' Option Compare Text makes every string comparison here case-insensitive, so Select Case labels
' such as "databases" match however the server cases its keys. The code keeps an access token
' current, either through a session object or through an OAuth2 refresh-token POST, and exports
' every document matched by a saved search folder. ExportSearchFolder reads the folder's search
' profile and builds one documents query per listed library. It pages through each query by
' offset, hands each document to ExportDoc with retries, and writes report rows. The form fields
' bolAborted, bolProcessing, LastRestError, totalsize and the report filenames are shared with the
' rest of the form and steer or record each step.
Option Compare Text
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Web
Imports System.Web.Script.Serialization
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Newtonsoft.Json
Imports SharpCompress.Archives.Rar
Imports iManage

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Common"


    ''' <summary>
    ''' Picks the refresh path from rbiManage. When it is unchecked, the session object renews
    ''' itself, and only when it exists and reports that it is not connected. When it is checked,
    ''' the token endpoint is called with the stored refresh token.
    ''' </summary>
    Private Sub RefreshToken()
        Try
            If rbiManage.Checked = False Then
                If session IsNot Nothing Then
                    If session.Connected = False Then
                        session.renewAuthToken()
                        x_auth_token = session.authToken
                        WriteLog(bolLog, "Token Refreshed (session)")
                    End If
                End If
            Else

                ' Refreshes only when token_expiry is not later than ten seconds before now.
                ' Example: with expiry 12:00:00, at 12:00:05 the cutoff is 11:59:55, the expiry is
                ' later, so nothing happens. At 12:00:15 the cutoff is 12:00:05 and the refresh
                ' runs.
                If token_expiry > DateAdd(DateInterval.Second, -10, Now) = False Then

                    Dim webrequesturl As String = txtServerURL.Text & "/auth/oauth2/token"

                    Dim webrequest As HttpWebRequest = DirectCast(HttpWebRequest.Create(webrequesturl), HttpWebRequest)
                    Dim postData As String = "grant_type=refresh_token"
                    ' The refresh token is URL-encoded because it can contain characters reserved
                    ' in a form body. The client id and secret are appended exactly as stored.
                    postData += "&refresh_token=" + HttpUtility.UrlEncode(refresh_token)
                    postData += "&client_id=" + client_id
                    postData += "&client_secret=" + client_secret
                    ' ContentLength must equal the byte count of the body and be set before
                    ' GetRequestStream is opened.
                    Dim data As Byte() = Encoding.ASCII.GetBytes(postData)
                    webrequest.Method = "POST"
                    webrequest.ContentType = "application/x-www-form-urlencoded"
                    webrequest.ContentLength = data.Length

                    Using stream As Stream = webrequest.GetRequestStream()
                        stream.Write(data, 0, data.Length)
                    End Using

                    If chkDebug.Checked = True Then
                        WriteLog(True, "DEBUG: Endpoint=" & webrequesturl)
                    End If

                    Dim jsonResponse As String
                    ' GetResponse throws on a non-success HTTP status. The Catch below handles it,
                    ' and the token fields keep their old values.
                    Using response As HttpWebResponse = DirectCast(webrequest.GetResponse(), HttpWebResponse)
                        Using reader As New StreamReader(response.GetResponseStream())
                            jsonResponse = reader.ReadToEnd()
                        End Using
                    End Using
                    ' Deserializing to Object yields a string-keyed dictionary, read through
                    ' late-bound Item calls. A missing key throws and lands in the Catch.
                    Dim responselist As Object = New JavaScriptSerializer().Deserialize(Of [Object])(jsonResponse)
                    x_auth_token = responselist.Item("access_token")
                    refresh_token = responselist.Item("refresh_token")
                    ' expires_in is a number of seconds added to the current time. Example: 3600
                    ' received at 10:00:00 gives an expiry of 11:00:00.
                    token_expiry = DateAdd(DateInterval.Second, responselist.Item("expires_in"), Now)
                    WriteLog(bolLog, "Token Refreshed (url)")
                End If
            End If
        Catch ex As Exception
            ' Errors are logged twice, to the log and to the exception record, and are not
            ' rethrown. The caller carries on with whatever token was already held.
            Dim line As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in RefreshToken: Line number " & line & " : " & ex.Message)
            WriteException("ERROR: in RefreshToken: Line number " & line & " : " & ex.Message, Nothing, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' The counters are only ever incremented here, never reset, so a caller can total them over
    ''' several folders. Documents go under location. counter tracks documents reached across every
    ''' library, and it controls both the first report row's level and whether the list is closed at
    ''' the end.
    ''' </summary>
    Private Sub ExportSearchFolder(ByVal db As String, ByVal folderid As String, ByVal location As String, ByRef exporteddocs As Integer, ByRef faileddocs As Integer, ByRef duplicatedocs As Integer, ByRef totaldocsinfolder As Integer)
        Dim search_json As String = ""
        Dim counter As Integer = 0
        Try

            Dim endpoint As String = "/libraries/" & db & "/search-folders/" & folderid
            ' bolAborted is tested after every RestCall. When it is set, processing stops and the
            ' sub returns at once, without writing the closing report row.
            Dim res As Object = RestCall(endpoint, "GET", bolAborted, "", 1, False, "ExportSearchFolder")
            If bolAborted Then
                bolProcessing = False
                Exit Sub
            End If
            ' A Nothing result together with a recorded error means the folder read failed. That
            ' failure is shown in red, logged, and ends the sub. A Nothing result with no error
            ' falls through, and nothing is exported.
            If res Is Nothing AndAlso LastRestError.HasError Then
                With lvProgress.Items.Add("Failed to read search folder " & folderid & " (HTTP " & LastRestError.StatusCode & "): " & LastRestError.Message)
                    .ForeColor = Color.Red
                    .EnsureVisible()
                End With
                WriteLog(bolLog, "ERROR: ExportSearchFolder search-folder read failed " & LastRestError.StatusCode & " for " & LastRestError.Endpoint & " : " & LastRestError.Message)
                WriteException("ExportSearchFolder: could not read search folder " & folderid & " (HTTP " & LastRestError.StatusCode & ")", Nothing, Nothing)
                Exit Sub
            End If

            If res IsNot Nothing AndAlso res.containskey("data") Then
                res = res.Item("data")
                If res.containskey("searchprofile") Then

                    ' values comes from the profile's "databases" entry, a comma-separated list of
                    ' libraries. For example, "DB1,DB2" yields two queries.
                    Dim values As String()
                    For Each reslist As Object In res.Item("searchprofile")
                        Dim label = reslist.key
                        Select Case label
                            Case = "databases"
                                ' Split keeps any spaces around the commas, so each name is used
                                ' exactly as it appears in the list.
                                values = reslist.value.tostring.Split(",")
                        End Select
                    Next
                    Dim slist As New List(Of String)
                    Dim x As String
                    For Each x In values
                        ' Each query asks for standard paging with a total count, and
                        ' doclimitexport results per page.
                        search_json = "/libraries/" & x & "/documents?paging_mode=standard&total=true&limit=" & doclimitexport.ToString
                        ' Every profile entry becomes a query parameter. "databases" matches an
                        ' empty Case so it is skipped, and unknown keys pass through unchanged
                        ' under Case Else.
                        For Each reslist As Object In res.Item("searchprofile")
                            Dim label = reslist.key
                            Select Case label
                                Case = "databases"
                                Case = "container"
                                    ' The container id is prefixed with the folder's own library
                                    ' db, not the loop's library x. Example: db "LIB" and value
                                    ' "123" give container_id=LIB!123.
                                    search_json = search_json & "&container_id=" & db + "!" + reslist.value
                                Case = "comments_fulltext"
                                    ' Only the free-text values are escaped. Every other value is
                                    ' appended raw.
                                    search_json = search_json & "&comments=" & Uri.EscapeDataString(CStr(reslist.value))
                                Case = "docnum"
                                    search_json = search_json & "&document_number=" & reslist.value
                                Case = "version"
                                    search_json = search_json & "&document_version=" & reslist.value
                                Case = "create_date_relative"
                                    search_json = search_json & "&create_date=" & reslist.value
                                Case = "create_date_start"
                                    search_json = search_json & "&create_date_from=" & reslist.value
                                Case = "create_date_end"
                                    search_json = search_json & "&create_date_to=" & reslist.value
                                Case = "edit_date_relative"
                                    search_json = search_json & "&edit_date=" & reslist.value
                                Case = "edit_date_start"
                                    search_json = search_json & "&edit_date_from=" & reslist.value
                                Case = "edit_date_end"
                                    search_json = search_json & "&edit_date_to=" & reslist.value
                                ' These two flags are added whenever the key is present, whatever
                                ' its value.
                                Case = "emails_only"
                                    search_json &= "&email_only=true"
                                Case = "documents_only"
                                    search_json &= "&exclude_emails=true"
                                Case = "fulltext"
                                    search_json = search_json & "&anywhere=" & Uri.EscapeDataString(CStr(reslist.value))
                                Case Else
                                    search_json = search_json & "&" & reslist.key & "=" & reslist.value
                            End Select
                        Next
                        ' Asks for older versions too, unless the user limited the export to
                        ' latest versions.
                        If chkLatestVersionsOnly.Checked = False Then search_json = search_json + "&latest=false"
                        slist.Add(search_json)
                        WriteLog(bolLog, "GetSearchFolderURL=" & search_json)
                    Next
                    'process a search for each database, combining the results into one report

                    For Each link In slist
                        Dim newlink As String = link
                        Dim bolMore As Boolean = True
                        Dim offset As Integer = 0
                        ' Paging continues until a page is empty or fails, licensing stops it, or
                        ' bolProcessing is cleared.
                        While bolMore And bolProcessing
                            ' The offset is always appended to the base link, so offset parameters
                            ' never pile up. The first page carries none.
                            If offset > 0 Then newlink = link & "&offset=" & offset.ToString
                            Dim resultlist As Object = RestCall(newlink, "GET", bolAborted, "", 1, False, "ExportSearchFolder")
                            If bolAborted Then
                                bolProcessing = False
                                Exit Sub
                            End If
                            ' A failed or empty call ends paging for this library only. An error
                            ' is reported, and the remaining libraries are still searched.
                            If resultlist Is Nothing Then
                                bolMore = False
                                If LastRestError.HasError Then
                                    With lvProgress.Items.Add("Failed to retrieve search results (HTTP " & LastRestError.StatusCode & "): " & LastRestError.Message)
                                        .ForeColor = Color.Red
                                        .EnsureVisible()
                                    End With
                                    WriteLog(bolLog, "ERROR: ExportSearchFolder listing failed " & LastRestError.StatusCode & " for " & LastRestError.Endpoint & " : " & LastRestError.Message)
                                    WriteException("ExportSearchFolder: could not list search results (HTTP " & LastRestError.StatusCode & ")", Nothing, Nothing)
                                Else
                                    Console.WriteLine("No docs")
                                End If
                            Else
                                ' An empty results array marks the end of the data for this
                                ' library.
                                resultlist = resultlist.Item("data").Item("results")
                                If resultlist.length = 0 Then
                                    Console.WriteLine("No docs2")
                                    bolMore = False
                                Else
                                    For Each reslist As Object In resultlist
                                        counter = counter + 1
                                        Console.WriteLine(counter.ToString + " " + reslist.Item("id"))
                                        If chkDebug.Checked = True Then
                                            WriteLog(True, "DEBUG: Exporting Doc=" + reslist.Item("id"))
                                        End If


                                        ' Retry loop for one document. bolsuccess keeps the loop
                                        ' running and is passed to ExportDoc along with
                                        ' bolcontinue. The failure branches below end the loop by
                                        ' clearing bolsuccess. After a True return, the loop
                                        ' depends on the value bolsuccess holds after ExportDoc.
                                        Dim bolsuccess As Boolean = True
                                        Dim attempts As Integer = 0
                                        Dim bolcontinue As Boolean = False
                                        Dim bolexportsuccess As Boolean = False
                                        While bolsuccess
                                            ' Retry notices appear from the second attempt onward.
                                            If attempts > 0 Then
                                                With lvProgress.Items.Add("Error exporting " & reslist.Item("id") & "...Retrying export (" & attempts.ToString & ")")
                                                    .EnsureVisible()
                                                    .ForeColor = Color.DarkOrange
                                                End With
                                                WriteLog(bolLog, "Error exporting " & reslist.Item("id") & "...Retrying export (" & attempts.ToString & ")")
                                                WriteException("Error exporting " & reslist.Item("id") & "...Retrying export (" & attempts.ToString & ")", Nothing, Nothing)
                                            End If
                                            Dim strfilepath As String = ""
                                            If ExportDoc(reslist, location, bolcontinue, bolsuccess, strfilepath, "") Then
                                                bolexportsuccess = True
                                                exporteddocs = exporteddocs + 1
                                                totalsize += reslist.Item("size")
                                                'write to report
                                                Dim strRelPath As String = strfilepath.Replace(txtExportTo.Text, "")
                                                If strRelPath.StartsWith("\") Then strRelPath = strRelPath.Substring(1)
                                                Dim strfilename As String = ""
                                                ' Falls back to the document number when the result
                                                ' has no name.
                                                If reslist.containskey("name") Then strfilename = reslist.Item("name") Else strfilename = reslist.Item("document_number")
                                                ' The first document reached overall gets a Value3
                                                ' row and all later ones get Value2. Because counter
                                                ' counts documents reached rather than exported, a
                                                ' failed first document means no Value3 row is
                                                ' written.
                                                If counter = 1 Then
                                                    ' The workspace report gets the same row, but only
                                                    ' when enabled and a filename is set.
                                                    If chkWorkspaceReports.Checked And reportWSfilename <> "" Then WriteReportRow(reportWSfilename, AllowedLevelValues.Value3, strfilename & "." & reslist.Item("extension"), strRelPath, "", reslist.Item("extension"))
                                                    WriteReportRow(reportfilename, AllowedLevelValues.Value3, strfilename & "." & reslist.Item("extension"), strRelPath, "", reslist.Item("extension"))
                                                Else
                                                    If chkWorkspaceReports.Checked And reportWSfilename <> "" Then WriteReportRow(reportWSfilename, AllowedLevelValues.Value2, strfilename & "." & reslist.Item("extension"), strRelPath, "", reslist.Item("extension"))
                                                    WriteReportRow(reportfilename, AllowedLevelValues.Value2, strfilename & "." & reslist.Item("extension"), strRelPath, "", reslist.Item("extension"))
                                                End If
                                            Else
                                                ' When ExportDoc returns False with bolcontinue set,
                                                ' the document is counted as a duplicate. It is not
                                                ' retried and not reported as failed.
                                                If bolcontinue Then
                                                    duplicatedocs += 1
                                                    bolsuccess = False
                                                    bolexportsuccess = True
                                                Else
                                                    ' attempts runs from 0 to 9, so a document gets ten
                                                    ' tries. The tenth failure counts it as failed.
                                                    If attempts >= 9 Then
                                                        faileddocs += 1
                                                        bolsuccess = False
                                                        bolexportsuccess = False
                                                    Else
                                                        attempts += 1
                                                    End If
                                                End If

                                            End If
                                            ' DoEvents keeps the form responsive and lets a cancel
                                            ' action clear bolProcessing between attempts.
                                            Application.DoEvents()
                                        End While
                                        If bolexportsuccess = False Then
                                            With lvProgress.Items.Add("Export failed for document: " & reslist.Item("id"))
                                                .EnsureVisible()
                                                .ForeColor = Color.Red
                                            End With
                                            WriteLog(bolLog, "ERROR: Export failed for document: " & reslist.Item("id"))
                                            WriteException("ERROR: Export failed for document: " & reslist.Item("id"), Nothing, Nothing)
                                        End If
                                        ' Cancellation is checked after each document, and it
                                        ' stops both this page and further paging.
                                        If bolProcessing = False Then
                                            bolMore = False
                                            Exit For
                                        End If
                                        Application.DoEvents()
                                    Next
                                    ' Without either license flag, only the first page of each
                                    ' library is processed, so the page size caps the count per
                                    ' library.
                                    If bolLicensedExport = False And bolLicensedExportPro = False Then
                                        bolMore = False
                                        With lvProgress.Items.Add("No export license: Only 10 documents per folder can be export")
                                            .EnsureVisible()
                                            .ForeColor = Color.DarkOrange
                                        End With
                                    End If

                                End If
                                ' The offset advances by the page size. Example: with a limit of
                                ' 100, pages start at 0, 100, 200.
                                offset += doclimitexport
                            End If
                        End While
                    Next

                End If

            End If

            ' Closes the report list only when at least one document was reached. The workspace
            ' report is closed under the same conditions as its rows.
            If counter > 0 Then
                WriteReportRow(reportfilename, AllowedLevelValues.Value4, "</OL>", "", "", "")
                If chkWorkspaceReports.Checked And reportWSfilename <> "" Then WriteReportRow(reportWSfilename, AllowedLevelValues.Value4, "</OL>", "", "", "")
            End If

        Catch ex As Exception
            ' Exceptions are logged and swallowed. The ByRef counters keep whatever partial totals
            ' were reached.
            Dim line As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportSearchFolder: Line number " & line & " : " & ex.Message)
            WriteException("ERROR: in ExportSearchFolder: Line number " & line & " : " & ex.Message, Nothing, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True for every document, whatever is passed.
    ''' </summary>
    Private Function ExportAllowed(document As Object) As Boolean
        Return True
    End Function

#End Region

End Class
