' Runs the CSV import screen of the main form: it checks the import settings, fills in the target
' workspace from a selected tree node, and saves and restores folder mappings and CSV field
' mappings in the current user's registry. The import button checks the chosen import mode and the
' required defaults, then calls CSVImport. The two setup routines fill the workspace ID, name and
' folder path, which that check and the radio-button handler then read. Both kinds of mapping are
' stored as pipe-delimited strings, and the list views hold the state that the save and load
' routines share. Option Compare Text makes every string =, <> and Select Case here
' case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Compression
Imports System.Web.UI
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Declarations"

#End Region

#Region "Import from CSV"
    ''' <summary>
    ''' Checks run in a fixed order, and the first one that fails shows its message and moves focus,
    ''' so only one problem is reported per click. CSVImport runs only when every check passes.
    ''' SaveSettings runs first so the current form settings are stored before anything is
    ''' validated.
    ''' </summary>
    Private Sub btnRunCSVImport_Click(sender As Object, e As EventArgs) Handles btnRunCSVImport.Click
        SaveSettings()
        Try
            ' Opened writable because the import delimiter is written back to this key below.
            Dim key As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
            If cboDelimiterImport.Text = "" Then
                MessageBox.Show("Please select a delimiter for the import")
                cboDelimiterImport.Focus()
            Else
                ' The delimiter is stored as soon as it is non-empty, even if a later check stops
                ' the import.
                key.SetValue("DelimiterImport", cboDelimiterImport.Text)
                ' Each mode-specific check applies only when its radio button is checked. VB's And
                ' evaluates both sides, which here costs only a text comparison.
                If rbAddDocsToSameFolder.Checked And txtWorkspaceFolder.Text = "" Then
                    MessageBox.Show("Please enter a starting folder for this type of import")
                    txtWorkspaceFolder.Focus()
                ElseIf rbAddDocsToFilepathFolders.Checked And Not IsNumeric(txtFolderPathStartNumber.Text) Then
                    MessageBox.Show("Please enter a number for the starting directory")
                    txtFolderPathStartNumber.Focus()
                ElseIf rbAddDocsBasedonMetadataMap.Checked And lvCSVFolderMappings.Items.Count = 0 Then
                    MessageBox.Show("Please assign the folders based on the metadata mappings")
                    cboFolderMetadataField.Show()
                ElseIf Not FileNameSelected() Then
                    MessageBox.Show("At least one of the CSV fields must be mapped to <PATHANDFILENAME>")
                    TabControl2.SelectedTab = tabCSVFieldMappings
                ElseIf cbDocClass.Text = "" Then
                    MessageBox.Show("Please enter a default doc class in the import options")
                    tcOptions.SelectedTab = tpImportOptions
                ElseIf cbAuthor.Text = "" Then
                    MessageBox.Show("Please enter a default author in the import options")
                    tcOptions.SelectedTab = tpImportOptions
                Else
                    CSVImport(False)
                End If

            End If
            If key IsNot Nothing Then key.Close()
        Catch ex As Exception
            ' Errors go to the log and the exception writer with the failing line number, and no
            ' message box is shown.
            Dim lineNumber As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in btnRunCSVImport_Click: Line number " & lineNumber & " : " & ex.Message)
            WriteException("ERROR: in btnRunCSVImport_Click: Line number " & lineNumber & " : " & ex.Message, Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Picking single-workspace import before any workspace is set sends the user to the My
    ''' Workspaces tab; the radio button stays checked.
    ''' </summary>
    Private Sub rbCSVImportIntoWorkspace_CheckedChanged(sender As Object, e As EventArgs) Handles rbCSVImportIntoWorkspace.CheckedChanged
        If rbCSVImportIntoWorkspace.Checked And (lblWorkspaceName.Text = "" Or lblWorkspaceID.Text = "") Then
            MessageBox.Show("Please select a Workspace or folder from the My Workspaces or Search tab")
            TabControl1.SelectedTab = TabMyMatters
        End If
    End Sub

    ''' <summary>
    ''' Climbs from the selected node to the first ancestor whose ImageKey is "workspace" and joins
    ''' the node texts passed on the way into a backslash path. Example: for Workspace A &gt; Docs
    ''' &gt; 2020 with "2020" selected, the path becomes "2020", then "Docs\2020", and then A
    ''' supplies wsid from its Tag and wsname from its Text.
    ''' </summary>
    Private Sub ImportfromCSVSetup(ByVal selectedNode As TreeNode, ByVal bolShowSelectedTab As Boolean)
        Dim wsid As String = ""
        Dim wsname As String = ""
        Dim tnParent As TreeNode = selectedNode
        Dim foldernamebase As String = ""

        ' A root node with no parent is treated as the workspace itself, so the folder path stays
        ' empty.
        If IsNothing(tnParent.Parent) Then
            wsname = tnParent.Text
            wsid = tnParent.Tag
        End If

        Do While Not tnParent.Parent Is Nothing
            If tnParent.ImageKey = "workspace" Then
                wsid = tnParent.Tag
                wsname = tnParent.Text
                Exit Do
            Else
                If foldernamebase = "" Then
                    foldernamebase = tnParent.Text
                Else
                    foldernamebase = tnParent.Text & "\" & foldernamebase
                End If
                tnParent = tnParent.Parent
            End If
            ' Checked again after stepping up so that a workspace reached as a root node is still
            ' captured when the loop ends because it has no parent.
            If tnParent.ImageKey = "workspace" Then
                wsname = tnParent.Text
                wsid = tnParent.Tag
            End If
        Loop
        ' The mode is chosen by SelectedImageKey. Folder, workspace and tab nodes target one
        ' workspace, and every other key, including container nodes, selects metadata-based
        ' workspaces.
        Select Case selectedNode.SelectedImageKey
            Case "mymatters"
                rbCSVImportIntoMetadataWorkspaces.Checked = True
            Case "recentmatters"
                rbCSVImportIntoMetadataWorkspaces.Checked = True
            Case "myfavorites"
                rbCSVImportIntoMetadataWorkspaces.Checked = True
            Case "folder"
                ' The labels are filled before the radio button is checked because checking it
                ' raises rbCSVImportIntoWorkspace_CheckedChanged, which warns if either label is
                ' empty.
                lblWorkspaceID.Text = wsid
                lblWorkspaceName.Text = wsname
                txtWorkspaceFolder.Text = foldernamebase
                rbCSVImportIntoWorkspace.Checked = True
                ' bolShowSelectedTab lets callers fill the fields without switching to the CSV
                ' tab.
                If bolShowSelectedTab Then TabControl1.SelectedTab = tabImportCSV
            Case "workspace"
                lblWorkspaceID.Text = wsid
                lblWorkspaceName.Text = wsname
                txtWorkspaceFolder.Text = foldernamebase
                rbCSVImportIntoWorkspace.Checked = True
                If bolShowSelectedTab Then TabControl1.SelectedTab = tabImportCSV
            Case "tab"
                lblWorkspaceID.Text = wsid
                lblWorkspaceName.Text = wsname
                txtWorkspaceFolder.Text = foldernamebase
                rbCSVImportIntoWorkspace.Checked = True
                If bolShowSelectedTab Then TabControl1.SelectedTab = tabImportCSV
            Case "subscriptions"
                rbCSVImportIntoMetadataWorkspaces.Checked = True
            Case "subscription"
                rbCSVImportIntoMetadataWorkspaces.Checked = True
            Case Else
                rbCSVImportIntoMetadataWorkspaces.Checked = True
        End Select
    End Sub

    Private Sub ImportFromCSVToolStripMenuItem_Click(sender As Object, e As EventArgs)

        ' Uses the My Matters tree's selection and shows the CSV tab.
        ImportfromCSVSetup(tvMyMatters.SelectedNode, True)

    End Sub

    ''' <summary>
    ''' Unlike ImportfromCSVSetup, this uses the search tree and takes the root ancestor as the
    ''' workspace without checking image keys. Example: with W &gt; F1 &gt; F2 and F2 selected, the
    ''' folder is "F1\F2" and the workspace is W. Selecting W itself gives an empty folder.
    ''' </summary>
    Private Sub ImportFromCSVToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ImportFromCSVToolStripMenuItem1.Click
        Dim wsid As String = ""
        Dim wsname As String = ""
        Dim tnParent As TreeNode = tvSearch.SelectedNode
        Dim foldernamebase As String = ""

        SaveSettings()

        ' Settings have already been saved when an empty selection makes this exit.
        If tnParent Is Nothing Then Exit Sub

        Do While Not tnParent.Parent Is Nothing
            If foldernamebase = "" Then
                foldernamebase = tnParent.Text
            Else
                foldernamebase = tnParent.Text & "\" & foldernamebase
            End If
            tnParent = tnParent.Parent
        Loop
        wsid = tnParent.Tag
        wsname = tnParent.Text
        Select Case tvSearch.SelectedNode.SelectedImageKey
            Case "folder"
                lblWorkspaceID.Text = wsid
                lblWorkspaceName.Text = wsname
                txtWorkspaceFolder.Text = foldernamebase
                rbCSVImportIntoWorkspace.Checked = True
                TabControl1.SelectedTab = tabImportCSV
            Case "workspace"
                lblWorkspaceID.Text = wsid
                lblWorkspaceName.Text = wsname
                txtWorkspaceFolder.Text = foldernamebase
                rbCSVImportIntoWorkspace.Checked = True
                TabControl1.SelectedTab = tabImportCSV
            Case "tab"
                lblWorkspaceID.Text = wsid
                lblWorkspaceName.Text = wsname
                txtWorkspaceFolder.Text = foldernamebase
                rbCSVImportIntoWorkspace.Checked = True
                TabControl1.SelectedTab = tabImportCSV
            Case Else
                rbCSVImportIntoMetadataWorkspaces.Checked = True
        End Select
    End Sub

    ''' <summary>
    ''' Both submenus are rebuilt each time the menu opens, so newly saved mappings appear at once.
    ''' Each registry subkey becomes one load item and one overwrite item, and "Save as new folder
    ''' mapping" is always the first save item. Exceptions are swallowed, and the menu opens with
    ''' whatever was built.
    ''' </summary>
    Private Sub ctmFolderMappings_Opening(sender As Object, e As CancelEventArgs) Handles ctmFolderMappings.Opening
        Dim SubFolderKey As String
        Dim strFolderMappingsname As String
        Dim ItemX As ToolStripItem
        Dim ClickHandler As New EventHandler(AddressOf OpenFolderMappingsList_Click)
        Dim ClickHandler2 As New EventHandler(AddressOf SaveFolderMappings_Click)
        Try
            LoadFolderMappingsToolStripMenuItem.DropDownItems.Clear()
            Dim myreg As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY & "Folder Mappings")
            If myreg IsNot Nothing Then
                For Each SubFolderKey In myreg.GetSubKeyNames
                    strFolderMappingsname = SubFolderKey
                    ItemX = LoadFolderMappingsToolStripMenuItem.DropDown.Items.Add(strFolderMappingsname, Nothing, ClickHandler)
                Next
                myreg.Close()
            End If
            SaveFolderMappingsToolStripMenuItem.DropDownItems.Clear()
            SaveFolderMappingsToolStripMenuItem.DropDownItems.Add("Save as new folder mapping", Nothing, ClickHandler2)

            Dim ItemX2 As ToolStripItem
            ' Reopened because the key was closed after the load list was built.
            myreg = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY & "Folder Mappings")
            If myreg IsNot Nothing Then
                For Each SubFolderKey In myreg.GetSubKeyNames
                    strFolderMappingsname = SubFolderKey
                    ItemX2 = SaveFolderMappingsToolStripMenuItem.DropDown.Items.Add(strFolderMappingsname, Nothing, ClickHandler2)
                Next
                myreg.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The clicked item's text is the subkey name. Each value is "name|id" and becomes a list row
    ''' with the name as its text and the ID as subitem 1. For example, "A|7" gives a row "A" with
    ''' subitem "7". Empty values are skipped, and the list is cleared only when the subkey exists.
    ''' </summary>
    Private Sub OpenFolderMappingsList_Click(sender As Object, e As EventArgs)
        Try
            Dim myreg As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY & "Folder Mappings\" + sender.text)
            Dim strExportName As String
            Dim strWSID As String
            Dim lvitem As ListViewItem
            Dim exportlist As String()
            Dim wsname As String
            Dim wsid As String
            If myreg IsNot Nothing Then
                lvCSVFolderMappings.Items.Clear()
                exportlist = myreg.GetValueNames()
                For Each strExportName In exportlist
                    strWSID = myreg.GetValue(strExportName)
                    If Not strWSID = "" Then
                        wsname = strWSID.Split("|")(0)
                        wsid = strWSID.Split("|")(1)
                        lvitem = lvCSVFolderMappings.Items.Add(wsname)
                        lvitem.SubItems.Add(wsid)
                    End If
                Next
                myreg.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shared handler for every save item, told apart by the item's text. An overwrite deletes the
    ''' whole subkey and recreates it, so entries from a longer earlier list do not survive.
    ''' </summary>
    Private Sub SaveFolderMappings_Click(sender As Object, e As EventArgs)
        Try
            If sender.text = "Save as new folder mapping" Then
                SaveNewFolderMapping()
            Else
                If MessageBox.Show("Overwrite existing saved list " + sender.text + "?", "Save export list", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                    Dim myreg As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY & "Folder Mappings\" + sender.text)
                    If Not myreg Is Nothing Then
                        My.Computer.Registry.CurrentUser.DeleteSubKey(SOFTWARE_REG_ENTRY & "Folder Mappings\" + sender.text)
                    End If
                    myreg = My.Computer.Registry.CurrentUser.CreateSubKey(SOFTWARE_REG_ENTRY & "Folder Mappings\" + sender.text)
                    Dim i As Integer = 0
                    ' Values are named "1", "2", … in list order, each holding "text|subitem 1",
                    ' which OpenFolderMappingsList_Click splits back apart.
                    For Each litem As ListViewItem In lvCSVFolderMappings.Items
                        i = i + 1
                        myreg.SetValue(i.ToString, litem.Text & "|" & litem.SubItems(1).Text)
                    Next
                    myreg.Close()
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' InputBox returns an empty string on Cancel, so nothing is saved. Otherwise the parent
    ''' "Folder Mappings" key is created if missing, and any mapping with the same name is replaced.
    ''' </summary>
    Private Sub SaveNewFolderMapping()
        Dim myreg As Microsoft.Win32.RegistryKey
        Dim newmappingname As String = InputBox("Save Folder Mapping as : ")
        Try
            If Not newmappingname = "" Then
                myreg = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY & "Folder Mappings")
                If myreg Is Nothing Then
                    myreg = My.Computer.Registry.CurrentUser.CreateSubKey(SOFTWARE_REG_ENTRY & "Folder Mappings")
                End If
                If myreg IsNot Nothing Then myreg.Close()
                myreg = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY & "Folder Mappings\" & newmappingname)
                If Not myreg Is Nothing Then
                    ' The handle is closed before the subkey is deleted.
                    myreg.Close()
                    My.Computer.Registry.CurrentUser.DeleteSubKey(SOFTWARE_REG_ENTRY & "Folder Mappings\" & newmappingname)
                End If
                myreg = My.Computer.Registry.CurrentUser.CreateSubKey(SOFTWARE_REG_ENTRY & "Folder Mappings\" & newmappingname)
                Dim i As Integer = 0
                For Each litem As ListViewItem In lvCSVFolderMappings.Items
                    i = i + 1
                    myreg.SetValue(i.ToString, litem.Text & "|" & litem.SubItems(1).Text)
                Next
                myreg.Close()
            End If
        Catch ex As Exception
            MessageBox.Show("Unable to save folder mapping: " & ex.Message)
        End Try
    End Sub

    Private Sub txtBatchSize_TextChanged(sender As Object, e As EventArgs) Handles txtBatchSize.TextChanged
        ' Any text that is not numeric empties the box, so typing "12a" leaves it blank.
        If Not IsNumeric(txtBatchSize.Text) Then
            txtBatchSize.Clear()
        End If
    End Sub

    Private Sub txtTimeout_TextChanged(sender As Object, e As EventArgs) Handles txtTimeout.TextChanged
        ' Same numeric rule as the batch size box.
        If Not IsNumeric(txtTimeout.Text) Then
            txtTimeout.Clear()
        End If
    End Sub

    Private Sub SaveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveToolStripMenuItem.Click
        SaveCSVFieldMappings()
    End Sub
    ''' <summary>
    ''' Each list row becomes "subitem1|tag|subitem2|subitem3", and rows are joined by commas into
    ''' one registry value. An unmapped row is stored as "&lt;SKIP&gt;|||" so that row positions
    ''' still line up when loaded. Example: a row mapped to "Title" followed by an unmapped row
    ''' gives "Title|t|x|y,&lt;SKIP&gt;|||". Because loading splits on commas and pipes, those
    ''' characters act only as separators.
    ''' </summary>
    Private Sub SaveCSVFieldMappings()
        Dim myreg As Microsoft.Win32.RegistryKey
        Dim regstring As String = ""
        'Open a subkey with write permissions to modify the control data.
        If MessageBox.Show("This will overwrite existing saved setting, OK to continue?", "Save CSV field settings", MessageBoxButtons.YesNo) = DialogResult.Yes Then
            myreg = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
            If Not myreg Is Nothing Then
                For Each lnitem As ListViewItem In lvCSVImportFieldMappings.Items
                    If lnitem.SubItems(1).Text <> "" Then
                        If regstring = "" Then
                            regstring = lnitem.SubItems(1).Text + "|" + lnitem.Tag + "|" + lnitem.SubItems(2).Text + "|" + lnitem.SubItems(3).Text
                        Else
                            regstring = regstring + "," + lnitem.SubItems(1).Text + "|" + lnitem.Tag + "|" + lnitem.SubItems(2).Text + "|" + lnitem.SubItems(3).Text
                        End If
                    Else
                        If regstring = "" Then
                            regstring = lnitem.SubItems(1).Text & "<SKIP>|||"
                        Else
                            regstring = regstring & "," & lnitem.SubItems(1).Text & "<SKIP>|||"
                        End If
                    End If
                Next
                myreg.SetValue("CSVFieldMappings", regstring)
                myreg.Close()
            End If
        End If
    End Sub

    Private Sub LoadToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LoadToolStripMenuItem.Click
        LoadCSVFieldMappings()
    End Sub
    ''' <summary>
    ''' Restores by position, putting the nth comma segment into the nth list row. A
    ''' "&lt;SKIP&gt;|||" segment puts "&lt;SKIP&gt;" in subitem 1 and an empty tag. If there are
    ''' more rows than segments, the index throws, the error is swallowed, and the remaining rows
    ''' keep their current values.
    ''' </summary>
    Private Sub LoadCSVFieldMappings()
        Dim myreg As RegistryKey
        Dim csvfieldmappingstring As String = ""
        Dim myarray As String()
        Dim counter As Integer = 0
        Dim tempArray As String()
        myreg = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)
        If Not myreg Is Nothing Then
            csvfieldmappingstring = myreg.GetValue("CSVFieldMappings", "")
            If Not csvfieldmappingstring = "" Then
                myarray = csvfieldmappingstring.Split(",")
                For Each lnitem As ListViewItem In lvCSVImportFieldMappings.Items
                    Try
                        tempArray = myarray(counter).Split("|")
                        lnitem.SubItems(1).Text = tempArray(0)
                        lnitem.Tag = tempArray(1)
                        ' Shorter segments with only two fields are accepted, and subitems 2 and 3
                        ' are left unchanged.
                        If tempArray.Count > 2 Then
                            lnitem.SubItems(2).Text = tempArray(2)
                        End If
                        If tempArray.Count > 3 Then
                            lnitem.SubItems(3).Text = tempArray(3)
                        End If
                        counter = counter + 1
                    Catch ex As Exception

                    End Try
                Next
            End If
            myreg.Close()
        End If
    End Sub

    ''' <summary>
    ''' A new class makes the old subclass invalid, so the subclass list is refetched and the
    ''' subclass text cleared. This needs a library to be selected.
    ''' </summary>
    Private Sub cbDocClass_TextChanged(sender As Object, e As EventArgs) Handles cbDocClass.TextChanged
        If cbDocClass.Text <> "" And libraryid <> "" Then
            GetDocSubClasses(cbDocClass.Text)
            cbDocSubClass.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Requests customerendpoint/libraries/{libraryid}/classes/{docclass}/subclasses and adds each
    ''' entry's "id" from the "data" array to the subclass list. The guard reads cbDocClass.Text
    ''' rather than the parameter, and every error is swallowed.
    ''' </summary>
    Private Sub GetDocSubClasses(ByVal docclass As String)
        Try
            Dim requestUrl As String
            Dim docclasses As Object
            Dim docinfo As Object
            If cbDocClass.Text <> "" And libraryid <> "" Then
                requestUrl = customerendpoint & "/libraries/" & libraryid & "/classes/" & docclass & "/subclasses"
                docclasses = RestCall(requestUrl, "GET", Not bolAborted, "", 1, False, "GetDocSubClasses")
                ' The list is cleared before the response is checked, so a call that returns
                ' nothing leaves it empty.
                cbDocSubClass.Items.Clear()
                If Not docclasses Is Nothing Then
                    If docclasses.containskey("data") Then
                        docclasses = docclasses("data")
                        If docclasses.length > 0 Then
                            For Each docinfo In docclasses
                                cbDocSubClass.Items.Add(docinfo("id"))
                            Next
                        Else
                            cbDocSubClass.Items.Clear()
                            cbDocSubClass.Text = ""
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub


#End Region

#Region "Export"

    Private Sub EmailRequestForLicenseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EmailRequestForLicenseToolStripMenuItem.Click
        Dim requestlicense As New LicenseRequest
        ' The dialog receives the client domain through its label before it is shown.
        requestlicense.lblDomain.Text = clientdomain
        requestlicense.ShowDialog()
    End Sub

    Private Sub CalculateSizeToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Commands are disabled while ExportFromHere runs. bolJustSize is set beforehand so the
        ' export routine is told only a size calculation is wanted.
        EnableCommands(False)
        bolJustSize = True
        ExportFromHere(sender)
        EnableCommands(True)
    End Sub

    Private Sub CalculateExportSizeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CalculateExportSizeToolStripMenuItem.Click
        ' Same size-only run as the other size menu item.
        EnableCommands(False)
        bolJustSize = True
        ExportFromHere(sender)
        EnableCommands(True)
    End Sub

#End Region

#Region "My Matters"
    ''' <summary>
    ''' Acts only on a workspace node in the search tree. The workspace tree is refreshed unless the
    ''' dialog reports it was cancelled.
    ''' </summary>
    Private Sub AddToMyMattersToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddToMyMattersToolStripMenuItem.Click
        Dim addmatters As New frmMyMatters
        If Not tvSearch.SelectedNode Is Nothing Then
            If tvSearch.SelectedNode.ImageKey = "workspace" Then
                addmatters.libraryid = libraryid
                addmatters.userid = userid
                addmatters.wsid = tvSearch.SelectedNode.Tag
                addmatters.wsname = tvSearch.SelectedNode.Text
                addmatters.ShowDialog()
                If Not addmatters.cancelled Then ShowWorkspaceTree()
            End If
        End If
    End Sub

#End Region
    Private Sub tsmiNewerVersion_Click(sender As Object, e As EventArgs) Handles tsmiNewerVersion.Click
        ' Process.Start with a URL opens the downloads page through the shell.
        Dim tornefensite As String = "https://www.tornefen.com/downloads"
        Process.Start(tornefensite)
    End Sub

    Private Sub cbAuthor_Leave(sender As Object, e As EventArgs) Handles cbAuthor.Leave
        ' Invalid authors are cleared, and an empty author then blocks the import button's checks.
        If Not ValidateMetadata(False, "users", cbAuthor.Text, libraryid) Then
            cbAuthor.Text = ""
        End If
    End Sub

    Private Sub cbDocClass_Leave(sender As Object, e As EventArgs) Handles cbDocClass.Leave
        ' Clearing the class raises cbDocClass_TextChanged, which skips the subclass fetch for
        ' empty text.
        If Not ValidateMetadata(False, "classes", cbDocClass.Text, libraryid) Then
            cbDocClass.Text = ""
        End If
    End Sub

    Private Sub cbDocSubClass_Leave(sender As Object, e As EventArgs) Handles cbDocSubClass.Leave
        ' The subclass is checked against the currently typed class, so changing the class can
        ' make a subclass that was valid before fail here.
        If Not ValidateMetadata(False, "classes/" & cbDocClass.Text & "/subclasses", cbDocSubClass.Text, libraryid) Then
            cbDocSubClass.Text = ""
        End If
    End Sub

End Class
