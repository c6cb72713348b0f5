' Wraps calls to a JSON REST service for the form. RestCall sends a token-authenticated request to
' either a full URL or a path appended to customerendpoint, makes up to maxretries attempts with a
' one-second pause between them, and deserializes the reply. Each call records its outcome in the
' shared LastRestError. When the attempts run out, the call either aborts quietly or asks the user
' through a dialog that is run on the UI thread. Once the user picks Cancel, the shared
' bolSkipRetryPrompt flag makes every later failure abort without asking. GetNextDocNum uses
' RestCall to reserve a document number for a library.
Option Compare Text

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports System.Web.Script.Serialization
Imports System.Net
Imports System.Threading
Imports MisaTor.AttachmentProcessor
Imports System.Runtime.CompilerServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form




#Region "REST CALL"
    ''' <summary>
    ''' Returns the deserialized reply, or Nothing when the call is abandoned, with bolAborted set
    ''' to True. The compiler fills callerName with the name of the calling member.
    ''' </summary>
    Public Function RestCall(
    endpoint As String,
    method As String,
    ByRef bolAborted As Boolean,
    Optional jsonstring As String = "",
    Optional maxretries As Integer = 1,
    Optional suppressRetryPrompt As Boolean = False,
    <CallerMemberName> Optional callerName As String = ""
) As Object

        Dim retry As Integer = 0
        Dim retry_success As Boolean = False
        Dim jsonstring_try As String = jsonstring
        Dim ReturnData As Object
        bolAborted = False
        ReturnData = Nothing

        ' LastRestError is replaced on every call, so it only ever describes the most recent
        ' request.
        LastRestError = New RestError() With {
            .Endpoint = endpoint,
            .Method = method,
            .CallerName = callerName
        }

        ' A relative path such as "/libraries/x" becomes customerendpoint & "/libraries/x". Any
        ' value starting with "http", including "https", is used as given.
        If Not endpoint.StartsWith("http") Then
            endpoint = customerendpoint & endpoint
            LastRestError.Endpoint = endpoint  ' update to actual full path used
        End If

        ' With maxretries of 0 or less, the loop body never runs, and the call returns Nothing
        ' with bolAborted left False.
        Do While retry < maxretries AndAlso retry_success = False
            Try

                System.Net.ServicePointManager.Expect100Continue = True
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

                If retry > 0 Then
                    ' Each retry waits one second.
                    Thread.Sleep(1000)
                    WriteLog(bolLog, "Retrying endpoint: " & endpoint)
                End If
                ' The counter is raised before the request is sent, so the check after the Try
                ' sees how many attempts were made. With maxretries = 3, the third failure leaves
                ' retry = 3 and triggers the abort or prompt handling.
                retry += 1

                ' Refresh Token
                RefreshToken()

                Dim myWebRequest As HttpWebRequest = WebRequest.CreateHttp(endpoint)
                ' The timeout box holds seconds, so 30 becomes 30000 ms.
                myWebRequest.Timeout = CInt(txtTimeout.Text) * 1000
                myWebRequest.Method = method
                myWebRequest.Accept = "*/*"
                myWebRequest.Headers("X-Auth-Token") = x_auth_token
                myWebRequest.ContentType = "application/json"

                ' With an empty body no request stream is written, so plain GET calls carry no
                ' ContentLength.
                If jsonstring_try <> "" Then
                    ' Convert the string to a byte array.
                    Dim buffer() As Byte = System.Text.Encoding.UTF8.GetBytes(jsonstring_try)
                    myWebRequest.ContentLength = buffer.Length
                    Using newStream As Stream = myWebRequest.GetRequestStream()
                        newStream.Write(buffer, 0, buffer.Length)
                    End Using
                End If

                If chkDebug.Checked Then WriteLog(True, "DEBUG: Endpoint=" & endpoint)
                Dim responseText As String
                ' GetResponse throws a WebException for non-success HTTP statuses as well as
                ' transport failures, which sends both to the Catch below.
                Using myWebResponse As HttpWebResponse = myWebRequest.GetResponse()
                    TrafficOptimisation(myWebResponse)
                    Using readStream As New StreamReader(myWebResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                        responseText = readStream.ReadToEnd()
                    End Using
                End Using

                Dim js As New JavaScriptSerializer()
                ' JavaScriptSerializer turns JSON objects into string-keyed dictionaries and JSON
                ' arrays into object arrays; that result then passes through AsJsonArrays.
                ReturnData = AsJsonArrays(js.Deserialize(Of Object)(responseText))

                ' Each successful call pushes the token expiry to token_expires_seconds from now.
                token_expiry = DateAdd(DateInterval.Second, token_expires_seconds, Now)

                retry_success = True
                LastRestError.HasError = False

            Catch wex As WebException

                LastRestError.HasError = True
                LastRestError.Exception = wex
                LastRestError.Message = wex.Message

                ' wex.Response is Nothing for timeouts and connection failures, which leaves
                ' StatusCode and ResponseBody unset. Errors while reading the body are swallowed
                ' so that logging still happens.
                Using errorResponse = TryCast(wex.Response, HttpWebResponse)
                    If errorResponse IsNot Nothing Then
                        LastRestError.StatusCode = CInt(errorResponse.StatusCode)

                        Dim body As String = ""
                        Try
                            Using errReader = New StreamReader(errorResponse.GetResponseStream())
                                body = errReader.ReadToEnd()
                            End Using
                        Catch
                        End Try

                        LastRestError.ResponseBody = body
                        WriteLog(bolLog, "ERROR in RESTCALL: " & body)
                        WriteExceptionLog("ERROR in RESTCALL: " & body)
                    End If
                End Using


                WriteLog(bolLog, "ERROR in RESTCALL: " & wex.Message)
                WriteLog(bolLog, "ERROR in RESTCALL - Endpoint: " & endpoint)

                WriteExceptionLog("ERROR in RESTCALL: " & wex.Message)
                WriteExceptionLog("ERROR in RESTCALL - Endpoint: " & endpoint)

            End Try

            ' This runs only after the last allowed attempt has failed. Choosing Retry resets the
            ' counter to 0, which grants another full round of maxretries attempts. The abort
            ' branches leave retry equal to maxretries, so the loop ends.
            If retry = maxretries AndAlso retry_success = False Then
                If suppressRetryPrompt OrElse bolSkipRetryPrompt Then
                    WriteLog(bolLog, "ERROR: Endpoint failed, no retry prompt: " & endpoint)
                    bolAborted = True
                    LastRestError.Aborted = True
                    ReturnData = Nothing
                Else
                    Select Case AskRetryEndpoint(endpoint, maxretries)
                        Case RetryChoice.Retry
                            bolAborted = False
                            retry = 0
                        Case RetryChoice.AbortAndSuppress
                            bolSkipRetryPrompt = True
                            WriteLog(bolLog, "ERROR: User aborted (suppressed further prompts) for endpoint :" & endpoint)
                            bolAborted = True
                            LastRestError.Aborted = True
                            ReturnData = Nothing
                        Case Else
                            WriteLog(bolLog, "ERROR: User aborted after failure to execute endpoint :" & endpoint)
                            bolAborted = True
                            LastRestError.Aborted = True
                            ReturnData = Nothing
                    End Select
                End If
            End If
        Loop

        Return ReturnData

    End Function
#End Region

    Private Function AskRetryEndpoint(endpoint As String, maxretries As Integer) As RetryChoice
        ' When prompts are suppressed, the result is plain Abort rather than AbortAndSuppress,
        ' because the flag is already set.
        If bolSkipRetryPrompt Then Return RetryChoice.Abort

        Dim ask = Function() ShowRetryDialog(endpoint, maxretries)

        ' RestCall may run on a worker thread, while the dialog must be shown on the UI thread.
        ' Invoke marshals the call there and blocks until the user answers.
        If InvokeRequired Then
            Return CType(Invoke(ask), RetryChoice)
        Else
            Return ask()
        End If

    End Function


    Private Function ShowRetryDialog(endpoint As String, maxretries As Integer) As RetryChoice

        ' Yes maps to Retry and Cancel maps to AbortAndSuppress. No, or any other result, falls
        ' through to Abort.
        Select Case MessageBox.Show(
                        maxretries.ToString & " retries for the following endpoint have failed" & vbCrLf &
                        endpoint & vbCrLf & vbCrLf &
                        "Yes = try again" & vbCrLf &
                        "No = give up on this endpoint" & vbCrLf &
                        "Cancel = give up and do not ask again",
                        "Endpoint failed",
                        MessageBoxButtons.YesNoCancel,
                        MessageBoxIcon.Warning)

            Case DialogResult.Yes
                Return RetryChoice.Retry
            Case DialogResult.Cancel
                Return RetryChoice.AbortAndSuppress
        End Select

        Return RetryChoice.Abort

    End Function

    ''' <summary>
    ''' Reserves the next document number in library db and expects a reply shaped like
    ''' {"data":{"document_number":...}}. On an abort it clears bolProcessing and returns 0. After a
    ''' caught exception it logs and falls off the end, which also returns 0, the default for Long.
    ''' </summary>
    Private Function GetNextDocNum(db As String) As Long

        Try

            Dim endpoint As String = "/libraries/" & db & "/documents/reserve"
            ' The form-level bolAborted is passed ByRef, so the abort state is also visible to
            ' other code on the form.
            Dim ReturnData = RestCall(endpoint, "GET", bolAborted)
            If bolAborted Then
                bolProcessing = False
                ReturnData = Nothing
                Return 0
            End If
            ' The key lookups are late-bound against the deserialized dictionary.
            ReturnData = ReturnData("data")
            Return ReturnData("document_number")

        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in GetNextDocNum: " & ex.Message)
            WriteException("ERROR: in GetNextDocNum: " & ex.Message, Nothing, Nothing)
        End Try

    End Function

End Class
