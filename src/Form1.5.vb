' Connects the form to a document-management server and then sets up the form from the result. The
' Connect click calls Login, which either opens an OAuth2 session from the host factory or calls
' LoginiManage, a password grant against the token endpoint. Both paths fill the shared fields
' x_auth_token, customerendpoint, userid and libraryid, which later REST calls depend on. After a
' successful login the click handler checks NRTADMIN membership and may log out and back in with
' admin scope. It then loads document classes and registry defaults into the controls and gates
' options on the license flags. Option Compare Text makes "=" on strings case-insensitive, so a
' stored "y" matches "Y" below.
Option Compare Text

Imports System.Data
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports System.Net.Mail
Imports System.Net.Http

Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.AccessControl

Imports iManage.Work.Tools.Host

Imports iwto
Imports System.Web
Imports iManage.Shared

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Login"
    ''' <summary>
    ''' Runs the whole connect sequence: login, licence and group checks, optional admin re-login,
    ''' class list, registry defaults, then settings and workspace tree. Menu items are enabled only
    ''' when every step up to the end succeeds.
    ''' </summary>
    Private Sub btnConnect_Click(sender As System.Object, e As System.EventArgs) Handles btnConnect.Click
        Dim localRegistryKey As Microsoft.Win32.RegistryKey
        Dim obj As Object
        Const mySection = "searches"

        ' Opened read-only under the current user, and every default below is read from it. It is
        ' closed both at the early Exit Sub for a failed admin login and at the end of the method.
        localRegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)

        If Login() Then
            If chkDebug.Checked Then WriteLog(True, $"DEBUG: Logging in completed")

            ' Failures in these setup calls are swallowed so that a successful login still goes on
            ' to the group check and metadata loading.
            Try
                AddServerWord()
                AddUserIDWord()
                CheckLicenses()

            Catch ex As Exception
            End Try

            Try
                If chkDebug.Checked Then WriteLog(True, $"DEBUG: Check NRTADMIN membership status")

                ' Check for NRTADMIN membership
                bolNRTADMINMember = IsNRTADMINMember(userid)

                WriteLog(bolLog, "Member of NRTADMIN group=" & bolNRTADMINMember.ToString)

                ' boliManageLogin records which login option was used. Only the password option
                ' can be repeated with admin scope, because LoginiManage resends the typed user id
                ' and password.
                If rbiManage.Checked Then
                    boliManageLogin = True
                Else
                    boliManageLogin = False
                End If

                ' With the OAuth option, supervised import stays disabled even for NRTADMIN
                ' members, because this condition needs both flags.
                If boliManageLogin And bolNRTADMINMember Then
                    If chkDebug.Checked Then WriteLog(True, $"DEBUG: Logging back in with admin scope")

                    ' Wipe all current session info out and reconnect with iManage
                    Logout()
                    ' Logout has already dropped the user-scope session and caches. If the admin
                    ' login fails, the form is left disconnected, with configuration menus and
                    ' supervised import off. The rest of this handler, including assembly logging,
                    ' is skipped.
                    If Not LoginiManage("admin") Then
                        chkSupervisedImport.Enabled = False
                        chkSupervisedImport.Checked = False
                        OpenConfigurationToolStripMenuItem.Enabled = False
                        SaveConfigurationToolStripMenuItem.Enabled = False
                        OpenCSVImportSettingsToolStripMenuItem.Enabled = False
                        OpenZIPImportSettingsToolStripMenuItem.Enabled = False
                        localRegistryKey?.Close()
                        Exit Sub
                    End If

                    chkSupervisedImport.Enabled = True
                    ' A missing value defaults to "Y", so supervised import starts checked for
                    ' admins unless the user has stored something else.
                    If localRegistryKey.GetValue("SupervisedImportMode", "Y").toupper = "Y" Then chkSupervisedImport.Checked = True Else chkSupervisedImport.Checked = False

                Else
                    ' User is not part of the NRTADMIN group, so disable supervised import
                    chkSupervisedImport.Enabled = False
                    chkSupervisedImport.Checked = False

                End If

            Catch ex As Exception

            End Try

            Try
                Const myListKey = "classes"

                Dim strEndPoint As String

                ' The query asks for at most 250 classes of the preferred library. Both class
                ' combos get the same list.
                strEndPoint = customerendpoint & "/libraries/" & libraryid & "/classes?limit=250"

                ' The result is used late-bound as a dictionary, which is why ContainsKey and
                ' string indexing work on an Object.
                obj = RestCall(strEndPoint, "GET", bolAborted, "", 1, False, "btnConnect_Click")
                cbDocClass.Items.Clear()
                cbEmailDocClass.Items.Clear()

                ' If the call returns nothing or has no "data" key, both combos stay empty because
                ' they were cleared just above.
                If obj IsNot Nothing Then
                    If obj.containskey("data") = True Then
                        obj = obj("data")

                        For Each dc In obj
                            cbDocClass.Items.Add(dc("id"))
                            cbEmailDocClass.Items.Add(dc("id"))
                        Next
                    End If
                End If
            Catch ex As Exception

            End Try

            ' Each stored default is checked against the library. A value that no longer exists is
            ' blanked, so the combos never start with an unknown author or class.
            cbAuthor.Text = localRegistryKey.GetValue("DefaultAuthor", "")

            If Not ValidateMetadata(False, "users", cbAuthor.Text, libraryid) Then cbAuthor.Text = ""

            cbDocClass.Text = localRegistryKey.GetValue("DefaultDocClass", "")

            If Not ValidateMetadata(False, "classes", cbDocClass.Text, libraryid) Then cbDocClass.Text = ""

            ' Subclasses are loaded for the chosen class before the stored subclass default is
            ' applied. That default is not validated against the library.
            GetDocSubClasses(cbDocClass.Text)

            cbDocSubClass.Text = localRegistryKey.GetValue("DefaultDocSubClass", "")

            cbEmailDocClass.Text = localRegistryKey.GetValue("DefaultEmailDocClass", "")

            If Not ValidateMetadata(False, "classes", cbEmailDocClass.Text, libraryid) Then cbEmailDocClass.Text = ""

            ' Export options are shown only with the export licence. Without it, each one is
            ' forced off and disabled so saved settings cannot turn them on.
            If bolLicensedExportPro Then
                ' NRL handling in export - iManageWorkExportPro only
                chkOrphaned.Enabled = True
                chkAttachments.Enabled = True
                chkExportNRLs.Enabled = True
                chkExportToZip.Enabled = True

                ' Thanks to Option Compare Text this match is case-insensitive, just like the
                ' ToUpper comparisons used for the import options.
                If localRegistryKey.GetValue("ExportOrphaned", "N") = "Y" Then
                    chkOrphaned.Checked = True
                Else
                    chkOrphaned.Checked = False
                End If

                If localRegistryKey.GetValue("ExportAttachments", "N") = "Y" Then
                    chkAttachments.Checked = True
                Else
                    chkAttachments.Checked = False
                End If

                If localRegistryKey.GetValue("ExportNRLs", "N") = "Y" Then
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

            ' The zip extraction options follow the import licence in the same way. Without it,
            ' both are cleared and disabled.
            If bolLicensedImportPro Then
                ' Zip file handling in import - iManageWorkImportPro only
                If localRegistryKey.GetValue("ExtractZipFiles", "N").toupper = "Y" Then
                    chkExtractZipFiles.Checked = True
                Else
                    chkExtractZipFiles.Checked = False
                End If
                If localRegistryKey.GetValue("ImportNestedZip", "N").toupper = "Y" Then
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

            ' These run only after a successful login and after the controls above are filled, so
            ' the values they save and load are the ones just validated.
            SaveSettings()
            LoadSearchSettings()
            ShowWorkspaceTree()

            OpenConfigurationToolStripMenuItem.Enabled = True
            SaveConfigurationToolStripMenuItem.Enabled = True
            OpenCSVImportSettingsToolStripMenuItem.Enabled = True
            OpenZIPImportSettingsToolStripMenuItem.Enabled = True

        Else
            ' A failed or cancelled login leaves all configuration menus disabled and clears any
            ' partial session state.
            OpenConfigurationToolStripMenuItem.Enabled = False
            SaveConfigurationToolStripMenuItem.Enabled = False
            OpenCSVImportSettingsToolStripMenuItem.Enabled = False
            OpenZIPImportSettingsToolStripMenuItem.Enabled = False
            Logout()
        End If
        ' Assembly details are written to the log once per form instance, after the first connect
        ' attempt whatever its outcome.
        If bolAssembliesLogged = False Then
            LogAssemblies()
            bolAssembliesLogged = True
        End If

        localRegistryKey?.Close()


    End Sub
    ''' <summary>
    ''' Clears the per-user caches and then ends the session. The field is set to Nothing before
    ''' Disconnect and Dispose, so other code reading session sees no session rather than a disposed
    ''' one. Errors are ignored, so a logout never throws.
    ''' </summary>
    Private Sub Logout()

        Try
            _userLibraries = Nothing
            _wsAccessCache.Clear()

            Dim oldSession = session
            session = Nothing

            If oldSession IsNot Nothing Then
                oldSession.Disconnect()
                oldSession.Dispose()
            End If

            WriteLog(bolLog, "Logged out")
        Catch ex As Exception
            ' Not much to do if we get here
        End Try


    End Sub

    ''' <summary>
    ''' Chooses the login method from the radio buttons and returns True on success. If already
    ''' connected, it asks before reconnecting. Declining returns True, so the caller reloads
    ''' settings over the existing session.
    ''' </summary>
    Private Function Login() As Boolean
        Dim bolResult As Boolean

        ' The main login function which configures the appropriate login method based on the radio button selection on the GUI

        Dim bolContinue As Boolean = True
        Dim sUserID As String = ""

        Try
            ' A red status text serves as the disconnected flag, and every failure path below sets
            ' it red.
            If tsslServer.ForeColor = Color.Red Then
                bolContinue = True
            ElseIf MessageBox.Show("Already connected, do you want to disconnect and reconnect ?", "Connect ?", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                lvProgress.Items.Clear()
                tvMyMatters.Nodes.Clear()
                ' DoEvents lets the cleared list and tree repaint before the potentially slow
                ' logout.
                Application.DoEvents()

                Logout()

                bolContinue = True
            Else
                bolContinue = False
            End If

            If bolContinue Then
                tsslServer.Text = "Connecting...."

                If rbiManage.Checked = False Then
                    WriteLog(bolLog, "Attempting Standard/OAuth login")

                    If Not LibraryChecks.IsWebView2Installed() Then
                        WriteLog(bolLog, "Login Error: WebView2 does not appear to be installed")
                        WriteExceptionLog("Login Error: WebView2 does not appear to be installed")

                        ' With bolSkipWebView2Checks set, a missing WebView2 is only logged and
                        ' the OAuth attempt continues anyway.
                        If bolSkipWebView2Checks = False Then
                            MessageBox.Show("It appears that webview2 is not installed on this PC, either install Microsoft WebView2 or use the iManage login option")
                            Return False
                        End If
                    Else
                        WriteLog(bolLog, "Login: WebView2 installation found")
                    End If

                    ' The session is built from the typed server URL and client id. Connect fills
                    ' the token, endpoint and user properties that are copied into the shared
                    ' fields below.
                    session = WHostFactory.CreateOAuth2Session.Invoke(txtServerURL.Text, client_id)

                    ' An exception in this block is logged and shown in the status bar. bolResult keeps its default of
                    ' False, so the login counts as failed.
                    Try
                        If Not session.IsServerReachable Then
                            WriteLog(bolLog, "Login Error: " & txtServerURL.Text & " is not reachable")
                            tsslServer.Text = "Server is not reachable"
                            tsslServer.ForeColor = Color.Red
                            tsslUser.Text = ""
                            tsslImage.Image = My.Resources.red_cross
                            bolResult = False

                        ElseIf session.Connect = True Then

                            x_auth_token = session.AuthToken
                            customerendpoint = session.CustomerRestEndPoint
                            userid = session.UserId
                            useremail = session.UserEmail
                            ' username is blanked for this path, whereas LoginiManage reads the
                            ' user's name from the server.
                            username = ""
                            libraryid = session.PreferredLibrary
                            tsslServer.Text = "Connected to " & txtServerURL.Text
                            tsslServer.ForeColor = Color.Green
                            tsslUser.Text = session.UserId
                            tsslImage.Image = My.Resources.green_tick
                            bolResult = True
                            ' sUserID is used only in the success log message below.
                            sUserID = userid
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
                        Debug.Print(ex.Message)
                        WriteLog(bolLog, "Login Error: Unable to connect to server " & txtServerURL.Text & ": " & ex.Message)
                        WriteExceptionLog("Login Error: Unable to connect to server " & txtServerURL.Text & ": " & ex.Message)
                        tsslServer.Text = "Unable to connect to server"
                        tsslServer.ForeColor = Color.Red
                        tsslUser.Text = ""
                        tsslImage.Image = My.Resources.red_cross
                    End Try

                ElseIf rbiManage.Checked Then
                    WriteLog(bolLog, "Attempting iManage login")

                    sUserID = txtiManageUserID.Text

                    bolResult = LoginiManage("user")

                End If

                If bolResult Then

                    WriteLog(bolLog, "Logged in successfully as " & sUserID)

                    ' SetControls returning False is treated as a user unknown to the server's
                    ' database. The new session is dropped and the login reported as failed.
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
                ' Not logging in again
                bolResult = True
            End If
            If chkDebug.Checked Then WriteLog(True, $"DEBUG: End Login")

            Return bolResult
        Catch ex As Exception
            ' GetErrorLine adds a line reference to the logged message.
            Dim errorLineNo As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in Login: Line number " & errorLineNo & " : " & ex.Message)
            WriteExceptionLog("ERROR: in Login: Line number " & errorLineNo & " : " & ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Posts an admin-scope authorize request and reads the token fields from the JSON reply. It
    ''' then calls the server's /api discovery route to get the customer id, user id and preferred
    ''' library. The customer endpoint here is built under "/api/v2", not the "/work/api/v2" prefix
    ''' used by LoginiManage.
    ''' </summary>
    Private Function LoginOAuth() As Boolean

        Dim http As System.Net.HttpWebRequest
        Dim httpWebResponse As System.Net.HttpWebResponse
        Dim reader As StreamReader
        Dim responseString As String
        Dim sURL As String
        Dim obj As Object
        Dim output As String

        Dim username = txtiManageUserID.Text
        Dim password = txtiManagePassword.Text

        Try

            sURL = txtServerURL.Text & "/auth/oauth2/authorize?client_id=" & client_id & "&scope=admin&response_type=code&redirect_url=http://localhost/"
            output = txtServerURL.Text & "/api"

            ' ServicePointManager settings are process-wide, so TLS 1.2 then applies to every
            ' later request the application makes.
            System.Net.ServicePointManager.Expect100Continue = True
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

            http = System.Net.WebRequest.CreateHttp(sURL)

            http.Method = "POST"
            http.ContentType = "application/x-www-form-urlencoded"
            http.Accept = "*/*"

            If chkDebug.Checked Then WriteLog(True, $"DEBUG: Endpoint={output}")

            ' Perform login to get auth token
            httpWebResponse = http.GetResponse()

            ' TrafficOptimisation is handed each response before its body is read, the same as in
            ' LoginiManage.
            TrafficOptimisation(httpWebResponse)

            reader = New StreamReader(httpWebResponse.GetResponseStream(), System.Text.Encoding.UTF8)
            responseString = reader.ReadToEnd()


            obj = New System.Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of Object)(responseString)
            x_auth_token = obj("access_token")
            refresh_token = obj("refresh_token")

            ' The expiry is now plus expires_in seconds. For example, expires_in 3600 gives an
            ' expiry one hour from the moment of login.
            token_expiry = DateAdd(DateInterval.Second, CDbl(obj("expires_in")), Now)

            ' Obtain customer id from link contained within json response

            http = System.Net.WebRequest.CreateHttp(output)
            http.Method = "GET"
            http.Accept = "application/json"
            http.Headers("X-Auth-Token") = x_auth_token

            If chkDebug.Checked Then WriteLog(True, $"DEBUG: Endpoint={output}")

            httpWebResponse = http.GetResponse()

            TrafficOptimisation(httpWebResponse)

            reader = New StreamReader(httpWebResponse.GetResponseStream(), System.Text.Encoding.UTF8)
            responseString = reader.ReadToEnd()

            'Deserialize JSON-result
            obj = New System.Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of Object)(responseString)
            obj = obj("data")
            ' For example, customer_id 12 gives the server URL followed by "/api/v2/customers/12".
            customerendpoint = txtServerURL.Text & "/api/v2/customers/" & obj("user")("customer_id")
            userid = obj("user")("id")
            libraryid = obj("work")("preferred_library")

            tsslServer.Text = "Connected to " & txtServerURL.Text
            tsslServer.ForeColor = Color.Green
            tsslUser.Text = userid
            tsslImage.Image = My.Resources.green_tick

            ' Assigning to the function name sets the return value. The catch block assigns False
            ' in the same way.
            LoginOAuth = True

            Application.DoEvents()

        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in LoginiManage: " & ex.Message)
            WriteExceptionLog("ERROR: in LoginiManage: " & ex.Message)

            MessageBox.Show("Unable to login to server " & txtServerURL.Text)
            MessageBox.Show(ex.Message)
            tsslServer.Text = "Unable to connect to server"
            tsslServer.ForeColor = Color.Red
            tsslUser.Text = ""
            tsslImage.Image = My.Resources.red_cross
            LoginOAuth = False
        End Try

    End Function

    ''' <summary>
    ''' Performs a password grant with the given scope ("user" or "admin"), then calls /api
    ''' discovery to fill the shared fields. It returns False unless discovery succeeds. An empty
    ''' user id or password returns early, without the prompt shown at the end.
    ''' </summary>
    Private Function LoginiManage(scope As String) As Boolean

        Dim http As System.Net.HttpWebRequest
        Dim response As System.Net.WebResponse
        Dim reader As StreamReader
        Dim responseString As String
        Dim sURL As String
        Dim obj As Object
        Dim output As String

        Dim username = txtiManageUserID.Text
        Dim password = txtiManagePassword.Text

        If username = "" Then
            MessageBox.Show("Please enter an iManage user id and password")
            Return False
        End If

        If password = "" Then
            MessageBox.Show("Please enter an iManage user id and password")
            Return False
        End If

        Try
            ' Servers on the hosted cloud domain take their token from a central endpoint. Any
            ' other server uses its own "/auth/oauth2/token".
            If txtServerURL.Text.Contains(".cloudimanage.com") Then
                sURL = "https://cloudimanage.com/auth/oauth2/token"
            Else
                sURL = txtServerURL.Text & "/auth/oauth2/token"
            End If

            If chkDebug.Checked Then
                WriteLog(True, $"DEBUG: iManage Login: url={sURL}")
                WriteLog(True, $"DEBUG: iManage Login: username={username}")
                WriteLog(True, $"DEBUG: iManage Login: grant_type=password")
                WriteLog(True, $"DEBUG: iManage Login: client_id={client_id}")
                WriteLog(True, $"DEBUG: iManage Login: scope={scope}")
            End If


            http = DirectCast(System.Net.WebRequest.Create(sURL), System.Net.HttpWebRequest)

            ' User id and password are URL-encoded so special characters cannot break the form
            ' body; for example, "a&b" becomes "a%26b". Client id, secret and scope are appended
            ' as they are.
            Dim postData As String = "username=" & HttpUtility.UrlEncode(username)
            postData += "&password=" & HttpUtility.UrlEncode(password)
            postData += "&grant_type=password"
            postData += "&client_id=" & client_id
            postData += "&client_secret=" & client_secret
            postData += "&scope=" & scope

            ' After URL-encoding, the user fields are ASCII, so ASCII encoding keeps the byte
            ' count equal to the character count.
            Dim postBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(postData)
            http.Method = "POST"
            http.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength has to be set before the request stream is opened and written.
            http.ContentLength = postBytes.Length

            ' Get stream bytes for login parameters
            Using PostStream As Stream = http.GetRequestStream()
                PostStream.Write(postBytes, 0, postBytes.Length)
            End Using

            If chkDebug.Checked Then WriteLog(True, $"DEBUG: Endpoint={sURL}")

            ' Perform login to get auth token
            response = DirectCast(http.GetResponse(), System.Net.HttpWebResponse)

            responseString = New StreamReader(response.GetResponseStream()).ReadToEnd()
            response.Close()

            obj = New System.Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of Object)(responseString)
            x_auth_token = obj("access_token")
            refresh_token = obj("refresh_token")
            token_expires_seconds = obj("expires_in")
            ' The expiry is stored as an absolute time: login time plus token_expires_seconds.
            token_expiry = DateAdd(DateInterval.Second, token_expires_seconds, Now)

            ' Obtain customer id from link contained within json response

            output = txtServerURL.Text & "/api"
            http = System.Net.WebRequest.CreateHttp(output)
            ' The text box holds seconds. For example, "30" becomes 30000 ms. Text that is not
            ' numeric throws here and ends in the outer catch as a failed login.
            http.Timeout = txtTimeout.Text * 1000 'Timeout is "in milliseconds"

            http.Method = "GET"
            http.Accept = "application/json"
            http.Headers("X-Auth-Token") = x_auth_token

            response = Nothing

            ' Only WebException is caught here, so the server's error body can be read and logged.
            ' response then stays Nothing and the function result keeps its default of False.
            Try
                If chkDebug.Checked Then WriteLog(True, $"DEBUG: Endpoint={output}")
                response = http.GetResponse()

            Catch ex As System.Net.WebException
                Dim rm As String = ""
                Dim r = DirectCast(ex.Response, System.Net.HttpWebResponse)

                If r IsNot Nothing Then
                    Using streamReader As New StreamReader(r.GetResponseStream())
                        rm = streamReader.ReadToEnd()
                    End Using
                End If
                WriteLog(bolLog, "ERROR: " & ex.Message)
                WriteLog(bolLog, "ERROR: " & rm)
                WriteExceptionLog("ERROR: " & ex.Message)
                WriteExceptionLog("ERROR: " & rm)
            End Try

            ' With no discovery response, nothing is changed and LoginiManage stays False, which
            ' triggers the prompt at the end.
            If response Is Nothing Then

            Else

                TrafficOptimisation(response)

                reader = New StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8)
                responseString = reader.ReadToEnd()
                reader.Close()
                response.Close()

                'Deserialize JSON-result
                obj = New System.Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of Object)(responseString)
                obj = obj("data")
                ' Unlike the OAuth path, the customer endpoint here uses the
                ' "/work/api/v2/customers/" prefix followed by the customer id.
                customerendpoint = txtServerURL.Text & "/work/api/v2/customers/" & obj("user")("customer_id")
                userid = obj("user")("id")
                useremail = obj("user")("email")
                ' This assigns the local username declared above, not any form-level field. It
                ' replaces the typed id with the server's display name inside this method only.
                username = obj("user")("name")
                libraryid = obj("work")("preferred_library")

                tsslServer.Text = "Connected to " & txtServerURL.Text
                tsslServer.ForeColor = Color.Green
                ' The scope is shown next to the user, for example "USER1 (admin)", so an
                ' admin-scope session is visible in the status bar.
                tsslUser.Text = userid & " (" & scope & ")"
                tsslImage.Image = My.Resources.green_tick

                LoginiManage = True

                Application.DoEvents()

                WriteLog(bolLog, "iManage Login successful to server " & txtServerURL.Text & " as user " & userid & " with scope=" & scope)

            End If

        Catch ex As Exception
            Dim errorLineNo As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in LoginiManage: Line number " & errorLineNo & " : " & ex.Message)
            WriteExceptionLog("ERROR: in LoginiManage: Line number " & errorLineNo & " : " & ex.Message)

            MessageBox.Show("ERROR: Unable to login to server " & txtServerURL.Text)
            MessageBox.Show(ex.Message)
            tsslServer.Text = "Unable to connect to server"
            tsslServer.ForeColor = Color.Red
            tsslUser.Text = ""
            tsslImage.Image = My.Resources.red_cross
            LoginiManage = False
        End Try

        ' Shown after every failure that gets past the empty-field checks, including discovery
        ' errors and exceptions. In the exception case it follows the two message boxes from the
        ' catch block.
        If Not LoginiManage Then MessageBox.Show("Ensure you have the MisaTor application added to your iManage Control Centre", "Unable to perform an iManage login as user " & username)

    End Function
#End Region
End Class
