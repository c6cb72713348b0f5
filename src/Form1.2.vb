' Reads saved settings from the current user's registry key and policy flags from the machine key
' when the main form loads, then fills the form's controls and module flags from them. After the
' form is shown, it fetches a version list over HTTP, compares versions, and may show a
' new-version dialog. The export and import lock-outs are only applied here when the machine key
' sets them. Smaller helpers keep most-recent-first autocomplete lists, read the domain from the
' signed-in user's UPN, and scan the metadata setting for an MD5 field. Option Compare Text makes
' every = string comparison below case-insensitive, so a stored "y" counts as "Y".
Option Compare Text
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Xml
Imports MisaTor.FileTypeDetector
Imports MisaTor.CyneRoLibrary
Imports MisaTor.CyneRoLibrary.Import
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim ucreg As Microsoft.Win32.RegistryKey
        Dim serverURL As String = ""
        Dim serverURLHistory As String = ""
        Dim UserIDHistory As String = ""
        Dim csved As String = ""
        Dim lastlowerfolder As String = ""
        Dim importtype As String = ""
        Dim css As String = ""
        Dim keywords As String = ""
        Dim lastExportType As String = ""
        Dim sCreds() As String
        Dim sUserID As String = ""
        lblWorkspaceID.Text = ""
        lblWorkspaceName.Text = ""
        SetupCSVContextMenuOptions()
        ToolTip1.SetToolTip(chkUseLongFilePaths, "Using long file paths on export will allow the application to create files over the usual 260 character limit of Windows" + vbCrLf + "But be aware that not all other applications support the long file paths" + vbCrLf + "Uncheck this option to keep file paths within the 260 character limit for better compatibility")
        ' Opens the user key writable and creates it if missing, so every later GetValue call and
        ' RestoreWindowSize have a live key to read from.
        ucreg = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
        If ucreg Is Nothing Then
            ucreg = My.Computer.Registry.CurrentUser.CreateSubKey(SOFTWARE_REG_ENTRY)
        End If
        Dim RegKeyLocalMachine As Microsoft.Win32.RegistryKey
        ' The machine key is opened read-only and may be Nothing; in that case the offline, import
        ' and export flags are not assigned here.
        RegKeyLocalMachine = My.Computer.Registry.LocalMachine.OpenSubKey(SOFTWARE_REG_ENTRY, False)
        ' Logging and skipping WebView2 checks both default to on when the value is absent.
        If ucreg.GetValue("Log", "Y") = "Y" Then
            bolLog = True
        Else
            bolLog = False
        End If
        If ucreg.GetValue("SkipWebView2Checks", "Y") = "Y" Then
            bolSkipWebView2Checks = True
        Else
            bolSkipWebView2Checks = False
        End If
        'get process affecting keys first
        If Not RegKeyLocalMachine Is Nothing Then
            ' Machine-wide policy values are read before the per-user options so that the
            ' lock-outs are applied before the rest of the form is set up.
            If RegKeyLocalMachine.GetValue("OfflineMode", "N") = "Y" Then
                bolOffline = True
                If chkDebug.Checked Then WriteLog(True, "DEBUG: OfflineMode=Y")
            Else
                bolOffline = False
                If chkDebug.Checked Then WriteLog(True, "DEBUG: OfflineMode=N")
            End If
            If RegKeyLocalMachine.GetValue("DisableImport", "N") = "Y" Then
                bolDisableImport = True
                ' DisableImport and DisableExport check their flag again, so the flag must be set
                ' before each call.
                DisableImport()
            Else
                bolDisableImport = False
            End If
            If RegKeyLocalMachine.GetValue("DisableExport", "N") = "Y" Then
                bolDisableExport = True
                DisableExport()
            Else
                bolDisableExport = False
            End If
        End If

        ' Only an exact "N" (in any case) or a missing value turns folder document display off;
        ' any other stored text turns it on.
        If ucreg.GetValue("ShowDocsInFolders", "N") = "N" Then
            bShowdocs = False
        Else
            bShowdocs = True
        End If


        txtServerURL.Text = ucreg.GetValue("ServerURL", "")

        txtExportTo.Text = ucreg.GetValue("LastExportLocation", "")
        If ucreg.GetValue("Debug", "N") = "Y" Then
            chkDebug.Checked = True
        Else
            chkDebug.Checked = False
        End If
        If ucreg.GetValue("ExportUsingFolderID", "N") = "Y" Then
            rbExportUsingFolderEndpoint.Checked = True
        Else
            rbExportUsingDocumentEndpoint.Checked = True
        End If

        Dim nConfigSetting As String
        ' Non-numeric stored values fall back to the default, e.g. a Timeout of "abc" shows "100";
        ' numeric text is copied as it stands.
        nConfigSetting = ucreg.GetValue("Timeout", "100")
        If IsNumeric(nConfigSetting) Then
            txtTimeout.Text = nConfigSetting
        Else
            txtTimeout.Text = "100"
        End If
        nConfigSetting = ucreg.GetValue("NonDocItemLimit", "500")
        If IsNumeric(nConfigSetting) Then
            txtNonDocItemLimit.Text = nConfigSetting
        Else
            txtNonDocItemLimit.Text = "500"
        End If

        cboEmailCreated.Text = ucreg.GetValue("ExportEmailCreatedDate", "Profile created date/time")
        cboEmailEdited.Text = ucreg.GetValue("ExportEmailEditedDate", "Profile edited date/time")

        nConfigSetting = ucreg.GetValue("PauseTime", "0")
        If IsNumeric(nConfigSetting) Then
            txtPauseTime.Text = nConfigSetting
        Else
            txtPauseTime.Text = "0"
        End If
        importretrycount = ucreg.GetValue("ImportRetryCount", "10")
        txtiManageUserID.Text = ucreg.GetValue("iManageUserID", "")

        LoginOptions()

        If ucreg.GetValue("ExportDocs", "Y") = "Y" Then
            chkDocs.Checked = True
        Else
            chkDocs.Checked = False
        End If
        If ucreg.GetValue("ExportEmails", "Y") = "Y" Then
            chkEmails.Checked = True
        Else
            chkEmails.Checked = False
        End If
        If ucreg.GetValue("SkipEmptyFolders", "Y") = "Y" Then
            chkSkipEmptyFolders.Checked = True
        Else
            chkSkipEmptyFolders.Checked = False
        End If
        If ucreg.GetValue("IgnoreDuplicateExports", "N") = "Y" Then
            chkIgnoreDuplicateExports.Checked = True
        Else
            chkIgnoreDuplicateExports.Checked = False
        End If
        If ucreg.GetValue("SkipSearchFolders", "N") = "Y" Then
            chkSkipSearchFolders.Checked = True
        Else
            chkSkipSearchFolders.Checked = False
        End If

        If ucreg.GetValue("LatestVersion", "N") = "Y" Then
            chkLatestVersionsOnly.Checked = True
        Else
            chkLatestVersionsOnly.Checked = False
        End If

        ' Lowercased before matching, so "Move" selects move; any other value, including a missing
        ' one, selects copy.
        importtype = ucreg.GetValue("ImportType", "copy").ToString.ToLower
        Select Case importtype
            Case "move"
                rbMove.Checked = True
            Case Else
                rbCopy.Checked = True
        End Select

        ' The check here is the reverse of the neighbouring options: only "N" clears the box, so
        ' any other stored text turns duplicate checking on.
        Dim duplicateCheckValue As Object = ucreg.GetValue("CheckForDuplicates", "N")
        If duplicateCheckValue = "N" Then
            chkCheckForDuplicates.Checked = False
        Else
            chkCheckForDuplicates.Checked = True
        End If

        If ucreg.GetValue("ImportKnownOnly", "Y") = "Y" Then
            chkImportKnownOnly.Checked = True
        Else
            chkImportKnownOnly.Checked = False
        End If

        cbExportType.Text = ucreg.GetValue("ExportType", "All Folders (Default)")

        If ucreg.GetValue("ViewZipFiles", "N").ToUpper = "Y" Then
            chkViewZipFiles.Checked = True
        Else
            chkViewZipFiles.Checked = False
        End If

        If ucreg.GetValue("ViewPSTMessages", "N").ToString.ToUpper = "Y" Then
            chkViewPSTMessages.Checked = True
        Else
            chkViewPSTMessages.Checked = False
        End If

        ' Needs the open user key, which is closed only at the end of this method.
        RestoreWindowSize(ucreg)

        If ucreg.GetValue("RemoveZipExtension", "N").ToString.ToUpper = "Y" Then
            chkRemoveZipExtension.Checked = True
        Else
            chkRemoveZipExtension.Checked = False
        End If

        If ucreg.GetValue("ExportUsingLongFilePaths", "N").ToUpper = "Y" Then
            chkUseLongFilePaths.Checked = True
        Else
            chkUseLongFilePaths.Checked = False
        End If

        txtExportFilenameFormat.Text = ucreg.GetValue("ExportFilenameFormat", "{name} ({document_number}v{version}).{extension}")
        ' When no date format is stored, the current culture's short date pattern is used, so the
        ' default differs between machines.
        txtExportFilenameDateFormat.Text = ucreg.GetValue("ExportFilenameDateFormat", CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)

        ' Runs after all the checkboxes above have been set from the registry.
        ValidateCheckbox()
        serverURLHistory = ucreg.GetValue("ServerURLHistory", "")
        Dim res4 As System.Windows.Forms.AutoCompleteStringCollection
        res4 = New System.Windows.Forms.AutoCompleteStringCollection
        If serverURLHistory <> "" Then
            ' The history is stored as one pipe-separated string, so "a|b" yields two suggestions;
            ' autocomplete is only switched on when some history exists.
            sCreds = serverURLHistory.Split("|")
            Dim keyword2 As String
            For Each keyword2 In sCreds
                res4.Add(keyword2)
            Next
            txtServerURL.AutoCompleteMode = AutoCompleteMode.SuggestAppend
            txtServerURL.AutoCompleteSource = AutoCompleteSource.CustomSource
            txtServerURL.AutoCompleteCustomSource = res4
        End If

        UserIDHistory = ucreg.GetValue("UserIDHistory", "")
        Dim res5 As New System.Windows.Forms.AutoCompleteStringCollection
        If UserIDHistory <> "" Then
            Dim UserIDHistoryList() As String = UserIDHistory.Split("|")
            For Each keyword2 As String In UserIDHistoryList
                res5.Add(keyword2)
            Next
            txtiManageUserID.AutoCompleteMode = AutoCompleteMode.SuggestAppend
            txtiManageUserID.AutoCompleteSource = AutoCompleteSource.CustomSource
            txtiManageUserID.AutoCompleteCustomSource = res5
        End If
        LoadReportSettings()
        WriteLog(bolLog, "*************** Processing Started *******************")
        WriteLog(bolLog, "CyneRo Work version : " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())

        Dim assemblyInfo = System.Reflection.Assembly.GetExecutingAssembly()
        ' The informational version string is preferred for display, and the assembly version is
        ' used when it is missing or empty.
        Dim version As String = assemblyInfo.GetCustomAttribute(Of AssemblyInformationalVersionAttribute)()?.InformationalVersion

        If String.IsNullOrEmpty(version) Then
            version = assemblyInfo.GetName().Version?.ToString()
        End If
        tsslVersion.Text = version
        tsslServer.ForeColor = Color.Red
        lvProgress.Columns.Add("Message", lvProgress.Width)
        lvProgress.View = View.Details

        ' Raises the per-host HTTP connection limit to at least 10 without lowering it, e.g. 2
        ' becomes 10 and 20 stays 20.
        ServicePointManager.DefaultConnectionLimit = Math.Max(ServicePointManager.DefaultConnectionLimit, 10)

        ' Both keys are released here, so anything that needs the registry later must open its own
        ' key.
        ucreg.Close()
        If RegKeyLocalMachine IsNot Nothing Then
            RegKeyLocalMachine.Close()
        End If

    End Sub

    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Dim ucreg As Microsoft.Win32.RegistryKey = Nothing

        Dim previous = Cursor.Current

        Try
            Me.Refresh()
            Cursor.Current = Cursors.WaitCursor
            'check for a newer version
            ucreg = My.Computer.Registry.CurrentUser.CreateSubKey(SOFTWARE_REG_ENTRY)
            If CheckForNewerVersion(System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()) Then

                WriteLog(bolLog, "There is a newer version of this application available" & vbCrLf & vbCrLf & "Please visit https://www.tornefen.com/downloads for details")
                tsmiNewerVersion.Visible = True
                tsmiNewerVersion.Enabled = True
                ' The dialog is shown only while suppression is "N"; ticking its checkbox stores
                ' "Y" and silences it until the check below resets it.
                If ucreg.GetValue("SupressNewVersionMessage", "N").ToString.ToLower = "n" Then
                    Dim newversiontipform As New frmNewVersionAvailable
                    newversiontipform.StartPosition = FormStartPosition.CenterParent
                    ' ToString(3) shows only major.minor.build to the user.
                    newversiontipform.CurrentVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(3)
                    ' latestAvailableVersion was set by CheckForNewerVersion just before, during
                    ' the same successful check.
                    newversiontipform.LatestVersion = latestAvailableVersion
                    newversiontipform.ShowDialog(Me)
                    ucreg.SetValue("SupressNewVersionMessage", If(newversiontipform.CheckBox1.Checked, "Y", "N"))
                    newversiontipform.Dispose()
                End If
            Else
                ' When no newer version is found the suppression is cleared, so the dialog appears
                ' again once a later release is published.
                ucreg.SetValue("SupressNewVersionMessage", "N")
                tsmiNewerVersion.Visible = False
                tsmiNewerVersion.Enabled = False
            End If
        Catch ex As Exception
            WriteLog(bolLog, "WARNING: in Form1_Shown checking for a newer version: " & ex.Message)
        Finally
            ' Restored in Finally so a failed check never leaves the wait cursor showing.
            Cursor.Current = previous

            If ucreg IsNot Nothing Then
                ucreg.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Turns off the export tabs and menu items; nothing in this file turns them back on.
    ''' </summary>
    Private Sub DisableExport()
        If bolDisableExport = True Then
            tpExportOptions.Enabled = False
            tpExportReporting.Enabled = False
            TabMarked.Enabled = False
            tabMetadata.Enabled = False
            ExportFromHereToolStripMenuItem.Enabled = False
            CalculateSizeToolStripMenuItem.Enabled = False
            MarkForExportToolStripMenuItem.Enabled = False
            tsmSearchExport.Enabled = False
            CalculateExportSizeToolStripMenuItem.Enabled = False
            tslSearchMark.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Turns off the import tabs and menu items when the import flag is set; a False flag leaves
    ''' every control unchanged.
    ''' </summary>
    Private Sub DisableImport()
        If bolDisableImport = True Then
            tpImportOptions.Enabled = False
            tabImportCSV.Enabled = False
            TabImportFromZIP.Enabled = False
            TabPST.Enabled = False
            ImportFoldersToolStripMenuItem.Enabled = False
            ImportFilesToolStripMenuItem.Enabled = False
            ImportFromCSVToolStripMenuItem.Enabled = False
            ImportFromPSTToolStripMenuItem.Enabled = False
            ImportFromZIPToolStripMenuItem.Enabled = False
            ImportFromHereToolStripMenuItem.Enabled = False
            tsmiSearchImportFiles.Enabled = False
            tsmiSearchImportFolders.Enabled = False
            ImportFromCSVToolStripMenuItem1.Enabled = False
            ImportFromZIPToolStripMenuItem1.Enabled = False
        Else

        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the downloaded version and the running version both parse and the
    ''' downloaded one is higher; any failure is logged and returns False.
    ''' </summary>
    Private Function CheckForNewerVersion(thisversion As String) As Boolean
        Dim latestversion As String = ""
        Try
            Dim req As HttpWebRequest = WebRequest.CreateHttp("http://www.tornefenfiles.com/public/tornefenapplicationversions.xml")
            ' Both timeouts are 5 seconds, so an unreachable server delays startup by only a few
            ' seconds while the wait cursor shows.
            req.Timeout = 5000
            req.ReadWriteTimeout = 5000
            Using resp As WebResponse = req.GetResponse()
                Using reader As XmlReader = XmlReader.Create(resp.GetResponseStream())
                    ' Takes the text of the first element with this name anywhere in the XML; if
                    ' there is none, latestversion stays empty and the parse below fails.
                    If reader.ReadToFollowing("misator") Then
                        latestversion = reader.ReadElementContentAsString().Trim()
                    End If
                End Using
            End Using
            Dim latestparsed As Version = Nothing
            Dim thisparsed As Version = Nothing
            If Not Version.TryParse(latestversion, latestparsed) OrElse Not Version.TryParse(thisversion, thisparsed) Then
                WriteLog(bolLog, $"WARNING: Unable to compare application versions (latest '{latestversion}', this '{thisversion}')")
                Return False
            End If
            ' Stored only after both strings parse, so a failed check never overwrites it.
            latestAvailableVersion = latestversion
            Return NormaliseVersion(latestparsed) > NormaliseVersion(thisparsed)

        Catch ex As Exception
            WriteLog(bolLog, "WARNING: Unable to check for newer application version: " & ex.Message)
        End Try
        Return False
    End Function

    Private Shared Function NormaliseVersion(v As Version) As Version
        Return New Version(v.Major, v.Minor, Math.Max(v.Build, 0), Math.Max(v.Revision, 0))
    End Function


    ''' <summary>
    ''' Runs whoami /upn and returns the text after the "@", or the whole output when there is no
    ''' "@", or an empty string if the process cannot run.
    ''' </summary>
    Private Function GetDomainFromUserUPN() As String
        Dim objProcess As New Process
        Dim ProcessInfo As New ProcessStartInfo("whoami", "/upn")
        Dim result As String
        Try
            ProcessInfo.UseShellExecute = False
            ProcessInfo.RedirectStandardOutput = True

            objProcess.StartInfo = ProcessInfo
            objProcess.Start()

            ' Standard output is read to the end before WaitForExit, so the child cannot block on
            ' a full output pipe while this method waits.
            Using objStreamReader As StreamReader = objProcess.StandardOutput
                result = objStreamReader.ReadToEnd()
            End Using
            objProcess.WaitForExit()

            ' Removes the line break that whoami appends; then "a@b" gives "b".
            result = result.Replace(vbCrLf, "")
            If result.Contains("@") Then
                'only want to return the domain
                result = result.Split("@")(1)
            End If

        Catch ex As Exception
            result = ""
        Finally
            objProcess.Dispose()
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Keeps the server URL suggestions as a most-recent-first list of at most 20 entries; the text
    ''' already in the list keeps its position.
    ''' </summary>
    Private Sub AddServerWord()
        'add the server name to the start of the word list
        Try
            If txtServerURL.Text.Trim.Length = 0 Then Exit Sub
            ' This Contains is a collection method, not the = operator, so Option Compare Text
            ' does not apply and an entry in different case is added as a new one.
            If Not txtServerURL.AutoCompleteCustomSource.Contains(txtServerURL.Text) Then
                ' When 20 entries already exist the oldest, last one is dropped before the insert,
                ' so the count stays at 20.
                If txtServerURL.AutoCompleteCustomSource.Count > 19 Then
                    txtServerURL.AutoCompleteCustomSource.RemoveAt(txtServerURL.AutoCompleteCustomSource.Count - 1)
                End If
                txtServerURL.AutoCompleteCustomSource.Insert(0, txtServerURL.Text)
            End If
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in AddServerWord")
            WriteExceptionLog("ERROR: in AddServerWord")
        End Try

    End Sub

    ''' <summary>
    ''' Works the same way as AddServerWord, but for user IDs with a cap of 10 entries.
    ''' </summary>
    Private Sub AddUserIDWord()
        'add user ID to the ID list
        Try
            If txtiManageUserID.Text.Trim.Length = 0 Then Exit Sub
            If Not txtiManageUserID.AutoCompleteCustomSource.Contains(txtiManageUserID.Text) Then
                If txtiManageUserID.AutoCompleteCustomSource.Count > 9 Then
                    txtiManageUserID.AutoCompleteCustomSource.RemoveAt(txtiManageUserID.AutoCompleteCustomSource.Count - 1)
                End If
                txtiManageUserID.AutoCompleteCustomSource.Insert(0, txtiManageUserID.Text)
            End If

        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in AddUserIDWord")
            WriteExceptionLog("ERROR: in AddUserIDWord")
        End Try

    End Sub

    ''' <summary>
    ''' The Metadata setting is a comma-separated list whose entries hold a field name before any
    ''' "^"; for example "Name^x, MD5^y" returns True.
    ''' </summary>
    Private Function IsMD5MetadataSelected() As Boolean
        'check if MD5 field has been selected
        Try
            Dim sMetadata As String = GetRegSetting("Metadata", "")
            ' An empty setting splits into one empty entry, which never matches, so the result is
            ' False.
            For Each field As String In sMetadata.Split(",")
                If field.Split("^")(0).Trim.ToLower = "md5" Then
                    Return True
                End If
            Next
        Catch ex As Exception

        End Try
        ' Also reached when reading or splitting the setting throws, because the Catch ignores the
        ' exception.
        Return False
    End Function

End Class
