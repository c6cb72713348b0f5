' Keeps the OAuth access token current and exports the documents matched by a saved search folder,
' as part of Form1. RefreshToken either posts a refresh_token grant to the server's token endpoint
' or renews the session's token, and updates the shared fields x_auth_token, refresh_token and
' token_expiry. ExportSearchFolder reads the folder definition through RestCall and builds one
' document-search URL per library named in its databases criterion. It then pages through each URL
' and passes every result to ExportDoc with retries, adding outcomes to the caller's ByRef
' counters and writing report rows. Failures are logged through WriteLog and WriteException rather
' than thrown, and Option Compare Text makes the string matches in Select Case ignore case.
Option Compare Text
Imports System.IO
Imports System.Text
Imports System.ComponentModel
Imports System.Net
Imports iwhost
Imports iwto
Imports iManage.Work.Tools.Host
Imports SharpCompress
Imports System.Net.Http
Imports System.Web
Imports IWInterfaces
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Chooses the token source from rbiManage: the checked case talks to the OAuth endpoint over
    ''' HTTP, and the other case relies on the session object.
    ''' </summary>
    Private Sub RefreshToken()
        Try

            If rbiManage.Checked Then

                ' Refreshes only once the token has been expired for at least 10 seconds: a token
                ' that expired 5 seconds ago is kept, and one that expired 10 or more seconds ago
                ' is replaced.
                If token_expiry <= DateAdd(DateInterval.Second, -10, Now) Then
                    Dim endpoint As String = txtServerURL.Text + "/auth/oauth2/token"

                    Dim request As HttpWebRequest = WebRequest.Create(endpoint)

                    Dim postData As String = "grant_type=refresh_token"
                    postData += ("&refresh_token=" + HttpUtility.UrlEncode(refresh_token))
                    postData += ("&client_id=" + client_id)
                    postData += ("&client_secret=" + client_secret)

                    ' The form body is sent as ASCII bytes, and ContentLength is set from this
                    ' byte count so the header matches what is written to the request stream.
                    Dim data As Byte() = Encoding.ASCII.GetBytes(postData)

                    request.Method = "POST"
                    request.ContentType = "application/x-www-form-urlencoded"
                    request.ContentLength = data.Length

                    ' The body has to be written and the stream closed before GetResponse is
                    ' called, because that call sends the request.
                    Using stream = request.GetRequestStream()
                        stream.Write(data, 0, data.Length)
                    End Using

                    If chkDebug.Checked = True Then
                        WriteLog(True, "DEBUG: Endpoint=" + endpoint)
                    End If
                    ' HttpWebRequest throws a WebException for an error status, so a rejected
                    ' refresh goes to the Catch block and leaves the stored token values as they
                    ' were.
                    Dim response = request.GetResponse()
                    Dim respstream = New StreamReader(response.GetResponseStream()).ReadToEnd()

                    Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()

                    ' Deserializing to Object turns the JSON object into a dictionary, which the
                    ' late-bound lookups below index by key.
                    Dim deserializedresponse = serializer.Deserialize(Of Object)(respstream)

                    ' The fields are assigned in order, so if a key is missing the lookup throws
                    ' part way through and only the fields before it are updated.
                    x_auth_token = deserializedresponse("access_token")
                    refresh_token = deserializedresponse("refresh_token")
                    ' expires_in is in seconds from now, so a value of 1800 sets the expiry 30
                    ' minutes ahead; the check above then leaves the token alone until 10 seconds
                    ' after that.
                    token_expiry = DateAdd(DateInterval.Second, deserializedresponse("expires_in"), Now)

                    WriteLog(bolLog, "Token Refreshed (url)")
                End If

            Else
                ' In session mode nothing happens without a session, and the token is renewed only
                ' when the session reports itself as not connected.
                If Not session Is Nothing Then
                    If session.Connected = False Then
                        session.RenewAuthToken()
                        x_auth_token = session.AuthToken
                        WriteLog(bolLog, "Token Refreshed (session)")
                    End If
                End If

            End If


        Catch ex As Exception
            ' GetErrorLine supplies the line number that is included in both the log entry and the
            ' exception record.
            Dim line = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in RefreshToken: Line number " + line + " : " + ex.Message)
            WriteException("ERROR: in RefreshToken: Line number " + line + " : " + ex.Message, Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The ByRef counters are only incremented here and never reset, so a caller can total them
    ''' across several folders.
    ''' </summary>
    Private Sub ExportSearchFolder(ByVal db As String, ByVal folderid As String, ByVal location As String, ByRef exporteddocs As Integer, ByRef faileddocs As Integer, ByRef duplicatedocs As Integer, ByRef totaldocsinfolder As Integer)
        Try

            Dim endpoint As String
            Dim searchfolder As Object
            Dim rows() As String
            Dim folder_urls As New List(Of String)
            Dim url As String = ""
            Dim bolDupName As Boolean = False

            Dim keepProcessing As Boolean = True
            Dim docnum As Integer = 0

            Dim urlbasepaged As String
            Dim offset As Integer = 0

            Dim doclist As Object

            Dim lvItem As ListViewItem
            Dim bolContinue As Boolean = True
            Dim ntries As Integer = 0

            Dim bolExported As Boolean

            Dim exportlocation As String = ""
            endpoint = "/libraries/" + db + "/search-folders/" + folderid

            ' Reads the search folder definition first, because its searchprofile criteria decide
            ' which libraries are queried and which filters are added.
            searchfolder = RestCall(endpoint, "GET", Not bolAborted, "", 1, False, "ExportSearchFolder")
            ' An abort stops the whole export and exits before the report list is closed at the
            ' end of this method.
            If bolAborted = True Then
                bolProcessing = False
                Exit Sub
            End If
            ' A Nothing result with a recorded REST error is shown in red and ends the export; a
            ' Nothing result without an error builds no URLs, so nothing is exported.
            If searchfolder Is Nothing AndAlso LastRestError.HasError Then
                lvItem = lvProgress.Items.Add("Failed to read search folder " + folderid + " (HTTP " + CStr(LastRestError.StatusCode) + "): " + LastRestError.Message)
                lvItem.ForeColor = Color.Red
                lvItem.EnsureVisible()
                WriteLog(bolLog, "ERROR: ExportSearchFolder search-folder read failed " + CStr(LastRestError.StatusCode) + " for " + LastRestError.Endpoint + " : " + LastRestError.Message)
                WriteException("ExportSearchFolder: could not read search folder " + folderid + " (HTTP " + CStr(LastRestError.StatusCode) + ")", Nothing, Nothing)
                Exit Sub
            End If
            If searchfolder IsNot Nothing Then
                If searchfolder.containskey("data") Then
                    searchfolder = searchfolder("data")
                    If searchfolder.containskey("searchprofile") Then
                        ' This first pass only finds the databases criterion, because each library
                        ' needs its own URL before the other criteria are added to it.
                        For Each criteria In searchfolder("searchprofile")

                            Select Case criteria.key
                                Case "databases"
                                    ' The comma-separated list becomes one entry per library, so
                                    ' "A,B" gives two URLs; rows is set only here, so the loop
                                    ' below depends on a databases criterion being present.
                                    rows = criteria.value.tostring.Split(",")
                            End Select
                        Next
                        For Each databaseid In rows
                            ' Each URL asks for standard paging with a total and a page size of
                            ' doclimitexport, which is also the step used for offset further down.
                            url = "/libraries/" + databaseid + "/documents?paging_mode=standard&total=true&limit=" + doclimitexport.ToString

                            ' Translates each saved criterion into a query parameter; databases is
                            ' skipped because it has already been used, and keys with no mapping
                            ' are passed through as key=value.
                            For Each criteria In searchfolder("searchprofile")
                                Select Case criteria.key
                                    Case "databases"

                                    Case "container"
                                        ' The container id joins this method's db argument, not
                                        ' the current library, with the criterion value, so db "X"
                                        ' and value "5" give container_id=X!5.
                                        url = url & "&container_id=" & db + "!" + criteria.value
                                    Case "comments_fulltext"
                                        url = url & "&comments=" & criteria.value

                                    Case "docnum"
                                        url = url & "&document_number=" & criteria.value

                                    Case "version"
                                        url = url & "&document_version=" & criteria.value

                                    Case "create_date_relative"
                                        url = url & "&create_date=" & criteria.value

                                    Case "create_date_start"
                                        url = url & "&create_date_from=" & criteria.value

                                    Case "create_date_end"
                                        url = url & "&create_date_to=" & criteria.value

                                    Case "edit_date_relative"
                                        url = url & "&edit_date=" & criteria.value

                                    Case "edit_date_start"
                                        url = url & "&edit_date_from=" & criteria.value

                                    Case "edit_date_end"
                                        url = url & "&edit_date_to=" & criteria.value

                                    ' The two email flags ignore the criterion's value and add a
                                    ' fixed parameter whenever the key is present.
                                    Case "emails_only"
                                        url += "&email_only=true"

                                    Case "documents_only"
                                        url += "&exclude_emails=true"

                                    Case "fulltext"
                                        url = url & "&anywhere=" & criteria.value

                                    Case Else
                                        url = url & "&" & criteria.key & "=" & criteria.value
                                End Select

                            Next

                            ' Unchecking the option adds latest=false so that older versions are
                            ' returned as well; when it is checked the server's default applies.
                            If chkLatestVersionsOnly.Checked = False Then
                                url += "&latest=false"
                            End If

                            folder_urls.Add(url)

                            WriteLog(bolLog, "GetSearchFolderURL=" + url)
                        Next
                    End If
                End If
            End If

            ' Each library URL is paged on its own, starting again at offset zero.
            For Each searchfolderurl In folder_urls
                url = searchfolderurl
                keepProcessing = True
                offset = 0
                ' Paging also stops once bolProcessing is cleared, for example by the abort check
                ' below.
                While keepProcessing = True And bolProcessing
                    ' The first page has no offset; with a page size of 100, the later pages ask
                    ' for offset=100, then 200, and so on.
                    If offset > 0 Then
                        urlbasepaged = searchfolderurl + "&offset=" + offset.ToString
                    Else
                        urlbasepaged = searchfolderurl
                    End If

                    doclist = RestCall(urlbasepaged, "GET", Not bolAborted, "", 1, False, "ExportSearchFolder")
                    If bolAborted = True Then
                        bolProcessing = False
                        Exit Sub
                    End If
                    ' A failed or empty call ends paging for this URL only, and the loop moves on
                    ' to the next library's URL.
                    If doclist Is Nothing Then
                        keepProcessing = False
                        If LastRestError.HasError Then
                            lvItem = lvProgress.Items.Add("Failed to retrieve search results (HTTP " + CStr(LastRestError.StatusCode) + "): " + LastRestError.Message)
                            lvItem.ForeColor = Color.Red
                            lvItem.EnsureVisible()
                            WriteLog(bolLog, "ERROR: ExportSearchFolder listing failed " + CStr(LastRestError.StatusCode) + " for " + LastRestError.Endpoint + " : " + LastRestError.Message)
                            WriteException("ExportSearchFolder: could not list search results (HTTP " + CStr(LastRestError.StatusCode) + ")", Nothing, Nothing)
                        Else
                            Console.WriteLine("No docs")
                        End If
                    Else
                        doclist = doclist("data")("results")
                        ' An empty results page means the previous page was the last one.
                        If doclist.length = 0 Then
                            Console.WriteLine("No docs2")
                            keepProcessing = False
                        Else
                            For Each doc In doclist
                                ' docnum counts every attempted document across all URLs and
                                ' pages, and it decides which report level is used and whether the
                                ' list is closed.
                                docnum += 1

                                Console.WriteLine(docnum.ToString + " " + doc("id"))
                                If chkDebug.Checked = True Then
                                    WriteLog(True, "DEBUG: Exporting Doc=" + doc("id"))
                                End If
                                bolContinue = True
                                ntries = 0
                                ' Each document gets at most 10 attempts: ntries goes from 0 to 9
                                ' and a failure at 9 counts as final. A successful export does not
                                ' clear bolContinue here, so leaving the loop after success
                                ' depends on ExportDoc changing it.
                                While bolContinue = True
                                    If ntries > 0 Then
                                        lvItem = lvProgress.Items.Add("Error exporting " + doc("id") + "...Retrying export (" + ntries.ToString + ")")
                                        lvItem.EnsureVisible()
                                        lvItem.ForeColor = Color.DarkOrange

                                        WriteLog(bolLog, "Error exporting " + doc("id") + "...Retrying export (" + ntries.ToString + ")")
                                        WriteException("Error exporting " + doc("id") + "...Retrying export (" + ntries.ToString + ")", Nothing, Nothing)
                                    End If
                                    If ExportDoc(doc, location, bolDupName, bolContinue, exportlocation, "") = True Then

                                        bolExported = True
                                        exporteddocs += 1
                                        ' totalsize adds up the reported size of exported
                                        ' documents only.
                                        totalsize += doc("size")

                                        ' Removing the export root gives a relative path, so a
                                        ' root of C:\Out and a location of C:\Out\Matter produce
                                        ' "Matter" once the leading backslash is removed.
                                        Dim strExportLoc As String = exportlocation.Replace(txtExportTo.Text, "")
                                        If strExportLoc.StartsWith("\") Then strExportLoc = strExportLoc.Substring(1)
                                        Dim filename As String = ""
                                        ' The name falls back to the document number when the
                                        ' result has no name field.
                                        If doc.containskey("name") Then
                                            filename = doc("name")
                                        Else
                                            filename = doc("document_number")

                                        End If

                                        ' The first attempted document writes a Value3 row and
                                        ' later ones write Value2, so if the first document fails
                                        ' no Value3 row is written.
                                        If docnum = 1 Then
                                            ' Workspace reports get the same row only when that
                                            ' option is on and a workspace report file name has
                                            ' been set.
                                            If chkWorkspaceReports.Checked = True And reportWSfilename <> "" Then
                                                WriteReportRow(reportWSfilename, AllowedLevelValues.Value3, filename + "." + doc("extension"), strExportLoc, "", doc("extension"))
                                            End If
                                            WriteReportRow(reportfilename, AllowedLevelValues.Value3, filename + "." + doc("extension"), strExportLoc, "", doc("extension"))

                                        Else
                                            If chkWorkspaceReports.Checked = True And reportWSfilename <> "" Then
                                                WriteReportRow(reportWSfilename, AllowedLevelValues.Value2, filename + "." + doc("extension"), strExportLoc, "", doc("extension"))
                                            End If
                                            WriteReportRow(reportfilename, AllowedLevelValues.Value2, filename + "." + doc("extension"), strExportLoc, "", doc("extension"))
                                        End If
                                    Else
                                        ' A duplicate name counts as handled: it is added to
                                        ' duplicatedocs, retrying stops, and no failure message is
                                        ' shown.
                                        If bolDupName Then
                                            duplicatedocs += 1
                                            bolContinue = False
                                            bolExported = True

                                        Else
                                            If ntries >= 9 Then
                                                faileddocs += 1
                                                bolContinue = False
                                                bolExported = False
                                            Else
                                                ntries += 1
                                            End If
                                        End If
                                    End If
                                    ' DoEvents keeps the form responsive during retries and lets
                                    ' flags such as bolProcessing change between attempts.
                                    System.Windows.Forms.Application.DoEvents()
                                End While
                                ' Only documents whose final state is not exported get the red
                                ' failure entry and log records.
                                If Not bolExported Then
                                    lvItem = lvProgress.Items.Add("Export failed for document: " + doc("id"))
                                    lvItem.EnsureVisible()
                                    lvItem.ForeColor = Color.Red
                                    WriteLog(bolLog, "ERROR: Export failed for document: " + doc("id"))
                                    WriteException("ERROR: Export failed for document: " + doc("id"), Nothing, Nothing)
                                End If
                                If bolProcessing = False Then
                                    keepProcessing = False
                                    Exit For
                                End If
                                System.Windows.Forms.Application.DoEvents()

                            Next

                            ' Without either export license, only the first page of each URL is
                            ' processed and a warning is shown.
                            If bolLicensedExport = False And bolLicensedExportPro = False Then
                                keepProcessing = False
                                lvItem = lvProgress.Items.Add("No export license: Only 10 documents per folder can be export")
                                lvItem.EnsureVisible()
                                lvItem.ForeColor = Color.DarkOrange

                            End If
                        End If
                        ' The offset moves forward by exactly the page size that was requested in
                        ' the URL.
                        offset += doclimitexport
                    End If

                End While
            Next
            ' The closing "</OL>" row is written only if at least one document was attempted, in
            ' both the main report and the workspace report when that one is enabled.
            If docnum > 0 Then
                WriteReportRow(reportfilename, AllowedLevelValues.Value4, "</OL>", "", "", "")
                If chkWorkspaceReports.Checked = True And reportWSfilename <> "" Then
                    WriteReportRow(reportWSfilename, AllowedLevelValues.Value4, "</OL>", "", "", "")
                End If
            End If
        Catch ex As Exception
            Dim line = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportSearchFolder: Line number " + line + " : " + ex.Message)
            WriteException("ERROR: in ExportSearchFolder: Line number " + line + " : " + ex.Message, Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True for any document it is given, so no document is ever held back by this check.
    ''' </summary>
    Private Function ExportAllowed(ByVal document As Object) As Boolean
        ExportAllowed = True

    End Function
End Class
