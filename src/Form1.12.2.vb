' Sends JSON requests to a REST service with an auth token, retries failed calls, and asks the
' user what to do once the retries run out; GetNextDocNum uses it to reserve a document number.
' RestCall refreshes the token before each attempt and, on success, pushes token_expiry forward.
' Every call resets LastRestError and records the outcome of its latest attempt there. Form-level
' flags link calls together: choosing Cancel in the dialog sets bolSkipRetryPrompt, so later
' failures abort without a dialog. GetNextDocNum uses bolAborted to stop processing.
Option Compare Text

Imports System.Net
Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Text
Imports System.Net.Http
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports SharpCompress.Common
Imports SharpCompress.Readers
Imports System.Drawing.Drawing2D


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the JSON deserialized by JavaScriptSerializer, or Nothing when the user aborts or
    ''' the prompt is skipped, and sets bolAborted to match. The compiler fills callerName with the
    ''' calling member's name unless the caller passes one.
    ''' </summary>
    Public Function RestCall(ByVal endpoint As String, ByVal method As String, ByRef bolAborted As Boolean, Optional ByVal jsonstring As String = "", Optional ByVal maxretries As Integer = 1, Optional suppressRetryPrompt As Boolean = False, <System.Runtime.CompilerServices.CallerMemberName> Optional ByVal callerName As String = "") As Object

        Dim i As Integer = 0
        Dim success As Boolean = False
        Dim streamreader As StreamReader
        Dim response As HttpWebResponse
        Dim request As HttpWebRequest
        bolAborted = False ' be optimistic
        Dim data As Object = Nothing

        ' Reset last error
        LastRestError = New RestError With {
            .Endpoint = endpoint,
            .Method = method,
            .CallerName = callerName
        }


        ' If maxretries is 0 or less, the loop never runs, so the result is Nothing and bolAborted
        ' stays False.
        While (i < maxretries) And (success = False)
            Try
                ServicePointManager.Expect100Continue = True
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                ' The prefixed URL is written back into endpoint, so later attempts and log lines
                ' use the full address and do not prefix it again.
                If endpoint.StartsWith("http") = False Then
                    endpoint = customerendpoint + endpoint
                End If

                ' Waits one second before each retry, but not before the first attempt.
                If i > 0 Then
                    Thread.Sleep(1000)
                    WriteLog(bolLog, "Retrying endpoint: " + endpoint)
                End If

                i = i + 1
                RefreshToken()

                request = WebRequest.CreateHttp(endpoint)
                ' The textbox holds seconds and the request wants milliseconds, so "30" becomes
                ' 30000.
                request.Timeout = CType(txtTimeout.Text, Double) * 1000
                request.Method = method
                request.Accept = "*/*"
                request.Headers("X-Auth-Token") = x_auth_token
                request.ContentType = "application/json"

                ' A body is sent only when one is given. ContentLength counts UTF-8 bytes, not
                ' characters, so "é" adds 2.
                If Not (jsonstring = "") Then
                    ' Write the JSON body as UTF-8
                    Dim bytes As Byte() = Encoding.UTF8.GetBytes(jsonstring)

                    request.ContentLength = bytes.Length
                    Dim requestStream As Stream = request.GetRequestStream()
                    requestStream.Write(bytes, 0, bytes.Length)
                    requestStream.Close()
                End If

                If chkDebug.Checked Then
                    WriteLog(True, "DEBUG: Endpoint=" + endpoint)

                End If

                ' GetResponse throws a WebException for error statuses, which sends control to the
                ' catch block and on to the next attempt.
                response = request.GetResponse

                TrafficOptimisation(response)

                ' Use a StreamReader to get a string from the response
                streamreader = New StreamReader(response.GetResponseStream, Encoding.UTF8)
                ' This overwrites the request body with the response text. It only runs after a
                ' successful response, when the loop is about to end.
                jsonstring = streamreader.ReadToEnd
                streamreader.Close()
                response.Close()

                Dim js As New JavaScriptSerializer
                data = js.Deserialize(Of Object)(jsonstring) ' Convert JSON string to an object
                token_expiry = DateAdd(DateInterval.Second, token_expires_seconds, Now)
                success = True
                LastRestError.HasError = False

            Catch ex As WebException
                Dim responseBody As String = ""
                ' ex.Response is Nothing when no HTTP response arrived, for example on a timeout.
                ' In that case only the exception and its message are recorded.
                Dim httpWebResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)

                LastRestError.HasError = True
                LastRestError.Exception = ex
                LastRestError.Message = ex.Message

                If httpWebResponse IsNot Nothing Then
                    LastRestError.StatusCode = httpWebResponse.StatusCode
                    Using errorReader As New StreamReader(httpWebResponse.GetResponseStream())
                        responseBody = errorReader.ReadToEnd()
                    End Using
                    LastRestError.ResponseBody = responseBody
                    WriteLog(bolLog, "ERROR in RESTCALL: " + responseBody)
                    WriteExceptionLog("ERROR in RESTCALL: " + responseBody)
                End If
                WriteLog(bolLog, "ERROR in RESTCALL: " + ex.Message)
                WriteLog(bolLog, "ERROR in RESTCALL - Endpoint: " + endpoint)
                WriteExceptionLog("ERROR in RESTCALL: " + ex.Message)
                WriteExceptionLog("ERROR in RESTCALL - Endpoint: " + endpoint)
            End Try
            ' If max retries has been reached prompt the user for next steps
            If (i = maxretries) AndAlso Not success Then
                ' The parameter applies to this call only. bolSkipRetryPrompt applies to every
                ' call once the user has chosen Cancel.
                If suppressRetryPrompt OrElse bolSkipRetryPrompt Then
                    ' Skip the prompt and treat as user aborted
                    WriteLog(bolLog, "ERROR: Endpoint failed, no retry prompt: " + endpoint)
                    bolAborted = True
                    LastRestError.Aborted = True
                    data = Nothing
                Else
                    Dim choice As RetryChoice = AskRetryEndpoint(endpoint, maxretries)
                    Select Case choice
                        Case RetryChoice.Retry
                            bolAborted = False
                            ' Resetting the counter gives another full round of maxretries
                            ' attempts, each with the one-second delay.
                            i = 0
                        Case RetryChoice.AbortAndSuppress
                            ' This flag stays set on the form, so AskRetryEndpoint and later
                            ' RestCall calls abort without showing the dialog.
                            bolSkipRetryPrompt = True
                            WriteLog(bolLog, "ERROR: User aborted (suppressed further prompts) for endpoint :" + endpoint)
                            bolAborted = True
                            LastRestError.Aborted = True
                            data = Nothing
                        Case Else
                            WriteLog(bolLog, "ERROR: User aborted after failure to execute endpoint :" + endpoint)
                            bolAborted = True
                            LastRestError.Aborted = True
                            data = Nothing
                    End Select
                End If
            End If
        End While


        Return data

    End Function

    Private Function AskRetryEndpoint(endpoint As String, maxretries As Integer) As RetryChoice
        If bolSkipRetryPrompt Then
            ' Skip all future prompts and simply abort
            Return RetryChoice.Abort
        End If

        ' The dialog must be shown on the UI thread. Invoke blocks the worker until the user
        ' answers and passes the choice back.
        If Me.InvokeRequired Then
            Return CType(Me.Invoke(New Func(Of RetryChoice)(
            Function() ShowRetryDialog(endpoint, maxretries))), RetryChoice)
        Else
            Return ShowRetryDialog(endpoint, maxretries)
        End If
    End Function

    Private Function ShowRetryDialog(endpoint As String, maxretries As Integer) As RetryChoice
        Dim result As DialogResult = MessageBox.Show(maxretries.ToString() & " retries for the following endpoint have failed" +
                                                         vbCrLf & endpoint & vbCrLf & vbCrLf &
                                                         "Yes = try again" & vbCrLf &
                                                         "No = give up on this endpoint" & vbCrLf &
                                                         "Cancel = give up and do not ask again",
                                                         "Endpoint failed",
                                                         MessageBoxButtons.YesNoCancel,
                                                         MessageBoxIcon.Warning)

        ' Yes means retry, Cancel means abort and stop asking, and No or any other result means
        ' abort this endpoint only.
        Select Case result
            Case DialogResult.Yes
                Return RetryChoice.Retry
            Case DialogResult.Cancel
                Return RetryChoice.AbortAndSuppress
            Case Else
                Return RetryChoice.Abort
        End Select
    End Function

    ''' <summary>
    ''' Reserves the next document number in library db. Returns 0 when the call is aborted or the
    ''' response cannot be read.
    ''' </summary>
    Private Function GetNextDocNum(db As String) As Long

        Dim objtemp As Object
        Dim docnum As Long

        Try


            Dim endpoint = "/libraries/" + db + "/documents/reserve"
            ' Passes the form's bolAborted field by reference and names the caller explicitly for
            ' LastRestError.
            objtemp = RestCall(endpoint, "GET", bolAborted, "", , , "GetNextDocNum")
            If bolAborted Then
                ' Clears bolProcessing so the surrounding processing stops after a failed
                ' reservation.
                bolProcessing = False
                objtemp = Nothing
                Return (0)
            End If
            ' Expects a response shaped like {"data":{"document_number":n}}. A missing key throws
            ' into the catch block, leaving docnum at 0.
            objtemp = objtemp("data")
            docnum = objtemp("document_number")

        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in GetNextDocNum: " + ex.Message)
            WriteException("ERROR: in GetNextDocNum: " + ex.Message, Nothing, Nothing)
        End Try

        Return (docnum)

    End Function

End Class
