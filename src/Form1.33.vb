' Drives the import tabs of the main form and keeps their menus and targets consistent. Switching
' tabs enables or disables the open/save menu items for CSV and ZIP import settings. It sends the
' user back to the workspaces tab when the server status label is red or when no import root is
' chosen. Selected tree nodes are walked up to their workspace ancestor to fill the target
' workspace ID, name and folder path that the CSV import reads. Folder mappings and CSV field
' mappings are kept in the current user's registry as pipe-separated strings. Option Compare Text
' makes every string comparison and Select Case here case-insensitive.
Option Compare Text

Imports System.IO
Imports System.ComponentModel
Imports System.Web
Imports System.Net.Mail
Imports Microsoft.Win32
Imports System.Diagnostics
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Permissions
Imports iw
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web.Script.Serialization
Imports Microsoft.WindowsAPICodePack.Shell
Imports Microsoft.WindowsAPICodePack.Shell.PropertySystem
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.x509Certificates
Imports System.Drawing.Imaging
Imports System.Windows.Forms

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub TabControl1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabControl1.SelectedIndexChanged
        Debug.Print(TabControl1.SelectedTab.Text)
        Select Case TabControl1.SelectedTab.Text
            Case "My Workspaces"
                OpenCSVImportSettingsToolStripMenuItem.Enabled = True
                SaveCSVImportSettingsToolStripMenuItem.Enabled = False
                OpenZIPImportSettingsToolStripMenuItem.Enabled = True
                SaveZIPImportSettingsToolStripMenuItem.Enabled = False
                SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Enabled = False
                SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Enabled = False
            Case Else
                ' A red server status label is taken to mean no connection, so every settings item
                ' is disabled; assigning SelectedTab raises this handler again for the tab being
                ' switched to.
                If tsslServer.ForeColor = Color.Red Then
                    MessageBox.Show("Please connect to an iManage system first")
                    TabControl1.SelectedTab = TabMyMatters
                    OpenCSVImportSettingsToolStripMenuItem.Enabled = False
                    SaveCSVImportSettingsToolStripMenuItem.Enabled = False
                    OpenZIPImportSettingsToolStripMenuItem.Enabled = False
                    SaveZIPImportSettingsToolStripMenuItem.Enabled = False
                    SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Enabled = False
                    SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Enabled = False
                Else
                    ' Import tab captions start with an asterisk, so they must match exactly apart
                    ' from case.
                    Select Case TabControl1.SelectedTab.Text
                        Case "*ZIP Import"
                            ' A ZIP import needs a target chosen first; Exit Sub leaves the menu
                            ' state to the handler call raised by the tab switch.
                            If txtZipRootImportID.Text = "" Then
                                MessageBox.Show("Please select the Workspace/Folder to import into")
                                TabControl1.SelectedTab = TabMyMatters
                                Exit Sub
                            End If
                            OpenCSVImportSettingsToolStripMenuItem.Enabled = False
                            SaveCSVImportSettingsToolStripMenuItem.Enabled = False
                            OpenZIPImportSettingsToolStripMenuItem.Enabled = True
                            SaveZIPImportSettingsToolStripMenuItem.Enabled = True
                            SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Enabled = False
                            SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Enabled = True
                        Case "*CSV Import"
                            OpenCSVImportSettingsToolStripMenuItem.Enabled = True
                            SaveCSVImportSettingsToolStripMenuItem.Enabled = True
                            OpenZIPImportSettingsToolStripMenuItem.Enabled = False
                            SaveZIPImportSettingsToolStripMenuItem.Enabled = False
                            SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Enabled = True
                            SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Enabled = False
                        Case "*PST Import"
                            If txtPSTRootImportID.Text = "" Then
                                MessageBox.Show("Please select the Workspace/Folder to import into")
                                TabControl1.SelectedTab = TabMyMatters
                                Exit Sub
                            End If
                            OpenCSVImportSettingsToolStripMenuItem.Enabled = False
                            SaveCSVImportSettingsToolStripMenuItem.Enabled = False
                            OpenZIPImportSettingsToolStripMenuItem.Enabled = False
                            SaveZIPImportSettingsToolStripMenuItem.Enabled = False
                            SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Enabled = False
                            SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Enabled = False
                        ' Any other tab, while connected, allows opening either kind of settings
                        ' but saving neither.
                        Case Else
                            OpenCSVImportSettingsToolStripMenuItem.Enabled = True
                            SaveCSVImportSettingsToolStripMenuItem.Enabled = False
                            OpenZIPImportSettingsToolStripMenuItem.Enabled = True
                            SaveZIPImportSettingsToolStripMenuItem.Enabled = False
                            SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Enabled = False
                            SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Enabled = False
                    End Select
                End If
        End Select
    End Sub

    Private Sub btnRunCSVImport_Click(sender As Object, e As EventArgs) Handles btnRunCSVImport.Click
        ' Settings are saved before validation, so the current UI values are kept even if the
        ' import does not start.
        SaveSettings()
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
            ' The delimiter is checked before anything is written; Exit Sub here still runs the
            ' Finally block that closes the key.
            If cboDelimiterImport.Text = "" Then
                MessageBox.Show("Please select a delimiter for the import")
                cboDelimiterImport.Focus()
                Exit Sub
            End If
            regKey.SetValue("DelimiterImport", cboDelimiterImport.Text)
            ' Only the first failing check is reported, and its control gets focus or its tab is
            ' selected. The order of the ElseIf chain decides which message the user sees. And
            ' does not short-circuit, so both sides are always evaluated.
            If rbAddDocsToSameFolder.Checked And txtWorkspaceFolder.Text.Trim = "" Then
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
                ' The import runs only when every check above has passed.
                CSVImport(False)
            End If
        Catch ex As Exception
            ' The failure goes to both the log and the exception record, tagged with the line that
            ' GetErrorLine reports.
            Dim line As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in btnRunCSVImport_Click: Line number " & line & " : " & ex.Message)
            WriteException("ERROR: in btnRunCSVImport_Click: Line number " & line & " : " & ex.Message)
        Finally
            If Not regKey Is Nothing Then regKey.Close()
        End Try

    End Sub

    Private Sub rbCSVImportIntoWorkspace_CheckedChanged(sender As Object, e As EventArgs) Handles rbCSVImportIntoWorkspace.CheckedChanged
        ' Checking "import into workspace" without a chosen workspace sends the user to pick one,
        ' but the radio button stays checked.
        If rbCSVImportIntoWorkspace.Checked And (lblWorkspaceName.Text = "" Or lblWorkspaceID.Text = "") Then
            MessageBox.Show("Please select a Workspace or folder from the My Workspaces or Search tab")
            TabControl1.SelectedTab = TabMyMatters
        End If
    End Sub

    ''' <summary>
    ''' Fills the CSV import target from a node of the workspaces tree. It walks upward and gathers
    ''' folder names into a backslash path below the nearest node whose ImageKey is "workspace".
    ''' Example: for Root &gt; W (workspace) &gt; A &gt; B with B selected, the path becomes "B",
    ''' then "A\B". The walk then reaches W, which gives the name and tag; on the next pass W
    ''' matches the first test and the loop exits, leaving the path as "A\B".
    ''' </summary>
    Private Sub ImportfromCSVSetup(selectedNode As TreeNode, bolShowSelectedTab As Boolean)
        Dim tagid As String = ""
        Dim tagname As String = ""
        Dim tagpath As String = ""

        Dim tn As TreeNode = selectedNode
        ' A root node is never entered by the loop, so it supplies its own text and tag with an
        ' empty path.
        If IsNothing(tn.Parent) Then
            tagname = tn.Text
            tagid = tn.Tag
        End If

        Do Until tn.Parent Is Nothing
            If tn.ImageKey = "workspace" Then
                tagid = tn.Tag
                tagname = tn.Text
                Exit Do
            End If
            If tagpath = "" Then
                tagpath = tn.Text
            Else
                tagpath = tn.Text & "\" & tagpath
            End If
            tn = tn.Parent

            ' This check also covers a workspace at the root, which the loop condition would
            ' otherwise stop before examining.
            If tn.ImageKey = "workspace" Then
                tagname = tn.Text
                tagid = tn.Tag
            End If
        Loop
        ' The node's SelectedImageKey chooses the action, while the walk above tests ImageKey.
        ' Only folder, workspace and tab nodes set the target labels. Every other kind switches to
        ' metadata-workspace mode and leaves the labels untouched.
        Select Case selectedNode.SelectedImageKey
            Case "mymatters"
                rbCSVImportIntoMetadataWorkspaces.Checked = True
            Case "recentmatters"
                rbCSVImportIntoMetadataWorkspaces.Checked = True
            Case "myfavorites"
                rbCSVImportIntoMetadataWorkspaces.Checked = True
            Case "folder"

                lblWorkspaceID.Text = tagid
                lblWorkspaceName.Text = tagname
                txtWorkspaceFolder.Text = tagpath
                rbCSVImportIntoWorkspace.Checked = True
                ' The caller decides whether to jump to the CSV import tab after filling the
                ' target.
                If bolShowSelectedTab Then
                    TabControl1.SelectedTab = tabImportCSV
                End If

            Case "workspace"

                lblWorkspaceID.Text = tagid
                lblWorkspaceName.Text = tagname
                txtWorkspaceFolder.Text = tagpath
                rbCSVImportIntoWorkspace.Checked = True
                If bolShowSelectedTab Then
                    TabControl1.SelectedTab = tabImportCSV
                End If

            Case "tab"

                lblWorkspaceID.Text = tagid
                lblWorkspaceName.Text = tagname
                txtWorkspaceFolder.Text = tagpath
                rbCSVImportIntoWorkspace.Checked = True
                If bolShowSelectedTab Then
                    TabControl1.SelectedTab = tabImportCSV
                End If
            Case "subscriptions"
                rbCSVImportIntoMetadataWorkspaces.Checked = True
            Case "subscription"
                rbCSVImportIntoMetadataWorkspaces.Checked = True
            Case Else
                rbCSVImportIntoMetadataWorkspaces.Checked = True
        End Select

    End Sub

    Private Sub ImportFromCSVToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Uses the workspaces tree selection and always jumps to the CSV tab.
        ImportfromCSVSetup(tvMyMatters.SelectedNode, True)
    End Sub

    Private Sub ImportFromCSVToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ImportFromCSVToolStripMenuItem1.Click
        Dim tagid As String = ""
        Dim tagname As String = ""
        Dim tagpath As String = ""
        Dim tn As TreeNode = tvSearch.SelectedNode
        SaveSettings()
        ' Unlike ImportfromCSVSetup, this walk does not stop at a workspace node. It climbs to the
        ' root, takes the root as the workspace, and puts every node below the root into the path.
        ' Example: Root R > F > G with G selected gives the path "F\G" and the ID R.Tag.
        Do Until tn.Parent Is Nothing
            If tagpath = "" Then
                tagpath = tn.Text
            Else
                tagpath = tn.Text & "\" & tagpath
            End If
            tn = tn.Parent
        Loop

        tagid = tn.Tag
        tagname = tn.Text

        ' As in ImportfromCSVSetup, folder, workspace and tab nodes set the target. Here the CSV
        ' tab is always shown.
        Select Case tvSearch.SelectedNode.SelectedImageKey
            Case "folder"

                lblWorkspaceID.Text = tagid
                lblWorkspaceName.Text = tagname
                txtWorkspaceFolder.Text = tagpath
                rbCSVImportIntoWorkspace.Checked = True
                TabControl1.SelectedTab = tabImportCSV

            Case "workspace"

                lblWorkspaceID.Text = tagid
                lblWorkspaceName.Text = tagname
                txtWorkspaceFolder.Text = tagpath
                rbCSVImportIntoWorkspace.Checked = True
                TabControl1.SelectedTab = tabImportCSV

            Case "tab"

                lblWorkspaceID.Text = tagid
                lblWorkspaceName.Text = tagname
                txtWorkspaceFolder.Text = tagpath
                rbCSVImportIntoWorkspace.Checked = True
                TabControl1.SelectedTab = tabImportCSV
            Case Else
                rbCSVImportIntoMetadataWorkspaces.Checked = True
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds both drop-downs each time the menu opens, using the subkey names under the Folder
    ''' Mappings registry key, one subkey per saved list.
    ''' </summary>
    Private Sub ctmFolderMappings_Opening(sender As Object, e As CancelEventArgs) Handles ctmFolderMappings.Opening

        Dim regKey As Microsoft.Win32.RegistryKey
        Dim strName As String
        Dim LoadExportItem As ToolStripItem
        ' One handler instance serves every item. The handlers read the clicked item's text as the
        ' mapping name.
        Dim eventOpenHandler As New System.EventHandler(AddressOf OpenFolderMappingsList_Click)
        Dim eventSaveHandler As New System.EventHandler(AddressOf SaveFolderMappings_Click)

        Try

            ' Clearing first stops items from piling up each time the menu opens.
            LoadFolderMappingsToolStripMenuItem.DropDownItems.Clear()


            regKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Folder Mappings")
            If Not regKey Is Nothing Then

                For Each strName In regKey.GetSubKeyNames()
                    LoadExportItem = LoadFolderMappingsToolStripMenuItem.DropDown.Items.Add(strName, Nothing, eventOpenHandler)
                Next
                regKey.Close()

            End If
            SaveFolderMappingsToolStripMenuItem.DropDownItems.Clear()
            ' This fixed first entry is matched by its text in SaveFolderMappings_Click to trigger
            ' a save under a new name.
            SaveFolderMappingsToolStripMenuItem.DropDownItems.Add("Save as new folder mapping", Nothing, eventSaveHandler)

            regKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Folder Mappings")
            If Not regKey Is Nothing Then

                For Each strName In regKey.GetSubKeyNames()
                    LoadExportItem = SaveFolderMappingsToolStripMenuItem.DropDown.Items.Add(strName, Nothing, eventSaveHandler)
                Next


                regKey.Close()
            End If

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Loads the saved mapping named by the clicked item's text into lvCSVFolderMappings. The list
    ''' is cleared only if the subkey exists.
    ''' </summary>
    Private Sub OpenFolderMappingsList_Click(sender As Object, e As EventArgs)

        Dim regKey As Microsoft.Win32.RegistryKey
        Dim value As String
        Dim valueName As String

        Dim LVItem As ListViewItem
        Dim Locations() As String


        Try
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Folder Mappings\" & sender.text)
            If Not regKey Is Nothing Then
                lvCSVFolderMappings.Items.Clear()
                For Each valueName In regKey.GetValueNames()
                    value = regKey.GetValue(valueName)
                    ' Each non-empty value holds "metadata|folder". Its first two parts become the
                    ' item text and its first subitem. Rows are added in the order GetValueNames
                    ' returns them.
                    If value <> "" Then

                        ' A value without "|" makes Locations(1) throw. The Catch then ends the
                        ' load, leaving the list partly filled.
                        Locations = value.Split("|")

                        LVItem = lvCSVFolderMappings.Items.Add(Locations(0))
                        LVItem.SubItems.Add(Locations(1))
                    End If
                Next
                regKey.Close()
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub SaveFolderMappings_Click(sender As Object, e As EventArgs)

        Dim regKey As Microsoft.Win32.RegistryKey
        Dim value As String
        Dim valueName As String
        Dim LVItem As ListViewItem
        Dim Locations() As String
        Dim X As Integer

        Try
            ' The fixed "Save as new" item asks for a name; any other item is an existing list and
            ' is overwritten only after a Yes.
            If sender.text = "Save as new folder mapping" Then
                SaveNewFolderMapping()
            Else
                If MessageBox.Show("Overwrite existing saved list " & sender.text & "?", "Save export list", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                    regKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Folder Mappings\" & sender.text)
                    If Not regKey Is Nothing Then
                        ' Deleting the old subkey before recreating it removes numbered values
                        ' left over from a longer earlier list.
                        regKey.Close()
                        My.Computer.Registry.CurrentUser.DeleteSubKey("Software\TorneFen\MisaTor\Folder Mappings\" & sender.text)
                    End If

                    regKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\TorneFen\MisaTor\Folder Mappings\" & sender.text)
                    ' Values are named "1", "2", … in list order, each holding "text|first
                    ' subitem". Example: three rows give values 1 to 3.
                    X = 0
                    For Each LVItem In lvCSVFolderMappings.Items
                        X = X + 1
                        regKey.SetValue(X.ToString, LVItem.Text & "|" & LVItem.SubItems(1).Text)
                    Next

                    regKey.Close()
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub SaveNewFolderMapping()

        Dim regKey As Microsoft.Win32.RegistryKey
        Dim value As String
        Dim valueName As String
        Dim LVItem As ListViewItem
        Dim Locations() As String
        Dim X As Integer
        Dim MappingName As String

        ' InputBox returns an empty string on Cancel, which skips the save.
        MappingName = InputBox("Save Folder Mapping as : ")

        Try
            If MappingName <> "" Then


                ' Creates the parent key on first use so the named subkey below can be made.
                regKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Folder Mappings")
                If regKey Is Nothing Then
                    regKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\TorneFen\MisaTor\Folder Mappings")

                End If
                regKey.Close()

                ' An existing mapping with the same name is replaced with no prompt, unlike the
                ' overwrite path in SaveFolderMappings_Click.
                regKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Folder Mappings\" & MappingName)
                If Not regKey Is Nothing Then
                    regKey.Close()
                    My.Computer.Registry.CurrentUser.DeleteSubKey("Software\TorneFen\MisaTor\Folder Mappings\" & MappingName)
                End If


                regKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\TorneFen\MisaTor\Folder Mappings\" & MappingName)
                X = 0
                For Each LVItem In lvCSVFolderMappings.Items
                    X = X + 1
                    regKey.SetValue(X.ToString, LVItem.Text & "|" & LVItem.SubItems(1).Text)
                Next


                regKey.Close()

            End If

        Catch ex As Exception

        End Try


    End Sub


    Private Sub txtBatchSize_TextChanged(sender As Object, e As EventArgs) Handles txtBatchSize.TextChanged
        ' Any text that IsNumeric rejects empties the box. Values such as "1.5" or "-3" still
        ' pass.
        If Not IsNumeric(txtBatchSize.Text) Then txtBatchSize.Clear()
    End Sub

    Private Sub txtTimeout_TextChanged(sender As Object, e As EventArgs) Handles txtTimeout.TextChanged
        If Not IsNumeric(txtTimeout.Text) Then txtTimeout.Clear()
    End Sub

    Private Sub SaveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveToolStripMenuItem.Click
        SaveCSVFieldMappings()
    End Sub

    ''' <summary>
    ''' Writes one comma-separated entry per row of lvCSVImportFieldMappings, in list order, as
    ''' "column1|tag|column2|column3". LoadCSVFieldMappings pairs entries with rows by position.
    ''' Example: a mapped row and an unmapped row give "Title|name|a|b,&lt;SKIP&gt;|||".
    ''' </summary>
    Private Sub SaveCSVFieldMappings()
        'saves the csv to imanage field mappings only
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim value As String = ""
        If MessageBox.Show("This will overwrite existing saved setting, OK to continue?", "Save CSV field settings", MessageBoxButtons.YesNo) = DialogResult.Yes Then
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
            ' If the settings key does not exist, nothing is saved and no message is shown.
            If Not regKey Is Nothing Then
                For Each objItem As ListViewItem In lvCSVImportFieldMappings.Items
                    If objItem.SubItems(1).Text <> "" Then
                        If value = "" Then
                            value = objItem.SubItems(1).Text + "|" + objItem.Tag + "|" + objItem.SubItems(2).Text + "|" + objItem.SubItems(3).Text
                        Else
                            value = value + "," + objItem.SubItems(1).Text + "|" + objItem.Tag + "|" + objItem.SubItems(2).Text + "|" + objItem.SubItems(3).Text
                        End If
                    Else
                        ' A row with empty column 1 still takes a slot, stored as "<SKIP>|||", so
                        ' later rows keep their positions.
                        If value = "" Then
                            value = objItem.SubItems(1).Text & "<SKIP>|||"
                        Else
                            value = value & "," & objItem.SubItems(1).Text & "<SKIP>|||"
                        End If
                    End If
                Next

                regKey.SetValue("CSVFieldMappings", value)

                regKey.Close()

            End If

        End If

    End Sub

    Private Sub LoadToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LoadToolStripMenuItem.Click
        LoadCSVFieldMappings()
    End Sub

    ''' <summary>
    ''' Assigns saved entries to rows by position. An unmapped entry "&lt;SKIP&gt;|||" loads
    ''' "&lt;SKIP&gt;" into column 1 and an empty tag. Saving that row again yields
    ''' "&lt;SKIP&gt;|||", so the round trip is stable.
    ''' </summary>
    Private Sub LoadCSVFieldMappings()

        'Loads the saved imanage to csv mappings only
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim value As String = ""
        Dim Values() As String
        Dim Locations() As String
        Dim counter As Integer = 0

        regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)
        If Not regKey Is Nothing Then
            value = regKey.GetValue("CSVFieldMappings", "")
            If value <> "" Then
                Values = value.Split(",")
                For Each objItem As ListViewItem In lvCSVImportFieldMappings.Items
                    ' Per-row errors are swallowed. If there are fewer entries than rows,
                    ' Values(counter) throws and the remaining rows keep their contents.
                    Try
                        Locations = Values(counter).Split("|")
                        objItem.SubItems(1).Text = Locations(0)
                        objItem.Tag = Locations(1)
                        If Locations.Count > 2 Then
                            objItem.SubItems(2).Text = Locations(2)
                        End If
                        If Locations.Count > 3 Then
                            objItem.SubItems(3).Text = Locations(3)
                        End If
                        ' The counter moves only when the whole row succeeds. A row that fails
                        ' partway leaves the same entry for the next row.
                        counter = counter + 1

                    Catch ex As Exception

                    End Try
                Next
            End If
            regKey.Close()

        End If

    End Sub

    Private Sub cbDocClass_TextChanged(sender As Object, e As EventArgs) Handles cbDocClass.TextChanged
        ' Subclasses are fetched only once a library is selected. The subclass text is reset
        ' because the old value may not belong to the new class.
        If cbDocClass.Text <> "" And libraryid <> "" Then
            GetDocSubClasses(cbDocClass.Text)
            cbDocSubClass.Text = ""
        End If
    End Sub

    Private Sub GetDocSubClasses(docclass As String)
        Dim response As Object
        Dim url As String
        Try
            ' Any error, including a malformed response, is swallowed and leaves the list as far
            ' as it was filled.
            If cbDocClass.Text <> "" And libraryid <> "" Then
                ' Example URL: customerendpoint & "/libraries/L1/classes/DOC/subclasses". The
                ' guard tests cbDocClass.Text, but the URL uses the docclass argument.
                url = customerendpoint & "/libraries/" & libraryid & "/classes/" & docclass & "/subclasses"
                response = RestCall(url, "GET", bolAborted, "", 1, False, "GetDocSubClasses")

                ' The list is cleared before the response is checked, so a failed call leaves no
                ' subclasses to choose from.
                cbDocSubClass.Items.Clear()
                If Not response Is Nothing Then
                    ' The response is read late-bound as a dictionary whose "data" array holds
                    ' items with an "id" key.
                    If response.containskey("data") Then
                        response = response("data")
                        If response.length > 0 Then
                            For Each item In response
                                cbDocSubClass.Items.Add(item("id"))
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

    Private Sub EmailRequestForLicenseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EmailRequestForLicenseToolStripMenuItem.Click
        Dim frmLicenseRequest As New LicenseRequest

        ' The dialog opens modally with the client domain already filled in.
        frmLicenseRequest.lblDomain.Text = clientdomain

        frmLicenseRequest.ShowDialog()
    End Sub

    Private Sub CalculateSizeToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Commands stay disabled while ExportFromHere runs with the clicked item. bolJustSize is
        ' set to True beforehand and is not reset here.
        EnableCommands(False)
        bolJustSize = True
        ExportFromHere(sender)
        EnableCommands(True)
    End Sub

End Class
