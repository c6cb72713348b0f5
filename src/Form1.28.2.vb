' Option Compare Text makes every string comparison in this file ignore case, so "Folder" matches
' the "folder" case labels and the id checks in the validation functions treat "ABC" and "abc" as
' equal. These Form1 handlers cover several jobs. Tree context-menu clicks route to ImportHere,
' chosen by the selected node's image key. Typing in the class and author combo boxes runs a REST
' search that refills their lists. Two helpers check metadata values against the server. Per-user
' registry keys hold the export location, the login histories and named export lists. Closing the
' form saves the histories, logs out and waits briefly for the worker thread.
Option Compare Text

Imports System.IO
Imports Newtonsoft
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Form Actions"

    ''' <summary>
    ''' A node must already be selected, because SelectedNode is read without a check. Only a
    ''' "folder" node starts an import in "files" mode. The other listed keys exit early, and
    ''' unlisted keys match no case and do nothing.
    ''' </summary>
    Private Sub ImportFilesToolStripMenuItem_Click(sender As Object, e As EventArgs)

        ' Tag is an Object and is converted to String here implicitly. ImportHere receives this
        ' tag as the target's identifier.
        Dim strSelectNodeTag As String = tvMyMatters.SelectedNode.Tag
        Dim strSelectNodeText As String = tvMyMatters.SelectedNode.Text
        Dim strSelectNodeType As String = tvMyMatters.SelectedNode.SelectedImageKey

        Select Case strSelectNodeType
            Case "mymatters"
                Exit Sub
            Case "recentmatters"
                Exit Sub
            Case "myfavorites"
                Exit Sub
            Case "folder"
                ImportHere(strSelectNodeTag, strSelectNodeText, False, tvMyMatters.SelectedNode.SelectedImageKey, "files")
            Case "workspace"
                Exit Sub
            Case "subscriptions"
                Exit Sub
            Case "subscription"
                Exit Sub

        End Select

    End Sub

    ''' <summary>
    ''' Same routing as the tree context menu above, but it reads the node selected in the search
    ''' results tree.
    ''' </summary>
    Private Sub tsmiSearchImportFiles_Click(sender As Object, e As EventArgs) Handles tsmiSearchImportFiles.Click

        Dim strSelectNodeTag As String = tvSearch.SelectedNode.Tag
        Dim strSelectNodeText As String = tvSearch.SelectedNode.Text
        Dim strSelectNodeType As String = tvSearch.SelectedNode.SelectedImageKey

        Select Case strSelectNodeType
            Case "mymatters"
                Exit Sub
            Case "recentmatters"
                Exit Sub
            Case "myfavorites"
                Exit Sub
            Case "folder"
                ImportHere(strSelectNodeTag, strSelectNodeText, False, tvSearch.SelectedNode.SelectedImageKey, "files")
            Case "workspace"
                Exit Sub
            Case "subscriptions"
                Exit Sub
            Case "subscription"
                Exit Sub

        End Select

    End Sub

    ''' <summary>
    ''' Folders can be imported into "folder", "tab" and "workspace" nodes. Passing the node's image
    ''' key lets ImportHere know which kind of container receives them.
    ''' </summary>
    Private Sub ImportFoldersToolStripMenuItem_Click(sender As Object, e As EventArgs)


        Dim strSelectNodeTag As String = tvMyMatters.SelectedNode.Tag
        Dim strSelectNodeText As String = tvMyMatters.SelectedNode.Text
        Dim strSelectNodeType As String = tvMyMatters.SelectedNode.SelectedImageKey

        Select Case strSelectNodeType
            Case "mymatters"
                Exit Sub
            Case "recentmatters"
                Exit Sub
            Case "myfavorites"
                Exit Sub
            Case "folder", "tab"
                ImportHere(strSelectNodeTag, strSelectNodeText, False, tvMyMatters.SelectedNode.SelectedImageKey, "folders")
            Case "workspace"
                ImportHere(strSelectNodeTag, strSelectNodeText, False, tvMyMatters.SelectedNode.SelectedImageKey, "folders")
            Case "subscriptions"
                Exit Sub
            Case "subscription"
                Exit Sub

        End Select

    End Sub

    ''' <summary>
    ''' Search-tree counterpart of the folder import above, with the same node kinds accepted.
    ''' </summary>
    Private Sub tsmiSearchImportFolders_Click(sender As Object, e As EventArgs) Handles tsmiSearchImportFolders.Click


        Dim strSelectNodeTag As String = tvSearch.SelectedNode.Tag
        Dim strSelectNodeText As String = tvSearch.SelectedNode.Text
        Dim strSelectNodeType As String = tvSearch.SelectedNode.SelectedImageKey

        Select Case strSelectNodeType
            Case "mymatters"
                Exit Sub
            Case "recentmatters"
                Exit Sub
            Case "myfavorites"
                Exit Sub
            Case "folder", "tab"
                ImportHere(strSelectNodeTag, strSelectNodeText, False, tvSearch.SelectedNode.SelectedImageKey, "folders")
            Case "workspace"
                ImportHere(strSelectNodeTag, strSelectNodeText, False, tvSearch.SelectedNode.SelectedImageKey, "folders")
            Case "subscriptions"
                Exit Sub
            Case "subscription"
                Exit Sub

        End Select

    End Sub

    ''' <summary>
    ''' Each key release sends a fresh server query with the current text. The caret is then moved
    ''' to the end with no selection, so the next keystroke appends instead of replacing highlighted
    ''' text.
    ''' </summary>
    Private Sub cbDocClass_KeyUp(sender As Object, e As KeyEventArgs) Handles cbDocClass.KeyUp

        SearchDocClasses(cbDocClass.Text, cbDocClass)
        If cbDocClass.Text <> "" Then cbDocClass.Select(cbDocClass.Text.Length, 0)

    End Sub

    Private Sub cbEmailDocClass_KeyUp(sender As Object, e As KeyEventArgs) Handles cbEmailDocClass.KeyUp

        SearchDocClasses(cbEmailDocClass.Text, cbEmailDocClass)
        If cbEmailDocClass.Text <> "" Then cbEmailDocClass.Select(cbEmailDocClass.Text.Length, 0)

    End Sub

    Private Sub cbAuthor_KeyUp(sender As Object, e As KeyEventArgs) Handles cbAuthor.KeyUp

        SearchUsers(cbAuthor.Text)
        If cbAuthor.Text <> "" Then cbAuthor.Select(cbAuthor.Text.Length, 0)

    End Sub

    ''' <summary>
    ''' This builds a class search URL from customerendpoint and libraryid and sends a GET through
    ''' RestCall. It then adds the "id" of each element in the response's "data" array to the given
    ''' combo box. For example, typing "cor" requests
    ''' ".../libraries/&lt;libraryid&gt;/classes?query=cor&amp;limit=250". Errors are only logged.
    ''' </summary>
    Private Sub SearchDocClasses(ByVal s As String, ByVal cb As ComboBox)

        Dim theurl As String = ""
        Dim jsonresponse As Object
        Try
            ' At most 250 matching classes are listed. The filter text is escaped before it goes
            ' into the query string.
            theurl = customerendpoint + "/libraries/" + libraryid + "/classes?query=" + Uri.EscapeDataString(s) + "&limit=250"
            jsonresponse = RestCall(theurl, "GET", Not bolAborted, "", 1, False, "SearchDocClasses")

            ' The list is cleared before the response is checked, so a failed or empty call leaves
            ' an empty dropdown rather than stale entries.
            cb.Items.Clear()
            If Not jsonresponse Is Nothing Then
                If jsonresponse.containskey("data") Then
                    jsonresponse = jsonresponse.Item("data")
                    ' The response is late-bound, so each element is expected to expose an "id"
                    ' entry. An element without one raises an exception that the Catch below logs.
                    For Each data In jsonresponse
                        cb.Items.Add(data.Item("id"))
                    Next
                End If
            End If

        Catch ex As Exception
            Dim strLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in SearchDocClasses: Line number " & strLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in SearchDocClasses: Line number " & strLine & " : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors SearchDocClasses but queries the users endpoint and always fills cbAuthor, so it
    ''' takes no combo box parameter.
    ''' </summary>
    Private Sub SearchUsers(ByVal s As String)

        Dim theurl As String = ""
        Dim jsonresponse As Object
        Try
            theurl = customerendpoint + "/libraries/" + libraryid + "/users?query=" + Uri.EscapeDataString(s) + "&limit=250"
            jsonresponse = RestCall(theurl, "GET", Not bolAborted, "", 1, False, "SearchUsers")

            cbAuthor.Items.Clear()
            If Not jsonresponse Is Nothing Then
                If jsonresponse.containskey("data") Then
                    jsonresponse = jsonresponse.Item("data")
                    For Each data In jsonresponse
                        cbAuthor.Items.Add(data.Item("id"))
                    Next
                End If
            End If

        Catch ex As Exception
            Dim strLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in SearchUsers: Line number " & strLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in SearchUsers: Line number " & strLine & " : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' This fetches entries of the given field in library db filtered by alias=id. It returns True
    ''' only if one returned entry has an id equal to id, ignoring case. When bolTest is set, a
    ''' failed check adds a red line to lvProgress and writes a metadata warning to the log.
    ''' </summary>
    Private Function ValidateMetadata(ByVal bolTest As Boolean, ByVal field As String, ByVal id As String, ByVal db As String) As Boolean

        Dim theurl As String = ""
        ' Assigning to the function name sets the return value, so any path that never finds a
        ' match, including an exception, yields False.
        ValidateMetadata = False
        Try
            theurl = customerendpoint + "/libraries/" + db + "/" + field + "?alias=" + id
            Dim jsonresponse As Object
            jsonresponse = RestCall(theurl, "GET", Not bolAborted, "", 1, False, "ValidateMetadata")

            If Not jsonresponse Is Nothing Then
                If jsonresponse.containskey("data") Then
                    jsonresponse = jsonresponse.Item("data")
                    For Each data In jsonresponse
                        If data.item("id") = id Then
                            ValidateMetadata = True
                            Exit For
                        End If
                    Next
                End If

            End If

            ' After an exception control goes straight to the Catch, so this warning is not shown
            ' in that case even when bolTest is set.
            If ValidateMetadata = False And bolTest Then
                Dim newitem1 As ListViewItem
                newitem1 = lvProgress.Items.Add(field & " value " & id & " is invalid in database " & db)
                newitem1.ForeColor = System.Drawing.Color.Red
                WriteLog(bolLog, "METADATA WARNING: " & field & " value " & id & " is invalid in database " & db)

            End If

        Catch ex As Exception
            Dim strLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ValidateMetadata: Line number " & strLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ValidateMetadata: Line number " & strLine & " : " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' This requests one custom value directly by its id instead of filtering a list. Here "data"
    ''' is a single object, and it must carry the same id. For example, field "custom2", id "0001"
    ''' and parent "X" give ".../customs/custom2/0001?parent_alias=X". Unlike ValidateMetadata, it
    ''' writes nothing to lvProgress.
    ''' </summary>
    Private Function ValidateCustom(ByVal customfield As String, ByVal customid As String, ByVal db As String, Optional ByVal parent As String = "") As Boolean

        Dim theurl As String = ""
        ValidateCustom = False
        Try
            theurl = customerendpoint + "/libraries/" + db + "/customs/" + customfield + "/" + customid
            ' The parent alias is added only when one is given. An empty parent means the plain
            ' URL is used.
            If parent <> "" Then theurl = theurl + "?parent_alias=" + parent

            Dim jsonresponse As Object
            jsonresponse = RestCall(theurl, "GET", Not bolAborted, "", 1, False, "ValidateCustom")

            If Not jsonresponse Is Nothing Then
                If jsonresponse.containskey("data") Then
                    jsonresponse = jsonresponse.Item("data")
                    If jsonresponse.item("id") = customid Then
                        ValidateCustom = True
                    End If
                End If
            End If

        Catch ex As Exception
            Dim strLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ValidateCustom: Line number " & strLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ValidateCustom: Line number " & strLine & " : " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Refreshes the author list with whatever is typed when the list opens. Empty text sends an
    ''' empty query.
    ''' </summary>
    Private Sub cbAuthor_DropDown(sender As Object, e As EventArgs) Handles cbAuthor.DropDown

        SearchUsers(cbAuthor.Text)

    End Sub

    ''' <summary>
    ''' Stretches the single visible column of each list to the control's width. The guards avoid an
    ''' index error when a list has no columns yet.
    ''' </summary>
    Private Sub Form1_Resize(sender As Object, e As EventArgs)

        If lvProgress.Columns.Count > 0 Then lvProgress.Columns(0).Width = lvProgress.Width
        If lvMarkedForExport.Columns.Count > 0 Then lvMarkedForExport.Columns(0).Width = lvMarkedForExport.Width

    End Sub

    ''' <summary>
    ''' The dialog opens at the current export path if one is set. On OK, the path is written to the
    ''' textbox and to LastExportLocation. OpenSubKey does not create keys, so if SOFTWARE_REG_ENTRY
    ''' does not exist the choice is kept only in the textbox.
    ''' </summary>
    Private Sub btnExportLocation_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExportLocation.Click

        Try
            If txtExportTo.Text <> "" Then FolderBrowserDialog1.SelectedPath = txtExportTo.Text
            If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
                txtExportTo.Text = FolderBrowserDialog1.SelectedPath
                Dim regKey As Microsoft.Win32.RegistryKey
                regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
                If regKey IsNot Nothing Then
                    regKey.SetValue("LastExportLocation", txtExportTo.Text, Microsoft.Win32.RegistryValueKind.String)
                    regKey.Close()
                End If
            End If

        Catch ex As Exception
            Dim strLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in btnExportLocation_Click: Line number " & strLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in btnExportLocation_Click: Line number " & strLine & " : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' This enables or disables the two import menu items by node kind. Each one depends on a
    ''' permission check of the node's operations URL. Only "folder" nodes can allow file import.
    ''' Workspaces and tabs can only allow folder import, and every other kind disables both.
    ''' </summary>
    Private Sub tvSearch_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvSearch.NodeMouseDoubleClick

        Dim strTag As String = ""
        Dim theurl As String = ""

        Try
            If e.Button = MouseButtons.Right Then tvSearch.SelectedNode = e.Node

            ' The tag starts with the library id before the first "!". For example, tag "LIB1!123"
            ' gives strTag "LIB1" and the URL "/libraries/LIB1/workspaces/LIB1!123/operations",
            ' with the full tag kept in the path.
            strTag = e.Node.Tag.Split("!")(0)
            Select Case e.Node.ImageKey
                Case "workspace"
                    theurl = "/libraries/" + strTag + "/workspaces/" + e.Node.Tag + "/operations"

                    'Add files
                    ImportFilesToolStripMenuItem.Enabled = False

                    'Add folders
                    If FolderAccessAllowed(theurl, e.Node.Tag, "add_folders") Then
                        ImportFoldersToolStripMenuItem.Enabled = True
                    Else
                        ImportFoldersToolStripMenuItem.Enabled = False
                    End If

                Case "tab"
                    theurl = "/libraries/" + strTag + "/folders/" + e.Node.Tag + "/operations"

                    'Add files
                    ImportFilesToolStripMenuItem.Enabled = False

                    'Add folders
                    If FolderAccessAllowed(theurl, e.Node.Tag, "add_folders") Then
                        ImportFoldersToolStripMenuItem.Enabled = True
                    Else
                        ImportFoldersToolStripMenuItem.Enabled = False
                    End If

                Case "folder"
                    theurl = "/libraries/" + strTag + "/folders/" + e.Node.Tag + "/operations"
                    'Add files
                    If FolderAccessAllowed(theurl, e.Node.Tag, "add_content") Then
                        ImportFilesToolStripMenuItem.Enabled = True
                    Else
                        ImportFilesToolStripMenuItem.Enabled = False
                    End If

                    'Add folders
                    If FolderAccessAllowed(theurl, e.Node.Tag, "add_folders") Then
                        ImportFoldersToolStripMenuItem.Enabled = True
                    Else
                        ImportFoldersToolStripMenuItem.Enabled = False
                    End If
                Case Else
                    ImportFilesToolStripMenuItem.Enabled = False
                    ImportFoldersToolStripMenuItem.Enabled = False
            End Select

            ' This runs after the permission checks, so DisableImport has the last word over
            ' whatever the Select enabled.
            If bolDisableImport Then DisableImport()

        Catch ex As Exception
            Dim strLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in tvSearch_NodeMouseClick: Line number " & strLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in tvSearch_NodeMouseClick: Line number " & strLine & " : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Passes the currently selected node, not the clicked one, to TreeDoubleClick. Exceptions are
    ''' logged and swallowed.
    ''' </summary>
    Private Sub tvSearch_DoubleClick(sender As Object, e As EventArgs) Handles tvSearch.DoubleClick

        Try
            Dim SelectedNode As TreeNode = tvSearch.SelectedNode
            TreeDoubleClick(SelectedNode)

        Catch ex As Exception
            Dim strLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in tvSearch_DoubleClick: Line number " & strLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in tvSearch_DoubleClick: Line number " & strLine & " : " & ex.Message)
        End Try

    End Sub

