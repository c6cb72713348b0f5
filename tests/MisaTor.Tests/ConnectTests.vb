''' <summary>Connect with each sign-in option, against the WorkServer stand-in.</summary>
Public Class ConnectTests

    ''' <summary>
    ''' Password sign-in: the status bar must show the server and user, the document classes must
    ''' load, and the shared set-up checks must pass.
    ''' </summary>
    <Fact>
    Public Sub IManageUserAndPasswordConnects()
        Using server As New WorkServer(), t As New TestForm()
            t.Connect(server)
            Assert.Equal("Connected to " & server.Url, t.Form.tsslServer.Text)
            ' StartsWith allows a suffix after the user id, as in "MBROWN (admin)" for an admin.
            Assert.StartsWith("JSMITH", t.Form.tsslUser.Text)
            Assert.Contains("DOC", t.Form.cbDocClass.Items.Cast(Of Object).Select(Function(x) x.ToString))
            AssertSetUp(server, t)
        End Using
    End Sub

    ''' <summary>The OAuth option signs in through the host session, as the user of this machine (jsmith's windows_user).</summary>
    <Fact>
    Public Sub OAuthSessionConnectsAsThisMachinesUser()
        Using server As New WorkServer(), t As New TestForm()
            ' iManage:=False signs in through the host session. The user id comes from the machine
            ' account mapped on the server, not from a typed name.
            t.Connect(server, iManage:=False)
            Assert.Equal("JSMITH", t.Form.tsslUser.Text)
            ' t.Field reads the form's private field by name.
            Assert.Equal("jsmith@example.com", t.Field("useremail"))
            AssertSetUp(server, t)
        End Using
    End Sub

    ''' <summary>What every connect sets up: the libraries list, the My Workspaces tree, the saved URL and the trial status.</summary>
    Private Sub AssertSetUp(server As WorkServer, t As TestForm)
        ' Library ids are taken in the server's order and compared with the first items of the
        ' combo. Take allows the combo to hold further entries after them.
        Dim libs = server.Get("/libraries")("data").Select(Function(l) l("id").ToString()).ToList()
        Assert.Equal(libs, t.Form.cbxDatabases.Items.Cast(Of Object).Take(libs.Count).Select(Function(x) x.ToString))
        Assert.Equal("ACTIVE", t.Form.cbxDatabases.Text)
        ' The recent-matters root is found by its node key, and its child count must equal the
        ' server's recent list.
        Assert.Equal(server.Get("/libraries/ACTIVE/recent-workspaces")("data")("results").Count(), t.Form.tvMyMatters.Nodes("recentmatters").Nodes.Count)
        ' Connecting must store the server URL under the test's registry key.
        Assert.Equal(server.Url, Microsoft.Win32.Registry.CurrentUser.OpenSubKey(TestForm.RegKey).GetValue("ServerURL"))
        Assert.Equal("No Export Std license found", t.Form.tsmUCExportLicense.Text)
        Assert.Equal("No Import Std license found", t.Form.tsmGarvoTraLicense.Text)
        ' An unlicensed sign-in sets the export limit to 10 documents; the trial export test in
        ' ExportTests relies on that limit.
        Assert.Equal(10, t.Field("doclimitexport"))
        Assert.False(t.Field("bolLicensedExport") OrElse t.Field("bolLicensedImport"))
    End Sub

    <Fact>
    Public Sub NrtAdminMemberIsSignedInAgainWithAdminScope()
        Using server As New WorkServer(), t As New TestForm()
            t.Connect(server, "mbrown", "secret2")
            ' An admin member is signed in again with admin scope, which adds " (admin)" to the
            ' label and enables supervised import.
            Assert.Equal("MBROWN (admin)", t.Form.tsslUser.Text)
            Assert.True(t.Form.chkSupervisedImport.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordLeavesTheProgramDisconnected()
        Using server As New WorkServer(), t As New TestForm()
            t.Connect(server, password:="wrong")
            Assert.Equal("Unable to connect to server", t.Form.tsslServer.Text)
            Assert.Equal("", t.Form.tsslUser.Text)
            ' All three messages are expected in this order: the login failure, the HTTP 400 text,
            ' then the advice for the user.
            Assert.Equal({": ERROR: Unable to login to server " & server.Url, ": The remote server returned an error: (400) Bad Request.",
                          "Unable to perform an iManage login as user jsmith: Ensure you have the MisaTor application added to your iManage Control Centre"}, t.Messages)
            Assert.Empty(t.Form.cbxDatabases.Items)
            Assert.False(t.Form.SaveConfigurationToolStripMenuItem.Enabled)
        End Using
    End Sub

    <Theory>
    <InlineData(False, "jsmith", ": ERROR: Unable to login to server ")>
    <InlineData(True, "", ": Please enter an iManage user id and password")>
    Public Sub EmptyServerUrlOrUserIsRefused(withUrl As Boolean, user As String, message As String)
        Using server As New WorkServer(), t As New TestForm()
            ' The first case passes no server, so the URL is empty; the second passes an empty
            ' user id.
            t.Connect(If(withUrl, server, Nothing), user)
            Assert.Equal(message, t.Messages(0))
            Assert.Equal(Drawing.Color.Red, t.Form.tsslServer.ForeColor)
            ' No token may be kept after a refused sign-in.
            Assert.Null(t.Field("x_auth_token"))
            Assert.Empty(t.Form.cbxDatabases.Items)
        End Using
    End Sub

    ''' <summary>RestCall renews an expired token against the server, on the iManage path and the host session path.</summary>
    <Theory, InlineData(True), InlineData(False)>
    Public Sub ExpiredTokenIsRenewedBeforeTheNextCall(iManage As Boolean)
        Using server As New WorkServer(), t As New TestForm()
            t.Connect(server, iManage:=iManage)
            ' The current token and session object are kept, so a renewal can be detected.
            Dim old = t.Field("x_auth_token"), session = t.Field("session")
            If iManage Then
                ' Setting the expiry to Date.MinValue makes the token count as expired. The
                ' session path does the same through its private _expires field.
                t.SetField("token_expiry", Date.MinValue)
            Else
                session.GetType().GetField("_expires", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(session, Date.MinValue)
            End If
            ' RestCall's arguments are the path, the HTTP method and False. The call must renew
            ' the token first and still return the libraries.
            Dim libs = t.Call("RestCall", "/libraries", "GET", False)
            Assert.NotEqual(old, t.Field("x_auth_token"))
            Assert.Equal("ACTIVE", libs("data")(0)("id"))
        End Using
    End Sub

End Class
