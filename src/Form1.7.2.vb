' Option Compare Text makes the string comparisons here case-insensitive, including the ImageKey
' checks, so "Folder" matches "folder". When a node is clicked in either tree view, the code asks
' the server whether the user may add folders or content at that node. It does this by sending a
' GET to the node's "operations" URL through FolderAccessAllowed. The answer turns the import menu
' items on or off, and then either calls the ZIP, PST and CSV import setup routines with the
' clicked node or clears the import and workspace fields. DisableImport runs after any enabling,
' so a set bolDisableImport takes precedence. A separate handler picks an export folder and saves
' it in the registry.
Option Compare Text

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only if every level is present and the flag is true: a non-Nothing response, a
    ''' "data" entry in it, and the access key inside "data". For example,
    ''' {"data":{"add_folders":true}} with access "add_folders" gives True, while {"data":{}} or a
    ''' Nothing response gives False.
    ''' </summary>
    Private Function FolderAccessAllowed(ByVal url As String, ByVal folderid As String, ByVal access As String) As Boolean
        Dim importid As String = ""
        ' Setting the function name sets the default result, so every exit path that is not
        ' explicitly granted returns False.
        FolderAccessAllowed = False
        Try
            importid = folderid.Split("!")(0)
            ' The third argument is the negation of bolAborted. The last argument names this
            ' caller, the same text used in the error logs below.
            Dim treelist = RestCall(url, "GET", Not bolAborted, "", 1, False, "FolderAccessAllowed")
            If treelist IsNot Nothing Then
                If treelist.containskey("data") Then
                    ' treelist is replaced by its inner "data" object, so the permission key is
                    ' looked up one level down rather than at the top of the response.
                    treelist = treelist("data")
                    If treelist.containskey(access) Then
                        ' The stored value is used as a Boolean condition. If it cannot be
                        ' converted, the exception is caught below and the result stays False.
                        If treelist(access) Then
                            FolderAccessAllowed = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure, from the split through the REST call to the lookups, is logged with its
            ' line number to both logs and reported as "not allowed".
            WriteLog(bolLog,
                "ERROR: in FolderAccessAllowed: Line number " & GetErrorLine(ex) & " : " & ex.Message)
            WriteExceptionLog("ERROR: in FolderAccessAllowed: Line number " & GetErrorLine(ex) & " : " & ex.Message)
        End Try
        Return FolderAccessAllowed
    End Function

    ''' <summary>
    ''' Handles clicks with any mouse button on the matters tree. It works out the node kind from
    ''' ImageKey, checks permissions on the server, and configures the import menu and fields to
    ''' match.
    ''' </summary>
    Private Sub tvMyMatters_NodeMouseClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles tvMyMatters.NodeMouseClick
        Try
            ' Selecting the node here means Current is always the clicked node, even when a click
            ' does not select it by itself.
            tvMyMatters.SelectedNode = e.Node
            Dim url As String
            Dim Current As TreeNode = tvMyMatters.SelectedNode
            ' The Tag is expected to be a string whose part before the first "!" is the library
            ' id. For example, Tag "L1!77" gives libraryid "L1", and the URL still uses the full
            ' Tag: /libraries/L1/workspaces/L1!77/operations. A Nothing Tag throws and is caught
            ' below.
            Dim libraryid As String = e.Node.Tag.Split("!")(0)
            If e.Node.ImageKey = "workspace" Then
                url = "/libraries/" + libraryid + "/workspaces/" + e.Node.Tag + "/operations"
                ' On workspace nodes, file import stays off whatever the server says; only the
                ' add_folders permission is checked.
                ImportFilesToolStripMenuItem.Enabled = False
                If FolderAccessAllowed(url, e.Node.Tag, "add_folders") Then
                    ImportFoldersToolStripMenuItem.Enabled = True
                    ImportFromCSVToolStripMenuItem.Enabled = True
                    ImportFromZIPToolStripMenuItem.Enabled = True
                    ImportFromPSTToolStripMenuItem.Enabled = True
                    ' The setup routines run only after the menu items are enabled and the
                    ' permission is confirmed, and each receives the clicked node.
                    ImportFromZIP(Current, False)
                    ImportFromPST(Current, False)
                    ImportfromCSVSetup(Current, False)
                    ' Checked last, so DisableImport can undo the enabling done just above.
                    If bolDisableImport Then
                        DisableImport()
                    End If
                Else
                    ImportFoldersToolStripMenuItem.Enabled = False
                    ImportFromCSVToolStripMenuItem.Enabled = False
                    ImportFromZIPToolStripMenuItem.Enabled = False
                    ImportFromPSTToolStripMenuItem.Enabled = False
                    ' Clearing these fields keeps import targets left over from a previously
                    ' clicked node from being used where the user may not add folders.
                    txtZipRootFolderType.Text = ""
                    txtZipRootImportID.Text = ""
                    lblImportZIPLocation.Text = ""
                    txtPSTRootFolderType.Text = ""
                    txtPSTRootImportID.Text = ""
                    lblImportPSTLocation.Text = ""
                    lblWorkspaceID.Text = ""
                    lblWorkspaceName.Text = ""
                    txtWorkspaceFolder.Text = ""
                End If
            ElseIf e.Node.ImageKey = "tab" Then
                ' Tab nodes use the same /folders/ endpoint as folders, but like workspaces they
                ' only gate folder imports.
                url = "/libraries/" + libraryid + "/folders/" + e.Node.Tag + "/operations"
                ImportFilesToolStripMenuItem.Enabled = False
                If FolderAccessAllowed(url, e.Node.Tag, "add_folders") Then
                    ImportFoldersToolStripMenuItem.Enabled = True
                    ImportFromCSVToolStripMenuItem.Enabled = True
                    ImportFromZIPToolStripMenuItem.Enabled = True
                    ImportFromPSTToolStripMenuItem.Enabled = True
                    ImportFromZIP(Current, False)
                    ImportFromPST(Current, False)
                    ImportfromCSVSetup(Current, False)
                    If bolDisableImport Then
                        DisableImport()
                    End If
                Else
                    ImportFoldersToolStripMenuItem.Enabled = False
                    ImportFromCSVToolStripMenuItem.Enabled = False
                    ImportFromZIPToolStripMenuItem.Enabled = False
                    ImportFromPSTToolStripMenuItem.Enabled = False
                    txtZipRootFolderType.Text = ""
                    txtZipRootImportID.Text = ""
                    lblImportZIPLocation.Text = ""
                    txtPSTRootFolderType.Text = ""
                    txtPSTRootImportID.Text = ""
                    lblImportPSTLocation.Text = ""
                    lblWorkspaceID.Text = ""
                    lblWorkspaceName.Text = ""
                    txtWorkspaceFolder.Text = ""
                End If
            ElseIf e.Node.ImageKey = "folder" Then
                url = "/libraries/" + libraryid + "/folders/" + e.Node.Tag + "/operations"
                ' Folder nodes make two server calls. The ZIP, PST and CSV items are set by both
                ' blocks, so the second (add_folders) result wins. For example, add_content True
                ' and add_folders False enables Import Files but leaves ZIP, PST and CSV disabled
                ' with the fields cleared.
                If FolderAccessAllowed(url, e.Node.Tag, "add_content") Then
                    ImportFilesToolStripMenuItem.Enabled = True
                    ImportFromZIPToolStripMenuItem.Enabled = True
                    ImportFromPSTToolStripMenuItem.Enabled = True
                    ImportFromCSVToolStripMenuItem.Enabled = True
                    ImportFromZIP(Current, False)
                    ImportFromPST(Current, False)
                    ImportfromCSVSetup(Current, False)
                Else
                    ImportFilesToolStripMenuItem.Enabled = False
                    ImportFromZIPToolStripMenuItem.Enabled = False
                    ImportFromPSTToolStripMenuItem.Enabled = False
                    ImportFromCSVToolStripMenuItem.Enabled = False
                    txtZipRootFolderType.Text = ""
                    txtZipRootImportID.Text = ""
                    lblImportZIPLocation.Text = ""
                    txtPSTRootFolderType.Text = ""
                    txtPSTRootImportID.Text = ""
                    lblImportPSTLocation.Text = ""
                    lblWorkspaceID.Text = ""
                    lblWorkspaceName.Text = ""
                    txtWorkspaceFolder.Text = ""
                End If
                ' Runs even when add_content was granted. It re-runs the setup routines and
                ' applies DisableImport, which the add_content branch above does not do.
                If FolderAccessAllowed(url, e.Node.Tag, "add_folders") Then
                    ImportFoldersToolStripMenuItem.Enabled = True
                    ImportFromZIPToolStripMenuItem.Enabled = True
                    ImportFromPSTToolStripMenuItem.Enabled = True
                    ImportFromCSVToolStripMenuItem.Enabled = True
                    ImportFromZIP(Current, False)
                    ImportFromPST(Current, False)
                    ImportfromCSVSetup(Current, False)
                    If bolDisableImport Then
                        DisableImport()
                    End If
                Else
                    ImportFoldersToolStripMenuItem.Enabled = False
                    ImportFromZIPToolStripMenuItem.Enabled = False
                    ImportFromPSTToolStripMenuItem.Enabled = False
                    ImportFromCSVToolStripMenuItem.Enabled = False
                    txtZipRootFolderType.Text = ""
                    txtZipRootImportID.Text = ""
                    lblImportZIPLocation.Text = ""
                    txtPSTRootFolderType.Text = ""
                    txtPSTRootImportID.Text = ""
                    lblImportPSTLocation.Text = ""
                    lblWorkspaceID.Text = ""
                    lblWorkspaceName.Text = ""
                    txtWorkspaceFolder.Text = ""
                End If
            Else
                ' Any other image key gives a node that takes no imports, so every import item is
                ' turned off and all target fields are cleared.
                ImportFromCSVToolStripMenuItem.Enabled = False
                ImportFromZIPToolStripMenuItem.Enabled = False
                ImportFromPSTToolStripMenuItem.Enabled = False
                ImportFilesToolStripMenuItem.Enabled = False
                ImportFoldersToolStripMenuItem.Enabled = False
                txtZipRootFolderType.Text = ""
                txtZipRootImportID.Text = ""
                lblImportZIPLocation.Text = ""
                txtPSTRootFolderType.Text = ""
                txtPSTRootImportID.Text = ""
                lblImportPSTLocation.Text = ""
                lblWorkspaceID.Text = ""
                lblWorkspaceName.Text = ""
                txtWorkspaceFolder.Text = ""
            End If
        Catch ex As Exception
            ' The handler name in this message differs from the method name, so search the logs
            ' for "TreeNodeMouseClick".
            WriteLog(bolLog, "ERROR: in TreeNodeMouseClick: Line number " & GetErrorLine(ex) & " : " & ex.Message)
            WriteExceptionLog("ERROR: in TreeNodeMouseClick: Line number " & GetErrorLine(ex) & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the matters-tree handler for the search tree, using its own menu items. PST import
    ''' is neither enabled nor set up here, and the PST fields are left untouched.
    ''' </summary>
    Private Sub tvSearch_NodeMouseClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles tvSearch.NodeMouseClick
        Try
            tvSearch.SelectedNode = e.Node
            Dim url As String
            Dim Current As TreeNode = tvSearch.SelectedNode
            ' Uses the same Tag convention as the matters tree: the library id is the text before
            ' the first "!".
            Dim libraryid As String = e.Node.Tag.Split("!")(0)
            If e.Node.ImageKey = "workspace" Then
                url = "/libraries/" + libraryid + "/workspaces/" + e.Node.Tag + "/operations"
                ' Workspace nodes never allow direct file import from the search tree either.
                tsmiSearchImportFiles.Enabled = False
                If FolderAccessAllowed(url, e.Node.Tag, "add_folders") Then
                    tsmiSearchImportFolders.Enabled = True
                    ImportFromZIPToolStripMenuItem1.Enabled = True
                    ImportFromCSVToolStripMenuItem1.Enabled = True
                    ImportFromZIP(Current, False)
                    ImportfromCSVSetup(Current, False)
                    If bolDisableImport Then
                        DisableImport()
                    End If
                Else
                    tsmiSearchImportFolders.Enabled = False
                    ImportFromZIPToolStripMenuItem1.Enabled = False
                    ImportFromCSVToolStripMenuItem1.Enabled = False
                    txtZipRootFolderType.Text = ""
                    txtZipRootImportID.Text = ""
                    lblImportZIPLocation.Text = ""
                    lblWorkspaceID.Text = ""
                    lblWorkspaceName.Text = ""
                    txtWorkspaceFolder.Text = ""
                End If
            ElseIf e.Node.ImageKey = "tab" Then
                ' Tab nodes map to the /folders/ endpoint and only the add_folders permission is
                ' checked.
                url = "/libraries/" + libraryid + "/folders/" + e.Node.Tag + "/operations"
                tsmiSearchImportFiles.Enabled = False
                If FolderAccessAllowed(url, e.Node.Tag, "add_folders") Then
                    tsmiSearchImportFolders.Enabled = True
                    ImportFromZIPToolStripMenuItem1.Enabled = True
                    ImportFromCSVToolStripMenuItem1.Enabled = True
                    ImportFromZIP(Current, False)
                    ImportfromCSVSetup(Current, False)
                    If bolDisableImport Then
                        DisableImport()
                    End If
                Else
                    tsmiSearchImportFolders.Enabled = False
                    ImportFromZIPToolStripMenuItem1.Enabled = False
                    ImportFromCSVToolStripMenuItem1.Enabled = False
                    txtZipRootFolderType.Text = ""
                    txtZipRootImportID.Text = ""
                    lblImportZIPLocation.Text = ""
                    lblWorkspaceID.Text = ""
                    lblWorkspaceName.Text = ""
                    txtWorkspaceFolder.Text = ""
                End If
            ElseIf e.Node.ImageKey = "folder" Then
                url = "/libraries/" + libraryid + "/folders/" + e.Node.Tag + "/operations"
                ' As in the matters tree, the ZIP and CSV items end up following the add_folders
                ' check below. Here, though, both branches apply DisableImport when it is set.
                If FolderAccessAllowed(url, e.Node.Tag, "add_content") Then
                    tsmiSearchImportFiles.Enabled = True
                    ImportFromZIPToolStripMenuItem1.Enabled = True
                    ImportFromCSVToolStripMenuItem1.Enabled = True
                    ImportFromZIP(Current, False)
                    ImportfromCSVSetup(Current, False)
                    If bolDisableImport Then
                        DisableImport()
                    End If
                Else
                    ImportFromZIPToolStripMenuItem1.Enabled = False
                    tsmiSearchImportFiles.Enabled = False
                    ImportFromCSVToolStripMenuItem1.Enabled = False
                    txtZipRootFolderType.Text = ""
                    txtZipRootImportID.Text = ""
                    lblImportZIPLocation.Text = ""
                    lblWorkspaceID.Text = ""
                    lblWorkspaceName.Text = ""
                    txtWorkspaceFolder.Text = ""
                End If
                ' This second server call overrides the ZIP and CSV state set by the add_content
                ' block above.
                If FolderAccessAllowed(url, e.Node.Tag, "add_folders") Then
                    tsmiSearchImportFolders.Enabled = True
                    ImportFromCSVToolStripMenuItem1.Enabled = True
                    ImportFromZIPToolStripMenuItem1.Enabled = True
                    ImportFromZIP(Current, False)
                    ImportfromCSVSetup(Current, False)
                    If bolDisableImport Then
                        DisableImport()
                    End If
                Else
                    tsmiSearchImportFolders.Enabled = False
                    ImportFromZIPToolStripMenuItem1.Enabled = False
                    ImportFromCSVToolStripMenuItem1.Enabled = False
                    txtZipRootFolderType.Text = ""
                    txtZipRootImportID.Text = ""
                    lblImportZIPLocation.Text = ""
                    lblWorkspaceID.Text = ""
                    lblWorkspaceName.Text = ""
                    txtWorkspaceFolder.Text = ""
                End If
            Else
                ' Node kinds other than workspace, tab and folder disable every search import item
                ' and clear the ZIP and workspace fields.
                tsmiSearchImportFiles.Enabled = False
                tsmiSearchImportFolders.Enabled = False
                ImportFromCSVToolStripMenuItem1.Enabled = False
                ImportFromZIPToolStripMenuItem1.Enabled = False
                txtZipRootFolderType.Text = ""
                txtZipRootImportID.Text = ""
                lblImportZIPLocation.Text = ""
                lblWorkspaceID.Text = ""
                lblWorkspaceName.Text = ""
                txtWorkspaceFolder.Text = ""
            End If
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in tvSearch_NodeMouseClick: Line number " & GetErrorLine(ex) & " : " & ex.Message)
            WriteExceptionLog("ERROR: in tvSearch_NodeMouseClick: Line number " & GetErrorLine(ex) & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the folder browser at the current export path, if there is one. On OK, it stores the
    ''' chosen path in the text box and under "LastExportLocation" in the current user's
    ''' SOFTWARE_REG_ENTRY key.
    ''' </summary>
    Private Sub btnExportLocation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' An empty text box leaves the dialog at whatever SelectedPath it already had.
            If txtExportTo.Text <> "" Then
                FolderBrowserDialog1.SelectedPath = txtExportTo.Text
            End If
            ' Cancelling the dialog changes neither the text box nor the registry.
            If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
                txtExportTo.Text = FolderBrowserDialog1.SelectedPath
                Dim regkey As Microsoft.Win32.RegistryKey
                ' Opened writable so SetValue can succeed. If the key does not exist, OpenSubKey
                ' returns Nothing and the path is shown but not saved.
                regkey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
                If regkey IsNot Nothing Then
                    ' Using disposes the registry key handle once the value is written.
                    Using regkey
                        regkey.SetValue("LastExportLocation", txtExportTo.Text, Microsoft.Win32.RegistryValueKind.String)
                    End Using
                End If
            End If
        Catch ex As Exception
            ' Failures in the dialog or registry write are logged and swallowed, so the text box
            ' may already show the new path even when saving failed.
            WriteLog(bolLog, "ERROR: in btnExportLocation_Click: Line number " & GetErrorLine(ex) & " : " & ex.Message)
            WriteExceptionLog("ERROR: in btnExportLocation_Click: Line number " & GetErrorLine(ex) & " : " & ex.Message)
        End Try
    End Sub

End Class
