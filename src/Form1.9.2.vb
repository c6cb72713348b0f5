' Builds a backslash-joined folder path from a REST call that returns a folder's path entries, and
' makes a folder name distinct when it matches an entry in bannedFolderNames by appending part of
' its id.
Option Compare Text

Imports System.IO
Imports System.IO.Compression
Imports Newtonsoft.Json
Imports IWShared
Imports System.Collections.Concurrent
Imports System.Drawing.Imaging

Partial Public Class Form1
    Inherits Form

    Private Function GetFolderPath(db As String, folderid As String) As String
        Dim strDocname As String = ""
        Dim URI As String = "/libraries/" & db & "/folders/" & folderid & "/path"

        Dim resp = RestCall(URI, "GET", Not bolAborted, "", 1, False, "GetFolderPath")
        ' Exit Function returns Nothing here, not the empty string.
        If bolAborted Then Exit Function

        If Not resp Is Nothing Then
            If resp.containskey("data") Then
                Dim folderPath = resp("data")
                ' Names are joined in the order the response lists them, so entries A, B, C give
                ' "A\B\C".
                For Each folder In folderPath
                    If strDocname = "" Then
                        strDocname = folder("name")
                    Else
                        strDocname = strDocname + ("\" + folder("name"))
                    End If

                Next

            End If
        End If

        Return strDocname
    End Function

    Public Function ReplaceFolderNameIfMatch(inputString As String, folderid As String) As String
        For Each folderName As String In bannedFolderNames
            If String.Equals(inputString, folderName, StringComparison.OrdinalIgnoreCase) Then
                ' Replace bannedFolder with replacementFolder
                Return inputString & " (" & folderid.Substring(folderid.IndexOf("!") + 1) & ")"
            End If
        Next
        Return inputString
    End Function


End Class
