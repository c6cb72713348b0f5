' Functions here drive a REST service through RestCall to find or create folders, build readable
' paths, look up a document type for a file extension, and test whether a local file already sits
' in a folder. Folder ids carry a library prefix before "!", and each method splits it off to
' build library-scoped URIs. After each call the shared bolAborted flag is checked; when it is
' set, bolProcessing is cleared and an empty result is returned. Option Compare Text makes the
' string equality tests and Select Case matches below case-insensitive. Failures are mostly logged
' through WriteLog and WriteException instead of being rethrown.
Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports IWInterfaces

Partial Public Class Form1
    Inherits Form



    ''' <summary>
    ''' Returns the first matching child folder object if one exists, otherwise the "data" object of
    ''' a newly created folder. Returns Nothing on abort, or when the lookup finds no match and
    ''' creation returns no "data". With pstimport, a new folder also gets a unique email address.
    ''' </summary>
    Private Function CreateOrFindFolder(parentfolderid As String, newfoldername As String, parentfoldertype As String, csvimport As Boolean, pstimport As Boolean) As Object

        Dim strURI As String
        'see if the folder already exists to avoid duplicate folders

        Dim dbid As String = parentfolderid.Split("!")(0)

        Dim jsFolders As Object
        Dim bolduplicate As Boolean = False
        Dim docid As Object = Nothing
        Dim jsDoc As Object

        Dim EmailAddress As String = ""

        ' Tab children are listed without the exclude flags, so documents and emails come back
        ' too; they are filtered out by the wstype/folder_type test. An unknown parent type leaves
        ' the URI empty.
        Select Case parentfoldertype
            Case "folder", "regular", "category"
                strURI = "/libraries/" & dbid & "/folders/" & parentfolderid & "/children?total=true&limit=9999&exclude_docs=true&exclude_emails=true"
            Case "workspace"
                strURI = "/libraries/" & dbid & "/workspaces/" & parentfolderid & "/children?total=true&limit=9999&exclude_docs=true&exclude_emails=true"
            Case "workspace_shortcut"
                strURI = "/libraries/" & dbid & "/workspaces/" & parentfolderid & "/children?total=true&limit=9999&exclude_docs=true&exclude_emails=true"
            Case "tab"
                strURI = "/libraries/" & dbid & "/folders/" & parentfolderid & "/children?total=true&limit=9999"
            Case Else
                strURI = ""
        End Select

        jsFolders = RestCall(strURI, "GET", Not bolAborted, "", 1, False, "CreateOrFindFolder")
        If bolAborted Then
            bolProcessing = False
            Return Nothing
        End If
        If jsFolders IsNot Nothing Then
            If jsFolders.containskey("data") Then
                jsFolders = jsFolders("data")

                ' The first matching child wins; later children with the same name are ignored.
                For Each jsDoc In jsFolders

                    If csvimport = True Then
                        ' For CSV imports a same-named tab also counts as an existing folder, so a
                        ' second tab is not created beside it.
                        If jsDoc("name") = newfoldername And ((jsDoc("wstype") = "folder" And jsDoc("folder_type") = "regular") Or (jsDoc("folder_type") = "tab")) Then
                            bolduplicate = True
                            docid = jsDoc
                            Exit For
                        End If
                    Else
                        ' For other imports only a regular folder with the same name counts as a
                        ' match.
                        If jsDoc("name") = newfoldername And jsDoc("wstype") = "folder" And jsDoc("folder_type") = "regular" Then
                            bolduplicate = True
                            docid = jsDoc
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
        ' Creation runs only when the scan found no match, including when the listing call
        ' returned nothing.
        If bolduplicate = False Then


            ' The creation endpoint depends on the parent: folders get /subfolders, workspaces get
            ' /folders, and tabs post to /tabs/{id}/folders.
            Select Case parentfoldertype
                Case "folder", "regular", "category"
                    strURI = "/libraries/" & dbid & "/folders/" & parentfolderid & "/subfolders"
                Case "workspace"
                    strURI = "/libraries/" & dbid & "/workspaces/" & parentfolderid & "/folders"
                Case "workspace_shortcut"
                    strURI = "/libraries/" & dbid & "/workspaces/" & parentfolderid & "/folders"
                Case "tab"
                    strURI = "/libraries/" & dbid & "/tabs/" & parentfolderid & "/folders"
                Case Else
                    strURI = ""
            End Select
            ' The new folder inherits security from its parent.
            Dim body As New Dictionary(Of String, Object)
            body.Add("default_security", "inherit")
            body.Add("name", newfoldername)

            Dim jsFolder = RestCall(strURI, "POST", Not bolAborted, Newtonsoft.Json.JsonConvert.SerializeObject(body), 1, False, "CreateOrFindFolder")
            If bolAborted Then
                bolProcessing = False
                Return Nothing
            End If
            If jsFolder IsNot Nothing Then
                If jsFolder.containskey("data") Then
                    docid = jsFolder("data")
                    Dim lvi As ListViewItem
                    ' Each created folder is logged as a green line in the progress list, scrolled
                    ' into view.
                    lvi = lvProgress.Items.Add("Folder created " & newfoldername)
                    lvi.EnsureVisible()
                    lvi.ForeColor = Color.Green
                    If pstimport = True Then
                        Try
                            Dim bolFoundValid As Boolean = True
                            Dim intemailcount As Integer = 0
                            'get rid of the database prefix
                            EmailAddress = jsFolder("data")("id").ToString().Split("!")(1)

                            ' Candidate addresses are checked one at a time against existing
                            ' folders. For a new folder LIB!42 the order is 42, then 42_1, then
                            ' 42_2, and so on. Each suffix is appended to the bare id, not to the
                            ' last candidate, and the first unused address is kept.
                            Do While bolFoundValid
                                strURI = "/libraries/" & dbid & "/folders?email=" & EmailAddress
                                jsFolders = RestCall(strURI, "GET", Not bolAborted, "", 1, False, "CreateOrFindFolder")
                                If bolAborted Then
                                    bolProcessing = False
                                    Return Nothing
                                End If

                                ' If the response has no "data", the exception is caught below.
                                ' The folder is still returned, but no email is set.
                                If jsFolders("data").length = 0 Then
                                    bolFoundValid = False
                                Else
                                    intemailcount += 1
                                    EmailAddress = jsFolder("data")("id").ToString().Split("!")(1) & "_" & intemailcount.ToString
                                End If

                            Loop

                            ' The response of the PATCH is not inspected; only the abort flag is
                            ' checked afterwards.
                            strURI = "/libraries/" & dbid & "/folders/" & jsFolder("data")("id")
                            body = New Dictionary(Of String, Object)
                            body.Add("email", EmailAddress)

                            RestCall(strURI, "PATCH", Not bolAborted, Newtonsoft.Json.JsonConvert.SerializeObject(body), 1, False, "CreateOrFindFolder")
                            If bolAborted Then
                                bolProcessing = False
                                Return Nothing
                            End If

                        Catch ex As Exception
                            WriteLog(bolLog, "ERROR: in CreateOrFindFolder - adding email address " & EmailAddress & " : " & ex.Message)
                            WriteException("ERROR: in CreateOrFindFolder - adding email address " & EmailAddress & " : " & ex.Message, Nothing, Nothing)
                        End Try


                    End If
                End If
            End If
        End If
        Return docid
    End Function
    ''' <summary>
    ''' Builds a path from the document's /path response, where "data" is a list of sections and
    ''' each section is a list of named items. Items within a section are joined with "\" and
    ''' sections with "~". For sections [[A, B], [C]], the path grows A, A\B, A\B~, then A\B~C.
    ''' Backslashes inside names become "_" so they cannot be read as separators.
    ''' </summary>
    Private Function GetiManagePath(document As Object) As String

        Dim strURI As String
        Dim jsDocument As Object
        Dim jsSectionContainer As Object
        Dim jsSectionItem As Object
        Dim strFolderPath As String = ""
        Dim strdatasourcename As String
        ' Any exception is logged, and the function then returns an empty string.
        Try

            strURI = "/libraries/" & document("database") & "/documents/" & document("id") & "/path"
            jsSectionContainer = RestCall(strURI, "GET", Not bolAborted, "", 1, False, "GetiManagePath")
            If bolAborted Then
                bolProcessing = False
                Return ""
            End If

            If jsSectionContainer IsNot Nothing Then
                If jsSectionContainer.containskey("data") = True Then
                    jsSectionContainer = jsSectionContainer("data")
                    For Each jsSectionItem In jsSectionContainer
                        ' The "~" is added only once the path is non-empty. An empty name at the
                        ' very start therefore gives no leading "~", and the next section begins
                        ' the path.
                        If strFolderPath <> "" Then
                            strFolderPath = strFolderPath & "~"
                        End If
                        For Each jsDocument In jsSectionItem
                            ' A null name is treated as an empty string, so the segment still
                            ' takes its place in the path.
                            If jsDocument("name") Is Nothing Then
                                strdatasourcename = ""
                            Else
                                strdatasourcename = jsDocument("name")
                            End If
                            If strFolderPath = "" Then
                                strFolderPath = strdatasourcename.Replace("\", "_")
                            Else
                                If strFolderPath.EndsWith("~") Then
                                    strFolderPath = strFolderPath & strdatasourcename.Replace("\", "_")
                                Else
                                    strFolderPath = strFolderPath & "\" & strdatasourcename.Replace("\", "_")
                                End If
                            End If

                        Next
                    Next
                End If
            End If
            Return strFolderPath
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in GetiManagePath: " & ex.Message)
            WriteException("ERROR: in GetiManagePath: " & ex.Message, Nothing, Nothing)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Builds a backslash-separated path from the folder's ancestry, for example [Root, Sub] gives
    ''' Root\Sub. Unlike GetiManagePath, it has no Try, so parsing errors reach the caller. The URI
    ''' is prefixed with customerendpoint.
    ''' </summary>
    Private Function GetFolderPath(folderid As String) As String
        Dim dbid As String = folderid.Split("!")(0)

        Dim strURI As String
        Dim jsFolderPath As Object
        Dim jsProfiles As Object
        Dim strPath As String = ""
        strPath = ""
        strURI = customerendpoint & "/libraries/" & dbid & "/folders/" & folderid & "/path"

        jsFolderPath = RestCall(strURI, "GET", Not bolAborted, "", 1, False, "GetFolderPath")
        If bolAborted Then
            bolProcessing = False
            Return ""
        End If

        If jsFolderPath IsNot Nothing Then
            If jsFolderPath.containskey("data") = True Then
                jsFolderPath = jsFolderPath("data")
                For Each jsProfiles In jsFolderPath
                    If strPath = "" Then
                        ' A path element without a name is shown as "noname" followed by the
                        ' requested folder id, not that element's own id.
                        If jsProfiles.containskey("name") = True Then
                            strPath = jsProfiles("name")
                        Else
                            strPath = "noname " & folderid
                        End If
                    Else
                        If jsProfiles.containskey("name") = True Then
                            strPath = strPath & "\" & jsProfiles("name")
                        Else
                            strPath = strPath & "\" & "noname " & folderid
                        End If

                    End If
                Next
            End If

        End If
        Return strPath


    End Function


    ''' <summary>
    ''' Looks up the document type for a file extension and returns True when found. The first type
    ''' id in the response is written to the ByRef docType, which is reset to "" first, so callers
    ''' see "" on any failure. Exceptions are logged and give False.
    ''' </summary>
    Private Function GetDocType(ByVal extension As String, ByRef docType As String, db As String) As Boolean
        Dim bolDocTypeFound As Boolean = False
        docType = ""

        Try
            ' A leading dot is dropped, so ".docx" and "docx" query the same extension.
            If extension.StartsWith(".") Then
                extension = extension.Substring(1)
            End If

            Dim strURI As String
            Dim jsProfiles As Object
            strURI = "/libraries/" & db & "/types?app_extension=" & extension
            jsProfiles = RestCall(strURI, "Get", Not bolAborted, "", 1, False, "GetDocType")
            If jsProfiles IsNot Nothing Then
                If jsProfiles.containskey("data") = True Then
                    jsProfiles = jsProfiles("data")
                End If
            Else
                ' A null response leaves the function with its default result, False.
                Exit Function
            End If

            Dim jsProfile As Object
            ' Only the first returned type is used; the loop exits after one item. Debug.Print
            ' writes only in debug builds.
            For Each jsProfile In jsProfiles
                Debug.Print(jsProfile("app_extension") & " - " & jsProfile("id"))
                docType = jsProfile("id")
                bolDocTypeFound = True
                Exit For
            Next
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in GetDocType: " & ex.Message)
            WriteException("ERROR: in GetDocType: " & ex.Message, Nothing, Nothing)
        End Try
        Return bolDocTypeFound
    End Function
    ''' <summary>
    ''' Reports whether a same-named document already in the folder matches the local file. A match
    ''' needs the same extension, the same size in bytes, and the same edit and create timestamps to
    ''' the second. The matching item is returned through dupdoc. The 1/1/1900 defaults mean that no
    ''' date was passed, so the file system times are used.
    ''' </summary>
    Private Function IsDuplicate(ByVal filename As String, ByVal folderid As String, ByVal filepath As String, ByRef dupdoc As Object, Optional ByVal passedcreatedate As DateTime = #1/1/1900#, Optional ByVal passededitdate As DateTime = #1/1/1900#) As Boolean

        Dim dbid As String = folderid.Split("!")(0)
        Dim strURI As String
        Dim js As Object
        ' FileInfo is built before the Try, so a malformed path throws to the caller. A missing
        ' file fails only when Length is read, and that is caught below.
        Dim fileinfo As New IO.FileInfo(filepath)
        Dim strExt As String
        Dim bolDuplicate As Boolean = False


        Dim strCreateDate As DateTime
        Dim createtime As DateTime
        Dim edittime As DateTime
        Dim leastDate As DateTime

        Try

            strExt = fileinfo.Extension
            If strExt.StartsWith(".") Then
                strExt = strExt.Substring(1)
            End If

            ' The local extension is mapped to the service's spelling for these image types: jpg
            ' becomes jpeg and tif becomes tiff.
            Select Case strExt
                Case "jpg"
                    strExt = "jpeg"
                Case "tif"
                    strExt = "tiff"
            End Select


            ' The name is escaped for the query string so spaces and symbols do not break the
            ' request.
            strURI = $"{customerendpoint}/libraries/{dbid}/folders/{folderid}/children?name={Uri.EscapeDataString(filename)}"
            js = RestCall(strURI, "GET", Not bolAborted, "", 1, False, "IsDuplicate")
            If bolAborted Then
                bolProcessing = False
                Return False
            End If
            If js Is Nothing Then
                ' A null response leaves the function with its default result, False.
                Exit Function
            End If

            If js IsNot Nothing Then
                If js.containskey("data") = True Then
                    js = js("data")

                    Dim jsDoc As Object
                    For Each jsDoc In js
                        ' Extension and size are compared first; the date checks run only for
                        ' candidates that pass both.
                        If jsDoc("extension") = strExt And jsDoc("size") = (fileinfo.Length) Then

                            If passedcreatedate = #1/1/1900# Then
                                createtime = fileinfo.CreationTime
                            Else
                                createtime = passedcreatedate

                            End If
                            If passededitdate = #1/1/1900# Then
                                edittime = fileinfo.LastWriteTime
                            Else
                                edittime = passededitdate

                            End If

                            ' The stored create date is compared to the earlier of the two local
                            ' times. A copied file created at 10:00 but last written at 09:00 must
                            ' have a stored create date of 09:00.
                            leastDate = createtime
                            If createtime > edittime Then
                                leastDate = edittime
                            End If
                            ' The service's dates are converted to local time, because the
                            ' FileInfo times and any passed dates are compared as local times.
                            strCreateDate = Convert.ToDateTime(jsDoc("file_edit_date"))
                            strCreateDate = strCreateDate.ToLocalTime

                            Dim bolEditDateOK As Boolean
                            ' Formatting both sides with the same pattern compares them at
                            ' one-second resolution, so fractions of a second cannot break a
                            ' match.
                            bolEditDateOK = strCreateDate.ToString("yyyy-MM-ddTHH:mm:ssZ") = edittime.ToString("yyyy-MM-ddTHH:mm:ssZ")

                            strCreateDate = Convert.ToDateTime(jsDoc("file_create_date"))
                            strCreateDate = strCreateDate.ToLocalTime

                            ' Both the edit date and the create date must match. The first item
                            ' that passes ends the search.
                            bolDuplicate = (bolEditDateOK And strCreateDate.ToString("yyyy-MM-ddTHH:mm:ssZ") = leastDate.ToString("yyyy-MM-ddTHH:mm:ssZ"))
                            If bolDuplicate = True Then
                                dupdoc = jsDoc
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' The log entry includes the location reported by GetErrorLine for the exception.
            Dim strErrorLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in IsDuplicate: Line number " & strErrorLine & " : " & ex.Message)
            WriteException("ERROR: in IsDuplicate: Line number " & strErrorLine & " : " & ex.Message, Nothing, Nothing)
        End Try
        Return bolDuplicate

    End Function
    ''' <summary>
    ''' A looser duplicate test with no timestamps: a same-named item in the folder matches on
    ''' extension and size in bytes. The first match is returned through dupdoc, and a null response
    ''' or an exception gives False.
    ''' </summary>
    Private Function IsZipDuplicate(ByVal filename As String, ByVal folderid As String, ByVal filepath As String, ByRef dupdoc As Object) As Boolean

        Dim dbid As String = folderid.Split("!")(0)
        Dim strURI As String
        Dim js As Object
        Dim fileinfo As New IO.FileInfo(filepath)
        Dim strExt As String
        Dim bolDuplicate As Boolean = False

        Try

            ' The extension is normalized the same way as in IsDuplicate, so jpg and tif files
            ' match items stored as jpeg and tiff.
            strExt = fileinfo.Extension
            If strExt.StartsWith(".") Then
                strExt = strExt.Substring(1)
            End If

            Select Case strExt
                Case "jpg"
                    strExt = "jpeg"
                Case "tif"
                    strExt = "tiff"
            End Select

            strURI = $"{customerendpoint}/libraries/{dbid}/folders/{folderid}/children?name={Uri.EscapeDataString(filename)}"
            js = RestCall(strURI, "GET", Not bolAborted, "", 1, False, "IsZipDuplicate")
            If bolAborted Then
                bolProcessing = False
                Return False
            End If
            If js Is Nothing Then
                Exit Function
            End If

            If js IsNot Nothing Then
                If js.containskey("data") = True Then
                    js = js("data")

                    Dim jsDoc As Object

                    For Each jsDoc In js
                        ' Items that carry no "extension" key are matched on size alone. Any
                        ' same-sized, same-named item of that kind counts as a duplicate.
                        If jsDoc.containskey("extension") Then

                            If jsDoc("extension") = strExt And jsDoc("size") = (fileinfo.Length) Then

                                bolDuplicate = True
                                dupdoc = jsDoc
                                Exit For
                            End If
                        Else
                            If jsDoc("size") = (fileinfo.Length) Then

                                bolDuplicate = True
                                dupdoc = jsDoc
                                Exit For
                            End If

                        End If

                    Next
                End If
            End If

        Catch ex As Exception
            Dim strErrorLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in IsZipDuplicate: Line number " & strErrorLine & " : " & ex.Message)
            WriteException("ERROR: in IsZipDuplicate: Line number " & strErrorLine & " : " & ex.Message, Nothing, Nothing)
        End Try
        Return bolDuplicate

    End Function


End Class
