' Option Compare Text makes every string comparison in this file case-insensitive, including the
' wstype and folder_type Select Case tests in showNodes. The code signs a user in to a document
' server in one of two ways, either by a password-grant token request followed by a user lookup
' over HTTP or through a host session object, and both paths fill the same shared fields:
' x_auth_token, customerendpoint, userid and libraryid. ShowWorkspaceTree reads userid and
' libraryid to build the REST paths for four root nodes, so a login must succeed before the tree
' is built. showNodes fetches each path and turns the returned items into child nodes.
' SaveSettings writes the form's options to the current user's registry key.
Option Compare Text

Imports iManage.Work.Tools
Imports iManage.Work.Tools.Host
Imports iManage.IWInterfaces
Imports Microsoft.Win32
Imports System.IO.Compression
Imports System.IO
Imports HttpUtility = iManage.iWInterfaces.HttpUtility
Imports SharpCompress
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Threading
Imports System.Net.Http.HttpClient
Imports System.Net.Http
Imports Newtonsoft.Json

Partial Public Class Form1

    ''' <summary>
    ''' Two HTTP round trips: a form-encoded POST to /auth/oauth2/token whose access_token becomes
    ''' x_auth_token, then a GET to /api with that token to learn the customer, the user id and the
    ''' preferred library. Returns True only if both calls and all the JSON lookups succeed.
    ''' </summary>
    Private Function LoginiManage2() As Boolean
        Dim httpRequest As HttpWebRequest
        Dim httpResponse As HttpWebResponse
        Dim sReader As StreamReader

        Dim json As String
        Dim sEndPoint As String
        Dim sData As String
        Dim sMethod As String

        Dim iManageUserId As String = txtiManageUserID.Text
        Dim iManagePassword As String = txtiManagePassword.Text

        Dim responseloginData As Object
        Dim responsecustomerdata As Object

        Dim jsonsb As New StringBuilder
        Dim jsontw As New StringWriter(jsonsb)

        ' Both fields are checked before any network call, and each empty field gets the same
        ' prompt.
        If iManageUserId = "" Then
            MessageBox.Show("Please enter an iManage user id and password")
            Return False
        End If

        If iManagePassword = "" Then
            MessageBox.Show("Please enter an iManage user id and password")
            Return False
        End If

        Try

            'Build the endpoint
            sEndPoint = txtServerURL.Text & "/auth/oauth2/token"
            ' Uri.EscapeDataString percent-encodes the user id and password, so characters such as
            ' & or = in a password cannot split the form body into extra fields.
            sData = "username=" & Uri.EscapeDataString(txtiManageUserID.Text) &
                "&password=" & Uri.EscapeDataString(txtiManagePassword.Text) &
                "&grant_type=password&client_id=" & client_id & "&client_secret=" & client_secret

            ' These ServicePointManager settings are process-wide, so they also govern every later
            ' request the application makes, not just this login.
            ServicePointManager.Expect100Continue = True
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            httpRequest = WebRequest.CreateHttp(sEndPoint)
            httpRequest.Method = "POST"
            httpRequest.Accept = "*/*"
            httpRequest.ContentType = "application/x-www-form-urlencoded"
            If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Endpoint=" & txtServerURL.Text & "/auth/oauth2/token")

            ' ContentLength must be the UTF-8 byte count, not the character count. For example, a
            ' password containing é adds two bytes for one character.
            Dim bodyBytes As Byte() = Encoding.UTF8.GetBytes(sData)
            httpRequest.ContentLength = bodyBytes.Length
            Using requestStream As Stream = httpRequest.GetRequestStream()
                requestStream.Write(bodyBytes, 0, bodyBytes.Length)
            End Using

            ' A non-success HTTP status makes GetResponse throw a WebException, which lands in the
            ' Catch block below and marks the login as failed.
            httpResponse = DirectCast(httpRequest.GetResponse, HttpWebResponse)
            TrafficOptimisation(httpResponse)

            sReader = New StreamReader(httpResponse.GetResponseStream, System.Text.Encoding.UTF8)
            json = sReader.ReadToEnd()
            sReader.Close()
            httpResponse.Close()

            ' With Deserialize(Of Object), JSON objects become string-keyed dictionaries and
            ' arrays become object arrays. The late-bound key lookups below depend on this, and a
            ' missing key throws and is handled by the Catch.
            responseloginData = New JavaScriptSerializer().Deserialize(Of Object)(json)

            x_auth_token = responseloginData("access_token")

            'Login to iManage for user data like userid and customerid 
            sEndPoint = txtServerURL.Text & "/api"

            ' The token from the first call is sent in the X-Auth-Token header. No body is
            ' written, so no ContentLength is set.
            httpRequest = WebRequest.CreateHttp(sEndPoint)
            httpRequest.Method = "GET"
            httpRequest.ContentType = "application/x-www-form-urlencoded"
            httpRequest.Headers("X-Auth-Token") = x_auth_token
            If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Endpoint=" & sEndPoint)

            httpResponse = DirectCast(httpRequest.GetResponse, HttpWebResponse)
            TrafficOptimisation(httpResponse)

            sReader = New StreamReader(httpResponse.GetResponseStream, System.Text.Encoding.UTF8)
            json = sReader.ReadToEnd()
            sReader.Close()
            httpResponse.Close()

            responsecustomerdata = New JavaScriptSerializer().Deserialize(Of Object)(json)

            ' From here on, the lookups assume the /api reply nests user and work objects under
            ' data.
            responsecustomerdata = responsecustomerdata("data")

            ' For example, if the server box holds S and customer_id is 5, customerendpoint
            ' becomes S/api/v2/customers/5.
            customerendpoint = txtServerURL.Text & "/api/v2/customers/" & responsecustomerdata("user")("customer_id")
            userid = responsecustomerdata("user")("id")
            libraryid = responsecustomerdata("work")("preferred_library")

            tsslServer.Text = "Connected to " & txtServerURL.Text
            tsslServer.ForeColor = Color.Green
            tsslUser.Text = userid
            tsslImage.Image = My.Resources.green_tick
            ' Setting the function name sets the return value without leaving the function, so the
            ' status bar update and DoEvents still run before True is returned.
            LoginiManage2 = True

            Application.DoEvents()

        Catch ex As Exception

            WriteLog(bolLog, "ERROR: in LoginiManage2: " & ex.Message)
            WriteExceptionLog("ERROR: in LoginiManage2: " & ex.Message)

            MessageBox.Show("ERROR: Unable to login to server " & txtServerURL.Text)
            MessageBox.Show(ex.Message)

            tsslServer.Text = "Unable to connect to server"
            tsslServer.ForeColor = Color.Red
            tsslUser.Text = ""
            tsslImage.Image = My.Resources.red_cross
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Copies the form's options into the existing registry key under the current user. OpenSubKey
    ''' does not create the key, so when SOFTWARE_REG_ENTRY is missing, nothing is saved and no
    ''' error is raised.
    ''' </summary>
    Private Sub SaveSettings()

        Dim regkey As RegistryKey

        Try

            If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Start SaveSettings")

            regkey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)

            'Save the General settings
            If regkey IsNot Nothing Then

                ' An empty server URL, user ID, author, document class or email document class is
                ' skipped, so the previously stored value stays. Other text fields, such as
                ' BatchSize, are written even when empty.
                If txtServerURL.Text <> "" Then
                    regkey.SetValue("ServerURL", txtServerURL.Text, RegistryValueKind.String)
                End If

                ' If neither login radio button is checked, LoginType keeps its previous registry
                ' value.
                If rbOAuth.Checked = True Then
                    regkey.SetValue("LoginType", "OAuth")
                ElseIf rbiManage.Checked = True Then
                    regkey.SetValue("LoginType", "iManage")
                End If

                ' The user ID is stored but the password is not, so the password has to be typed
                ' again for each login.
                If txtiManageUserID.Text <> "" Then
                    regkey.SetValue("iManageUserID", txtiManageUserID.Text)
                End If

                ' Checkbox options are stored as the strings "Y" or "N", and exactly one of the
                ' two is written on every save.
                If chkDocs.Checked = True Then
                    regkey.SetValue("ExportDocs", "Y")
                Else
                    regkey.SetValue("ExportDocs", "N")
                End If

                If chkEmails.Checked = True Then
                    regkey.SetValue("ExportEmails", "Y")
                Else
                    regkey.SetValue("ExportEmails", "N")
                End If

                If chkAttachments.Checked = True Then
                    regkey.SetValue("ExportAttachments", "Y")
                Else
                    regkey.SetValue("ExportAttachments", "N")
                End If

                If chkExportNRLs.Checked = True Then
                    regkey.SetValue("ExportNRLs", "Y")
                Else
                    regkey.SetValue("ExportNRLs", "N")
                End If

                If chkSkipEmptyFolders.Checked = True Then
                    regkey.SetValue("SkipEmptyFolders", "Y")
                Else
                    regkey.SetValue("SkipEmptyFolders", "N")
                End If

                If chkIgnoreDuplicateExports.Checked = True Then
                    regkey.SetValue("IgnoreDuplicateExports", "Y")
                Else
                    regkey.SetValue("IgnoreDuplicateExports", "N")
                End If

                If chkSkipSearchFolders.Checked = True Then
                    regkey.SetValue("SkipSearchFolders", "Y")
                Else
                    regkey.SetValue("SkipSearchFolders", "N")
                End If

                If chkLatestVersionsOnly.Checked = True Then
                    regkey.SetValue("LatestVersion", "Y")
                Else
                    regkey.SetValue("LatestVersion", "N")
                End If

                If chkOrphaned.Checked = True Then
                    regkey.SetValue("ExportOrphaned", "Y")
                Else
                    regkey.SetValue("ExportOrphaned", "N")
                End If

                If chkDebug.Checked = True Then
                    regkey.SetValue("Debug", "Y")
                Else
                    regkey.SetValue("Debug", "N")
                End If

                If rbExportUsingFolderEndpoint.Checked = True Then
                    regkey.SetValue("ExportUsingFolderID", "Y")
                Else
                    regkey.SetValue("ExportUsingFolderID", "N")
                End If

                regkey.SetValue("BatchSize", txtBatchSize.Text)
                regkey.SetValue("Timeout", txtTimeout.Text)
                regkey.SetValue("NonDocItemLimit", txtNonDocItemLimit.Text)
                regkey.SetValue("PauseTime", txtPauseTime.Text)

                regkey.SetValue("ExportEmailCreatedDate", cboEmailCreated.Text)
                regkey.SetValue("ExportEmailEditedDate", cboEmailEdited.Text)

                If cbAuthor.Text <> "" Then
                    regkey.SetValue("DefaultAuthor", cbAuthor.Text)
                End If

                If cbDocClass.Text <> "" Then
                    regkey.SetValue("DefaultDocClass", cbDocClass.Text)
                End If

                regkey.SetValue("DefaultDocSubClass", cbDocSubClass.Text)

                If cbEmailDocClass.Text <> "" Then
                    regkey.SetValue("DefaultEmailDocClass", cbEmailDocClass.Text)
                End If

                ' Only rbCopy is tested, so any state other than Copy being checked is stored as
                ' "Move".
                If rbCopy.Checked = True Then
                    regkey.SetValue("ImportType", "Copy")
                Else
                    regkey.SetValue("ImportType", "Move")
                End If

                If chkCheckForDuplicates.Checked = True Then
                    regkey.SetValue("CheckForDuplicates", "Y")
                Else
                    regkey.SetValue("CheckForDuplicates", "N")
                End If

                If chkSupervisedImport.Checked = True Then
                    regkey.SetValue("SupervisedImportMode", "Y")
                Else
                    regkey.SetValue("SupervisedImportMode", "N")
                End If

                regkey.SetValue("ExportType", cbExportType.Text)
                regkey.SetValue("ExportFilenameFormat", txtExportFilenameFormat.Text)
                regkey.SetValue("ExportFilenameDateFormat", txtExportFilenameDateFormat.Text)

                If chkExtractZipFiles.Checked = True Then
                    regkey.SetValue("ExtractZipFiles", "Y")
                Else
                    regkey.SetValue("ExtractZipFiles", "N")
                End If

                If chkNestedZip.Checked = True Then
                    regkey.SetValue("ImportNestedZip", "Y")
                Else
                    regkey.SetValue("ImportNestedZip", "N")
                End If

                If chkViewZipFiles.Checked = True Then
                    regkey.SetValue("ViewZipFiles", "Y")
                Else
                    regkey.SetValue("ViewZipFiles", "N")
                End If

                If chkRemoveZipExtension.Checked = True Then
                    regkey.SetValue("RemoveZipExtension", "Y")
                Else
                    regkey.SetValue("RemoveZipExtension", "N")
                End If

                If chkUseLongFilePaths.Checked = True Then
                    regkey.SetValue("ExportUsingLongFilePaths", "Y")
                Else
                    regkey.SetValue("ExportUsingLongFilePaths", "N")
                End If

                If chkImportKnownOnly.Checked = True Then
                    regkey.SetValue("ImportKnownOnly", "Y")
                Else
                    regkey.SetValue("ImportKnownOnly", "N")
                End If

            End If

            If regkey IsNot Nothing Then regkey.Close()

        Catch ex As Exception

            ' GetErrorLine adds a line reference to both logs. A failure partway through leaves
            ' the values written before it already in the registry.
            Dim ErrorLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in SaveSettings: Line number " & ErrorLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in SaveSettings: Line number " & ErrorLine & " : " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Signs in through a session object created from the server URL, and copies its token,
    ''' customer endpoint, user id and preferred library into the same shared fields that
    ''' LoginiManage2 fills. This lets later code work the same way whichever login path was used.
    ''' </summary>
    Private Function LoginWhost() As Boolean

        Try

            tsslServer.Text = "Connecting...."
            session = WHostFactory.CreateSession2.Invoke(txtServerURL.Text)

            ' Reachability is checked before Connect so that an unreachable server gets its own
            ' status message instead of the generic connect failure.
            If session.IsServerReachable = False Then

                'Server not reachable
                tsslServer.Text = "Server is not reachable"
                tsslServer.ForeColor = Color.Red
                tsslUser.Text = ""
                tsslImage.Image = My.Resources.red_cross

                Return False

            Else

                If session.Connect() Then

                    x_auth_token = session.AuthToken
                    customerendpoint = session.CustomerRestEndPoint
                    userid = session.UserId
                    libraryid = session.PreferredLibrary

                    tsslServer.Text = "Connected to " & txtServerURL.Text
                    tsslServer.ForeColor = Color.Green
                    tsslUser.Text = session.UserId
                    tsslImage.Image = My.Resources.green_tick

                    Dim regkey As RegistryKey

                    ' On a successful connect, only the server URL is persisted here. The other
                    ' settings are written by SaveSettings.
                    regkey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)

                    If regkey IsNot Nothing Then
                        regkey.SetValue("ServerURL", txtServerURL.Text, RegistryValueKind.String)
                    End If

                    If regkey IsNot Nothing Then regkey.Close()

                    Return True

                Else

                    tsslServer.Text = "Unable to connect to server"
                    tsslServer.ForeColor = Color.Red
                    tsslUser.Text = ""
                    tsslImage.Image = My.Resources.red_cross

                    Return False

                End If

            End If

        Catch ex As Exception

            WriteLog(bolLog, "ERROR: in LoginWhost: " & ex.Message)
            WriteExceptionLog("ERROR: in LoginWhost: " & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the tree with four fixed root nodes and fills each one from its own REST path via
    ''' showNodes. The node keys must match the names that showNodes tests to find the items in each
    ''' reply.
    ''' </summary>
    Private Sub ShowWorkspaceTree()

        Try

            tvMyMatters.Nodes.Clear()

            Me.Cursor = Cursors.WaitCursor

            'Clear the treeview
            tvMyMatters.Nodes.Clear()

            ' ImageKey values set here and in showNodes are looked up in ImageList1. A key not
            ' present there shows no image.
            tvMyMatters.ImageList = ImageList1    'Assign the image list

            'Set up the main categories of My Matters
            Dim myMatters As TreeNode
            Dim subscriptions As TreeNode
            Dim recentMatters As TreeNode
            Dim myFavorites As TreeNode

            myMatters = tvMyMatters.Nodes.Add("mymatters", "My Matters")

            myMatters.Tag = "mymatters"
            myMatters.ImageKey = "mymatters"
            myMatters.SelectedImageKey = "mymatters"

            subscriptions = tvMyMatters.Nodes.Add("subscriptions", "Subscriptions")

            subscriptions.Tag = "subscriptions"
            subscriptions.ImageKey = "subscriptions"
            subscriptions.SelectedImageKey = "subscriptions"

            recentMatters = tvMyMatters.Nodes.Add("recentmatters", "Recent Matters")

            recentMatters.ImageKey = "recentmatters"
            recentMatters.Tag = "recentmatters"
            recentMatters.SelectedImageKey = "recentmatters"

            myFavorites = tvMyMatters.Nodes.Add("myfavorites", "My Favorites")

            myFavorites.ImageKey = "myfavorites"
            myFavorites.Tag = "myfavorites"
            myFavorites.SelectedImageKey = "myfavorites"

            Dim sEndPoint As String

            ' The paths are relative and embed the libraryid and userid set at login. With
            ' libraryid L, userid U and a limit of 200, this becomes
            ' /libraries/L/users/U/my-matters/children?limit=200.
            sEndPoint = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/children?limit=" & txtNonDocItemLimit.Text.ToString

            showNodes(myMatters, sEndPoint, userid)

            ' Subscriptions is the only root fetched without a limit parameter.
            sEndPoint = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/subscriptions"
            showNodes(subscriptions, sEndPoint, userid)

            sEndPoint = "/libraries/" & libraryid & "/recent-workspaces?limit=" & txtNonDocItemLimit.Text.ToString
            showNodes(recentMatters, sEndPoint, userid)

            sEndPoint = "/libraries/" & libraryid & "/my-favorites/children?limit=" & txtNonDocItemLimit.Text.ToString
            showNodes(myFavorites, sEndPoint, userid)

        Catch ex As Exception

            Dim ErrorLine As String = GetErrorLine(ex)

            WriteLog(bolLog, "ERROR: in ShowWorkspaceTree: Line number " & ErrorLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ShowWorkspaceTree: Line number " & ErrorLine & " : " & ex.Message)

        End Try

        ' This runs after the Try block, so the wait cursor is reset whether or not the tree built
        ' successfully.
        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Fetches one REST path and adds a child node under parentnode for each returned item the
    ''' user's database access allows. The item's wstype and folder_type choose the node's icon and
    ''' Tag, and category and regular folders are passed on to ExpandNode for their own children.
    ''' </summary>
    Private Sub showNodes(parentnode As TreeNode, url As String, mmuser As String)

        Dim responsedata As Object
        Dim newnode As TreeNode
        Dim db As String = ""

        Try

            ' A Nothing reply ends the method quietly and leaves parentnode without children.
            responsedata = RestCall(url, "GET", Not bolAborted, "", 1, False, "showNodes")

            If responsedata Is Nothing Then
                Exit Sub
            End If

            If responsedata.containskey("data") Then

                ' The reply's shape depends on the root. Recent workspaces nest the item list
                ' under data.results, while the other three roots put it directly under data. The
                ' parent's Name decides which shape is used.
                Select Case parentnode.Name
                    Case "mymatters", "myfavorites", "subscriptions"
                        responsedata = responsedata("data")

                    Case "recentmatters"
                        responsedata = responsedata("data")("results")

                End Select

                For Each matter As Object In responsedata

                    ' A shortcut names its database on its target rather than on itself, so the
                    ' database is read from target for workspace shortcuts.
                    If matter("wstype") = "workspace_shortcut" Then
                        db = matter("target")("database")
                    Else
                        db = matter("database")
                    End If

                    'Check if user has access to database
                    If DoesUserHaveAccessToDatabase(db) Then

                        If matter("wstype") = "my_matters_subscription" Then
                            'Add the subscriptions
                            newnode = parentnode.Nodes.Add(matter("full_name"))
                            newnode.Tag = matter("userid")
                        Else
                            'It is not a subscription so add the matter
                            If matter.containskey("name") Then
                                newnode = parentnode.Nodes.Add(matter("name"))
                            Else
                                ' An item without a name is labelled with its id, for example
                                ' "noname (123)", and the id is stored in Tag.
                                newnode = parentnode.Nodes.Add("noname (" + matter("id") + ")")
                                newnode.Tag = matter("id")
                            End If

                        End If

                        'Is the object a subscription
                        Select Case matter("wstype")

                            Case "my_matters_subscription"
                                newnode.ImageKey = "subscription"
                                newnode.SelectedImageKey = "subscription"

                            Case "folder"
                                'Folder = category, regular (default), search or obsoleted

                                Select Case matter("folder_type")

                                    Case "category"
                                        newnode.ImageKey = "category"
                                        newnode.SelectedImageKey = "category"

                                        ' A category node's Name is set to the signed-in userid,
                                        ' and its Tag to the category id, before ExpandNode
                                        ' receives that id.
                                        newnode.Name = userid
                                        newnode.Tag = matter("id")
                                        ExpandNode(matter("id"), newnode, False)

                                    Case "regular"
                                        newnode.ImageKey = "folder"
                                        newnode.SelectedImageKey = "folder"
                                        ExpandNode(matter("id"), newnode, False)

                                    ' Search folders get their icon but are not passed to
                                    ' ExpandNode, so they show no children here.
                                    Case "search"
                                        newnode.ImageKey = "searchfolder"
                                        newnode.SelectedImageKey = "searchfolder"

                                End Select

                            Case "folder_shortcut"
                                newnode.ImageKey = "folder"
                                newnode.SelectedImageKey = "folder"
                                ' Folder shortcuts and workspace shortcuts store the target's id
                                ' in Tag, so later actions on the node work on the real item
                                ' rather than the shortcut.
                                newnode.Tag = matter("target")("id")

                            Case "workspace"
                                newnode.ImageKey = "workspace"
                                newnode.SelectedImageKey = "workspace"
                                newnode.Tag = matter("id")

                            Case "workspace_shortcut"
                                newnode.ImageKey = "workspace"
                                newnode.SelectedImageKey = "workspace"
                                newnode.Tag = matter("target")("id")

                            ' Any other wstype keeps the node as added, with the tree's default
                            ' image.
                            Case Else

                        End Select

                    End If

                    ' DoEvents lets the form repaint while a long list of items is processed.
                    Application.DoEvents()

                Next

            End If

        Catch ex As Exception

            Dim ErrorLine As String = GetErrorLine(ex)

            WriteLog(bolLog, "ERROR: in ShowNodes: Line number " & ErrorLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ShowNodes: Line number " & ErrorLine & " : " & ex.Message)

        End Try

    End Sub

End Class