#End Region

#Region "Log Out and Closing"

    Private Sub LogoutToolStripMenuItem_Click(sender As Object, e As EventArgs)

        Logout()

    End Sub

    ''' <summary>
    ''' The server URL and user ID autocomplete entries are each joined with "|" into one string, so
    ''' ["a","b"] becomes "a|b". These are stored as ServerURLHistory and UserIDHistory.
    ''' </summary>
    Private Sub Form1_Closing(sender As Object, e As CancelEventArgs)

        Dim strHist As String = ""
        Dim strHistUser As String = ""
        Dim myarray() As String
        myarray = txtServerURL.AutoCompleteCustomSource.Cast(Of String).ToArray()
        Dim s As String
        For Each s In myarray
            If strHist = "" Then
                strHist = s
            Else
                strHist = strHist & "|" & s
            End If
        Next

        Dim myarray2() As String
        myarray2 = txtiManageUserID.AutoCompleteCustomSource.Cast(Of String).ToArray()
        Dim s2 As String
        For Each s2 In myarray2
            If strHistUser = "" Then
                strHistUser = s2
            Else
                strHistUser = strHistUser & "|" & s2
            End If
        Next

        ' Registry failures are swallowed so that logout and shutdown still happen.
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
            If regKey IsNot Nothing Then
                regKey.SetValue("ServerURLHistory", strHist, Microsoft.Win32.RegistryValueKind.String)
                regKey.SetValue("UserIDHistory", strHistUser, Microsoft.Win32.RegistryValueKind.String)
            End If
        Catch ex As Exception
        End Try

        Logout()
        ' The cancel flag is set before the join so the worker can see it and stop. Join(1000)
        ' caps the wait at one second, after which closing continues whether or not the thread has
        ' ended.
        cancelCalculation = True
        If Me.calculationThread IsNot Nothing AndAlso Me.calculationThread.IsAlive Then
            Me.calculationThread.Join(1000)
        End If
        MyBase.OnFormClosing(e)


    End Sub

