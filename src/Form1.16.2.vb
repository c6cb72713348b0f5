' Builds the full output path for one exported document, or for one of its attachments, from a
' name template. Each {property} token in the template is replaced with a value from the
' document's property dictionary, and the name is then cleaned by CheckName and trimmed to under
' 255 characters. The name is joined to the target folder. Unless IsZipExport is set, the path
' then gets the \\?\ prefix when long paths are enabled, or is redirected into an "Extra" folder
' under the export root when it reaches 260 characters. A numeric suffix is added while a file
' with that name already exists, and String.Empty is returned when no path fits.
Option Compare Text

Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' input is the template. doc is used late-bound through ContainsKey and its indexer. A
    ''' non-empty attachmentname switches the name, comment, extension and unknown tokens to
    ''' attachment-based text. wsrootpath is the root under which the "Extra" folder is created.
    ''' </summary>
    Private Function GetExportFilename(ByVal input As String, doc As Object, ByRef location As String, wsrootpath As String, Optional attachmentname As String = "") As String

        Dim newname As String = input
        ' Matches are taken from the original input while replacements go into newname, so a
        ' substituted value that contains braces is not expanded again.
        Dim pattern As String = "\{[^}]+\}"
        Dim matches As MatchCollection = Regex.Matches(input, pattern)
        ' Set by a comment token or an unknown token in attachment mode and read by the extension
        ' branch. Because tokens run left to right, that token must come before {extension}. For
        ' "{comment}.{extension}" with attachment "scan.pdf", the name becomes "Attch scan" then
        ' "Attch scan..pdf", which collapses to "Attch scan.pdf".
        Dim bolAttchCommentForName As Boolean = False
        Dim fullpathname As String

        ' A missing or relative root falls back to the export folder typed on the form.
        If String.IsNullOrEmpty(wsrootpath) OrElse Not Path.IsPathRooted(wsrootpath) Then
            wsrootpath = txtExportTo.Text
        End If
        For Each tokenMatch As Match In matches
            ' If a substitution throws, for example an unparsable date, the warning is logged and
            ' that token's text stays in the name unreplaced.
            Try
                Dim Prop As String = tokenMatch.Value.Replace("{", "").Replace("}", "")
                If doc.ContainsKey(Prop) Then
                    ' Option Compare Text makes this Select Case match without regard to case.
                    Select Case Prop
                        Case "create_date", "edit_date", "file_create_date", "file_edit_date", "custom21", "custom22", "custom23", "custom24"
                            Dim dateValue As String = doc(Prop)
                            ' RoundtripKind keeps a trailing Z or offset, so those values convert
                            ' correctly. A value with no zone is Unspecified, and ToLocalTime
                            ' treats that as UTC.
                            Dim parsedDate = DateTime.Parse(dateValue, Nothing, System.Globalization.DateTimeStyles.RoundtripKind)
                            Dim localDate = parsedDate.ToLocalTime()

                            'Customer Specific
                            Dim exportFilenameDateFormat As String = txtExportFilenameDateFormat.Text
                            ' An empty format box falls back to the current culture's short date
                            ' pattern.
                            If exportFilenameDateFormat = "" Then
                                exportFilenameDateFormat = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
                            End If
                            Dim formattedDate = localDate.ToString(exportFilenameDateFormat)
                            newname = newname.Replace(tokenMatch.Value, formattedDate)
                        Case "name"
                            ' In attachment mode the name token becomes "Attch " plus the whole
                            ' attachment file name, extension included.
                            If attachmentname = "" Then
                                newname = newname.Replace(tokenMatch.Value, doc(Prop))
                            Else
                                newname = newname.Replace(tokenMatch.Value, String.Format("Attch {0}", attachmentname))
                            End If
                        Case "extension"
                            If attachmentname = "" Then
                                newname = newname.Replace(tokenMatch.Value, doc(Prop))
                            Else
                                If bolAttchCommentForName = True Then
                                    Dim ext As String = Path.GetExtension(attachmentname)
                                    newname = newname.Replace(tokenMatch.Value, ext)
                                Else
                                    newname = newname.Replace(tokenMatch.Value, "")
                                End If
                                ' Collapses the doubled dot left when a template dot sits next to
                                ' an extension value that starts with its own dot.
                                newname = newname.Replace("..", ".")
                            End If
                        Case "comment"
                            If attachmentname = "" Then
                                newname = newname.Replace(tokenMatch.Value, doc(Prop))
                            Else
                                Dim attachmentBase As String = Path.GetFileNameWithoutExtension(attachmentname)
                                newname = newname.Replace(tokenMatch.Value, String.Format("Attch {0}", attachmentBase))
                                bolAttchCommentForName = True
                            End If
                        Case Else
                            newname = newname.Replace(tokenMatch.Value, doc(Prop))
                    End Select
                Else
                    ' Tokens the document lacks become empty for a document. For an attachment
                    ' they become the attachment base name and also enable the extension token.
                    If attachmentname = "" Then
                        newname = newname.Replace(tokenMatch.Value, "")
                    Else
                        Dim attachmentBase As String = Path.GetFileNameWithoutExtension(attachmentname)
                        newname = newname.Replace(tokenMatch.Value, String.Format("Attch {0}", attachmentBase))
                        bolAttchCommentForName = True
                    End If
                End If
            Catch ex As Exception
                WriteLog(bolLog, $"WARNING: ProcessExportFilenameFormat field substitution failed for '{tokenMatch.Value}': {ex.Message}")
            End Try
        Next
        ' CheckName runs on the file name only, before the folder is joined.
        newname = CheckName(newname)

        ' A 300-character name ending in ".pdf" keeps its first 250 base characters plus ".pdf",
        ' 254 in all. If the extension alone is 254 characters or more, the whole name is cut at
        ' 254.
        If newname.Length >= 255 Then
            ' Customer stated it did not want length changed, but if the file name is too long, truncate the name but not the extension if present
            Dim ext As String = IO.Path.GetExtension(newname)
            'if ext is blank, chop it, otherwise chop before extension
            Dim nameWithoutExt As String = IO.Path.GetFileNameWithoutExtension(newname)
            Dim maxNameLength As Integer = 254 - ext.Length

            If maxNameLength > 0 Then
                newname = nameWithoutExt.Substring(0, maxNameLength).Trim() & ext

            Else
                newname = newname.Substring(0, 254).Trim()
            End If

        End If
        ' location is used as given here, and only the final path is checked against the limits.
        fullpathname = System.IO.Path.Combine(location, newname)
        Const MAX_PATH As Integer = 260 'Windows MAX_PATH limit (including directory length)
        'We are bypassing this on export and zip export since the zip path does not like fullpath and 
        'causes the entire path to be seen as the filename.
        If IsZipExport = True Then

        ElseIf chkUseLongFilePaths.Checked Then
            'Use long file path logic - prepend \\?\ if not already present
            If Not fullpathname.StartsWith("\\?\") Then
                fullpathname = "\\?\" & fullpathname
            End If

            'Additional check for extremely long paths (beyond 32,767 characters)
            If fullpathname.Length > 32767 Then
                WriteLog(bolLog, "WARNING: Path exceeds the maximum long path limit of 32,767 characters: " & fullpathname)
                WriteException("WARNING: Path exceeds the maximum long path limit of 32,767 characters: " & fullpathname, Nothing, Color.Empty)
                Return String.Empty
            End If
        Else
            'Legacy logic - ensure path length is below MAX_PATH (260)
            If fullpathname.Length >= MAX_PATH Then
                Dim extraFolderPath As String = System.IO.Path.Combine(wsrootpath, "Extra", "")
                Dim extension As String = System.IO.Path.GetExtension(newname)
                ' With an Extra path of 16 characters and ".pdf", the base name may use
                ' 260-1-16-4-2 = 237 characters, leaving room for a two-character "_n" suffix.
                Dim maxNameLength As Integer = MAX_PATH - 1 - extraFolderPath.Length - extension.Length - 2 ' -2 for buffer for possible Duplicates counter
                If maxNameLength > 0 Then
                    Dim nameWithoutExt As String = System.IO.Path.GetFileNameWithoutExtension(newname)
                    Dim truncatedName As String = nameWithoutExt.Substring(0, Math.Min(nameWithoutExt.Length, maxNameLength)).Trim()
                    fullpathname = System.IO.Path.Combine(wsrootpath, "Extra", truncatedName & extension)

                    If Not Directory.Exists(Path.Combine(wsrootpath, "Extra")) Then
                        Directory.CreateDirectory(Path.Combine(wsrootpath, "Extra"))
                    End If
                    Dim dirname As String = System.IO.Path.GetDirectoryName(fullpathname)
                    Dim counter As Integer = 1
                    ' Collisions inside Extra are resolved here by shortening the truncated base
                    ' so that "_n" plus the extension still fits. With "_1" and the numbers above,
                    ' that leaves 260-1-16-4-2-1 = 237.
                    While System.IO.File.Exists(fullpathname)
                        Dim counterString As String = "_" & counter.ToString()
                        Dim maxCounterLength As Integer = MAX_PATH - 1 - extraFolderPath.Length - extension.Length - counterString.Length - 1
                        If maxCounterLength > 0 Then
                            Dim dupnameWithoutExt As String = truncatedName.Substring(0, Math.Min(truncatedName.Length, maxCounterLength)).Trim()
                            Dim dupfileName As String = dupnameWithoutExt & counterString & extension
                            fullpathname = System.IO.Path.Combine(dirname, dupfileName)
                        Else
                            WriteLog(bolLog, "WARNING: Path exceeds MAX_PATH limit and could not be resolved: " & fullpathname)
                            WriteException("WARNING: Path exceeds MAX_PATH limit and could not be resolved: " & fullpathname, Nothing, Color.Empty)
                            Return String.Empty
                        End If
                        counter += 1
                    End While
                Else
                    WriteLog(bolLog, "WARNING: Path exceeds MAX_PATH limit and could not be resolved: " & fullpathname)
                    WriteException("WARNING: Path exceeds MAX_PATH limit and could not be resolved: " & fullpathname, Nothing, Color.Empty)
                    Return String.Empty
                End If
            End If

        End If

        ' String.Contains is ordinal and case-sensitive, unlike the Select Case above. Templates
        ' containing either token skip numbering, so an existing file at that path is returned as
        ' is.
        If Not input.Contains("{document_number}") AndAlso
           Not input.Contains("{version}") Then
            ' The parts are taken once from the starting path, so each attempt is built from the
            ' original base ("report_1", "report_2") rather than stacking suffixes.
            Dim ext As String = System.IO.Path.GetExtension(fullpathname)
            Dim nameWithoutExt As String = System.IO.Path.GetFileNameWithoutExtension(fullpathname)
            Dim directoryName As String = System.IO.Path.GetDirectoryName(fullpathname)
            Dim counter As Integer = 1

            While System.IO.File.Exists(fullpathname)
                Dim counterString As String = "_" & counter.ToString()
                ' For ".pdf" and "_12", the base may keep 254-4-3 = 247 characters.
                Dim maxNameLength As Integer = 254 - ext.Length - counterString.Length

                Dim truncatedName As String = If(nameWithoutExt.Length > maxNameLength,
                                                 nameWithoutExt.Substring(0, Math.Max(0, maxNameLength)).Trim(),
                                                 nameWithoutExt)

                Dim duplicateFileName As String = truncatedName & counterString & ext

                'Validate the path length for the new duplicate file name
                fullpathname = System.IO.Path.Combine(directoryName, duplicateFileName)
                If Me.IsZipExport = True Then

                ElseIf chkUseLongFilePaths.Checked Then
                    'Use long file path logic - prepend \\?\ if not already present
                    If Not fullpathname.StartsWith("\\?\") Then
                        fullpathname = "\\?\" & fullpathname
                    End If

                    'Additional check for extremely long paths (beyond 32,767 characters)
                    If fullpathname.Length > 32767 Then
                        WriteLog(bolLog, "WARNING: Path exceeds the maximum long path limit of 32,767 characters: " & fullpathname)
                        WriteException("WARNING: Path exceeds the maximum long path limit of 32,767 characters: " & fullpathname, Nothing, Color.Empty)
                        Return String.Empty
                    End If


                Else
                    'Legacy logic - ensure path length is below MAX_PATH (260)

                    If fullpathname.Length >= MAX_PATH Then
                        ' Place the file in the "Extra" folder at the root of the user-selected folder
                        Dim tempFullPathname As String = truncatedName & counterString & ext
                        fullpathname = System.IO.Path.Combine(wsrootpath, "Extra", tempFullPathname)
                        ' Unlike the first stage, nothing is shortened further here, so a path
                        ' that is still too long ends the export of this item with String.Empty.
                        If fullpathname.Length >= MAX_PATH Then
                            WriteLog(bolLog, "WARNING: Path exceeds the Windows MAX_PATH limit of 260 characters even after moving to Extra folder: " & fullpathname)
                            WriteException("WARNING: Path exceeds the Windows MAX_PATH limit of 260 characters even after moving to Extra folder: " & fullpathname, Nothing, Color.Empty)
                            Return String.Empty
                        End If
                        If Not Directory.Exists(Path.Combine(wsrootpath, "Extra")) Then
                            Directory.CreateDirectory(Path.Combine(wsrootpath, "Extra"))
                        End If
                    End If
                End If

                counter += 1
            End While
        End If

        ' The path may carry the \\?\ prefix, and it points into Extra when it was redirected.
        Return fullpathname
    End Function

End Class
