' Defines shared types for a Windows form and an async login that gets an OAuth2 access token with
' the password grant. The login posts form-encoded credentials to the address in txtServerURL and
' parses the JSON reply. It stores access_token in x_auth_token and sets userid before returning
' True.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Web.Script.Serialization

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Declarations"

    ''' <summary>
    ''' Members map to the integers -1 through 2, so casts to and from raw values line up with these
    ''' numbers.
    ''' </summary>
    Public Enum AllowedLevelValues
        Value1 = -1
        Value2 = 0
        Value3 = 1
        Value4 = 2
    End Enum

#End Region

#Region "Classes"

    Public Class RestError
        Public Property HasError As Boolean
        Public Property Aborted As Boolean
        Public Property StatusCode As Integer
        Public Property Message As String
        Public Property ResponseBody As String
        Public Property Endpoint As String
        Public Property Method As String
        Public Property Exception As Exception
        Public Property CallerName As String
    End Class

    Private Class FolderImportEntry
        Public Property TargetId As String
        Public Property TargetType As String
        Public Property TargetName As String
        Public Property SourceDirs As List(Of String)
    End Class

#End Region

#Region "Enum"
    Private Enum RetryChoice
        Retry
        Abort
        AbortAndSuppress
    End Enum
#End Region

#Region "Authentication"

    ''' <summary>
    ''' Returns True whenever the body parses and holds an access_token, whatever the HTTP status;
    ''' the status is only printed to debug output.
    ''' </summary>
    Private Async Function OldLoginOAuth() As Task(Of Boolean)
        Dim sb As New StringBuilder()
        Dim sw As New StringWriter(sb)
        Dim formFields As New Dictionary(Of String, String)
        formFields.Add("username", "administrator")
        formFields.Add("password", "<password>")
        formFields.Add("grant_type", "password")
        formFields.Add("client_id", client_id)
        formFields.Add("client_secret", client_secret)
        formFields.Add("scope", "admin")
        Try
            ' These process-wide settings force TLS 1.2 and also apply to every later connection
            ' the application opens.
            ServicePointManager.Expect100Continue = True
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Using client As New HttpClient()
                Dim request As New HttpRequestMessage(HttpMethod.Post, txtServerURL.Text & "/auth/oauth2/token")
                request.Content = New FormUrlEncodedContent(formFields)
                Using response As HttpResponseMessage = Await client.SendAsync(request)
                    Dim responseText As String = response.Content.ReadAsStringAsync().Result
                    ' A JSON object deserializes to a dictionary, so a missing access_token key
                    ' throws and lands in the catch.
                    Dim json As Object = New JavaScriptSerializer().Deserialize(Of Object)(responseText)
                    x_auth_token = CStr(json("access_token"))
                    userid = "administrator"
                    Debug.Print(response.StatusCode.ToString())
                    Return True
                End Using
            End Using
        Catch ex As Exception
            ' Network errors, a non-JSON body or a missing token all end here, shown to the user,
            ' and the caller gets False.
            MessageBox.Show(ex.Message)
            Return False
        End Try
    End Function

#End Region

End Class
