' Stand-in of iManage.Work.Tools.Host, the desktop host's sign-in session, which no package registry
' serves. A session signs in over HTTP to the server URL it is given, as the current user of this
' machine, and reports what that server answered. The location picker is a plain stand-in.
Imports System.Net
Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq

Namespace iManage.Work.Tools.Host

    Public Interface IWHostSession2
        ReadOnly Property Connected As Boolean
        ReadOnly Property AuthToken As String
        ReadOnly Property CustomerRestEndPoint As String
        ReadOnly Property UserId As String
        ReadOnly Property UserEmail As String
        ReadOnly Property PreferredLibrary As String
        ReadOnly Property LastError As String
        Function IsServerReachable() As Boolean
        Function Connect() As Boolean
        Sub RenewAuthToken()
        Sub Disconnect()
        Sub Dispose()
    End Interface

    Public NotInheritable Class WHostFactory
        Private Sub New()
        End Sub

        Public Shared Function CreateSession2(serverUrl As String) As IWHostSession2
            Return New WHostSession(serverUrl, "")
        End Function

        Public Shared ReadOnly CreateOAuth2Session As Func(Of String, String, IWHostSession2) =
            Function(serverUrl, clientId) New WHostSession(serverUrl, clientId)
    End Class

    Friend Class WHostSession
        Implements IWHostSession2

        Private ReadOnly _server As String
        Private ReadOnly _clientId As String
        Private _refreshToken As String
        Private _expires As Date

        Public Sub New(serverUrl As String, clientId As String)
            _server = serverUrl.TrimEnd("/"c)
            _clientId = If(clientId, "")
        End Sub

        Public ReadOnly Property Connected As Boolean Implements IWHostSession2.Connected
            Get
                Return AuthToken <> "" AndAlso Date.Now < _expires
            End Get
        End Property

        Public Property AuthToken As String = "" Implements IWHostSession2.AuthToken
        Public Property CustomerRestEndPoint As String = "" Implements IWHostSession2.CustomerRestEndPoint
        Public Property UserId As String = "" Implements IWHostSession2.UserId
        Public Property UserEmail As String = "" Implements IWHostSession2.UserEmail
        Public Property PreferredLibrary As String = "" Implements IWHostSession2.PreferredLibrary
        Public Property LastError As String = "" Implements IWHostSession2.LastError

        Public Function IsServerReachable() As Boolean Implements IWHostSession2.IsServerReachable
            Try
                Using wc As New WebClient()
                    wc.DownloadString(_server & "/api")
                End Using
                Return True
            Catch ex As WebException When ex.Response IsNot Nothing
                Return True
            Catch ex As Exception
                LastError = ex.Message
                Return False
            End Try
        End Function

        Public Function Connect() As Boolean Implements IWHostSession2.Connect
            Try
                RequestToken("grant_type=trusted&username=" & Uri.EscapeDataString(Environment.UserName) & "&client_id=" & Uri.EscapeDataString(_clientId))
                Dim data As JObject
                Using wc As New WebClient()
                    wc.Headers("X-Auth-Token") = AuthToken
                    data = JObject.Parse(wc.DownloadString(_server & "/api"))("data")
                End Using
                UserId = data("user")("id").ToString()
                UserEmail = data("user")("email")?.ToString()
                PreferredLibrary = data("work")("preferred_library").ToString()
                CustomerRestEndPoint = _server & "/api/v2/customers/" & data("user")("customer_id").ToString()
                Return True
            Catch ex As Exception
                LastError = ex.Message
                AuthToken = ""
                Return False
            End Try
        End Function

        Public Sub RenewAuthToken() Implements IWHostSession2.RenewAuthToken
            Try
                RequestToken("grant_type=refresh_token&refresh_token=" & Uri.EscapeDataString(_refreshToken) & "&client_id=" & Uri.EscapeDataString(_clientId))
            Catch ex As Exception
                LastError = ex.Message
            End Try
        End Sub

        Public Sub Disconnect() Implements IWHostSession2.Disconnect
            AuthToken = ""
        End Sub

        Public Sub Dispose() Implements IWHostSession2.Dispose
        End Sub

        Private Sub RequestToken(query As String)
            Using wc As New WebClient()
                wc.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                Dim answer = JObject.Parse(wc.UploadString(_server & "/auth/oauth2/token?" & query, ""))
                AuthToken = answer("access_token").ToString()
                _refreshToken = answer("refresh_token")?.ToString()
                _expires = Date.Now.AddSeconds(If(answer("expires_in") Is Nothing, 1800, CInt(answer("expires_in"))))
            End Using
        End Sub
    End Class

    ''' <summary>A location the picker returns.</summary>
    Public Class WObject
        Public Property ID As String = ""
        Private ReadOnly _values As New Dictionary(Of String, String)

        Public Function GetValueByName(name As String) As String
            Dim value As String = Nothing
            Return If(_values.TryGetValue(name, value), value, "")
        End Function
    End Class

    ''' <summary>Plain stand-in of the host's location picker: it has no locations to offer.</summary>
    Public Class WLocationPicker2
        Public Sub New(session As IWHostSession2)
        End Sub

        Public ReadOnly Property SelectedLocations As New List(Of WObject)

        ''' <summary>
        ''' No dialog ever appears here: the call returns Cancel at once for any session and
        ''' SelectedLocations stays empty, whereas the host's picker shows a window in which the
        ''' user chooses locations before it returns.
        ''' </summary>
        Public Function ShowModal() As DialogResult
            Return DialogResult.Cancel
        End Function
    End Class

End Namespace
