' Adds REST-backed helpers to the form for checking admin rights, checking library access, filling
' a folder tree and picking a location, and makes string comparisons in this file
' case-insensitive. IsNRTADMINMember and DoesUserHaveAccessToDatabase both start from the user's
' library list returned by RestCall. ExpandNode fills a TreeView node's children and can call
' itself to walk the whole tree. These methods share form state: bolAborted, bolLog, libraryid,
' userid, bShowdocs, the limit in txtNonDocItemLimit and the NRTADMINView dictionary. Each method
' catches its own exceptions and logs them with WriteLog and WriteExceptionLog rather than passing
' them to the caller.
Option Compare Text

Imports iManage.Work.Tools
Imports iManage.Work.Tools.DataTypes
Imports iManage.Work.Tools.Host
Imports System.Net.Http
Imports System.Net.WebRequestMethods
Imports System.Web
Imports IWInterfaces
Imports Newtonsoft.Json
Imports Microsoft.VisualBasic
Imports Microsoft.WindowsAPICodePack
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.ComponentModel
Imports System.Drawing

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "NRT Code"

    ''' <summary>
    ''' Goes over the library list twice. The first pass fills NRTADMINView with each database's
    ''' document_view role bit, and a failure there is only logged. The second pass decides the
    ''' result, which is True only if every library returns a non-empty NRTADMIN group list. For
    ''' example, with three libraries where the second returns no groups, the result is False and
    ''' the third library is never queried.
    ''' </summary>
    Private Function IsNRTADMINMember(user As String) As Boolean
        Dim apicall As String = "/libraries"
        ' If this returns Nothing, indexing it with "data" throws in both Try blocks, so both
        ' errors are logged and the result is False.
        Dim jsonRows As Object = RestCall(apicall, "GET", Not bolAborted, "", 1, False, "IsNRTADMINMember")
        IsNRTADMINMember = False
        Try
            ' The dictionary is replaced on each call, so entries from an earlier user are
            ' dropped. Add throws on a repeated database key, which ends the first pass through
            ' the Catch and keeps the entries added so far.
            NRTADMINView = New Dictionary(Of String, String)
            For Each jsonRow In jsonRows("data")
                apicall = "/libraries/" + jsonRow("id") + "/users/" + user + "/role"
                Dim jsonRows2 As Object = RestCall(apicall, "Get", Not bolAborted, "", 1, False, "IsNRTADMINMember")
                ' Nothing here means no role was returned for this library, so that library is
                ' skipped and gets no NRTADMINView entry.
                If jsonRows2 IsNot Nothing Then
                    apicall = "/libraries/" + jsonRow("id") + "/roles/" + jsonRows2("role_alias")
                    Dim jsonRows3 As Object = RestCall(apicall, "Get", Not bolAborted, "", 1, False, "IsNRTADMINMember")
                    If jsonRows3 IsNot Nothing Then
                        jsonRows3 = jsonRows3("data")
                        ' The key is the database value from the role response, not the library id
                        ' used to build the request.
                        NRTADMINView.Add(jsonRows3("database"), CType(jsonRows3("m2_bits"), Object)("document_view"))
                        WriteLog(bolLog, "View role settings: " + jsonRows3("database") + "=" + CType(jsonRows3("m2_bits"), Object)("document_view").ToString)
                    End If
                End If
            Next
        Catch ex As Exception
            Dim strLineNumber As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in IsNRTAdminMember getting NRTADMINView settings: Line number " & strLineNumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in IsNRTAdminMember getting NRTADMINView settings: Line number " & strLineNumber & " : " & ex.Message)
        End Try
        Try
            IsNRTADMINMember = jsonRows("data").length > 0
            ' Starts True so that only a library lacking the group can clear it. With an empty
            ' library list it starts False and stays False.
            For Each jsonRow In jsonRows("data")
                apicall = "/libraries/" + jsonRow("id") + "/users/" + user + "/groups?alias=NRTADMIN"
                Dim jsonGroups As Object = RestCall(apicall, "Get", Not bolAborted, "", 1, False, "IsNRTADMINMember")
                ' If the group call returns Nothing, indexing it throws, and the Catch below
                ' treats that as not being a member.
                If jsonGroups("data").length = 0 Then
                    IsNRTADMINMember = False
                    If chkDebug.Checked Then WriteLog(True, "DEBUG: Not a member of NRTADMIN group in database " + jsonRow("id"))
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' Any failure while checking groups counts as not a member, even if some libraries
            ' were already confirmed.
            IsNRTADMINMember = False
            Dim strLineNumber As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in IsNRTAdminMember checking NRTADMIN group membership: Line number " & strLineNumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in IsNRTAdminMember checking NRTADMIN group membership: Line number " & strLineNumber & " : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when folderdb matches a library id from the user's library list. Both
    ''' sides are lowercased, so "LIB1" matches "lib1". On an error or when nothing matches, the
    ''' function returns False.
    ''' </summary>
    Private Function DoesUserHaveAccessToDatabase(folderdb As String) As Boolean
        Try
            DoesUserHaveAccessToDatabase = False
            Dim apicall As String = "/libraries"
            Dim jsonRows As Object = RestCall(apicall, "GET", Not bolAborted, "", 1, False, "DoesUserHaveAccessToDatabase")
            For Each jsonRow In jsonRows("data")
                If jsonRow("id").ToString.ToLower = folderdb.ToLower Then
                    DoesUserHaveAccessToDatabase = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            Dim strLineNumber As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in DoesUserHaveAccessToDatabase: Line number " & strLineNumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in DoesUserHaveAccessToDatabase: Line number " & strLineNumber & " : " & ex.Message)
        End Try
    End Function

