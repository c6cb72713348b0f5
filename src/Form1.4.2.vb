' Connects the form to a document management server and sets up the rest of the UI from the
' result. btnConnect_Click drives the flow. Login either opens an OAuth2 session through the host
' library or calls LoginiManage for a password-grant token, and both fill shared fields
' (x_auth_token, customerendpoint, userid, libraryid) that later REST calls depend on. After login
' the handler may log in again with admin scope, fill the class lists, restore defaults from the
' current-user registry key and enable options by licence flags. LoginOAuth is a separate
' direct-HTTP token flow that sets the same shared fields, and a red server label means the form
' is not connected.
Option Compare Text

Imports System.Text
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Net
Imports System.Web
Imports Microsoft.Win32
Imports iManage.Work.Tools.Host

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs the whole connect sequence. The order matters: login first, then an optional admin
    ''' re-login, then class lists, saved defaults, licence gating and the workspace tree. The
    ''' registry key opened here is closed on both the early exit and the normal end.
    ''' </summary>
    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        Dim Reg As RegistryKey
        Dim search As String = ""
        ' OpenSubKey returns Nothing when the key does not exist, which is why the close calls
        ' check Reg before using it.
        Reg = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY)
        Dim jResults As Object

        ' Login also returns True when the user chooses to keep an existing connection, so this
        ' branch runs the setup again in that case too.
        If Login() Then
            If chkDebug.Checked Then WriteLog(True, "DEBUG: Logging in completed")
            ' Failures in these steps are swallowed so that setup carries on, and the licence
            ' flags read further down keep whatever values they already had.
            Try
                AddServerWord()
                AddUserIDWord()
                CheckLicenses()
            Catch ex As Exception
            End Try

            Try
                If chkDebug.Checked Then WriteLog(True, "DEBUG: Check NRTADMIN membership status")
                ' Uses the userid that Login just stored from the session or the token response.
                bolNRTADMINMember = IsNRTADMINMember(userid)
                WriteLog(bolLog, "Member of NRTADMIN group=" & bolNRTADMINMember.ToString)
                If rbiManage.Checked Then
                    boliManageLogin = True
                Else
                    boliManageLogin = False
                End If
                ' Only the password-grant option can move to admin scope, because LoginiManage
                ' needs the typed user id and password. OAuth sessions and non-members always get
                ' supervised import switched off.
                If boliManageLogin And bolNRTADMINMember Then
                    ' recreate the session using iManage login if user is a member of NRTADMIN group
                    If chkDebug.Checked Then WriteLog(True, "DEBUG: Logging back in with admin scope")
                    ' Logout only disposes the host session object. LoginiManage then overwrites
                    ' the token, endpoint and user fields with values from the admin-scope login.
                    Logout()
                    ' If the admin re-login fails, the handler disables supervised import and the
                    ' configuration menus and returns early, which skips the class lists, defaults
                    ' and workspace tree.
                    If Not LoginiManage("admin") Then
                        chkSupervisedImport.Enabled = False
                        chkSupervisedImport.Checked = False
                        OpenConfigurationToolStripMenuItem.Enabled = False
                        SaveConfigurationToolStripMenuItem.Enabled = False
                        OpenCSVImportSettingsToolStripMenuItem.Enabled = False
                        OpenZIPImportSettingsToolStripMenuItem.Enabled = False
                        If Reg IsNot Nothing Then Reg.Close()
                        Exit Sub
                    End If
                    chkSupervisedImport.Enabled = True
                    ' A missing SupervisedImportMode value defaults to "Y", so admins get
                    ' supervised import unless it was explicitly saved as something else.
                    If Reg.GetValue("SupervisedImportMode", "Y").toupper = "Y" Then
                        chkSupervisedImport.Checked = True
                    Else
                        chkSupervisedImport.Checked = False
                    End If
                Else
                    chkSupervisedImport.Enabled = False
                    chkSupervisedImport.Checked = False
                End If
            Catch ex As Exception
            End Try

            ' Populate up the DocClass drop down lists
            Try
                ' Requests the document classes of the preferred library set during login, capped
                ' by the limit parameter at 250.
                search = customerendpoint & "/libraries/" & libraryid & "/classes?limit=250"

                ' jResults is late-bound. The code expects a dictionary with a "data" array of
                ' objects, each of which has an "id".
                jResults = RestCall(search, "GET", Not bolAborted, "", 1, False, "btnConnect_Click")
                ' The lists are cleared before the result is checked, so a failed call leaves them
                ' empty rather than holding classes from a previous connection.
                cbDocClass.Items.Clear()
                cbEmailDocClass.Items.Clear()
                If jResults IsNot Nothing Then
                    If jResults.containskey("data") Then
                        jResults = jResults("data")
                        For Each item In jResults
                            cbDocClass.Items.Add(item("id"))
                            cbEmailDocClass.Items.Add(item("id"))
                        Next
                    End If
                End If
            Catch ex As Exception

            End Try

            ' Default the default values for the author, doc class and doc subclass
            cbAuthor.Text = Reg.GetValue("DefaultAuthor", "")
            ' A saved default is kept only if ValidateMetadata accepts it for the current library.
            ' Otherwise it is blanked, so a value saved against another server or library is not
            ' carried over.
            If Not ValidateMetadata(False, "users", cbAuthor.Text, libraryid) Then
                cbAuthor.Text = ""
            End If

            cbDocClass.Text = Reg.GetValue("DefaultDocClass", "")
            If Not ValidateMetadata(False, "classes", cbDocClass.Text, libraryid) Then
                cbDocClass.Text = ""
            End If

            ' The subclass list is loaded for the chosen class, which may be blank, before the
            ' saved subclass is applied. The subclass default itself is not validated.
            GetDocSubClasses(cbDocClass.Text)
            cbDocSubClass.Text = Reg.GetValue("DefaultDocSubClass", "")

            cbEmailDocClass.Text = Reg.GetValue("DefaultEmailDocClass", "")
            If Not ValidateMetadata(False, "classes", cbEmailDocClass.Text, libraryid) Then
                cbEmailDocClass.Text = ""
            End If

            ' Export options depend on the export licence. When unlicensed, each option is both
            ' unchecked and disabled, so saved registry values have no effect.
            If bolLicensedExportPro Then
                chkOrphaned.Enabled = True
                chkAttachments.Enabled = True
                chkExportNRLs.Enabled = True
                ' chkExportToZip is enabled here, but its checked state is not restored from the
                ' registry.
                chkExportToZip.Enabled = True
                ' Export orphaned documents (folder doesn't exist in the filesystem)
                If Reg.GetValue("ExportOrphaned", "N") = "Y" Then
                    chkOrphaned.Checked = True
                Else
                    chkOrphaned.Checked = False
                End If
                ' Export attachments option
                If Reg.GetValue("ExportAttachments", "N") = "Y" Then
                    chkAttachments.Checked = True
                Else
                    chkAttachments.Checked = False
                End If
                ' Export NRL Files option
                If Reg.GetValue("ExportNRLs", "N") = "Y" Then
                    chkExportNRLs.Checked = True
                Else
                    chkExportNRLs.Checked = False
                End If
            Else
                chkOrphaned.Checked = False
                chkOrphaned.Enabled = False
                chkAttachments.Checked = False
                chkAttachments.Enabled = False
                chkExportNRLs.Enabled = False
                chkExportNRLs.Checked = False
                chkExportToZip.Checked = False
                chkExportToZip.Enabled = False
            End If

            ' In the licensed branch only the checked state is restored. Enabled is left as it
            ' was, since it is changed only when unlicensed.
            If bolLicensedImportPro Then
                ' Extract files from Zips
                If Reg.GetValue("ExtractZipFiles", "N").toupper = "Y" Then
                    chkExtractZipFiles.Checked = True
                Else
                    chkExtractZipFiles.Checked = False
                End If

                ' Import nested Zip files
                If Reg.GetValue("ImportNestedZip", "N").toupper = "Y" Then
                    chkNestedZip.Checked = True
                Else
                    chkNestedZip.Checked = False
                End If
            Else
                chkExtractZipFiles.Checked = False
                chkExtractZipFiles.Enabled = False
                chkNestedZip.Checked = False
                chkNestedZip.Enabled = False
            End If


            ' These calls run only after a successful login, once the controls above have been
            ' populated.
            SaveSettings()
            LoadSearchSettings()
            ShowWorkspaceTree()

            OpenConfigurationToolStripMenuItem.Enabled = True
            SaveConfigurationToolStripMenuItem.Enabled = True
            OpenCSVImportSettingsToolStripMenuItem.Enabled = True
            OpenZIPImportSettingsToolStripMenuItem.Enabled = True

        Else
            OpenConfigurationToolStripMenuItem.Enabled = False
            SaveConfigurationToolStripMenuItem.Enabled = False
            OpenCSVImportSettingsToolStripMenuItem.Enabled = False
            OpenZIPImportSettingsToolStripMenuItem.Enabled = False
            ' A failed login still calls Logout, so any session created during the attempt is
            ' disconnected and disposed.
            Logout()
        End If

        ' bolAssembliesLogged ensures the assembly list is written on the first Connect click
        ' only, whether or not that login succeeded.
        If Not bolAssembliesLogged Then
            LogAssemblies()
            bolAssembliesLogged = True
        End If
        If Reg IsNot Nothing Then Reg.Close()
    End Sub

    ''' <summary>
    ''' Disconnects and disposes the host session if there is one. Exceptions are swallowed so
    ''' callers can always invoke it, and "Logged out" is logged even when no session existed.
    ''' </summary>
    Private Sub Logout()
        Try
            If session IsNot Nothing Then
                session.Disconnect
                session.dispose
            End If
            WriteLog(bolLog, "Logged out")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True after a successful login that passes SetControls, or when the user declines to
    ''' reconnect. Any exception escaping the inner blocks is logged with its line and gives False.
    ''' </summary>
    Private Function Login() As Boolean
        Dim bolResult As Boolean
        Dim bolLogin As Boolean = True
        Dim sUserid As String = ""

        Try

            ' A red server label means not connected, so login goes ahead without asking.
            If tsslServer.ForeColor = Color.Red Then
                bolLogin = True
            Else
                ' If they are already connected, prompt to ensure they want to disconnect and reconnect
                If MessageBox.Show("Already connected, do you want to disconnect and reconnect ?", "Connect ?", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                    lvProgress.Items.Clear()
                    tvMyMatters.Nodes.Clear()
                    ' DoEvents lets the cleared list and tree repaint before the blocking logout
                    ' and login work.
                    Application.DoEvents()
                    ' Disconnect and dispose of the IWork session
                    Logout()
                    bolLogin = True
                Else
                    ' Just leave the user connected as they are
                    bolLogin = False
                End If
            End If

            If bolLogin Then
                ' Set server to grey whilst logging in
                tsslServer.Text = "Connecting...."

                ' The non-iManage option uses the host library's OAuth2 session, which depends on
                ' the WebView2 runtime.
                If Not rbiManage.Checked Then
                    WriteLog(bolLog, "Attempting Standard/OAuth login")

                    ' Check if the Webview2 run time is installed
                    If Not LibraryChecks.IsWebView2Installed() Then
                        WriteLog(bolLog, "Login Error: WebView2 does not appear to be installed")
                        WriteExceptionLog("Login Error: WebView2 does not appear to be installed")
                        ' When bolSkipWebView2Checks is set, the missing runtime is only logged
                        ' and the login attempt goes ahead.
                        If Not bolSkipWebView2Checks Then
                            MessageBox.Show("It appears that webview2 is not installed on this PC, either install Microsoft WebView2 or use the iManage login option")
                            Return False
                        End If
                    Else
                        WriteLog(bolLog, "Login: WebView2 installation found")
                    End If

                    ' CreateOAuth2Session is a factory delegate, invoked with the server URL and
                    ' client_id to build a new session.
                    session = WHostFactory.CreateOAuth2Session.Invoke(txtServerURL.Text, client_id)
                    Try
                        ' Checking reachability first gives the user a distinct status ("not
                        ' reachable") instead of a generic connect failure.
                        If Not session.IsServerReachable Then
                            WriteLog(bolLog, "Login Error: " & txtServerURL.Text & " is not reachable")
                            tsslServer.Text = "Server is not reachable"
                            tsslServer.ForeColor = Color.Red
                            tsslUser.Text = ""
                            tsslImage.Image = My.Resources.red_cross
                            bolResult = False
                        ElseIf session.Connect Then
                            x_auth_token = session.AuthToken
                            customerendpoint = session.CustomerRestEndPoint
                            userid = session.UserId
                            useremail = session.UserEmail
                            ' The session supplies no display name here, so username is cleared
                            ' rather than keeping a value from an earlier login.
                            username = ""
                            libraryid = session.PreferredLibrary

                            tsslServer.Text = "Connected to " & txtServerURL.Text
                            tsslServer.ForeColor = Color.Green

                            tsslUser.Text = session.UserId
                            tsslImage.Image = My.Resources.green_tick

                            bolResult = True
                            sUserid = userid
                        Else
                            WriteLog(bolLog, "Login Error: Unable to connect to server " & txtServerURL.Text & ": " & session.LastError)
                            WriteExceptionLog("Login Error: Unable to connect to server " & txtServerURL.Text & ": " & session.LastError)

                            tsslServer.Text = "Unable to connect to server"
                            tsslServer.ForeColor = Color.Red
                            tsslUser.Text = ""
                            tsslImage.Image = My.Resources.red_cross

                            bolResult = False
                        End If
                    Catch ex As Exception
                        ' Exceptions here are logged and shown as a failed connection; bolResult
                        ' stays False and the outer handler is not reached.
                        Debug.Print(ex.Message)
                        WriteLog(bolLog, "Login Error: Unable to connect to server " & txtServerURL.Text & ": " & ex.Message)
                        WriteExceptionLog("Login Error: Unable to connect to server " & txtServerURL.Text & ": " & ex.Message)
                        tsslServer.Text = "Unable to connect to server"
                        tsslServer.ForeColor = Color.Red
                        tsslUser.Text = ""
                        tsslImage.Image = My.Resources.red_cross
                        bolResult = False
                    End Try
                ElseIf rbiManage.Checked Then
                    WriteLog(bolLog, "Attempting iManage login")
                    ' sUserid is kept only for the success log message, since the password-grant
                    ' path fills userid from the server.
                    sUserid = txtiManageUserID.Text
                    bolResult = LoginiManage("user")
                End If

                If bolResult Then
                    WriteLog(bolLog, "Logged in successfully as " & sUserid)

                    ' SetControls returning False is treated as the user not being configured. The
                    ' session is logged out and the login is reported as failed.
                    If SetControls() Then
                        LoadMetadataSettings()
                    Else
                        WriteLog(bolLog, "User " & userid & " is not configured in the iManage web database. Unable to operate as this user")
                        Logout()
                        tsslServer.Text = "Unable to connect to server"
                        tsslServer.ForeColor = Color.Red
                        tsslUser.Text = ""
                        tsslImage.Image = My.Resources.red_cross
                        bolResult = False
                    End If
                Else
                    WriteLog(bolLog, "Log in failed")
                End If
            Else
                ' Keeping the existing connection counts as success, so the caller continues with
                ' its setup steps.
                bolResult = True
            End If

            If chkDebug.Checked Then WriteLog(True, "DEBUG: End Login")

        Catch ex As Exception
            ' GetErrorLine adds the source line of the failure to both the normal log and the
            ' exception log.
            Dim exLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in Login: Line number " & exLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in Login: Line number " & exLine & " : " & ex.Message)

            bolResult = False
        End Try

        Login = bolResult

    End Function

    ''' <summary>
    ''' Requests a token by POSTing to the authorize endpoint with admin scope, then calls /api with
    ''' that token to get the customer id, user id and preferred library. Unlike LoginiManage, the
    ''' customer endpoint here has no "/work" prefix and username and useremail are not set.
    ''' </summary>
    Private Function LoginOAuth() As Boolean
        Dim bolResult As Boolean
        Dim username As String = txtiManageUserID.Text
        Dim password As String = txtiManagePassword.Text

        Try
            Dim oauth2tokenendpoint As String = txtServerURL.Text & "/auth/oauth2/authorize?client_id=" & client_id & "&scope=admin&response_type=code&redirect_url=http://localhost/"
            Dim restapiendpoint As String = txtServerURL.Text & "/api"

            ServicePointManager.Expect100Continue = True
            ' These settings are process-wide for ServicePointManager, so they also apply to every
            ' later request the application makes.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim request = DirectCast(WebRequest.CreateHttp(oauth2tokenendpoint), HttpWebRequest)

            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            request.Accept = "*/*"

            If chkDebug.Checked Then WriteLog(True, "DEBUG: Endpoint=" & restapiendpoint)
            Dim response As HttpWebResponse = request.GetResponse
            TrafficOptimisation(response)
            Dim sr As New IO.StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8)

            Dim responseBodyText As String = sr.ReadToEnd()
            Dim authenticationResult As Object = New JavaScriptSerializer().Deserialize(Of Object)(responseBodyText)

            x_auth_token = authenticationResult("access_token")
            refresh_token = authenticationResult("refresh_token")
            ' expires_in is in seconds, so for example a value of 3600 sets token_expiry to one
            ' hour after the current time.
            token_expiry = DateAdd(DateInterval.Second, authenticationResult("expires_in"), Now())

            ' Retrieve the Customer Endpoint and userid
            request = DirectCast(WebRequest.CreateHttp(restapiendpoint), HttpWebRequest)
            request.Method = "GET"
            request.Accept = "application/json"
            ' Later calls authenticate by sending the access token in the X-Auth-Token header
            ' rather than an Authorization header.
            request.Headers("X-Auth-Token") = x_auth_token
            If chkDebug.Checked Then WriteLog(True, "DEBUG: Endpoint=" & restapiendpoint)
            response = request.GetResponse
            TrafficOptimisation(response)
            sr = New IO.StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8)
            responseBodyText = sr.ReadToEnd()
            authenticationResult = New JavaScriptSerializer().Deserialize(Of Object)(responseBodyText)
            authenticationResult = authenticationResult("data")

            ' The customer endpoint is built from data.user.customer_id in the /api response.
            customerendpoint = txtServerURL.Text & "/api/v2/customers/" & authenticationResult("user")("customer_id")
            userid = authenticationResult("user")("id")
            libraryid = authenticationResult("work")("preferred_library")

            tsslServer.Text = "Connected to " & txtServerURL.Text
            tsslServer.ForeColor = Color.Green

            tsslUser.Text = userid
            tsslImage.Image = My.Resources.green_tick

            bolResult = True

            Application.DoEvents()

        Catch ex As Exception
            ' Any failure shows two message boxes, a generic one and the exception text, and sets
            ' the status strip to red.
            WriteLog(bolLog, "ERROR: in LoginiManage: " & ex.Message)
            WriteExceptionLog("ERROR: in LoginiManage: " & ex.Message)

            MessageBox.Show("Unable to login to server " & txtServerURL.Text)
            MessageBox.Show(ex.Message)

            tsslServer.Text = "Unable to connect to server"
            tsslServer.ForeColor = Color.Red
            tsslUser.Text = ""
            tsslImage.Image = My.Resources.red_cross

            bolResult = False

        End Try

        LoginOAuth = bolResult

    End Function

    ''' <summary>
    ''' Password-grant login. Login calls it with scope "user" and btnConnect_Click with "admin". It
    ''' posts to /auth/oauth2/token, stores the tokens and expiry, then reads /api to fill the
    ''' shared endpoint and user fields.
    ''' </summary>
    Private Function LoginiManage(scope As String) As Boolean
        Dim bolResult As Boolean
        Dim username As String = txtiManageUserID.Text
        Dim password As String = txtiManagePassword.Text

        ' Empty credentials are rejected before any request is made. This early Return also skips
        ' the closing hint message.
        If username = "" Then
            MessageBox.Show("Please enter an iManage user id and password")
            Return False
        End If

        If password = "" Then
            MessageBox.Show("Please enter an iManage user id and password")
            Return False
        End If

        Try
            ' Login to the auth/oauth2/token endpoint
            Dim oauth2tokenendpoint As String = txtServerURL.Text & "/auth/oauth2/token"
            If chkDebug.Checked Then
                WriteLog(True, "DEBUG: iManage Login: url=" & oauth2tokenendpoint)
                WriteLog(True, "DEBUG: iManage Login: username=" & username)
                WriteLog(True, "DEBUG: iManage Login: grant_type=password")
                WriteLog(True, "DEBUG: iManage Login: client_id=" & client_id)
                WriteLog(True, "DEBUG: iManage Login: scope=" & scope)
            End If
            Dim request As HttpWebRequest = DirectCast(HttpWebRequest.Create(oauth2tokenendpoint), HttpWebRequest)
            ' The username and password are URL-encoded so that characters such as & or = cannot
            ' break the form body. client_id, client_secret and scope are appended unencoded.
            Dim postData As String = "username=" + HttpUtility.UrlEncode(username)
            postData += "&password=" + HttpUtility.UrlEncode(password)
            postData += "&grant_type=password"
            postData += "&client_id=" + client_id
            postData += "&client_secret=" + client_secret
            postData += "&scope=" + scope
            ' After URL encoding the body is plain ASCII, and ContentLength must equal this byte
            ' count.
            Dim data As Byte() = Encoding.ASCII.GetBytes(postData)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = data.Length
            Using stream = request.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using

            If chkDebug.Checked Then WriteLog(True, "DEBUG: Endpoint=" & oauth2tokenendpoint)
            Dim response As WebResponse = request.GetResponse
            Dim responseBodyText As String = New StreamReader(response.GetResponseStream).ReadToEnd()
            response.Close()
            Dim authenticationResult As Object = New JavaScriptSerializer().Deserialize(Of Object)(responseBodyText)

            x_auth_token = authenticationResult("access_token")
            refresh_token = authenticationResult("refresh_token")
            token_expires_seconds = authenticationResult("expires_in")
            ' For example, expires_in = 1800 gives token_expiry 30 minutes after now, and
            ' token_expires_seconds keeps the raw 1800.
            token_expiry = DateAdd(DateInterval.Second, token_expires_seconds, Now())

            ' Retrieve the Customer Endpoint and userid
            Dim restapiendpoint As String = txtServerURL.Text & "/api"
            request = DirectCast(WebRequest.CreateHttp(restapiendpoint), HttpWebRequest)
            ' The timeout box holds seconds and is converted implicitly to milliseconds, so "30"
            ' becomes 30000. Non-numeric text throws, which the outer handler turns into a failed
            ' login.
            request.Timeout = txtTimeout.Text * 1000
            request.Method = "GET"
            request.Accept = "application/json"
            request.Headers("X-Auth-Token") = x_auth_token
            response = Nothing
            ' A WebException from /api is only logged here, together with any server response
            ' body. response stays Nothing, so bolResult stays False without the outer error
            ' messages.
            Try
                If chkDebug.Checked Then WriteLog(True, "DEBUG: Endpoint=" & restapiendpoint)
                response = request.GetResponse
            Catch ex As WebException
                Dim httpResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Dim responseText As String = ""
                If httpResponse IsNot Nothing Then
                    Using reader As StreamReader = New StreamReader(httpResponse.GetResponseStream())
                        responseText = reader.ReadToEnd()
                    End Using
                End If
                WriteLog(bolLog, "ERROR: " & ex.Message)
                WriteLog(bolLog, "ERROR: " & responseText)
                WriteExceptionLog("ERROR: " & ex.Message)
                WriteExceptionLog("ERROR: " & responseText)
            End Try
            ' This block runs only when /api answered. Even then, the token fields above have
            ' already been replaced by the new token.
            If Not response Is Nothing Then
                TrafficOptimisation(response)
                Dim sr = New IO.StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8)
                responseBodyText = sr.ReadToEnd()
                sr.Close()
                response.Close()
                authenticationResult = New JavaScriptSerializer().Deserialize(Of Object)(responseBodyText)
                authenticationResult = authenticationResult("data")

                ' The customer endpoint here includes the "/work" path prefix, and every later
                ' REST URL is built on it.
                customerendpoint = txtServerURL.Text & "/work/api/v2/customers/" & authenticationResult("user")("customer_id")
                userid = authenticationResult("user")("id")
                useremail = authenticationResult("user")("email")
                username = authenticationResult("user")("name")
                libraryid = authenticationResult("work")("preferred_library")

                tsslServer.Text = "Connected to " & txtServerURL.Text
                tsslServer.ForeColor = Color.Green

                ' The status strip shows the scope as well, for example "abc (admin)", so an
                ' admin-scope session can be told apart from a user one.
                tsslUser.Text = userid & " (" & scope & ")"
                tsslImage.Image = My.Resources.green_tick

                bolResult = True

                Application.DoEvents()

                WriteLog(bolLog, "iManage Login successful to server " & txtServerURL.Text & " as user " & userid & " with scope=" & scope)
            End If

        Catch ex As Exception
            Dim exLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in LoginiManage: Line number " & exLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in LoginiManage: Line number " & exLine & " : " & ex.Message)

            MessageBox.Show("ERROR: Unable to login to server " & txtServerURL.Text)
            MessageBox.Show(ex.Message)

            tsslServer.Text = "Unable to connect to server"
            tsslServer.ForeColor = Color.Red
            tsslUser.Text = ""
            tsslImage.Image = My.Resources.red_cross

            bolResult = False

        End Try

        ' This hint appears after any failure past the credential checks, whether it came from a
        ' caught exception or from a failed /api call.
        If Not bolResult Then
            MessageBox.Show("Ensure you have the MisaTor application added to your iManage Control Centre", "Unable to perform an iManage login as user " & username)
        End If

        LoginiManage = bolResult

    End Function

End Class
