' Exports a record's NRL attachments: each .nrl attachment is downloaded as text, a database ID
' and a document ID are read from it, the referenced document is fetched over the REST API, and
' ExportDoc writes it into a per-record "nrls" subfolder. Also sanitises file names, appends
' timestamped log lines under AppData, and keeps an ordered list of metadata export fields that
' can be added, removed, drag-reordered and saved to the current-user registry with the CSV
' options. The search-export menu checks the target folder, resets run state, may open a zip
' archive and calls ExportFromHere, and always closes the archive and re-enables commands. Option
' Compare Text makes the = and <> string tests here case-insensitive.
Option Compare Text

Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Lists the record's attachments and exports only those whose name ends in ".nrl" and whose
    ''' target GetNRLDoc can resolve; the same bolAppend and bolSuccess variables are passed to
    ''' ExportDoc for every attachment.
    ''' </summary>
    Private Sub ExportNRLs(document As Object, location As String)

        Dim nrlDocument As Object, data As Object

        Dim tempPath As String = System.IO.Path.GetTempPath()
        Dim tempdest As String
        Dim bolAppend As Boolean = False
        Dim bolSuccess As Boolean = True
        Dim item As ListViewItem
        Dim dbid As String
        Try
            If document.containskey("name") Then
                dbid = document("name")
            Else
                dbid = ""
            End If
            ' Gives the subfolder its name, e.g. document_number 1234 and version 2 give
            ' location\nrls (1234v2).
            location = location + ("\nrls (" & document("document_number") & "v" & document("version") & ")")
            Dim uri As String = "/libraries/" + document("database") + "/email/" & document("id")
            data = RestCall(uri, "GET", bolAborted, "", 1, False, "ExportNRLs")
            ' The REST response wraps its payload in a "data" object, and that object holds the
            ' attachments array.
            data = data("data")
            Dim attachments As Object = data("attachments")
            For Each attachment As Object In attachments
                If attachment.containskey("name") Then
                    ' String.EndsWith is a method call, so it stays case-sensitive under Option
                    ' Compare Text, and an attachment named "X.NRL" is not matched.
                    If attachment("name").Endswith(".nrl") Then
                        nrlDocument = GetNRLDoc(document, attachment)
                        If nrlDocument IsNot Nothing Then
                            WriteLog(bolLog, "Exporting NRL for " & nrlDocument("data")("document_number") & "." & nrlDocument("data")("version") & " " & nrlDocument("data")("name"))
                            item = lvProgress.Items.Add("Exporting NRL for " & nrlDocument("data")("document_number") & "." & nrlDocument("data")("version") & " " & nrlDocument("data")("name"))
                            item.ForeColor = Color.LightBlue
                            item.EnsureVisible()
                            ' The "\\?\" prefix lets Windows create folders past the normal path
                            ' length limit. The folder is created only once an NRL resolves, so a
                            ' record with no resolvable NRL leaves no empty folder.
                            If chkUseLongFilePaths.Checked Then
                                If Not Directory.Exists("\\?\" & location) Then
                                    System.IO.Directory.CreateDirectory("\\?\" & location)
                                End If
                            Else
                                If Not Directory.Exists(location) Then
                                    System.IO.Directory.CreateDirectory(location)
                                End If
                            End If
                            ' CheckName is applied only to the file name, so characters Windows
                            ' forbids never reach the path built from location.
                            tempdest = Path.Combine(location, CheckName(CStr(nrlDocument("data")("name") + "." + nrlDocument("data")("extension"))))
                            ExportDoc(nrlDocument("data"), location, bolAppend, bolSuccess, tempdest, "")
                        End If
                    End If
                End If
                ' Lets the progress list repaint and lets clicks such as Stop be handled between
                ' attachments.
                Application.DoEvents()
            Next
        Catch ex As Exception
            Dim errline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ExportNRLs: Line number " & errline & " : " & ex.Message)
            WriteException("ERROR: in ExportNRLs: Line number " & errline & " : " & ex.Message, Nothing, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the full REST response for the document the NRL points to, or Nothing when either ID
    ''' is missing from the attachment text. Network errors are not caught here and go to
    ''' ExportNRLs' handler.
    ''' </summary>
    Private Function GetNRLDoc(document As Object, attachment As Object) As Object
        Dim functionReturnValue As Object = Nothing
        Dim bolSuccess As Boolean = False
        Dim Thedata As Object
        Dim fullresponse As String
        Dim dbid As String
        Dim docid As String

        Dim uri As String = "/libraries/" + document("database") + "/email/" & document("id") & "/attachments/" + attachment("id") + "/download"

        ' The token is refreshed before the header is set, so a long export does not send an
        ' expired X-Auth-Token.
        RefreshToken()
        Dim request As HttpWebRequest = WebRequest.CreateHttp(customerendpoint & uri)
        ' txtTimeout is in seconds. CInt throws if the box is not numeric, and the read/write
        ' timeout matches the connect timeout.
        request.Timeout = CInt(txtTimeout.Text) * 1000
        request.ReadWriteTimeout = request.Timeout
        request.Method = "GET"
        request.Accept = "application/json"
        request.Headers.Item("X-Auth-Token") = x_auth_token
        If chkDebug.Checked Then
            WriteLog(True, "DEBUG: Endpoint=" & customerendpoint & uri)
        End If
        ' The raw body is read as text, not parsed as JSON, because only the two ID patterns are
        ' wanted from it.
        Using response As HttpWebResponse = request.GetResponse
            TrafficOptimisation(response)
            Using sr As New StreamReader(response.GetResponseStream)
                fullresponse = sr.ReadToEnd
            End Using
        End Using

        ' Use a regular expression to find the database ID between "!database:" and the next ":"
        Dim match = Regex.Match(fullresponse, "!database:([^:]+)")
        ' "[^:]+" stops at the next colon, e.g. "!database:DB1:!document:1234,2:" gives dbid "DB1"
        ' and docid "1234,2".
        If match.Success Then
            dbid = match.Groups(1).Value ' Extract the matched database ID
        Else
            dbid = ""
        End If

        match = Regex.Match(fullresponse, "!document:([^:]+)")
        If match.Success Then
            docid = match.Groups(1).Value
        Else
            docid = ""
        End If

        If dbid <> "" And docid <> "" Then
            ' Builds the REST document ID from the traced example: "DB1!1234.2". The comma between
            ' number and version becomes a dot.
            docid = dbid & "!" & docid.Replace(",", ".")
            bolSuccess = False
            ' The whole response is returned, not its "data" member, which is why ExportNRLs reads
            ' nrlDocument("data").
            Thedata = RestCall("/libraries/" & dbid & "/documents/" & docid, "GET", bolSuccess, "", 1, False, "GetNRLDoc")
            functionReturnValue = Thedata
        End If
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Turns a display name into a usable Windows file name. For example, the name 'Report: Q1/Q2
    ''' "final"?.' becomes "Report- Q1-Q2 'final'". If an exception occurs, the text converted so
    ''' far is returned.
    ''' </summary>
    Private Function CheckName(ByRef s As String) As String
        Dim strVal As String
        Dim orgext As String
        Dim orgname As String
        Dim result As New StringBuilder
        Dim i As Integer
        Try
            strVal = ""
            For Each c As Char In s
                ' Separators become "-", wildcards and tabs become spaces, double quotes become
                ' single quotes, and angle brackets become square brackets.
                Select Case c
                    Case "/"
                        strVal = strVal + "-"
                    Case ":"
                        strVal = strVal + "-"
                    Case "\"
                        strVal = strVal + "-"
                    Case "|"
                        strVal = strVal + "-"
                    Case "*"
                        strVal = strVal + " "
                    Case "?"
                        strVal = strVal + " "
                    Case Chr(34)
                        strVal = strVal + "'"
                    Case "<"
                        strVal = strVal + "["
                    Case ">"
                        strVal = strVal + "]"
                    Case Chr(9)
                        strVal = strVal + " "
                    Case Else
                        strVal = strVal + c
                End Select
            Next
            strVal = strVal.Trim()
            ' A lone LF is dropped and a CR becomes a space, so a CRLF pair turns into one space.
            strVal = strVal.Replace(ChrW(10), "")
            strVal = strVal.Replace(ChrW(13), " ")
            strVal = strVal.Replace(Chr(9), " ")
            ' Every trailing dot is removed one at a time, because Windows silently drops trailing
            ' dots from file names.
            While strVal.EndsWith(".")
                strVal = strVal.Substring(0, strVal.Length - 1)
            End While
            'Now check the extension
            orgext = Path.GetExtension(strVal)
            ' Removes spaces left before the extension, e.g. "Memo .docx" becomes "Memo.docx".
            ' This also trims a name that had its trailing dot stripped.
            orgname = Path.GetFileNameWithoutExtension(strVal).TrimEnd()
            strVal = orgname + orgext
        Catch ex As Exception
            Dim errline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in CheckName: Line number " & errline & " : " & ex.Message)
            WriteException("ERROR: in CheckName: Line number " & errline & " : " & ex.Message, Nothing, Nothing)
        End Try
        Return strVal
    End Function
    ''' <summary>
    ''' Does nothing unless verbose is True. The folder is created on each call, which is harmless
    ''' when it already exists. Every failure is swallowed, so logging can never stop an export.
    ''' </summary>
    Public Sub WriteLog(ByRef verbose As Boolean, ByRef strVal As String)
        If verbose Then
            Try
                ' Specify the full path for the directory
                Dim strPath As String = Environ("Appdata") & "\MisaTor"

                ' Create the directory if it does not exist
                Directory.CreateDirectory(strPath)

                ' Define the full path for the log file using Path.Combine
                Dim logFilePath As String = Path.Combine(strPath, "MisaTorLog.txt")

                ' Open the file using StreamWriter and write the log entry
                Using w As StreamWriter = File.AppendText(logFilePath)
                    ' Now() is formatted with the current culture, so timestamp layout follows the
                    ' machine's regional settings.
                    w.WriteLine(Now() & "  " & strVal)
                End Using
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Writes unconditionally to a separate exception file in the same AppData folder, ignoring all
    ''' failures like WriteLog.
    ''' </summary>
    Public Sub WriteExceptionLog(ByRef strVal As String)

        Try
            ' Specify the full path for the directory
            Dim strPath As String = Environ("Appdata") & "\MisaTor"

            ' Create the directory if it does not exist
            Directory.CreateDirectory(strPath)

            ' Define the full path for the log file using Path.Combine
            Dim strFile As String = Path.Combine(strPath, "MisaTorExceptionLog.txt")

            ' Open the file using StreamWriter and write the log entry
            Using w As StreamWriter = File.AppendText(strFile)
                w.WriteLine(Now() & "  " & strVal)
            End Using
        Catch ex As Exception

        End Try

    End Sub

    Private Sub rbTrusted_CheckedChanged(sender As Object, e As EventArgs)

        LoginOptions()

    End Sub
    ''' <summary>
    ''' OAuth disables the user ID and password boxes and clears them. Switching back re-enables
    ''' them but leaves them empty.
    ''' </summary>
    Private Sub LoginOptions()

        Try
            If rbOAuth.Checked Then
                txtiManageUserID.Enabled = False
                txtiManageUserID.Text = ""
                txtiManagePassword.Text = ""
                txtiManagePassword.Enabled = False
            Else
                txtiManageUserID.Enabled = True
                txtiManagePassword.Enabled = True
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Any check-state change, including a button being unchecked, re-applies the credential box
    ''' state.
    ''' </summary>
    Private Sub rbiManage_CheckedChanged(sender As Object, e As EventArgs) Handles rbiManage.CheckedChanged
        LoginOptions()
    End Sub


    ''' <summary>
    ''' Copies each selected available field, with its second column, to the export list. A field
    ''' already in the list is added again.
    ''' </summary>
    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        'Add selected metadata field to export
        Dim itmX As ListViewItem, itmF As ListViewItem

        Try
            For Each itmX In lvAvailable.Items
                If itmX.Selected Then
                    itmF = lvmSelected.Items.Add(itmX.Text)
                    itmF.SubItems.Add(itmX.SubItems.Item(1).Text)
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub

    Private Sub PictureBox2_Click(sender As Object, e As EventArgs) Handles PictureBox2.Click
        'Remove selected metadata field from export
        Dim i As Int16
        Dim itmX As ListViewItem
        Try
            ' Walks backwards so that RemoveAt does not shift the indexes of items not yet
            ' visited.
            For i = lvmSelected.Items.Count - 1 To 0 Step -1
                itmX = lvmSelected.Items(i)
                If itmX.Selected Then
                    lvmSelected.Items.RemoveAt(i)
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub
    Private Sub lvmSelected_MouseDown(sender As Object, e As MouseEventArgs) Handles lvmSelected.MouseDown
        Try
            ' Records the item under the pointer, or Nothing on blank space, so a drag can only
            ' start from a real item.
            _itemDnD = lvmSelected.GetItemAt(e.X, e.Y)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub lvmSelected_MouseMove(sender As Object, e As MouseEventArgs) Handles lvmSelected.MouseMove
        Dim overItem As ListViewItem
        Dim Inx As Int32

        Try
            If (_itemDnD IsNot Nothing) Then
                Cursor = Cursors.HSplit
                ' Clamps Y to just above the last item's bottom, so dragging below the list still
                ' points at the last item. An empty list throws here and the error is swallowed.
                Inx = Math.Min(e.Y,
                               lvmSelected.Items(lvmSelected.Items.Count - 1).
                               GetBounds(ItemBoundsPortion.Entire).Bottom - 1)
                overItem = lvmSelected.GetItemAt(0, Inx)
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub lvmSelected_MouseUp(sender As Object, e As MouseEventArgs) Handles lvmSelected.MouseUp
        Dim overItem As ListViewItem
        Dim Inx As Int32
        Dim rct As Rectangle
        Dim isBefore As Boolean

        Try
            If (_itemDnD IsNot Nothing) Then
                Try
                    Inx = Math.Min(e.Y,
                                   lvmSelected.Items(lvmSelected.Items.Count - 1).
                                   GetBounds(ItemBoundsPortion.Entire).Bottom - 1)
                    overItem = lvmSelected.GetItemAt(0, Inx)
                    rct = overItem.GetBounds(ItemBoundsPortion.Entire)

                    ' The upper half of the target means "insert before". For an item with Top 40
                    ' and Height 20, Y 45 is before and Y 55 is after.
                    If e.Y < rct.Top + rct.Height / 2 Then 'dropped on top
                        isBefore = True
                    Else 'dropped on bottom
                        isBefore = False
                    End If
                    If _itemDnD.Index <> overItem.Index Then
                        If (isBefore) Then
                            ' overItem.Index is read after the Remove, so the insert uses the
                            ' shifted index. For example, dragging A onto C's lower half in A,B,C
                            ' gives B,C then B,C,A.
                            lvmSelected.Items.Remove(_itemDnD)
                            lvmSelected.Items.Insert(overItem.Index,
                                                     _itemDnD)
                        Else
                            lvmSelected.Items.Remove(_itemDnD)
                            lvmSelected.Items.Insert(overItem.Index + 1,
                                                     _itemDnD)
                        End If
                    End If

                Catch ex As Exception

                End Try
                ' Clears the drag even when the move failed, so the next mouse-up does not move a
                ' stale item.
                _itemDnD = Nothing
                Cursor = Cursors.Default
            End If
        Catch ex As Exception

        End Try
    End Sub

    ' Metadata

    Private _metadataSettingsSaved As Boolean

    ''' <summary>
    ''' Stores the export list as "Name^Column" pairs joined by commas, e.g.
    ''' "Author^author,Title^name", along with the delimiter and three Y/N flags.
    ''' _metadataSettingsSaved becomes True only after every value is written.
    ''' </summary>
    Private Sub SaveMetadataSettings()
        Dim strVal As String
        Dim itmX As ListViewItem
        Dim i As Int16
        Dim rkReg As Microsoft.Win32.RegistryKey = Nothing

        strVal = ""
        _metadataSettingsSaved = False
        Try
            ' If SOFTWARE_REG_ENTRY does not exist, OpenSubKey returns Nothing and the first
            ' SetValue throws. The error is logged and the flag stays False.
            rkReg = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
            If cboDelimiter.Text = "" Then
                MsgBox("Please select a field delimiter")
                ' Exiting here still runs Finally, which closes the key. The flag stays False, so
                ' no success message is shown.
                Exit Sub
            End If
            For i = 0 To lvmSelected.Items.Count - 1
                itmX = lvmSelected.Items(i)
                ' Field names and columns must not contain "," or "^", because
                ' LoadMetadataSettings splits on exactly those characters.
                If strVal = "" Then
                    strVal = itmX.Text & "^" & itmX.SubItems.Item(1).Text
                Else
                    strVal = strVal & "," & itmX.Text & "^" & itmX.SubItems.Item(1).Text
                End If
            Next
            rkReg.SetValue("Metadata", strVal)
            rkReg.SetValue("Delimiter", cboDelimiter.Text)
            If chkQuotes.Checked Then
                rkReg.SetValue("Quotes", "Y")
            Else
                rkReg.SetValue("Quotes", "N")
            End If
            If chkHeader.Checked Then
                rkReg.SetValue("Header", "Y")
            Else
                rkReg.SetValue("Header", "N")
            End If
            If chkMetadata.Checked Then
                rkReg.SetValue("ExportMetadata", "Y")
            Else
                rkReg.SetValue("ExportMetadata", "N")
            End If

            rkReg.Close()
            _metadataSettingsSaved = True
        Catch ex As Exception
            Dim errline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in SaveMetadataSettings: Line number " & errline & " : " & ex.Message)
            WriteExceptionLog("ERROR: in SaveMetadataSettings: Line number " & errline & " : " & ex.Message)
        Finally
            If rkReg IsNot Nothing Then
                rkReg.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the export list and CSV options from the registry, using "," and "N" when a value
    ''' is absent. The list is cleared first, so it reflects only the saved data.
    ''' </summary>
    Private Sub LoadMetadataSettings()

        Dim strVal As String
        Dim arrFields As String()
        Dim arrFields2 As String()
        Dim itmX As ListViewItem
        Dim i As Int16
        Dim rkReg As Microsoft.Win32.RegistryKey
        Dim verbose As Boolean, greeting As String

        Try
            If chkDebug.Checked Then
                verbose = True
                greeting = "DEBUG: " & "Start LoadMetadataSettings"
                WriteLog(verbose, greeting)
            End If

            lvmSelected.Items.Clear()
            rkReg = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)
            strVal = rkReg.GetValue("Metadata", "")
            If strVal <> "" Then
                arrFields = strVal.Split(",")
                For i = 0 To UBound(arrFields)
                    arrFields2 = arrFields(i).Split("^")
                    itmX = lvmSelected.Items.Add(arrFields2(0))
                    ' An entry without "^" throws here, and the exception skips the delimiter and
                    ' checkbox values that follow.
                    itmX.SubItems.Add(arrFields2(1))
                Next
            End If
            cboDelimiter.Text = rkReg.GetValue("Delimiter", ",")
            cboDelimiterImport.Text = rkReg.GetValue("DelimiterImport", ",")
            strVal = rkReg.GetValue("Quotes", "N")
            ' Under Option Compare Text a stored "y" also counts as Y.
            If strVal = "Y" Then
                chkQuotes.Checked = True
            Else
                chkQuotes.Checked = False
            End If
            strVal = rkReg.GetValue("Header", "N")
            If strVal = "Y" Then
                chkHeader.Checked = True
            Else
                chkHeader.Checked = False
            End If
            strVal = rkReg.GetValue("ExportMetadata", "N")
            If strVal = "Y" Then
                chkMetadata.Checked = True
            Else
                chkMetadata.Checked = False
            End If
            itmX = Nothing
            rkReg.Close()
        Catch ex As Exception
            Dim errline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in LoadMetadataSettings: Line number " & errline & " : " & ex.Message)
            WriteExceptionLog("ERROR: in LoadMetadataSettings: Line number " & errline & " : " & ex.Message)
        End Try
    End Sub

    Private Sub btnSaveMetadata_Click(sender As Object, e As EventArgs) Handles btnSaveMetadata.Click
        SaveMetadataSettings()
        ' The flag stops the confirmation when validation or the registry write failed.
        If _metadataSettingsSaved Then
            MessageBox.Show("Metadata settings saved")
        End If
    End Sub
    ''' <summary>
    ''' Commands are disabled first, so each early exit must re-enable them itself. After the Try
    ''' begins, Finally does this and also closes any zip archive.
    ''' </summary>
    Private Sub tsmSearchExport_Click(sender As Object, e As EventArgs) Handles tsmSearchExport.Click
        Dim node As TreeNode = Nothing, sourceFolder As TreeNode = Nothing
        Dim zipPath As String, greeting As String

        EnableCommands(False)
        bolJustSize = False
        If txtExportTo.Text = "" Then
            MessageBox.Show("Please select an export location first")
            EnableCommands(True)
            Exit Sub
        End If
        If Directory.Exists(txtExportTo.Text) = False Then
            MessageBox.Show("Export directory does not exist")
            EnableCommands(True)
            Exit Sub
        End If
        ' sender is the menu item. Its owner's SourceControl is the tree the context menu opened
        ' on, and that tree's selected node is the export source.
        If sender.owner.sourcecontrol.SelectedNode IsNot Nothing Then
            sourceFolder = sender.owner.sourcecontrol.SelectedNode
        End If
        If sourceFolder Is Nothing Then
            EnableCommands(True)
            Exit Sub
        End If
        Try
            ResetExceptions()
            SaveSettings()
            exportedfolders.Clear()
            lvProgress.Items.Clear()
            TabControl1.SelectedTab = tabProgress
            If bolLicensedExport = True Or bolLicensedExportPro = True Then
                ' The batch size becomes the document limit only when one of the export licences
                ' is active.
                doclimitexport = txtBatchSize.Text
            End If
            bolProcessing = True
            btnStopExport.Visible = True
            If chkExportToZip.Checked AndAlso Not IsMetadataOnlyExport Then
                ' The archive is named export_yyyyMMdd_HHmmss.zip in the export folder. A
                ' metadata-only export writes no zip.
                zipPath = Path.Combine(txtExportTo.Text, "export_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".zip")
                OpenZipArchive(zipPath)
                WriteLog(bolLog, "ZIP export started: " & zipPath)
            End If
            ExportFromHere(sender)
        Catch ex As Exception
            Dim errline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in tsmSearchExport_Click: Line number " & errline & " : " & ex.Message)
            Dim itm As ListViewItem = lvProgress.Items.Add("ERROR: " & ex.Message)
            itm.ForeColor = Color.Red
            itm.EnsureVisible()
            WriteException("ERROR: in tsmSearchExport_Click: Line number " & errline & " : " & ex.Message, Nothing, Nothing)
        Finally
            bolProcessing = False
            CloseZipArchive()
            EnableCommands(True)
        End Try
    End Sub

    Private Sub tslSearchMark_Click(sender As Object, e As EventArgs) Handles tslSearchMark.Click
        AddSearchWSToMarked()
    End Sub

End Class