#End Region

#Region "Expandnode and selectlocation"
    ''' <summary>
    ''' Chooses the request from the parent node's ImageKey and adds one child node per recognised
    ''' row. Subscription nodes use node.Tag as the user and the form's libraryid field. All other
    ''' kinds take the library from folderid. When expandsubfolders is set, it recurses into each
    ''' child, making one REST call per expanded node.
    ''' </summary>
    Private Sub ExpandNode(folderid As String, node As TreeNode, expandsubfolders As Boolean)
        Dim jsonRows As Object
        Dim subnode As TreeNode
        Dim jsonBody, folderlibraryid As String
        Dim postapicall As String
        jsonBody = ""
        Try
            ' The library is the part of the id before the first "!", so "LIB1!123" gives "LIB1".
            ' An id with no "!" is used whole.
            folderlibraryid = folderid.Split("!"c)(0)
            ' Option Compare Text makes these Select Case string matches case-insensitive, and the
            ' same holds for wstype and folder_type below.
            Select Case node.ImageKey
                Case "subscription"
                    Dim apicall As String = "/libraries/" + libraryid + "/users/" + node.Tag + "/my-matters/children?limit=" + txtNonDocItemLimit.Text.ToString
                    jsonRows = RestCall(apicall, "Get", Not bolAborted, "", 1, False, "ExpandNode")
                Case "workspace"
                    Dim apicall As String = "/libraries/" & folderlibraryid & "/workspaces/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString
                    jsonRows = RestCall(apicall, "Get", Not bolAborted, "", 1, False, "ExpandNode")
                Case "tab"
                    Dim apicall As String = "/libraries/" & folderlibraryid & "/tabs/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString
                    jsonRows = RestCall(apicall, "Get", Not bolAborted, "", 1, False, "ExpandNode")
                Case "category"
                    Dim apicall As String = "/libraries/" & folderlibraryid & "/users/" & userid & "/my-matters/categories/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString
                    jsonRows = RestCall(apicall, "Get", Not bolAborted, "", 1, False, "ExpandNode")
                ' Plain folders and any other image key are read with a POST browse. bShowdocs
                ' changes only the exclude filters. Both bodies ask for folder profile fields and
                ' include_folders.
                Case Else
                    If bShowdocs Then
                        postapicall = "/libraries/" & folderlibraryid & "/folders/" & folderid & "/children/browse"
                        ' The limit text is placed in the JSON unquoted, so the body parses only
                        ' if the box holds a number.
                        jsonBody = "{""limit"":" & txtNonDocItemLimit.Text.ToString & ",""profile_fields"":{""folder"":[""owner"",""owner_description"",""database"",""id"",""name"",""wstype"",""folder_type"",""has_documents"",""has_subfolders""]},"
                        jsonBody = jsonBody & """timezone_offset"":0,"
                        jsonBody = jsonBody & """filters"":{""exclude_emails"":false,""exclude_docs"":false,""exclude_shortcuts"":false,""include_folders"":true}}"
                    Else
                        postapicall = "/libraries/" & folderlibraryid & "/folders/" & folderid & "/children/browse"
                        jsonBody = "{""limit"":" & txtNonDocItemLimit.Text.ToString & ",""profile_fields"":{""folder"":[""owner"",""owner_description"",""database"",""id"",""name"",""wstype"",""folder_type"",""has_documents"",""has_subfolders""]},"
                        jsonBody = jsonBody & """timezone_offset"":0,"
                        jsonBody = jsonBody & """filters"":{""exclude_emails"":true,""exclude_docs"":true,""exclude_shortcuts"":true,""include_folders"":true}}"
                    End If
                    jsonRows = RestCall(postapicall, "POST", Not bolAborted, jsonBody, 1, False, "ExpandNode")
            End Select
            ' Guards against a Nothing response or one without "data". In that case the node
            ' simply gets no children.
            If jsonRows IsNot Nothing AndAlso jsonRows.containskey("data") Then
                For Each jsonRow In jsonRows("data")
                    ' Rows whose wstype is not folder, workspace or workspace_shortcut fall into
                    ' Case Else. This means documents returned when bShowdocs is on are never
                    ' added as nodes.
                    Select Case jsonRow("wstype")
                        Case "folder"
                            ' Category, regular and tab folders recurse only when has_subfolders
                            ' is set. Search folders never recurse, and other folder types add no
                            ' node.
                            Select Case jsonRow("folder_type")
                                Case "category"
                                    subnode = node.Nodes.Add(jsonRow("name"))
                                    subnode.Tag = jsonRow("id")
                                    ' The ImageKey is set before the recursive call because the
                                    ' recursion uses it to pick the endpoint. A category child is
                                    ' therefore read through the my-matters categories call.
                                    subnode.ImageKey = "category"
                                    subnode.SelectedImageKey = "category"
                                    If expandsubfolders Then
                                        If jsonRow("has_subfolders") Then
                                            ExpandNode(jsonRow("id"), subnode, expandsubfolders)
                                        End If
                                    End If
                                Case "regular"
                                    subnode = node.Nodes.Add(jsonRow("name"))
                                    subnode.Tag = jsonRow("id")
                                    subnode.ImageKey = "folder"
                                    subnode.SelectedImageKey = "folder"
                                    If expandsubfolders Then
                                        If jsonRow("has_subfolders") Then
                                            ExpandNode(jsonRow("id"), subnode, expandsubfolders)
                                        End If
                                    End If
                                Case "search"
                                    subnode = node.Nodes.Add(jsonRow("name"))
                                    subnode.Tag = jsonRow("id")
                                    subnode.ImageKey = "searchfolder"
                                    subnode.SelectedImageKey = "searchfolder"
                                Case "tab"
                                    subnode = node.Nodes.Add(jsonRow("name"))
                                    subnode.Tag = jsonRow("id")
                                    subnode.ImageKey = "tab"
                                    subnode.SelectedImageKey = "tab"
                                    If expandsubfolders Then
                                        If jsonRow("has_subfolders") Then
                                            ExpandNode(jsonRow("id"), subnode, expandsubfolders)
                                        End If
                                    End If
                            End Select
                        Case "workspace"
                            subnode = node.Nodes.Add(jsonRow("name"))
                            subnode.Tag = jsonRow("id")
                            subnode.ImageKey = "workspace"
                            subnode.SelectedImageKey = "workspace"
                            ' Unlike folders, workspaces are always expanded when expandsubfolders
                            ' is set, without checking has_subfolders.
                            If expandsubfolders Then
                                ExpandNode(jsonRow("id"), subnode, expandsubfolders)
                            End If
                        Case "workspace_shortcut"
                            subnode = node.Nodes.Add(jsonRow("name"))
                            ' Preferring the target id lets the expansion and later use of Tag
                            ' point at the real workspace. If neither key exists, Tag stays
                            ' Nothing, and the recursive call fails on Split inside its own Try
                            ' and logs the error.
                            If jsonRow.containskey("target") Then
                                subnode.Tag = jsonRow("target")("id")
                            ElseIf jsonRow.containskey("id") Then
                                subnode.Tag = jsonRow("id")
                            End If
                            subnode.ImageKey = "workspace"
                            subnode.SelectedImageKey = "workspace"
                            If expandsubfolders Then
                                ExpandNode(subnode.Tag, subnode, expandsubfolders)
                            End If
                        Case Else
                    End Select
                Next
            End If
        Catch ex As Exception
            Dim strLineNumber As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExpandNode: Line number " & strLineNumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ExpandNode: Line number " & strLineNumber & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing unless a session exists and is connected. It shows the picker modally and, on
    ''' OK, writes each chosen location's name and ID only to debug output (Debug.Print), so it
    ''' changes no form state.
    ''' </summary>
    Private Sub SelectLocation()
        Dim locArray As ArrayList
        Dim locPicker As WLocationPicker2
        Try
            If session IsNot Nothing Then
                If session.Connected Then
                    locArray = New ArrayList()
                    locPicker = New WLocationPicker2(session)
                    If (locPicker.ShowModal() = System.Windows.Forms.DialogResult.OK) Then
                        For Each wObj As WPickerData.WObject In locPicker.SelectedLocations
                            Debug.Print(wObj.GetValueByName("name"))
                            Debug.Print(wObj.ID)
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in SelectLocation: " & ex.Message)
            WriteExceptionLog("ERROR: in SelectLocation: " & ex.Message)
        End Try
    End Sub

#End Region

End Class
