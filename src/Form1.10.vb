' Returns a folder name unchanged unless it matches a bannedFolderNames entry, ignoring case, in
' which case the id's text after the first "!" is appended in parentheses.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Function ReplaceFolderNameIfMatch(inputString As String, folderid As String) As String
        For Each bannedName As String In bannedFolderNames
            If String.Equals(inputString, bannedName, StringComparison.OrdinalIgnoreCase) Then
                ' For id "abc!123", IndexOf gives 3 and Substring(4) yields "123"; without "!",
                ' IndexOf returns -1 and the whole id is appended.
                Return inputString & " (" & folderid.Substring(folderid.IndexOf("!") + 1) & ")"
            End If
        Next
        Return inputString
    End Function

End Class
