''' <summary>Job 2: Connect with each sign-in option, against the WorkServer stand-in.</summary>
Public Class ConnectTests

    <Fact>
    Public Sub IManageUserAndPasswordConnects()
        Using server As New WorkServer(), t As New TestForm()
            t.Connect(server)
            Assert.Equal("Connected to " & server.Url, t.Form.tsslServer.Text)
            Assert.StartsWith("JSMITH", t.Form.tsslUser.Text)
            Assert.Contains("DOC", t.Form.cbDocClass.Items.Cast(Of Object).Select(Function(x) x.ToString))
        End Using
    End Sub

End Class
