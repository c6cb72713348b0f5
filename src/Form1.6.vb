' Connects the form to an iManage Work server and builds the workspace tree from that connection.
' There are two login routes. LoginiManage2 posts a password grant to the OAuth2 token endpoint
' and then reads /api with the token. LoginWhost gets the same values from a session object. Both
' fill the shared fields x_auth_token, customerendpoint, userid and libraryid, so a login must
' succeed before ShowWorkspaceTree runs, because that method builds its endpoints from libraryid
' and userid. ShowWorkspaceTree adds four root nodes and hands each one to showNodes, which makes
' one RestCall per level and filters the items by access. Option Compare Text makes every string =
' and Select Case test here case-insensitive, so "Workspace" matches "workspace".
Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Text
Imports iManage.Work.Tools.Host

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Makes two requests in sequence: a token request and then the /api profile call. It returns
    ''' True only after both succeed and the shared fields are set. Any exception along the way
    ''' lands in the single Catch, which turns the status strip red and returns False.
    ''' </summary>
    Private Function LoginiManage2() As Boolean
        Dim iUserID As String = txtiManageUserID.Text
        Dim iPassword As String = txtiManagePassword.Text
        Dim request As HttpWebRequest
        Dim response As HttpWebResponse
        Dim sr As StreamReader
        Dim responseString As String
        Dim url As String
        Dim jsonObj As Object
        Dim data As Object
        Dim JSBuilder As StringBuilder = New StringBuilder()
        Dim JSWriter As New StringWriter(JSBuilder)

        ' Both empty-field checks show the same message and return before any network call, so an
        ' empty user id or password never reaches the server.
        If iUserID = "" Then
            MessageBox.Show("Please enter an iManage user id and password")
            Return False
        End If
        If iPassword = "" Then
            MessageBox.Show("Please enter an iManage user id and password")
            Return False
        End If
        Try
            url = txtServerURL.Text & "/auth/oauth2/token"
            ' The user id and password go through Uri.EscapeDataString so characters such as & or
            ' = cannot split the form body. client_id and client_secret are appended as they stand, so
            ' they must hold no characters that need escaping.
            Dim postData As String = "username=" & Uri.EscapeDataString(txtiManageUserID.Text) & "&password=" & Uri.EscapeDataString(txtiManagePassword.Text) & "&grant_type=password&client_id=" & client_id & "&client_secret=" & client_secret
            ' These ServicePointManager settings apply to the whole process, so every later
            ' HttpWebRequest also runs with Expect100Continue on and TLS 1.2.
            System.Net.ServicePointManager.Expect100Continue = True
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            request = CType(System.Net.HttpWebRequest.Create(url), System.Net.HttpWebRequest)
            request.Method = "POST"
            request.Accept = "*/*"
            request.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength is taken from the UTF-8 byte count, not the string length. This keeps
            ' it equal to the bytes written even if client_id or client_secret holds non-ASCII
            ' characters.
            Dim postBytes As Byte() = Encoding.UTF8.GetBytes(postData)
            request.ContentLength = postBytes.Length
            Using reqStream As Stream = request.GetRequestStream()
                reqStream.Write(postBytes, 0, postBytes.Length)
            End Using
            If chkDebug.Checked = True Then
                WriteLog(True, "DEBUG: Endpoint=" & txtServerURL.Text & "/auth/oauth2/token")
            End If

            ' GetResponse throws a WebException for an error status, so a rejected login goes
            ' straight to the Catch block without reaching the JSON parsing.
            response = CType(request.GetResponse(), System.Net.HttpWebResponse)
            ' The inner Try/Finally closes the response even if TrafficOptimisation or the body
            ' read throws. TrafficOptimisation is given the response before its body is read.
            Try
                TrafficOptimisation(response)
                sr = New StreamReader(response.GetResponseStream, System.Text.Encoding.UTF8)
                responseString = sr.ReadToEnd
                sr.Close()
            Finally
                response.Close()
            End Try
            ' JavaScriptSerializer turns a JSON object into a dictionary, which is indexed here by
            ' late binding. A reply without access_token throws and is treated as a failed login.
            jsonObj = New System.Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of Object)(responseString)
            x_auth_token = jsonObj("access_token")

            ' This second call uses the new token in the X-Auth-Token header. Its reply supplies
            ' the customer, user and preferred library.
            Dim apiUrl As String = txtServerURL.Text & "/api"
            request = CType(System.Net.WebRequest.Create(apiUrl), System.Net.HttpWebRequest)
            request.Method = "GET"
            request.ContentType = "application/x-www-form-urlencoded"
            request.Headers("X-Auth-Token") = x_auth_token
            If chkDebug.Checked = True Then
                WriteLog(True, "DEBUG: Endpoint=" & apiUrl)
            End If
            response = CType(request.GetResponse(), System.Net.HttpWebResponse)
            Try
                TrafficOptimisation(response)
                sr = New StreamReader(response.GetResponseStream, System.Text.Encoding.UTF8)
                responseString = sr.ReadToEnd
                sr.Close()
            Finally
                response.Close()
            End Try
            data = New System.Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of Object)(responseString)
            ' The profile is nested under "data". For example, with a server text of S and a
            ' customer_id of 1, customerendpoint becomes "S/api/v2/customers/1".
            data = data("data")
            customerendpoint = txtServerURL.Text & "/api/v2/customers/" & data("user")("customer_id")
            userid = data("user")("id")
            libraryid = data("work")("preferred_library")

            tsslServer.Text = "Connected to " & txtServerURL.Text
            tsslServer.ForeColor = Color.Green
            tsslUser.Text = userid
            tsslImage.Image = My.Resources.green_tick
            ' Assigning to the function name sets the return value. DoEvents lets the status strip
            ' repaint before control goes back to the caller.
            LoginiManage2 = True
            Application.DoEvents()

        Catch ex As Exception
            ' A WebException for an error status carries an open Response, which is closed here to
            ' release the connection before the error is logged and shown.
            If TypeOf ex Is WebException AndAlso CType(ex, WebException).Response IsNot Nothing Then CType(ex, WebException).Response.Close()
            WriteLog(bolLog, "ERROR: in LoginiManage2: " & ex.Message)
            WriteExceptionLog("ERROR: in LoginiManage2: " & ex.Message)
            MessageBox.Show("ERROR: Unable to login to server " & txtServerURL.Text)
            MessageBox.Show(ex.Message)
            tsslServer.Text = "Unable to connect to server"
            tsslServer.ForeColor = Color.Red
            tsslUser.Text = ""
            tsslImage.Image = My.Resources.red_cross
            LoginiManage2 = False
        End Try
    End Function
    ''' <summary>
    ''' Copies the form's options into the current user's registry key. OpenSubKey returns Nothing
    ''' when the key does not exist, and in that case nothing is written because the key is never
    ''' created. Check boxes are stored as the strings "Y" or "N". Any exception is logged and
    ''' swallowed, so callers get no signal that saving failed.
    ''' </summary>
    Private Sub SaveSettings()
        Dim regKey As Microsoft.Win32.RegistryKey

        Try
            If chkDebug.Checked = True Then
                WriteLog(True, "DEBUG: Start SaveSettings")
            End If
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
            If regKey IsNot Nothing Then
                ' ServerURL, iManageUserID, DefaultAuthor, DefaultDocClass and
                ' DefaultEmailDocClass are written only when non-empty, so a blank box keeps the
                ' earlier value. The other text values are written even when empty.
                If txtServerURL.Text <> "" Then regKey.SetValue("ServerURL", txtServerURL.Text, Microsoft.Win32.RegistryValueKind.String)
                ' If neither login radio button is checked, LoginType is left as it was.
                If rbOAuth.Checked = True Then
                    regKey.SetValue("LoginType", "OAuth")
                ElseIf rbiManage.Checked = True Then
                    regKey.SetValue("LoginType", "iManage")
                End If
                If txtiManageUserID.Text <> "" Then regKey.SetValue("iManageUserID", txtiManageUserID.Text)
                If chkDocs.Checked Then
                    regKey.SetValue("ExportDocs", "Y")
                Else
                    regKey.SetValue("ExportDocs", "N")
                End If
                If chkEmails.Checked Then
                    regKey.SetValue("ExportEmails", "Y")
                Else
                    regKey.SetValue("ExportEmails", "N")
                End If
                If chkAttachments.Checked Then
                    regKey.SetValue("ExportAttachments", "Y")
                Else
                    regKey.SetValue("ExportAttachments", "N")
                End If
                If chkExportNRLs.Checked Then
                    regKey.SetValue("ExportNRLs", "Y")
                Else
                    regKey.SetValue("ExportNRLs", "N")
                End If
                If chkSkipEmptyFolders.Checked Then
                    regKey.SetValue("SkipEmptyFolders", "Y")
                Else
                    regKey.SetValue("SkipEmptyFolders", "N")
                End If
                If chkIgnoreDuplicateExports.Checked Then
                    regKey.SetValue("IgnoreDuplicateExports", "Y")
                Else
                    regKey.SetValue("IgnoreDuplicateExports", "N")
                End If
                If chkSkipSearchFolders.Checked Then
                    regKey.SetValue("SkipSearchFolders", "Y")
                Else
                    regKey.SetValue("SkipSearchFolders", "N")
                End If
                If chkLatestVersionsOnly.Checked Then
                    regKey.SetValue("LatestVersion", "Y")
                Else
                    regKey.SetValue("LatestVersion", "N")
                End If
                If chkOrphaned.Checked Then
                    regKey.SetValue("ExportOrphaned", "Y")
                Else
                    regKey.SetValue("ExportOrphaned", "N")
                End If
                If chkDebug.Checked Then
                    regKey.SetValue("Debug", "Y")
                Else
                    regKey.SetValue("Debug", "N")
                End If
                ' ExportUsingFolderID reflects only rbExportUsingFolderEndpoint, and any other
                ' choice stores "N".
                If rbExportUsingFolderEndpoint.Checked = True Then
                    regKey.SetValue("ExportUsingFolderID", "Y")
                Else
                    regKey.SetValue("ExportUsingFolderID", "N")
                End If
                ' These four numeric settings are stored as the raw text typed, with no validation
                ' here.
                regKey.SetValue("BatchSize", txtBatchSize.Text)
                regKey.SetValue("Timeout", txtTimeout.Text)
                regKey.SetValue("NonDocItemLimit", txtNonDocItemLimit.Text)
                regKey.SetValue("PauseTime", txtPauseTime.Text)

                regKey.SetValue("ExportEmailCreatedDate", cboEmailCreated.Text)
                regKey.SetValue("ExportEmailEditedDate", cboEmailEdited.Text)
                If cbAuthor.Text <> "" Then regKey.SetValue("DefaultAuthor", cbAuthor.Text)
                If cbDocClass.Text <> "" Then regKey.SetValue("DefaultDocClass", cbDocClass.Text)
                regKey.SetValue("DefaultDocSubClass", cbDocSubClass.Text)
                If cbEmailDocClass.Text <> "" Then regKey.SetValue("DefaultEmailDocClass", cbEmailDocClass.Text)
                ' ImportType is written as "Move" whenever rbCopy is unchecked, whatever other
                ' option is selected.
                If rbCopy.Checked = True Then
                    regKey.SetValue("ImportType", "Copy")
                Else
                    regKey.SetValue("ImportType", "Move")
                End If
                If chkCheckForDuplicates.Checked Then
                    regKey.SetValue("CheckForDuplicates", "Y")
                Else
                    regKey.SetValue("CheckForDuplicates", "N")
                End If
                If chkSupervisedImport.Checked Then
                    regKey.SetValue("SupervisedImportMode", "Y")
                Else
                    regKey.SetValue("SupervisedImportMode", "N")
                End If
                regKey.SetValue("ExportType", cbExportType.Text)
                regKey.SetValue("ExportFilenameFormat", txtExportFilenameFormat.Text)
                regKey.SetValue("ExportFilenameDateFormat", txtExportFilenameDateFormat.Text)
                If chkExtractZipFiles.Checked Then
                    regKey.SetValue("ExtractZipFiles", "Y")
                Else
                    regKey.SetValue("ExtractZipFiles", "N")
                End If
                If chkNestedZip.Checked Then
                    regKey.SetValue("ImportNestedZip", "Y")
                Else
                    regKey.SetValue("ImportNestedZip", "N")
                End If
                If chkViewZipFiles.Checked Then
                    regKey.SetValue("ViewZipFiles", "Y")
                Else
                    regKey.SetValue("ViewZipFiles", "N")
                End If
                If chkViewPSTMessages.Checked Then
                    regKey.SetValue("ViewPSTMessages", "Y")
                Else
                    regKey.SetValue("ViewPSTMessages", "N")
                End If
                If chkRemoveZipExtension.Checked Then
                    regKey.SetValue("RemoveZipExtension", "Y")
                Else
                    regKey.SetValue("RemoveZipExtension", "N")
                End If
                If chkUseLongFilePaths.Checked Then
                    regKey.SetValue("ExportUsingLongFilePaths", "Y")
                Else
                    regKey.SetValue("ExportUsingLongFilePaths", "N")
                End If
                If chkImportKnownOnly.Checked Then
                    regKey.SetValue("ImportKnownOnly", "Y")
                Else
                    regKey.SetValue("ImportKnownOnly", "N")
                End If
            End If
            If regKey IsNot Nothing Then regKey.Close()

        Catch ex As Exception
            ' GetErrorLine adds a line number to the log text so the failing SetValue can be
            ' found.
            Dim intErrorLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in SaveSettings: Line number " & intErrorLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in SaveSettings: Line number " & intErrorLine & " : " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Logs in through a session from WHostFactory.CreateSession2. It first checks that the server
    ''' is reachable and only then calls Connect. On success it copies the session's token, customer
    ''' endpoint, user and preferred library into the same shared fields that LoginiManage2 fills,
    ''' so later code works the same after either login. The Catch block has no Return, so an
    ''' exception makes the function return the default False, and the status strip is left as it
    ''' was.
    ''' </summary>
    Private Function LoginWhost() As Boolean
        Dim regKey As Microsoft.Win32.RegistryKey

        Try
            tsslServer.Text = "Connecting...."
            session = WHostFactory.CreateSession2(txtServerURL.Text)
            If session.IsServerReachable = False Then
                tsslServer.Text = "Server is not reachable"
                tsslServer.ForeColor = Color.Red
                tsslUser.Text = ""
                tsslImage.Image = My.Resources.red_cross
                Return False
            Else
                'login
                If session.Connect = True Then
                    x_auth_token = session.AuthToken
                    customerendpoint = session.CustomerRestEndPoint
                    userid = session.UserId
                    libraryid = session.PreferredLibrary
                    tsslServer.Text = "Connected to " & txtServerURL.Text
                    tsslServer.ForeColor = Color.Green
                    tsslUser.Text = session.UserId
                    tsslImage.Image = My.Resources.green_tick
                    ' ServerURL is saved to the registry only after a successful connect, so an
                    ' unreachable or rejected address is not remembered.
                    regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
                    If regKey IsNot Nothing Then
                        regKey.SetValue("ServerURL", txtServerURL.Text, Microsoft.Win32.RegistryValueKind.String)
                    End If
                    If regKey IsNot Nothing Then regKey.Close()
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
    ''' Rebuilds tvMyMatters from scratch with four fixed roots and loads one level under each
    ''' through showNodes. The wait cursor is reset after the Try block, so it is restored even when
    ''' building the tree throws.
    ''' </summary>
    Private Sub ShowWorkspaceTree()
        Dim strEndpoint As String
        Dim mymatters As TreeNode
        Dim subscriptions As TreeNode
        Dim recentmatters As TreeNode
        Dim myfavorites As TreeNode

        Try
            tvMyMatters.Nodes.Clear()
            Me.Cursor = Cursors.WaitCursor
            tvMyMatters.Nodes.Clear()
            tvMyMatters.ImageList = ImageList1
            'here we need to create entries for My Matters, Subscriptions, Recent Matters, and Favorites
            mymatters = tvMyMatters.Nodes.Add("mymatters", "My Matters")
            mymatters.Tag = "mymatters"
            mymatters.ImageKey = "mymatters"
            mymatters.SelectedImageKey = "mymatters"
            subscriptions = tvMyMatters.Nodes.Add("subscriptions", "Subscriptions")
            subscriptions.Tag = "subscriptions"
            subscriptions.ImageKey = "subscriptions"
            subscriptions.SelectedImageKey = "subscriptions"
            recentmatters = tvMyMatters.Nodes.Add("recentmatters", "Recent Matters")
            recentmatters.ImageKey = "recentmatters"
            recentmatters.Tag = "recentmatters"
            recentmatters.SelectedImageKey = "recentmatters"
            myfavorites = tvMyMatters.Nodes.Add("myfavorites", "My Favorites")
            myfavorites.ImageKey = "myfavorites"
            myfavorites.Tag = "myfavorites"
            myfavorites.SelectedImageKey = "myfavorites"

            ' The my-matters, recent and favorites endpoints are capped by txtNonDocItemLimit, but
            ' the subscriptions endpoint has no limit. The text goes into the query as typed.
            strEndpoint = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/children?limit=" & txtNonDocItemLimit.Text.ToString
            showNodes(mymatters, strEndpoint, userid)
            strEndpoint = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/subscriptions"
            showNodes(subscriptions, strEndpoint, userid)
            strEndpoint = "/libraries/" & libraryid & "/recent-workspaces?limit=" & txtNonDocItemLimit.Text.ToString
            showNodes(recentmatters, strEndpoint, userid)
            strEndpoint = "/libraries/" & libraryid & "/my-favorites/children?limit=" & txtNonDocItemLimit.Text.ToString
            showNodes(myfavorites, strEndpoint, userid)

        Catch ex As Exception
            Dim intErrorLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ShowWorkspaceTree: Line number " & intErrorLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ShowWorkspaceTree: Line number " & intErrorLine & " : " & ex.Message)
        End Try
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Fetches one level of items for parentnode and adds a child node for each item that passes
    ''' the filters. If RestCall returns Nothing, or the list is missing, the method exits and
    ''' leaves the parent empty. Regular and category folders are passed on to ExpandNode right
    ''' away, so their contents load as well.
    ''' </summary>
    Private Sub showNodes(ByVal parentnode As TreeNode, ByVal url As String, ByVal mmuser As String)
        'sub to fetch one level at a time
        Dim items As Object = Nothing
        Dim jsonObj As Object
        Dim data As Object

        Try
            ' bolAborted is cleared before each call so an earlier abort does not carry into this
            ' fetch.
            bolAborted = False
            jsonObj = RestCall(url, "GET", bolAborted, "", 1, False, "showNodes")
            If jsonObj Is Nothing Then Exit Sub
            items = GetVal(jsonObj, "data")
            ' The recent-workspaces reply nests its list one level deeper, under data.results,
            ' while the other roots list their items directly under data.
            If parentnode.Name = "recentmatters" Then items = GetVal(items, "results")
            If items Is Nothing Then Exit Sub

        Catch ex As Exception
            Dim intErrorLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ShowNodes: Line number " & intErrorLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ShowNodes: Line number " & intErrorLine & " : " & ex.Message)
            Exit Sub
        End Try

        Dim node As TreeNode
        Dim item As Object
        Dim database As String
        ' Each item has its own Try, so one bad item is logged and skipped while the rest still
        ' load. DoEvents after each item keeps the window responsive during long lists.
        For Each item In items
            Try
                node = Nothing
                Dim wstype As String = GetVal(item, "wstype")
                Dim itemId As String = GetVal(item, "id")
                Dim target As Object = GetVal(item, "target")

                ' Skip document shortcuts
                If wstype = "document_shortcut" Then
                    Continue For
                End If

                ' The database lives on the target, not the shortcut record.
                If wstype = "workspace_shortcut" OrElse wstype = "folder_shortcut" Then
                    If target Is Nothing Then
                        WriteLog(bolLog, "Skipping " & wstype & " with no accessible target: " & itemId & " (" & CStr(GetVal(item, "name")) & ")")
                        Continue For
                    End If
                    database = GetVal(target, "database")
                Else
                    database = GetVal(item, "database")
                End If

                ' Skip items from databases the user cannot access
                If Not DoesUserHaveAccessToDatabase(database) Then
                    WriteLog(bolLog, "Skipping " & wstype & " " & itemId & " (" & CStr(GetVal(item, "name")) & ") - " & If(String.IsNullOrEmpty(database), "no database in response", "no access to database " & database))
                    Continue For
                End If

                ' For workspace / workspace_shortcut also verify the caller can actually read the workspace
                Dim effectiveWorkspaceId As String = Nothing
                If wstype = "workspace" Then
                    effectiveWorkspaceId = itemId
                ElseIf wstype = "workspace_shortcut" Then
                    effectiveWorkspaceId = GetVal(target, "id")
                End If
                If effectiveWorkspaceId IsNot Nothing AndAlso Not CanReadWorkspace(effectiveWorkspaceId) Then
                    WriteLog(bolLog, "Skipping workspace with no access: " & effectiveWorkspaceId & " (" & CStr(GetVal(item, "name")) & ")")
                    Continue For
                End If

                ' my_matters_subscription entries do not have a name and no id
                If wstype = "my_matters_subscription" Then
                    Dim fullname As Object = GetVal(item, "full_name")
                    If fullname Is Nothing Then fullname = GetVal(item, "userid")
                    node = parentnode.Nodes.Add(CStr(fullname))
                    node.Tag = GetVal(item, "userid")
                Else
                    ' A nameless item gets the text "noname (id)" and its id as Tag. A named item
                    ' gets its Tag only in the Select Case below, so a named item of a type not
                    ' listed there keeps a Tag of Nothing.
                    Dim nodename As Object = GetVal(item, "name")
                    If nodename Is Nothing Then
                        node = parentnode.Nodes.Add("noname (" & itemId & ")")
                        node.Tag = itemId
                    Else
                        node = parentnode.Nodes.Add(CStr(nodename))
                    End If
                End If

                ' Chooses the icon and the Tag for each type. A shortcut's Tag is the target's id,
                ' not the shortcut's own id, so later actions on the node work on the real folder
                ' or workspace.
                Select Case wstype
                    Case "my_matters_subscription"
                        node.ImageKey = "subscription"
                        node.SelectedImageKey = "subscription"
                    Case "folder"
                        Dim foldertype As String = GetVal(item, "folder_type")
                        ' Category and regular folders are expanded at once through ExpandNode.
                        ' Search folders only get an icon and a Tag. A category node also has its
                        ' Name set to userid.
                        Select Case foldertype
                            Case "category"
                                node.ImageKey = "category"
                                node.SelectedImageKey = "category"
                                node.Name = userid
                                node.Tag = itemId
                                ExpandNode(itemId, node, False)
                            Case "regular"
                                node.ImageKey = "folder"
                                node.SelectedImageKey = "folder"
                                node.Tag = itemId
                                ExpandNode(itemId, node, False)
                            Case "search"
                                node.ImageKey = "searchfolder"
                                node.SelectedImageKey = "searchfolder"
                                node.Tag = itemId
                        End Select
                    Case "folder_shortcut"
                        node.ImageKey = "folder"
                        node.SelectedImageKey = "folder"
                        node.Tag = GetVal(target, "id")
                    Case "workspace"
                        node.ImageKey = "workspace"
                        node.SelectedImageKey = "workspace"
                        node.Tag = itemId
                    Case "workspace_shortcut"
                        node.ImageKey = "workspace"
                        node.SelectedImageKey = "workspace"
                        node.Tag = GetVal(target, "id")
                End Select
            Catch ex As Exception
                Dim intErrorLine As String = GetErrorLine(ex)
                ' The item id is read again here to name the failing entry in both logs.
                WriteLog(bolLog, "ERROR: in ShowNodes item " & CStr(GetVal(item, "id")) & ": Line number " & intErrorLine & " : " & ex.Message)
                WriteExceptionLog("ERROR: in ShowNodes item " & CStr(GetVal(item, "id")) & ": Line number " & intErrorLine & " : " & ex.Message)
            End Try
            Application.DoEvents()
        Next

    End Sub

End Class
