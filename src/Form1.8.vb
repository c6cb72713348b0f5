' Handles node clicks in two tree views, tvMyMatters and tvSearch, and the choice of an export
' folder. For a click, the node's ImageKey picks a case (workspace, tab, folder, anything else),
' and FolderAccessAllowed decides which import menu items are enabled. When the node is allowed,
' the handlers prepare the ZIP, CSV and (for tvMyMatters only) PST imports against it, then let
' DisableImport override them if bolDisableImport is set. When the node is not allowed, they clear
' the ZIP, PST and workspace text boxes and labels, which both trees share. Option Compare Text
' makes string comparisons in this file case-insensitive, so the Select Case on ImageKey matches
' "Folder" as well as "folder".
Option Compare Text

Imports Newtonsoft.Json
Imports System.Web
Imports System.Math
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The context menu that the import items belong to acts on the selected node, so the clicked
    ''' node is made selected first. NodeMouseClick fires for any mouse button, so a right-click
    ''' also moves the selection here.
    ''' </summary>
    Private Sub tvMyMatters_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvMyMatters.NodeMouseClick
        Dim strURL As String
        Dim strContainerID As String
        Dim xNode As TreeNode

        Try
            tvMyMatters.SelectedNode = e.Node
            xNode = tvMyMatters.SelectedNode
            ' The Tag is split on "!" and its first piece becomes the container ID, while the
            ' whole Tag is still used in the URL. For example, Tag "L1!42" on a workspace node
            ' gives "/libraries/L1/workspaces/L1!42/operations". A Tag without "!" yields itself
            ' as the container ID, and a missing Tag throws, which is caught and logged below.
            strContainerID = e.Node.Tag.Split("!")(0)
            Select Case e.Node.ImageKey

                Case "workspace"
                    strURL = "/libraries/" + strContainerID + "/workspaces/" + e.Node.Tag + "/operations"
                    ' Files cannot be imported straight into a workspace node, so that item is
                    ' switched off whatever the permission check returns.
                    ImportFilesToolStripMenuItem.Enabled = False
                    ' Workspaces and tabs are judged only by the "add_folders" right, and the
                    ' result decides all four folder-level import items together.
                    If FolderAccessAllowed(strURL, e.Node.Tag, "add_folders") = True Then
                        ImportFoldersToolStripMenuItem.Enabled = True
                        ImportFromCSVToolStripMenuItem.Enabled = True
                        ImportFromZIPToolStripMenuItem.Enabled = True
                        ImportFromPSTToolStripMenuItem.Enabled = True
                        ' The import setups run only after their menu items are enabled, each with
                        ' the clicked node and False.
                        Me.ImportFromZIP(xNode, False)
                        Me.ImportFromPST(xNode, False)
                        Me.ImportfromCSVSetup(xNode, False)
                        ' DisableImport comes last so it can override the items and setup state
                        ' that were just enabled above.
                        If bolDisableImport = True Then
                            Me.DisableImport()
                        End If
                    Else
                        ' The shared ZIP, PST and workspace fields are cleared so values left from
                        ' an earlier node cannot be used for this one.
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

                Case "tab"
                    ' Tab nodes build their URL under "/folders/" rather than "/workspaces/", but
                    ' otherwise follow the workspace branch exactly.
                    strURL = "/libraries/" + strContainerID + "/folders/" + e.Node.Tag + "/operations"
                    ImportFilesToolStripMenuItem.Enabled = False
                    If FolderAccessAllowed(strURL, e.Node.Tag, "add_folders") = True Then
                        ImportFoldersToolStripMenuItem.Enabled = True
                        ImportFromCSVToolStripMenuItem.Enabled = True
                        ImportFromZIPToolStripMenuItem.Enabled = True
                        ImportFromPSTToolStripMenuItem.Enabled = True
                        Me.ImportFromZIP(xNode, False)
                        Me.ImportFromPST(xNode, False)
                        Me.ImportfromCSVSetup(xNode, False)
                        If bolDisableImport = True Then
                            Me.DisableImport()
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

                Case "folder"
                    strURL = "/libraries/" + strContainerID + "/folders/" + e.Node.Tag + "/operations"
                    ' Folder nodes get two independent checks on the same URL. This first
                    ' "add_content" check governs the files item.
                    If FolderAccessAllowed(strURL, e.Node.Tag, "add_content") = True Then
                        ImportFilesToolStripMenuItem.Enabled = True
                        ImportFromZIPToolStripMenuItem.Enabled = True
                        ImportFromPSTToolStripMenuItem.Enabled = True
                        ImportFromCSVToolStripMenuItem.Enabled = True
                        Me.ImportFromZIP(xNode, False)
                        Me.ImportFromPST(xNode, False)
                        Me.ImportfromCSVSetup(xNode, False)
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
                    ' This second "add_folders" check sets the ZIP, PST and CSV items again, so it
                    ' overrides the first check for those items. Trace: add_content True and
                    ' add_folders False enables files, then disables ZIP, PST and CSV and clears
                    ' the fields. In this tree, DisableImport runs only from this second check.
                    If FolderAccessAllowed(strURL, e.Node.Tag, "add_folders") = True Then
                        ImportFoldersToolStripMenuItem.Enabled = True
                        ImportFromZIPToolStripMenuItem.Enabled = True
                        ImportFromPSTToolStripMenuItem.Enabled = True
                        ImportFromCSVToolStripMenuItem.Enabled = True
                        Me.ImportFromZIP(xNode, False)
                        Me.ImportFromPST(xNode, False)
                        Me.ImportfromCSVSetup(xNode, False)
                        If bolDisableImport = True Then
                            Me.DisableImport()
                        End If
                    Else
                        ' Only the folders item is left untouched by the first check, so this
                        ' branch is the only place it is disabled for a folder node.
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

                ' Any other image key disables every import item and clears the shared fields, so
                ' no import can start from an unrecognised node.
                Case Else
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

            End Select
        Catch ex As Exception
            ' Errors are written to both logs and not shown or rethrown. Menu items keep whatever
            ' state they had reached when the exception occurred.
            Dim strErrorLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in TreeNodeMouseClick: Line number " & strErrorLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in TreeNodeMouseClick: Line number " & strErrorLine & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the tvMyMatters handler, but uses this tree's own menu items and has no PST item.
    ''' ImportFromPST is not called, and only the ZIP and workspace fields are cleared, so the PST
    ''' fields keep their current values.
    ''' </summary>
    Private Sub tvSearch_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvSearch.NodeMouseClick
        Dim strURL As String
        Dim strContainerID As String
        Dim xNode As TreeNode

        Try
            tvSearch.SelectedNode = e.Node
            xNode = tvSearch.SelectedNode
            ' Same Tag convention as the other tree: the text before the first "!" is the
            ' container ID, and the full Tag goes into the URL.
            strContainerID = e.Node.Tag.Split("!")(0)
            Select Case e.Node.ImageKey

                Case "workspace"
                    strURL = "/libraries/" + strContainerID + "/workspaces/" + e.Node.Tag + "/operations"
                    ' As in the other tree, a workspace cannot receive files directly, so the
                    ' files item stays off before any permission check.
                    tsmiSearchImportFiles.Enabled = False
                    If FolderAccessAllowed(strURL, e.Node.Tag, "add_folders") = True Then
                        tsmiSearchImportFolders.Enabled = True
                        ImportFromZIPToolStripMenuItem1.Enabled = True
                        ImportFromCSVToolStripMenuItem1.Enabled = True
                        Me.ImportFromZIP(xNode, False)
                        Me.ImportfromCSVSetup(xNode, False)
                        If bolDisableImport = True Then
                            Me.DisableImport()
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

                Case "tab"
                    strURL = "/libraries/" + strContainerID + "/folders/" + e.Node.Tag + "/operations"
                    tsmiSearchImportFiles.Enabled = False
                    If FolderAccessAllowed(strURL, e.Node.Tag, "add_folders") = True Then
                        tsmiSearchImportFolders.Enabled = True
                        ImportFromZIPToolStripMenuItem1.Enabled = True
                        ImportFromCSVToolStripMenuItem1.Enabled = True
                        Me.ImportFromZIP(xNode, False)
                        Me.ImportfromCSVSetup(xNode, False)
                        If bolDisableImport = True Then
                            Me.DisableImport()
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

                Case "folder"
                    strURL = "/libraries/" + strContainerID + "/folders/" + e.Node.Tag + "/operations"
                    ' Unlike the tvMyMatters folder case, this "add_content" branch also calls
                    ' DisableImport when bolDisableImport is set.
                    If FolderAccessAllowed(strURL, e.Node.Tag, "add_content") = True Then
                        tsmiSearchImportFiles.Enabled = True
                        ImportFromZIPToolStripMenuItem1.Enabled = True
                        ImportFromCSVToolStripMenuItem1.Enabled = True
                        Me.ImportFromZIP(xNode, False)
                        Me.ImportfromCSVSetup(xNode, False)
                        If bolDisableImport = True Then
                            Me.DisableImport()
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
                    ' This later "add_folders" check sets the ZIP and CSV items again. A folder
                    ' with add_content but without add_folders therefore ends with ZIP and CSV
                    ' disabled and the fields cleared.
                    If FolderAccessAllowed(strURL, e.Node.Tag, "add_folders") = True Then
                        tsmiSearchImportFolders.Enabled = True
                        ImportFromCSVToolStripMenuItem1.Enabled = True
                        ImportFromZIPToolStripMenuItem1.Enabled = True
                        Me.ImportFromZIP(xNode, False)
                        Me.ImportfromCSVSetup(xNode, False)
                        If bolDisableImport = True Then
                            Me.DisableImport()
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

                Case Else
                    ' Unrecognised node types turn off all four items in this tree, and the shared
                    ' ZIP and workspace fields are blanked.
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

            End Select
        Catch ex As Exception
            Dim strErrorLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in tvSearch_NodeMouseClick: Line number " & strErrorLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in tvSearch_NodeMouseClick: Line number " & strErrorLine & " : " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Lets the user pick the export folder and stores the choice under the current user's registry
    ''' key named by SOFTWARE_REG_ENTRY, in the "LastExportLocation" value.
    ''' </summary>
    Private Sub btnExportLocation_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' An existing path seeds the dialog, so it opens at the last choice. An empty box
            ' leaves the dialog at its own default.
            If txtExportTo.Text <> "" Then
                FolderBrowserDialog1.SelectedPath = txtExportTo.Text
            End If

            ' Cancelling the dialog leaves both the text box and the registry unchanged.
            If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
                txtExportTo.Text = FolderBrowserDialog1.SelectedPath
                Dim regKey As Microsoft.Win32.RegistryKey
                ' The key is opened writable but not created. If it does not exist, OpenSubKey
                ' returns Nothing and the choice is kept only in the text box.
                regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
                If Not regKey Is Nothing Then
                    Try
                        regKey.SetValue("LastExportLocation", txtExportTo.Text, RegistryValueKind.String)
                    Finally
                        regKey.Close()
                    End Try
                End If
            End If

        Catch ex As Exception
            ' The text box may already hold the new path when a registry error is logged here, so
            ' screen and registry can disagree until the next successful save.
            Dim strErrorLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in btnExportLocation_Click: Line number " & strErrorLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in btnExportLocation_Click: Line number " & strErrorLine & " : " & ex.Message)
        End Try
    End Sub

End Class
