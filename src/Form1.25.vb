' Wraps calls to a document library's REST API for importing: it finds or creates destination
' folders, builds readable paths for folders and documents, resolves or registers document types
' by file extension, and checks whether a local file already exists in a target folder. Every
' request goes through RestCall, and the methods share the bolAborted flag, clearing bolProcessing
' and bailing out as soon as it is set. CachedRestGet keeps type lookups in importLookupCache, so
' GetDocType must drop empty results before AddFileType's newly created types can be seen. Option
' Compare Text makes every = and Select Case string match in this file case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web.Script.Serialization
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Microsoft.VisualBasic.FileIO
Imports System.Security.Cryptography
Imports iwhost
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports SharpCompress
Imports Microsoft.WindowsAPICodePack.Shell

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Looks up a subfolder by name under the parent and returns its JSON object, or creates it and
    ''' returns the new folder's data, or returns Nothing on abort or failure. The parent id carries
    ''' the library as the text before "!", so "LIB!456" gives libid "LIB".
    ''' </summary>
    Private Function CreateOrFindFolder(ByVal parentfolderid As String, ByVal newfoldername As String, ByVal parentfoldertype As String, ByVal csvimport As Boolean, ByVal pstimport As Boolean) As Object

        Dim libid As String = parentfolderid.Split("!")(0)

        Dim url As String

        Dim objImportRoot As Object
        Dim bolFound As Boolean = False


        ' Only tabs list documents and emails as children. Any other parent type leaves url empty.
        Select Case parentfoldertype
            Case "folder", "regular", "category"
                url = "/libraries/" & libid & "/folders/" & parentfolderid & "/children?total=true&limit=9999&exclude_docs=true&exclude_emails=true"
            Case "workspace"
                url = "/libraries/" & libid & "/workspaces/" & parentfolderid & "/children?total=true&limit=9999&exclude_docs=true&exclude_emails=true"
            Case "workspace_shortcut"
                url = "/libraries/" & libid & "/workspaces/" & parentfolderid & "/children?total=true&limit=9999&exclude_docs=true&exclude_emails=true"
            Case "tab"
                url = "/libraries/" & libid & "/folders/" & parentfolderid & "/children?total=true&limit=9999"
            Case Else
                url = ""
        End Select

        ' The library is listed before anything is created, so calling this again with the same
        ' name returns the existing folder instead of making a duplicate.
        objImportRoot = RestCall(url, "GET", bolAborted, "", 1, False, "CreateOrFindFolder")
        If bolAborted = True Then
            bolProcessing = False
            Return Nothing
        End If

        If objImportRoot IsNot Nothing Then
            If objImportRoot.containskey("data") Then
                objImportRoot = objImportRoot("data")
                For Each fld As Object In objImportRoot
                    If csvimport = True Then
                        If fld("name") = newfoldername And (fld("wstype") = "folder" And fld("folder_type") = "regular" Or fld("folder_type") = "tab") Then
                            bolFound = True
                            'import root is an existing imanage folder
                            Return fld
                        End If
                    Else
                        ' For non-CSV imports, only a regular folder with the same name counts as
                        ' a match. Because of Option Compare Text, "Invoices" matches "INVOICES".
                        If fld("name") = newfoldername And fld("wstype") = "folder" And fld("folder_type") = "regular" Then
                            bolFound = True
                            'import root is an existing imanage folder
                            Return fld
                        End If
                    End If
                Next

            End If
        End If

        If bolFound = False Then
            ' The create endpoint depends on the parent type: subfolders of a folder, folders of a
            ' workspace or shortcut, or folders of a tab.
            Select Case parentfoldertype
                Case "folder", "regular", "category"
                    url = "/libraries/" & libid & "/folders/" & parentfolderid & "/subfolders"
                Case "workspace"
                    url = "/libraries/" & libid & "/workspaces/" & parentfolderid & "/folders"
                Case "workspace_shortcut"
                    url = "/libraries/" & libid & "/workspaces/" & parentfolderid & "/folders"
                Case "tab"
                    url = "/libraries/" & libid & "/tabs/" & parentfolderid & "/folders"
                Case Else
                    url = ""
            End Select

            Dim objRoot As Object

            'Create the folder
            Dim objData As New Dictionary(Of String, Object)
            ' New folders inherit their security from the parent instead of getting their own.
            objData.Add("default_security", "inherit")
            objData.Add("name", newfoldername)
            objRoot = RestCall(url, "POST", bolAborted, JsonConvert.SerializeObject(objData), 1, False, "CreateOrFindFolder")
            If bolAborted = True Then
                bolProcessing = False
                Return Nothing
            End If



            If objRoot IsNot Nothing Then
                If objRoot.containskey("data") Then
                    Dim newfld As ListViewItem
                    Dim usertocreate As String = ""

                    ' Each created folder is logged in green in the progress list, and the list
                    ' scrolls to show it.
                    newfld = lvProgress.Items.Add("Folder created " & newfoldername)
                    newfld.EnsureVisible()
                    newfld.ForeColor = Color.Green

                    'if pst - add email address
                    If pstimport = True Then
                        Try
                            Dim objUsers As Object
                            Dim bolDone As Boolean = True
                            Dim intCount As Integer = 0
                            ' The candidate email is the part of the new folder id after "!", so
                            ' id "LIB!789" starts with "789".
                            usertocreate = objRoot("data")("id").ToString.Split("!")(1)
                            ' Keeps asking the library whether any folder already uses the
                            ' candidate email. Each hit adds a counter suffix to the base, giving
                            ' "789", then "789_1", then "789_2", until the lookup returns no data.
                            While bolDone = True
                                url = "/libraries/" & libid & "/folders?email=" & usertocreate
                                objUsers = RestCall(url, "GET", bolAborted, "", 1, False, "CreateOrFindFolder")
                                If bolAborted = True Then
                                    bolProcessing = False
                                    Return Nothing
                                End If
                                If objUsers("data").length = 0 Then
                                    bolDone = False
                                Else
                                    intCount = intCount + 1
                                    usertocreate = objRoot("data")("id").ToString.Split("!")(1) & "_" & intCount.ToString
                                End If

                            End While

                            ' Assigns the unique email to the new folder with a PATCH on its id.
                            url = "/libraries/" & libid & "/folders/" & objRoot("data")("id")
                            Dim objData2 As New Dictionary(Of String, Object)
                            objData2.Add("email", usertocreate)
                            Dim result As Object = RestCall(url, "PATCH", bolAborted, JsonConvert.SerializeObject(objData2), 1, False, "CreateOrFindFolder")
                            If bolAborted = True Then
                                bolProcessing = False
                                Return Nothing
                            End If
                        Catch ex As Exception
                            ' A failure while assigning the email is only logged. The folder has
                            ' already been created, so it is still returned below.
                            Call WriteLog(bolLog, "ERROR: in CreateOrFindFolder - adding email address " & usertocreate & " : " & ex.Message)
                            WriteException("ERROR: in CreateOrFindFolder - adding email address " & usertocreate & " : " & ex.Message, Nothing, Nothing)
                        End Try

                    End If

                    Return objRoot("data")

                End If


            End If
        End If

        Return Nothing

    End Function
    ''' <summary>
    ''' Builds one string from every path the server reports for a document. Nodes in a path are
    ''' joined with "\" and separate paths are joined with "~". It returns "" on abort and Nothing
    ''' if any exception occurs.
    ''' </summary>
    Private Function GetiManagePath(ByVal document As Object) As String

        Dim url As String

        Dim objImportRoot As Object
        Dim fldline As String = ""

        Try

            url = "/libraries/" & document("database") & "/documents/" & document("id") & "/path"

            objImportRoot = RestCall(url, "GET", bolAborted, "", 5, False, "GetiManagePath")
            If bolAborted = True Then
                bolProcessing = False
                Return ""
            End If

            If objImportRoot IsNot Nothing Then
                If objImportRoot.containskey("data") Then
                    objImportRoot = objImportRoot("data")
                    ' Each element of data is a full path: an array of nodes from the top down.
                    ' Paths [A, "B\C"] and [X] produce "A\B_C~X".
                    For Each fldarray As Object In objImportRoot
                        'This is a full path

                        'Concat the fields in the path
                        If fldline <> "" Then fldline = fldline & "~"
                        For Each fld As Object In fldarray
                            Dim fldname As String
                            If fld("name") Is Nothing Then
                                fldname = ""
                            Else
                                fldname = fld("name")
                            End If
                            If fldline = "" Then
                                ' A backslash inside a node name is replaced with "_", so it
                                ' cannot be read as a path separator.
                                fldline = fldname.Replace("\", "_")
                            Else
                                ' A trailing "~" means a new path has just started, so its first
                                ' node is appended without a leading "\".
                                If fldline.EndsWith("~") Then
                                    fldline = fldline & fldname.Replace("\", "_")
                                Else
                                    fldline = fldline & "\" & fldname.Replace("\", "_")
                                End If
                            End If

                        Next

                    Next
                End If
            End If
            Return fldline

        Catch ex As Exception
            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' Joins the node names from the folder path endpoint with "\" to give a readable path for the
    ''' folder id. It returns "" on abort or when the server gives no data.
    ''' </summary>
    Private Function GetFolderPath(ByVal folderid As String) As String

        Dim libid As String = folderid.Split("!")(0)

        Dim url As String
        Dim objFolder As Object
        Dim strout As String = ""

        strout = ""

        url = customerendpoint & "/libraries/" & libid & "/folders/" & folderid & "/path"

        objFolder = RestCall(url, "GET", bolAborted, "", 1, False, "GetFolderPath")
        If bolAborted = True Then
            bolProcessing = False
            Return ""
        End If

        If objFolder IsNot Nothing Then
            If objFolder.containskey("data") Then
                objFolder = objFolder("data")
                For Each fld As Object In objFolder
                    If strout = "" Then
                        ' A node without a name is written as "noname " followed by the requested
                        ' folder id, not the node's own id, so the path keeps its depth.
                        If fld.containskey("name") Then
                            strout = fld("name")
                        Else
                            strout = "noname " & folderid
                        End If
                    Else
                        If fld.containskey("name") Then
                            strout = strout & "\" & fld("name")
                        Else
                            strout = strout & "\" & "noname " & folderid
                        End If
                    End If
                Next
            End If
        End If

        Return strout

    End Function

    ''' <summary>
    ''' Finds the library's document type for a file extension and writes its id to docType. It
    ''' returns True only if the server listed at least one type, and the first type listed wins.
    ''' docType is reset to "" first, so a miss never leaves a stale value.
    ''' </summary>
    Private Function GetDocType(ByVal extension As String, ByRef docType As String, ByVal db As String) As Boolean
        Dim bolFound As Boolean = False

        docType = ""

        Try
            ' Accepts both ".pdf" and "pdf", because the query expects the bare extension.
            If extension.StartsWith(".") Then extension = extension.Substring(1)
            Dim url As String = "/libraries/" & db & "/types?app_extension=" & extension

            Dim objRes As Object = CachedRestGet(url, bolAborted)


            If objRes IsNot Nothing Then
                If objRes.containskey("data") Then objRes = objRes("data")
                For Each dtype In objRes
                    docType = dtype("id")
                    bolFound = True
                    Exit For
                Next
            End If
            ' A lookup that found no type is dropped from the cache. Otherwise, after AddFileType
            ' registers the type, later calls would keep seeing the cached empty result until it
            ' expired.
            If Not bolFound Then importLookupCache.Remove(url)

        Catch ex As Exception
            Call WriteLog(bolLog, "ERROR: in GetDocType: " & ex.Message)
            WriteException("ERROR: in GetDocType: " & ex.Message, Nothing, Nothing)
        End Try


        Return bolFound
    End Function
    ''' <summary>
    ''' Treats the local file as already imported when a same-named item in the folder has the same
    ''' extension, the same byte size, and the same create and edit times to the second. The
    ''' matching item is returned through dupdoc. Passing 1/1/1900 for either date means "use the
    ''' file's own timestamp".
    ''' </summary>
    Private Function IsDuplicate(ByVal filename As String, ByVal folderid As String, ByVal filepath As String, ByRef dupdoc As Object, Optional ByVal passedcreatedate As Date = #1/1/1900#, Optional ByVal passededitdate As Date = #1/1/1900#) As Boolean

        Dim libid As String = folderid.Split("!")(0)

        Dim fi As New System.IO.FileInfo(filepath)
        Dim fileext As String
        Dim url As String
        Dim bolDuplicate As Boolean = False
        Dim objRoot As Object

        Try
            fileext = fi.Extension
            If fileext.StartsWith(".") Then fileext = fileext.Substring(1)


            ' The server stores these extensions in their long form, so a local "photo.JPG" is
            ' compared as "jpeg". Option Compare Text makes the case match too.
            Select Case fileext
                Case "jpg"
                    fileext = "jpeg"
                Case "tif"
                    fileext = "tiff"
            End Select


            url = $"{customerendpoint}/libraries/{libid}/folders/{folderid}/children?name={Uri.EscapeDataString(filename)}"

            objRoot = RestCall(url, "GET", bolAborted, "", 1, False, "IsDuplicate")
            If bolAborted = True Then
                bolProcessing = False
                Return False
            End If

            Dim datecreated As Date
            Dim dateedited As Date

            If objRoot IsNot Nothing Then
                If objRoot.containskey("data") Then
                    objRoot = objRoot("data")
                    For Each doc In objRoot
                        If doc("extension") = fileext And doc("size") = fi.Length Then

                            If passedcreatedate = #1/1/1900# Then
                                datecreated = fi.CreationTime
                            Else
                                datecreated = passedcreatedate
                            End If
                            If passededitdate = #1/1/1900# Then
                                dateedited = fi.LastWriteTime
                            Else
                                dateedited = passededitdate
                            End If

                            ' A creation time later than the edit time, which is common for copied
                            ' files, is clamped to the edit time. Created 2 PM and edited 9 AM is
                            ' therefore compared as 9 AM for both.
                            If datecreated > dateedited Then
                                datecreated = dateedited
                            End If

                            Dim fileeditdate As Date = Convert.ToDateTime(doc("file_edit_date"))
                            ' Server times are converted to local time to match FileInfo's local
                            ' timestamps. Both sides are then formatted to whole seconds, so a
                            ' 10:00:05.2 and a 10:00:05.9 compare equal.
                            fileeditdate = fileeditdate.ToLocalTime()
                            Dim bolEdited As Boolean
                            Dim bolCreated As Boolean

                            bolEdited = fileeditdate.ToString("yyyy-MM-ddTHH:mm:ssZ") = dateedited.ToString("yyyy-MM-ddTHH:mm:ssZ")
                            Dim FileCreationDate As Date = Convert.ToDateTime(doc("file_create_date"))
                            FileCreationDate = FileCreationDate.ToLocalTime
                            bolCreated = FileCreationDate.ToString("yyyy-MM-ddTHH:mm:ssZ") = datecreated.ToString("yyyy-MM-ddTHH:mm:ssZ")
                            If bolEdited And bolCreated Then
                                bolDuplicate = True
                                dupdoc = doc
                                Exit For
                            End If

                        End If



                    Next
                End If
            End If

        Catch ex As Exception
            ' Any parse or lookup error is logged with its line, and the method then reports the
            ' file as not a duplicate.
            Dim line = GetErrorLine(ex)
            Call WriteLog(bolLog, "ERROR: in IsDuplicate: Line number " & line & " : " & ex.Message)
            WriteException("ERROR: in IsDuplicate: Line number " & line & " : " & ex.Message, Nothing, Nothing)
        End Try

        Return bolDuplicate

    End Function
    ''' <summary>
    ''' A looser duplicate test that matches on extension and size only, with no date comparison.
    ''' Items that have no extension field are matched on size alone.
    ''' </summary>
    Private Function IsZipDuplicate(ByVal filename As String, ByVal folderid As String, ByVal filepath As String, ByRef dupdoc As Object) As Boolean

        Dim libid As String = folderid.Split("!")(0)

        Dim fi As New System.IO.FileInfo(filepath)
        Dim fileext As String
        Dim url As String
        Dim bolDuplicate As Boolean = False
        Dim objRoot As Object

        Try
            fileext = fi.Extension
            If fileext.StartsWith(".") Then fileext = fileext.Substring(1)

            Select Case fileext
                Case "jpg"
                    fileext = "jpeg"
                Case "tif"
                    fileext = "tiff"
            End Select


            url = $"{customerendpoint}/libraries/{libid}/folders/{folderid}/children?name={Uri.EscapeDataString(filename)}"

            objRoot = RestCall(url, "GET", bolAborted, "", 1, False, "IsZipDuplicate")
            If bolAborted = True Then
                bolProcessing = False
                Return False
            End If

            If objRoot IsNot Nothing Then
                If objRoot.containskey("data") Then
                    objRoot = objRoot("data")
                    For Each doc In objRoot
                        If doc.containskey("extension") Then
                            If doc("extension") = fileext And doc("size") = fi.Length Then
                                bolDuplicate = True
                                dupdoc = doc
                                Exit For
                            End If
                        Else
                            If doc("size") = fi.Length Then
                                bolDuplicate = True
                                dupdoc = doc
                                Exit For
                            End If
                        End If


                    Next
                End If
            End If

        Catch ex As Exception
            Dim line = GetErrorLine(ex)
            Call WriteLog(bolLog, "ERROR: in IsZipDuplicate: Line number " & line & " : " & ex.Message)
            WriteException("ERROR: in IsZipDuplicate: Line number " & line & " : " & ex.Message, Nothing, Nothing)
        End Try

        Return bolDuplicate

    End Function
    ''' <summary>
    ''' Makes sure the library has a document type for the extension. It reuses the type if
    ''' GetDocType finds one, or else registers a new type whose id and description are the bare
    ''' extension.
    ''' </summary>
    Private Function AddFileType(ByVal extension As String, ByVal db As String) As Boolean

        Dim bolFound As Boolean = False
        Dim url As String
        Dim objRes As Object
        Dim docType As String

        Try
            If extension.StartsWith(".") Then extension = extension.Substring(1)

            docType = ""
            ' Because GetDocType drops a failed lookup from the cache, the next lookup for this
            ' extension asks the server again and sees the new type.
            If GetDocType(extension, docType, db) = False Then

                url = "/libraries/" & db & "/types"
                Dim objData As New Dictionary(Of String, Object)
                objData.Add("app_extension", extension)
                objData.Add("database", db)
                objData.Add("description", extension)
                objData.Add("dms_extension", "%V")
                objData.Add("hipaa", False)
                objData.Add("id", extension)
                objData.Add("auto_detect", False)
                objRes = RestCall(url, "POST", bolAborted, JsonConvert.SerializeObject(objData), 1, False, "AddFileType")
                ' True is set once the POST has been issued. objRes is not examined.
                bolFound = True

            Else

                bolFound = True

            End If
        Catch ex As Exception
            Call WriteLog(bolLog, "ERROR: in GetDocType: " & ex.Message)
            WriteException("ERROR: in GetDocType: " & ex.Message, Nothing, Nothing)
            bolFound = False
        End Try


        Return bolFound
    End Function
    ''' <summary>
    ''' Returns the cached GET result for url while its expiry time is still in the future.
    ''' Otherwise it calls RestCall and caches the response for ImportLookupCacheMinutes minutes.
    ''' </summary>
    Private Function CachedRestGet(url As String, ByRef bolAborted As Boolean) As Object
        Dim value As Tuple(Of Date, Object) = Nothing
        If importLookupCache.TryGetValue(url, value) AndAlso value.Item1 > Now Then
            ' A cache hit makes no request, so the abort flag is cleared explicitly and cannot
            ' carry a stale value back to the caller.
            bolAborted = False
            Return value.Item2
        End If
        Dim objRes As Object = RestCall(url, "GET", bolAborted, "", 1, False, "CachedRestGet")
        If objRes IsNot Nothing AndAlso Not bolAborted Then
            importLookupCache(url) = Tuple.Create(Now.AddMinutes(ImportLookupCacheMinutes), CType(objRes, Object))
        Else
            ' Null or aborted responses are never cached, and any old entry for the url is
            ' removed, so the next call retries the server.
            importLookupCache.Remove(url)
        End If
        Return objRes
    End Function


End Class
