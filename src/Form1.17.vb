Option Compare Text

Imports iw = IWInterfaces
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Globalization
Imports SharpCompress
Imports SharpCompress.Readers
Imports SharpCompress.Common
Imports System.Web.HttpUtility
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.Script.Serialization
Imports System.Windows.Forms
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region " Catch Subs "

    ''' <summary>
    ''' Replaces each {field} placeholder in input with document metadata, caps the file name at 254
    ''' characters, then fits the full path to the length mode in use. Returns the full path, or an
    ''' empty string when no acceptable path can be built.
    ''' </summary>
    Private Function GetExportFilename(ByVal input As String, ByVal doc As Object, ByRef location As String, ByVal wsrootpath As String, Optional attachmentname As String = "") As String
        Dim returnvalue As String = input
        Dim pattern As String = "\{[^}]+\}"
        Dim matches As MatchCollection = Regex.Matches(input, pattern)
        ' Set only while placeholders are processed in pattern order; see the {comment} and
        ' unknown-field branches.
        Dim is_attachment As Boolean = False

        ' An empty or relative root falls back to the export folder, so the Extra folder is always
        ' built under a rooted path.
        If String.IsNullOrEmpty(wsrootpath) OrElse System.IO.Path.IsPathRooted(wsrootpath) = False Then
            wsrootpath = txtExportTo.Text
        End If

        For Each match As Match In matches
            'strip characters
            Try
                Dim fieldKey As String = match.Value.Replace("{", "").Replace("}", "")
                If doc.ContainsKey(fieldKey) Then
                    ' Option Compare Text makes these Case labels match regardless of case, though
                    ' ContainsKey uses the dictionary's own comparer.
                    Select Case fieldKey
                        Case "create_date", "edit_date", "file_create_date", "file_edit_date", "custom21", "custom22", "custom23", "custom24"
                            Dim datestr As String = doc(fieldKey)
                            ' RoundtripKind keeps a trailing "Z" as UTC so ToLocalTime converts
                            ' it. A parse failure is caught below and leaves this placeholder
                            ' unreplaced.
                            Dim longdate As DateTime = DateTime.Parse(datestr, Nothing, DateTimeStyles.RoundtripKind).ToLocalTime
                            Dim sFormat As String = txtExportFilenameDateFormat.Text
                            If sFormat = "" Then sFormat = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
                            Dim dateparts As String = longdate.ToString(sFormat)
                            returnvalue = returnvalue.Replace(match.Value, dateparts)

                        Case "name"
                            If attachmentname = "" Then
                                returnvalue = returnvalue.Replace(match.Value, doc(fieldKey))
                            Else
                                returnvalue = returnvalue.Replace(match.Value, $"Attch {attachmentname}")
                            End If

                        Case "extension"
                            If attachmentname = "" Then
                                returnvalue = returnvalue.Replace(match.Value, doc(fieldKey))
                            Else
                                If is_attachment Then
                                    Dim myExt As String = System.IO.Path.GetExtension(attachmentname)
                                    returnvalue = returnvalue.Replace(match.Value, myExt)
                                Else
                                    returnvalue = returnvalue.Replace(match.Value, "")
                                End If
                                ' Blanking the extension after a literal dot leaves "..", which is
                                ' collapsed here. This also affects any ".." elsewhere in the
                                ' name.
                                returnvalue = returnvalue.Replace("..", ".")
                            End If


                        Case "comment"
                            If attachmentname = "" Then
                                returnvalue = returnvalue.Replace(match.Value, doc(fieldKey))
                            Else
                                ' for attachments, comment is set to attachment name (otherwise it is blank). Therefore, if we wish to include comment field for attachments, we specify comment as parameter
                                ' on entry. i.e. insert comment
                                Dim myAttName As String = System.IO.Path.GetFileNameWithoutExtension(attachmentname)
                                returnvalue = returnvalue.Replace(match.Value, $"Attch {myAttName}")
                                ' The {extension} case reads this flag, so an attachment keeps its
                                ' own extension only when {comment} or an unknown field comes
                                ' earlier in the pattern. If {extension} comes first, the
                                ' extension is blanked.
                                is_attachment = True
                            End If

                        Case Else
                            ' metadata replacement - note, we need to use doc as dictionary, as 'document' object does not allow 'ContainsKey'
                            returnvalue = returnvalue.Replace(match.Value, doc(fieldKey))

                    End Select
                Else
                    If attachmentname = "" Then
                        returnvalue = returnvalue.Replace(match.Value, "")
                    Else
                        Dim myAttName As String = System.IO.Path.GetFileNameWithoutExtension(attachmentname)
                        returnvalue = returnvalue.Replace(match.Value, $"Attch {myAttName}")
                        is_attachment = True
                    End If
                End If
            Catch ex As Exception
                ' log any replacement failures.
                WriteLog(bolLog, $"WARNING: ProcessExportFilenameFormat field substitution failed for '{match.Value}': {ex.Message}")
            End Try

        Next

        returnvalue = CheckName(returnvalue)

        ' Names of 255 or more characters are cut to 254. For example, a 300-character name ending
        ' ".docx" keeps 249 name characters plus ".docx". The nameOnly Substring cannot overrun,
        ' because nameOnly is at least 255 - ext.Length long.
        If returnvalue.Length >= 255 Then
            Dim ext As String = System.IO.Path.GetExtension(returnvalue)
            Dim nameOnly As String = System.IO.Path.GetFileNameWithoutExtension(returnvalue)
            Dim allowedLength As Integer = 254 - ext.Length
            If (allowedLength > 0) Then
                returnvalue = nameOnly.Substring(0, allowedLength).Trim + ext
            Else
                ' Reached only when the extension alone is 254 characters or longer.
                returnvalue = returnvalue.Substring(0, 254).Trim
            End If
        End If
        Dim filePath As String = Path.Combine(location, returnvalue)

        ' Can't do any of the path checking for zipped contents as the zip destination doesn't yet exist on the disk at this point.
        '  and I couldn't find any indication so far that there's any path length restriction on zips themselves.
        If IsZipExport Then
        ElseIf chkUseLongFilePaths.Checked Then
            ' check if already preceded by long-path prefix
            If Not filePath.StartsWith("\\?\") Then
                ' The prefix counts toward the 32,767 check below.
                filePath = "\\?\" & filePath
            End If

            ' max filepath length = 32,767 characters
            If filePath.Length > 32767 Then
                WriteLog(bolLog, "WARNING: Path exceeds the maximum long path limit of 32,767 characters: " & filePath)
                WriteException("WARNING: Path exceeds the maximum long path limit of 32,767 characters: " + filePath, Nothing, Nothing)
                Return String.Empty
            End If
        Else
            ' If path is > 260, move doc to 'Extra' folder.'
            ' check if path exceeds 260 characters
            If filePath.Length >= MaxFilePathLength Then
                Dim extrafolder As String = Path.Combine(wsrootpath, "Extra", "")
                Dim ext As String = System.IO.Path.GetExtension(returnvalue)
                ' Example: with a root of "C:\Export", extrafolder is "C:\Export\Extra" (15
                ' characters). For ".docx" this gives 259-15-5-2 = 237, and the path is 15 + 1
                ' separator + 237 + 5 = 258.
                Dim allowedLength As Integer = 259 - extrafolder.Length - ext.Length - 2 ' dont change. If path is not less than 260 then 259, with an extra 2 characters accounted for, maybe due to the accounting required for the backslash.

                'If path length becomes <= 260 this means we are moving the entire path into "\Extra" sub-folder
                If allowedLength > 0 Then
                    Dim nameOnly As String = System.IO.Path.GetFileNameWithoutExtension(returnvalue)
                    Dim truncatedName As String = nameOnly.Substring(0, Math.Min(nameOnly.Length, allowedLength)).Trim()
                    filePath = Path.Combine(wsrootpath, "Extra", truncatedName & ext)

                    ' Create directory if it doesn't exist
                    If Not IsMetadataOnlyExport Then
                        If Not Directory.Exists(Path.Combine(wsrootpath, "Extra")) Then
                            Directory.CreateDirectory(Path.Combine(wsrootpath, "Extra"))
                        End If
                    End If

                    'Check if doc has duplicate name in \Extra sub-folder. Variable i maps the appropriate keys for ascending respective duplicate file. e.g. abc_1.docx
                    Dim directoryName As String = Path.GetDirectoryName(filePath)
                    Dim i As Integer = 1
                    While File.Exists(filePath)
                        Dim suffix As String = "_" + i.ToString()
                        ' Example: for "_1" with the same root, 259-15-5-2-1 = 236, giving a
                        ' 259-character path. Each longer suffix takes characters from
                        ' truncatedName.
                        Dim suffixLength As Integer = 259 - extrafolder.Length - ext.Length - suffix.Length - 1
                        If suffixLength > 0 Then
                            Dim suffixName As String = truncatedName.Substring(0, Math.Min(truncatedName.Length, suffixLength)).Trim() + suffix + ext
                            filePath = Path.Combine(directoryName, suffixName)
                        Else
                            WriteLog(bolLog, "WARNING: Path exceeds MAX_PATH limit and could not be resolved: " & filePath)
                            WriteException("WARNING: Path exceeds MAX_PATH limit and could not be resolved: " + filePath, Nothing, Nothing)
                            Return String.Empty
                        End If
                        i += 1
                    End While

                Else
                    ' Extremely long input string and/or wsrootpath scenario - this should never happen  
                    WriteLog(bolLog, "WARNING: Path exceeds MAX_PATH limit and could not be resolved: " & filePath)
                    WriteException("WARNING: Path exceeds MAX_PATH limit and could not be resolved: " + filePath, Nothing, Nothing)
                    Return String.Empty
                End If
            End If
        End If

        ' Patterns containing {document_number} or {version} get no numeric suffix. An existing
        ' file of that name is returned unchanged.
        If Not input.Contains("{document_number}") AndAlso Not input.Contains("{version}") Then
            Dim ext As String = System.IO.Path.GetExtension(filePath)
            Dim nameOnly As String = System.IO.Path.GetFileNameWithoutExtension(filePath)
            Dim directoryName As String = Path.GetDirectoryName(filePath)

            'Append "_1", "_2" etc until the file doesn't exist
            Dim i As Integer = 1
            While File.Exists(filePath)

                Dim suffix As String = "_" + i.ToString()
                ' Uses the same 254-character name cap as above. Math.Max keeps Substring from
                ' receiving a negative length.
                Dim maxBaseNameLength As Integer = 254 - ext.Length - suffix.Length
                Dim newNameOnly As String = If(nameOnly.Length > maxBaseNameLength, nameOnly.Substring(0, Math.Max(0, maxBaseNameLength)).Trim(), nameOnly)

                Dim newName As String = newNameOnly + suffix + ext
                filePath = Path.Combine(directoryName, newName)

                If IsZipExport Then
                ElseIf chkUseLongFilePaths.Checked Then
                    ' In long-path mode directoryName already carries the prefix, so this check
                    ' stops it being added twice.
                    If Not filePath.StartsWith("\\?\") Then
                        filePath = "\\?\" & filePath
                    End If

                    ' max filepath length = 32,767 characters
                    If filePath.Length > 32767 Then
                        WriteLog(bolLog, "WARNING: Path exceeds the maximum long path limit of 32,767 characters: " & filePath)
                        WriteException("WARNING: Path exceeds the maximum long path limit of 32,767 characters: " + filePath, Nothing, Nothing)
                        Return String.Empty
                    End If
                Else
                    ' check if path exceeds 260 characters
                    If filePath.Length >= MaxFilePathLength Then
                        Dim extrafolder As String = newNameOnly + suffix + ext
                        ' Here the Extra folder is not created and the name is not shortened; the
                        ' path is only rejected if it is still too long.
                        filePath = Path.Combine(wsrootpath, "Extra", extrafolder)

                        ' if moving to Extra folder still exceeds 260 characters, log error and do not export
                        If filePath.Length >= MaxFilePathLength Then
                            WriteLog(bolLog, "WARNING: Path exceeds the Windows MAX_PATH limit of 260 characters even after moving to Extra folder: " & filePath)
                            WriteException("WARNING: Path exceeds the Windows MAX_PATH limit of 260 characters even after moving to Extra folder: " & filePath, Nothing, Nothing)
                            Return String.Empty
                        End If
                    End If
                End If
                i += 1
            End While
        End If

        Return filePath
    End Function

#End Region

End Class