#End Region

#Region "CSV Generate File"


    ''' <summary>
    ''' Both filter entries show all files, and FilterIndex is 1-based, so 2 selects the second.
    ''' Cancelling leaves txtCSVFile unchanged, and any exception is ignored.
    ''' </summary>
    Private Sub btnCSVFile_Click(sender As Object, e As EventArgs) Handles btnCSVFile.Click

        Dim dlgImportCSV As New OpenFileDialog
        Try
            dlgImportCSV.Title = "Select csv file with search data"
            dlgImportCSV.Filter = "All files (*.*)|*.*|All files (*.*)|*.*"
            dlgImportCSV.FilterIndex = 2
            dlgImportCSV.RestoreDirectory = True

            If dlgImportCSV.ShowDialog() = DialogResult.OK Then
                txtCSVFile.Text = dlgImportCSV.FileName
            End If
        Catch ex As Exception

        End Try

    End Sub


#End Region

#Region "Saved Export List"

    ''' <summary>
    ''' InputBox returns an empty string on Cancel, so nothing is saved then. A list with the same
    ''' name is deleted and recreated, so saving replaces it completely. Each row becomes a value
    ''' named by its 1-based position holding "ImageKey|Text|Tag". For example, the second row
    ''' becomes value "2" = "document|Memo|LIB!42".
    ''' </summary>
    Private Sub SaveNewList()

        Dim regkey As Microsoft.Win32.RegistryKey
        Dim lvItem As ListViewItem
        Dim strListName As String = InputBox("Save Export List as : ", "", "")
        Dim x As Integer = 0

        Try
            If strListName <> "" Then
                ' This opens or creates the parent key only to make sure it exists, then closes it
                ' at once.
                regkey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export")
                If regkey Is Nothing Then regkey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\TorneFen\MisaTor\Marked for Export")
                regkey.Close()

                regkey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export\" & strListName)
                ' Close does not clear the variable, so the next test still tells whether the list
                ' key existed before it is deleted.
                If regkey IsNot Nothing Then regkey.Close()
                If regkey IsNot Nothing Then My.Computer.Registry.CurrentUser.DeleteSubKey("Software\TorneFen\MisaTor\Marked for Export\" & strListName)
                ' CreateSubKey returns a writable key, which the loop below fills.
                regkey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\TorneFen\MisaTor\Marked for Export\" & strListName)

                For Each lvItem In lvMarkedForExport.Items
                    x += 1
                    regkey.SetValue(x.ToString, lvItem.ImageKey & "|" & lvItem.Text & "|" & lvItem.Tag)
                Next

                regkey.Close()
            End If
        Catch e As Exception
            Dim strLine As String = GetErrorLine(e)
            WriteLog(bolLog, "ERROR: in SaveNewList: Line number " & strLine & " : " & e.Message)
            WriteExceptionLog("ERROR: in SaveNewList: Line number " & strLine & " : " & e.Message)
            ' Unlike most handlers here, a failure is also shown to the user, because the list may
            ' be lost.
            MsgBox("The export list could not be saved: " & e.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The three submenus are rebuilt from the registry each time the menu opens, so they reflect
    ''' lists saved or deleted since the last opening. The Open and Delete menus list every saved
    ''' name. The Save menu has "Save as new list" plus every saved name, and all its items share
    ''' one handler.
    ''' </summary>
    Private Sub ctmMarkedforExport_Opening(sender As Object, e As CancelEventArgs) Handles ctmMarkedforExport.Opening

        Dim regKey As Microsoft.Win32.RegistryKey
        Dim sb As String
        Dim item As ToolStripItem

        Dim menuhandler1 As System.EventHandler = AddressOf OpenMarkedList_Click
        Dim menuhandler2 As System.EventHandler = AddressOf SaveMarkedList_Click
        Dim menuhandler3 As System.EventHandler = AddressOf DeleteMarkedList_Click

        Try
            'Open Lists
            OpenSavedListToolStripMenuItem.DropDownItems.Clear()

            regKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export")
            If regKey IsNot Nothing Then
                For Each sb In regKey.GetSubKeyNames
                    item = OpenSavedListToolStripMenuItem.DropDown.Items.Add(sb, Nothing, menuhandler1)
                Next
                regKey.Close()
            End If

            'Delete Lists
            DeleteSavedListToolStripMenuItem.DropDownItems.Clear()

            regKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export")
            If regKey IsNot Nothing Then
                For Each sb In regKey.GetSubKeyNames
                    item = DeleteSavedListToolStripMenuItem.DropDown.Items.Add(sb, Nothing, menuhandler3)
                Next
                regKey.Close()
            End If

            'Save Lists
            SaveListToolStripMenuItem.DropDownItems.Clear()
            SaveListToolStripMenuItem.DropDownItems.Add("Save as new list", Nothing, menuhandler2)

            regKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export")
            If regKey IsNot Nothing Then
                For Each sb In regKey.GetSubKeyNames
                    item = SaveListToolStripMenuItem.DropDown.Items.Add(sb, Nothing, menuhandler2)
                Next
            End If
            ' When the parent key is missing, regKey is Nothing here. The resulting exception ends
            ' in the empty Catch after all three menus are already built.
            regKey.Close()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The clicked item's text is the saved list name, because the Opening handler builds these
    ''' items from subkey names. The parent key is opened writable and that subkey is removed. Any
    ''' failure is ignored.
    ''' </summary>
    Private Sub DeleteMarkedList_Click(sender As Object, e As EventArgs)

        Dim regKey As Microsoft.Win32.RegistryKey

        Try
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export", True)
            If regKey IsNot Nothing Then
                regKey.DeleteSubKey(sender.text)
                regKey.Close()
            End If

        Catch ex As Exception

        End Try

    End Sub

#End Region

End Class
