Imports iw
Imports System.Data.SqlClient
Imports SharpCompress.Archives
Imports SharpCompress.Common
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Web

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Returns True when the type already exists or once the create request has been sent, and
    ''' False only when an exception is caught, including one from a Nothing extension.
    ''' </summary>
    Private Function AddFileType(extension As String, db As String) As Boolean
        Try
            Dim result As Boolean
            ' Only one leading period is removed, so ".pdf" becomes "pdf", which is used for both
            ' the lookup and the new type's id.
            If extension.StartsWith(".") Then
                extension = extension.Substring(1)  ' Remove leading period
            End If


            Dim docType As String = ""
            If Not GetDocType(extension, docType, db) Then
                ' db goes into the path as given and is also sent in the body.
                Dim URL As String = "/libraries/" & db & "/types"
                Dim docTypeDict As New Dictionary(Of String, Object)
                docTypeDict.Add("app_extension", extension)
                docTypeDict.Add("database", db)
                docTypeDict.Add("description", extension)
                docTypeDict.Add("dms_extension", "%V")
                docTypeDict.Add("hipaa", False)
                docTypeDict.Add("id", extension)
                docTypeDict.Add("auto_detect", False)
                Dim jobj As String = Newtonsoft.Json.JsonConvert.SerializeObject(docTypeDict)
                Dim addDocType As Object = RestCall(URL, "POST", Not bolAborted, jobj, 1, False, "AddFileType")
                result = True
            Else
                result = True
            End If
            Return result
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in GetDocType: " & ex.Message)
            WriteException("ERROR: in GetDocType: " & ex.Message, Nothing, Nothing)
            Return False
        End Try
    End Function

End Class
