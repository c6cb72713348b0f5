' Checks, through REST calls, what the signed-in user may reach, and fills a TreeView with the
' folder structure of libraries. IsNRTADMINMember walks the library list twice. The first pass
' records each library's document_view role setting in NRTADMINView, and the second requires
' NRTADMIN group membership in each library, falling back to IsUserInGroupMembers when the alias
' lookup finds nothing. DoesUserHaveAccessToDatabase caches the library list in _userLibraries
' after its first successful fetch. ExpandNode picks an endpoint from the node's ImageKey and adds
' child nodes whose image keys decide how they are expanded next, recursing when asked. Option
' Compare Text makes the plain string comparisons here ignore case, including the Select Case
' tests on image keys, wstype and folder_type.
Option Compare Text

Imports iManage.Work.Tools
Imports iManage.Work.Tools.WPickerData
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Management
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports SharpCompress
Imports SharpCompress.Archives
Imports SharpCompress.Archives.Zip
Imports SharpCompress.Common
Imports SharpCompress.Writers
Imports System.Web.HttpUtility
Imports System.Text.RegularExpressions
Imports Microsoft.WindowsAPICodePack.Taskbar
Imports Microsoft.WindowsAPICodePack.Shell
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports iManage.Work.Tools.Host
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when the user is in NRTADMIN in every library that /libraries lists; one
    ''' library without membership gives False. As a side effect it rebuilds NRTADMINView, mapping
    ''' each library's database to its role's document_view value.
    ''' </summary>
    Private Function IsNRTADMINMember(user As String) As Boolean
        Dim strCall As String = "/libraries"
        ' The same library list drives both loops below. If this call returns Nothing, each loop's
        ' first access to json("data") throws and is caught, so NRTADMINView stays empty and the
        ' result is False.
        Dim json As Object = RestCall(strCall, "GET", bolAborted, "", 1, False, "IsNRTADMINMember")

        Dim bolIsMember As Boolean = False

        Try
            ' A fresh dictionary on each call drops settings from earlier checks, and a library
            ' whose role lookup fails simply has no entry.
            NRTADMINView = New Dictionary(Of String, String)
            For Each [lib] In json("data")
                strCall = "/libraries/" + [lib]("id") + "/users/" + user + "/role"
                Dim response As Object = RestCall(strCall, "GET", bolAborted, "", 1, False, "IsNRTADMINMember")
                If response IsNot Nothing Then
                    ' The role is looked up in two steps: first the user's role alias for the
                    ' library, then that role's definition, whose m2_bits document_view flag is
                    ' stored under the database name.
                    strCall = "/libraries/" + [lib]("id") + "/roles/" + response("role_alias")
                    Dim result As Object = RestCall(strCall, "GET", bolAborted, "", 1, False, "IsNRTADMINMember")
                    If result IsNot Nothing Then
                        result = result("data")
                        NRTADMINView(result("database")) = result("m2_bits")("document_view")
                        WriteLog(bolLog, "View role settings: " + result("database") + "=" + result("m2_bits")("document_view").ToString)
                    End If
                End If
            Next
        Catch ex As Exception
            Dim errLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in IsNRTAdminMember getting NRTADMINView settings: Line number " + errLine + " : " + ex.Message)
            WriteExceptionLog("ERROR: in IsNRTAdminMember getting NRTADMINView settings: Line number " + errLine + " : " + ex.Message)
        End Try

        Try
            For Each [lib] In json("data")
                Dim libId As String = [lib]("id")
                Dim bolLibHasNRTADMIN As Boolean = False

                ' Primary check
                strCall = "/libraries/" + libId + "/users/" + user + "/groups?alias=NRTADMIN"
                Dim resp As Object = RestCall(strCall, "GET", bolAborted, "", 1, False, "IsNRTADMINMember")
                If resp IsNot Nothing Then
                    ' Any non-empty data array counts as membership; the returned groups are not
                    ' inspected further.
                    If resp("data") IsNot Nothing AndAlso resp("data").length > 0 Then bolLibHasNRTADMIN = True
                End If

                ' Fallback — if alias check finds nothing, read group members directly.
                If Not bolLibHasNRTADMIN Then
                    If chkDebug.Checked Then
                        WriteLog(True, "DEBUG: alias check found no NRTADMIN group for " + user + " in " + libId + " - checking group members")
                    End If
                    bolLibHasNRTADMIN = IsUserInGroupMembers(libId, "NRTADMIN", user)
                End If

                If Not bolLibHasNRTADMIN Then
                    If chkDebug.Checked Then
                        WriteLog(True, "DEBUG: Not a member of NRTADMIN group in database " + libId)
                    End If
                    ' Leaving the Try here skips the final assignment below. The first library
                    ' without membership therefore ends the whole check with False, and later
                    ' libraries are not queried.
                    bolIsMember = False
                    ' break out of the loop
                    Exit Try
                End If
            Next
            ' This is reached only when every library passed. An empty library list also reaches
            ' it and gives False.
            bolIsMember = json("data").length > 0
        Catch ex As Exception
            Dim errLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in IsNRTAdminMember checking NRTADMIN group membership: Line number " + errLine + " : " + ex.Message)
            WriteExceptionLog("ERROR: in IsNRTAdminMember checking NRTADMIN group membership: Line number " + errLine + " : " + ex.Message)
            ' Any failure, such as a missing id or a REST result of unexpected shape, denies
            ' membership.
            bolIsMember = False
        End Try

        IsNRTADMINMember = bolIsMember
    End Function

    ''' <summary>
    ''' Scans the member list of one group in one library and reports whether any member's
    ''' identifier equals the user's. IsNRTADMINMember uses it as the fallback when the
    ''' alias-filtered groups call returns no data.
    ''' </summary>
    Private Function IsUserInGroupMembers(libId As String, groupId As String, user As String) As Boolean
        Dim strCall As String = "/libraries/" + libId + "/groups/" + groupId + "/members"
        Dim response As Object = RestCall(strCall, "GET", bolAborted, "", 1, False, "IsUserInGroupMembers")

        ' A failed call, or a response without data, is treated as not a member rather than as an
        ' error.
        If response Is Nothing OrElse response("data") Is Nothing Then
            If chkDebug.Checked Then
                WriteLog(True, "DEBUG: No member list returned for group " + groupId + " in " + libId)
            End If
            Return False
        End If

        For Each member In response("data")
            Dim memberId As String = ""
            ' A member's identifier comes from id when present, otherwise from user_id. A member
            ' with neither gets an empty string, which matches only a blank user.
            If member("id") IsNot Nothing Then
                memberId = member("id").ToString()
            ElseIf member("user_id") IsNot Nothing Then
                memberId = member("user_id").ToString()
            End If
            ' The comparison trims both sides and ignores case, so a member id of "USER1 " matches
            ' the user "user1".
            If String.Equals(memberId.Trim(), user.Trim(), StringComparison.OrdinalIgnoreCase) Then
                If chkDebug.Checked Then
                    WriteLog(True, "DEBUG: Found " + user + " in " + groupId + " member list in " + libId)
                End If
                Return True
            End If
        Next

        If chkDebug.Checked Then
            WriteLog(True, "DEBUG: " + user + " not found in " + groupId + " member list in " + libId)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Answers whether folderdb is one of the library ids that /libraries returns for the current
    ''' session. An empty or null database name is rejected before any call is made.
    ''' </summary>
    Private Function DoesUserHaveAccessToDatabase(folderdb As String) As Boolean
        If String.IsNullOrEmpty(folderdb) Then Return False
        Try
            ' The library list is fetched once and then reused. While _userLibraries is Nothing
            ' each call fetches again, so a failed first fetch is retried on the next call.
            If _userLibraries Is Nothing Then

                Dim libsResponse = RestCall("/libraries", "GET", bolAborted, "", 1, True, "DoesUserHaveAccessToDatabase")

                Dim libs = GetVal(libsResponse, "data")
                If libs Is Nothing Then Return False
                ' The set ignores case, so a folder database of "lib1" matches a library id of
                ' "LIB1".
                _userLibraries = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each [lib] In libs
                    _userLibraries.Add(GetVal([lib], "id"))
                Next
            End If
            Return _userLibraries.Contains(folderdb)

        Catch ex As Exception
            Dim errline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in DoesUserHaveAccessToDatabase: Line number " + errline + " : " + ex.Message)
            WriteExceptionLog("ERROR: in DoesUserHaveAccessToDatabase: Line number " + errline + " : " + ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds the children of folderid under node, choosing the REST endpoint from the node's
    ''' ImageKey. When expandsubfolders is set it recurses depth-first into each new child.
    ''' txtNonDocItemLimit supplies the item limit for every request.
    ''' </summary>
    Private Sub ExpandNode(folderid As String, node As TreeNode, expandsubfolders As Boolean)
        Dim strCall As String
        Dim responsedata As Object = Nothing
        ' Ids carry their library before the first "!", so "LIB1!1234" gives dbname "LIB1"; an id
        ' without "!" yields the whole id.
        Dim dbname As String = folderid.Split("!")(0)
        Dim strParams As String
        Try
            Select Case node.ImageKey
                Case "subscription"
                    ' Subscription nodes hold a user id in Tag and are read from the current
                    ' libraryid, not from dbname.
                    strCall = "/libraries/" + libraryid + "/users/" + node.Tag + "/my-matters/children?limit=" + txtNonDocItemLimit.Text.ToString()
                    responsedata = RestCall(strCall, "GET", bolAborted, "", 1, True, "ExpandNode")
                Case "workspace"
                    strCall = "/libraries/" + dbname + "/workspaces/" + folderid + "/children?total=true&limit=" + txtNonDocItemLimit.Text.ToString()
                    responsedata = RestCall(strCall, "GET", bolAborted, "", 1, True, "ExpandNode")
                Case "tab"
                    strCall = "/libraries/" + dbname + "/tabs/" + folderid + "/children?total=true&limit=" + txtNonDocItemLimit.Text.ToString()
                    responsedata = RestCall(strCall, "GET", bolAborted, "", 1, True, "ExpandNode")
                Case "category"
                    strCall = "/libraries/" + dbname + "/users/" + userid + "/my-matters/categories/" + folderid + "/children?total=true&limit=" + txtNonDocItemLimit.Text.ToString()
                    responsedata = RestCall(strCall, "GET", bolAborted, "", 1, True, "ExpandNode")
                Case Else
                    ' Any other image key, including the "folder" and "searchfolder" keys set
                    ' below, falls here and uses a POST browse whose JSON body limits the returned
                    ' profile fields. With a limit of 50 the body begins
                    ' {"limit":50,"profile_fields":...
                    strCall = "/libraries/" + dbname + "/folders/" + folderid + "/children/browse"
                    strParams = "{""limit"":" + txtNonDocItemLimit.Text.ToString() + ","
                    strParams += """profile_fields"":{""folder"":[""owner"",""owner_description"",""database"",""id"",""name"",""wstype"",""folder_type"",""has_documents"",""has_subfolders""]},"
                    strParams += """timezone_offset"":0,"
                    ' bShowdocs decides whether emails, documents and shortcuts come back
                    ' alongside folders; folders are included either way.
                    If bShowdocs = True Then
                        strParams += """filters"":{""exclude_emails"":false,""exclude_docs"":false,""exclude_shortcuts"":false,""include_folders"":true}}"
                    Else
                        strParams += """filters"":{""exclude_emails"":true,""exclude_docs"":true,""exclude_shortcuts"":true,""include_folders"":true}}"
                    End If
                    responsedata = RestCall(strCall, "POST", bolAborted, strParams, 1, True, "ExpandNode")
            End Select

            If responsedata Is Nothing Then
                ' With no response, a 403 or 404 recorded in LastRestError greys the node and
                ' marks it as no access, while other failures are only logged. In both cases no
                ' children are added.
                If LastRestError IsNot Nothing AndAlso (LastRestError.StatusCode = 403 OrElse LastRestError.StatusCode = 404) Then
                    node.ForeColor = Color.Gray
                    node.ToolTipText = "No access"
                    WriteLog(bolLog, "No access to " + folderid + " (" + CStr(LastRestError.StatusCode) + ")")
                Else
                    WriteLog(bolLog, "Could not expand " + folderid + " - see RESTCALL error above")
                End If
                Exit Sub
            End If

            Dim data = GetVal(responsedata, "data")
            If data Is Nothing Then Exit Sub
            Dim newnode As TreeNode
            For Each child In data
                ' Each child has its own Try, so one malformed item is logged and skipped while
                ' its siblings are still added.
                Try
                    Dim id As String = GetVal(child, "id")
                    Dim name As String = GetVal(child, "name")
                    ' A child with no name is labelled with its id, for example "noname
                    ' (LIB1!77)".
                    If name Is Nothing Then name = "noname (" & id & ")"

                    ' A missing has_subfolders value is read as False, so such folders are not
                    ' recursed into.
                    Dim hasSubFolders As Boolean = If(GetVal(child, "has_subfolders"), False)
                    Dim wstype As String = GetVal(child, "wstype")
                    ' Unrecognised wstype or folder_type values add no node. The image key set on
                    ' each new node is what the Select Case above matches when that node is
                    ' expanded later.
                    Select Case wstype
                        Case "folder"
                            Select Case GetVal(child, "folder_type")
                                Case "category"
                                    newnode = node.Nodes.Add(name)
                                    newnode.Tag = id
                                    newnode.ImageKey = "category"
                                    newnode.SelectedImageKey = "category"
                                    If expandsubfolders AndAlso hasSubFolders Then ExpandNode(id, newnode, expandsubfolders)
                                Case "regular"
                                    newnode = node.Nodes.Add(name)
                                    newnode.Tag = id
                                    newnode.ImageKey = "folder"
                                    newnode.SelectedImageKey = "folder"
                                    If expandsubfolders AndAlso hasSubFolders Then ExpandNode(id, newnode, expandsubfolders)
                                ' Search folders are added to the tree but never recursed into.
                                Case "search"
                                    newnode = node.Nodes.Add(name)
                                    newnode.Tag = id
                                    newnode.ImageKey = "searchfolder"
                                    newnode.SelectedImageKey = "searchfolder"
                                Case "tab"
                                    newnode = node.Nodes.Add(name)
                                    newnode.Tag = id
                                    newnode.ImageKey = "tab"
                                    newnode.SelectedImageKey = "tab"
                                    If expandsubfolders AndAlso hasSubFolders Then ExpandNode(id, newnode, expandsubfolders)
                            End Select
                        Case "workspace"
                            ' Workspaces that CanReadWorkspace rejects are left out of the tree
                            ' entirely rather than shown greyed.
                            If Not CanReadWorkspace(id) Then
                                WriteLog(bolLog, "Skipping workspace with no access: " + id + " (" + name + ")")
                                Continue For
                            End If
                            newnode = node.Nodes.Add(name)
                            newnode.Tag = id
                            newnode.ImageKey = "workspace"
                            newnode.SelectedImageKey = "workspace"
                            ' Workspaces recurse whenever expandsubfolders is set, without
                            ' checking has_subfolders.
                            If expandsubfolders Then
                                ExpandNode(id, newnode, expandsubfolders)
                            End If
                        Case "workspace_shortcut"
                            ' A shortcut is followed to its target's id; when that id comes back
                            ' as Nothing the shortcut is skipped.
                            Dim targetId As String = GetVal(GetVal(child, "target"), "id")
                            If targetId Is Nothing Then
                                WriteLog(bolLog, "Skipping workspace shortcut with no accessible target: " + id + " (" + name + ")")
                                Continue For
                            End If
                            If Not CanReadWorkspace(targetId) Then
                                WriteLog(bolLog, "Skipping workspace with no access: " + targetId + " (" + name + ")")
                                Continue For
                            End If
                            newnode = node.Nodes.Add(name)
                            ' Tag holds the target id, so later expansion and any other use of the
                            ' node act on the real workspace rather than on the shortcut.
                            newnode.Tag = targetId
                            newnode.ImageKey = "workspace"
                            newnode.SelectedImageKey = "workspace"
                            If expandsubfolders Then
                                ExpandNode(targetId, newnode, expandsubfolders)
                            End If
                    End Select
                Catch ex As Exception
                    Dim errLine As String = GetErrorLine(ex)
                    WriteLog(bolLog, "ERROR: in ExpandNode item " + CStr(GetVal(child, "id")) + ": Line number " + errLine + " : " + ex.Message)
                    WriteExceptionLog("ERROR: in ExpandNode item " + CStr(GetVal(child, "id")) + ": Line number " + errLine + " : " + ex.Message)
                End Try
            Next
        Catch ex As Exception
            Dim errLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExpandNode: Line number " + errLine + " : " + ex.Message)
            WriteExceptionLog("ERROR: in ExpandNode: Line number " + errLine + " : " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the location picker for a connected session and, on OK, only writes each chosen
    ''' location's name and ID to the debug output. With no session, or a disconnected one, it does
    ''' nothing.
    ''' </summary>
    Private Sub SelectLocation()
        Try
            If Not session Is Nothing Then
                If session.connected Then
                    Dim al As New ArrayList
                    Dim listMulti As New iManage.Work.Tools.Host.WLocationPicker2(Me.session)
                    If listMulti.ShowModal() = Windows.Forms.DialogResult.OK Then
                        For Each w As WObject In listMulti.SelectedLocations
                            Debug.Print(w.GetValueByName("name"))
                            Debug.Print(w.ID)
                        Next
                    End If
                Else
                    ' we get here if we disconnected
                End If
            End If
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in SelectLocation: " + ex.Message)
            WriteExceptionLog("ERROR: in SelectLocation: " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Fetches url and returns True only when its data object has a key named by access whose value
    ''' converts to True. The False assigned first is what a missing key, a null response or an
    ''' exception returns.
    ''' </summary>
    Private Function FolderAccessAllowed(url As String, folderid As String, access As String) As Boolean
        Dim dbname As String = ""
        FolderAccessAllowed = False
        Try
            dbname = folderid.Split("!")(0)
            Dim json As Object = RestCall(url, "GET", bolAborted, "", 1, True, "FolderAccessAllowed")
            If json IsNot Nothing Then
                ' Both key checks are late-bound calls on the response object, so a response of
                ' another shape throws and is caught below.
                If json.containskey("data") Then
                    json = json("data")
                    If json.containskey(access) Then
                        If json(access) Then
                            FolderAccessAllowed = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Dim errLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in FolderAccessAllowed: Line number " + errLine + " : " + ex.Message)
            WriteExceptionLog("ERROR: in FolderAccessAllowed: Line number " + errLine + " : " + ex.Message)
        End Try
    End Function

End Class
