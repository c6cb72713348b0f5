Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Xml

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Context Menu Code"

    ''' <summary>
    ''' Adds a top-level menu entry whose Tag holds the placeholder name. Clicking it runs
    ''' mnuAddField_Click, which turns that Tag into "{tag}" text in the export filename format box.
    ''' </summary>
    Private Sub BuildContextMenu(cms As ContextMenuStrip, name As String, tag As String)

        Dim tsmi As New ToolStripMenuItem(name)

        AddHandler tsmi.Click, AddressOf mnuAddField_Click
        tsmi.Tag = tag
        cms.Items.Add(tsmi)

    End Sub

    ''' <summary>
    ''' The new item is created as a ToolStripMenuItem and returned, so the caller can pass it to
    ''' BuildContextSubMenu to hang placeholder entries under it.
    ''' </summary>
    Private Function CreateContextSubMenu(cms As ContextMenuStrip, submenuname As String) As ToolStripItem

        Dim tsmi As New ToolStripMenuItem(submenuname)

        cms.Items.Add(tsmi)
        Return tsmi

    End Function
    ''' <summary>
    ''' Does the same as BuildContextMenu, but adds the entry to a submenu's DropDownItems instead
    ''' of the strip itself. The click handler and the Tag convention are shared.
    ''' </summary>
    Private Sub BuildContextSubMenu(tsmi As ToolStripMenuItem, name As String, tag As String)

        Dim tsmi2 As New ToolStripMenuItem(name)
        AddHandler tsmi2.Click, AddressOf mnuAddField_Click
        tsmi2.Tag = tag
        tsmi.DropDownItems.Add(tsmi2)

    End Sub
    ''' <summary>
    ''' Shared click handler for every placeholder entry. A Tag of "default" (any case, since it is
    ''' lowered first) replaces the whole format string. Any other Tag is wrapped in braces and
    ''' inserted at the caret; for example, a Tag of "version" inserts "{version}".
    ''' </summary>
    Private Sub mnuAddField_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim t As TextBox
        Dim tsmi As ToolStripMenuItem
        tsmi = CType(sender, ToolStripMenuItem)
        t = txtExportFilenameFormat
        ' sender is typed as Object, so .tag is resolved late-bound at run time rather than
        ' through the tsmi variable.
        If sender.tag.ToString.ToLower = "default" Then
            t.Text = "{name} ({document_number}v{version}).{extension}"
        Else
            ' SelectedText replaces the current selection, or inserts at the caret when nothing is
            ' selected. The caret is then moved to the end of the whole text, not just past the
            ' inserted placeholder.
            t.SelectedText = "{" & sender.tag + "}"
            t.SelectionStart = t.TextLength
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Appends the string as-is. Nothing checks for duplicates, so calling this twice with the same
    ''' value lists it twice.
    ''' </summary>
    Private Sub AddSearchFields(ByVal cb As ComboBox, ByVal s As String)

        cb.Items.Add(s)

    End Sub
    ''' <summary>
    ''' Gets one product's license status by trying the online license first (unless bolOffline is
    ''' set), then the cached local file while the status is still "nolicense". It returns
    ''' "licensed", "expired", "nolicense" or "Error". Through ByRef, expirydate receives the parsed
    ''' expiry when the product was found, and location ends as "online", "local", "missing" or
    ''' "Error". CheckLicenses shows that location value to the user as the license source.
    ''' </summary>
    Private Function CheckEncodedLicense(ByRef licenseproduct As String, ByRef expirydate As Date, ByRef location As String, forceonline As Boolean) As String

        Dim ds As New DataSet
        Dim localappdatalicensefile As String
        Dim localxsdfile As String
        ' The local file is the per-user cache written by DownloadLocalLicenseFile after a
        ' successful online check. The XSD is expected beside the executable.
        localappdatalicensefile = Environ("Appdata") & "\MisaTor\encodedlicense.xml"
        localxsdfile = Application.StartupPath & "\encodedlicense.xsd"
        Dim response As String
        Dim encryptedText As String = ""
        Dim sr As StreamReader
        Dim s As Stream
        Dim xsdstream As Stream
        Dim request As HttpWebRequest
        Dim request2 As HttpWebRequest
        Dim response1 As HttpWebResponse
        Dim response2 As HttpWebResponse
        Dim licensevalid As Boolean = False
        ' Starting at "nolicense" means offline mode, or an online check that finds nothing, falls
        ' through to the local-file check below.
        Dim status As String = "nolicense"
        Try

            If bolOffline Then
                status = "nolicense"
            Else
                Try
                    ' Set before the request so CheckLicenseXML sees "online" and refreshes the
                    ' local cache when the license is valid.
                    location = "online"

                    ' Create the web request  
                    request = CType(WebRequest.Create(onlinelicensefile), HttpWebRequest)
                    request2 = CType(WebRequest.Create(onlinexsdfile), HttpWebRequest)
                    ' Get response  
                    response1 = CType(request.GetResponse(), HttpWebResponse)
                    ' Both responses are fetched before any status is checked. Most HTTP failures
                    ' surface as a WebException from GetResponse and land in the Catch below. The
                    ' Else branch only covers non-OK responses that return normally.
                    response2 = CType(request2.GetResponse(), HttpWebResponse)
                    ' Get the response stream into a reader  
                    If response1.StatusCode = HttpStatusCode.OK Then
                        s = response1.GetResponseStream()
                        xsdstream = response2.GetResponseStream()
                        sr = New StreamReader(s)
                        response = sr.ReadToEnd()
                        ' The online payload is decrypted with onlineencryptionpassword. The local
                        ' cache uses clientdomain as its key instead, so a cached file only
                        ' decrypts for the domain that wrote it.
                        Dim ep As New Encrypt(onlineencryptionpassword)

                        encryptedText = ep.DecryptData(response)

                        ds.ReadXmlSchema(xsdstream)
                    Else
                        location = "missing"
                        encryptedText = ""
                        ' Throwing here sends control to the inner Catch, which logs the error and
                        ' leaves location as "missing".
                        Throw New Exception("Could Not retrieve document from the URL, response code:  " & CInt(response1.StatusCode))
                    End If
                    ' CheckLicenseXML may change status, expirydate and location through its ByRef
                    ' parameters; the returned Boolean is only kept here.
                    licensevalid = CheckLicenseXML(licenseproduct, encryptedText, expirydate, location, status)
                Catch ex As Exception
                    WriteLog(bolLog, "ERROR: in CheckEncodedLicense 2: " & ex.Message)
                    WriteLog(bolLog, "ERROR: Failed trying to check online license files: " & onlinelicensefile & ", " & onlinexsdfile)
                    WriteExceptionLog("ERROR: in CheckEncodedLicense 2: " & ex.Message)
                    WriteExceptionLog("ERROR: Failed trying to check online license files: " & onlinelicensefile & ", " & onlinexsdfile)
                    ' Using "missing" rather than "Error" keeps the local fallback open after a
                    ' network failure.
                    location = "missing"
                    encryptedText = ""
                    licensevalid = False
                End Try
            End If

            ' Option Compare Text makes this comparison case-insensitive, so the "Error" that
            ' CheckLicenseXML sets on a parse failure skips the local fallback. An online result
            ' of "expired" or "licensed" also skips it. A domain that is missing from the online
            ' file leaves "nolicense", so the local file is tried.
            If status = "nolicense" And location <> "error" Then
                ' Passing forceonline as True bypasses the cache entirely. And (not AndAlso)
                ' evaluates all three conditions every time.
                If File.Exists(localappdatalicensefile) And File.Exists(localxsdfile) And forceonline = False Then
                    Try
                        location = "local"
                        Dim sr2 As StreamReader = My.Computer.FileSystem.OpenTextFileReader(localappdatalicensefile)
                        encryptedText = sr2.ReadToEnd()
                        sr2.Close()
                        ' This uses the same key DownloadLocalLicenseFile encrypted the cache
                        ' with.
                        Dim ep As New Encrypt(clientdomain)

                        encryptedText = ep.DecryptData(encryptedText)

                        ds.ReadXmlSchema(localxsdfile)
                        licensevalid = CheckLicenseXML(licenseproduct, encryptedText, expirydate, location, status)
                    Catch ex As Exception
                        WriteLog(bolLog, "ERROR in CheckEncodedLicense 1: " & ex.Message)
                        WriteLog(bolLog, "Failed trying To check local license files: " & localappdatalicensefile & ", " & localxsdfile)
                        WriteExceptionLog("ERROR in CheckEncodedLicense 1: " & ex.Message)
                        WriteExceptionLog("Failed trying To check local license files: " & localappdatalicensefile & ", " & localxsdfile)
                        location = "missing"
                        encryptedText = ""
                        licensevalid = False
                    End Try
                End If
            End If
        Catch ex As Exception
            ' Only exceptions thrown outside the two inner Try blocks reach here. status becomes
            ' "Error", which CheckLicenses treats like a missing license.
            location = "Error"
            status = "Error"
            expirydate = Now
            Dim errorline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in CheckEncodedLicense: Line number " & errorline & " : " & ex.Message)
            WriteExceptionLog("ERROR: in CheckEncodedLicense: Line number " & errorline & " : " & ex.Message)
        End Try
        Return status

    End Function
    ''' <summary>
    ''' Parses the decrypted XML into a fresh DataSet and looks for a Domain row whose DomainName
    ''' matches clientdomain, either alone or in a comma-separated list. Under that row it searches
    ''' the child Product rows for licenseproduct, parses the d/m/y expirydate and compares it with
    ''' the current time. It returns True and sets status "licensed" only for an unexpired match,
    ''' sets "expired" for a past date, and otherwise leaves "nolicense".
    ''' </summary>
    Private Function CheckLicenseXML(ByVal licenseproduct As String, ByVal decodedtext As String, ByRef expirydate As Date, ByRef location As String, ByRef status As String) As Boolean

        Dim ds As New DataSet
        Dim expirydatedmy As String
        Dim edate As String
        Dim emonth As String
        Dim eyear As String
        Dim sdomains() As String
        Try
            CheckLicenseXML = False
            status = "nolicense"


            ' An empty string, such as after a failed fetch, skips parsing and keeps the
            ' "nolicense" defaults.
            If decodedtext <> "" Then
                Dim strr As New StringReader(decodedtext)
                Dim stxRd As XmlReader = System.Xml.XmlReader.Create(strr)
                ds.ReadXml(stxRd)
                ' If the XML has no Domain element, t is Nothing and t.Rows throws, which the
                ' Catch reports by setting location to "Error".
                Dim t As DataTable = ds.Tables("Domain")
                For Each r As DataRow In t.Rows
                    Debug.Print(r("DomainName"))
                    ' Names are split exactly on commas without trimming. "a.com, b.com" therefore
                    ' yields " b.com", with its leading space kept in the comparison.
                    If r("DomainName").ToString.Contains(",") Then
                        sdomains = r("DomainName").ToString.Split(","c)

                        For Each s As String In sdomains
                            If clientdomain.ToUpper = s.ToUpper Then
                                ' Walks the Product rows nested under this Domain row through the
                                ' Domain_Product relation.
                                For Each cr As DataRow In r.GetChildRows("Domain_Product")
                                    If cr("ProductName").toupper = licenseproduct.ToUpper Then
                                        expirydatedmy = cr("expirydate")
                                        ' The date is read as day/month/year. For "31/12/2030",
                                        ' edate is "31", emonth is "12" and eyear is "2030", which
                                        ' gives 31 Dec 2030 at midnight. Because Now includes the
                                        ' time, the license counts as expired from the start of
                                        ' that day.
                                        edate = expirydatedmy.Split("/"c)(0)
                                        emonth = expirydatedmy.Split("/"c)(1)
                                        eyear = expirydatedmy.Split("/"c)(2)
                                        expirydate = New DateTime(eyear, emonth, edate)
                                        If expirydate > Now() Then
                                            If location = "online" Then
                                                ' The cache is refreshed only after an online
                                                ' success, so reading the local file never rewrites
                                                ' it.
                                                DownloadLocalLicenseFile(ds)
                                            End If
                                            CheckLicenseXML = True
                                            status = "licensed"
                                        Else
                                            status = "expired"
                                        End If
                                        Exit For
                                    End If
                                Next
                                ' This Exit For leaves only the loop over the listed names. The
                                ' scan of Domain rows continues, so a later row matching the
                                ' client domain can still change status and expirydate.
                                Exit For
                            End If
                        Next
                    Else
                        If clientdomain.ToUpper = r("DomainName").toupper Then
                            For Each cr As DataRow In r.GetChildRows("Domain_Product")
                                If cr("ProductName").toupper = licenseproduct.ToUpper Then
                                    expirydatedmy = cr("expirydate")
                                    edate = expirydatedmy.Split("/"c)(0)
                                    emonth = expirydatedmy.Split("/"c)(1)
                                    eyear = expirydatedmy.Split("/"c)(2)
                                    expirydate = New DateTime(eyear, emonth, edate)
                                    If expirydate > Now() Then
                                        If location = "online" Then
                                            DownloadLocalLicenseFile(ds)
                                        End If
                                        CheckLicenseXML = True
                                        status = "licensed"
                                    Else
                                        status = "expired"
                                    End If
                                    Exit For
                                End If
                            Next
                            ' Here Exit For leaves the Domain row loop. The first single-name row
                            ' that matches ends the search, even when it lists no matching
                            ' product.
                            Exit For
                        End If

                    End If
                Next
            End If
        Catch ex As Exception
            Dim errorline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in CheckLicenseXML: Line number " & errorline & " : " & ex.Message)
            WriteLog(bolLog, "Failed trying to interpret " & location & " license XML")
            WriteExceptionLog("ERROR: in CheckLicenseXML: Line number " & errorline & " : " & ex.Message)
            WriteExceptionLog("Failed trying to interpret " & location & " license XML")
            ' Setting "Error" makes CheckEncodedLicense skip the local fallback for this result.
            location = "Error"
        End Try
    End Function
    ''' <summary>
    ''' Caches a trimmed copy of the online license for offline use. Every Domain row whose
    ''' DomainName is not exactly clientdomain (ignoring case) is dropped, so comma-list rows are
    ''' not kept; a row "a.com,b.com" is removed even for clientdomain "a.com". The rest is written
    ''' as XML, encrypted with clientdomain, and saved to the per-user AppData path.
    ''' </summary>
    Private Sub DownloadLocalLicenseFile(ds As DataSet)
        Dim ds2 As New DataSet
        Dim dtfrom As New DataTable
        Dim dtto As New DataTable
        Dim passdt As DataTable
        Dim xl As String
        Dim writerstring As StringWriter
        Dim encryptedstring As String
        Try
            ds2 = ds.Copy
            passdt = ds2.Tables("Domain")
            ' Iterating backwards means each removal only shifts rows that have already been
            ' visited.
            For d As Integer = passdt.Rows.Count - 1 To 0 Step -1
                If clientdomain.ToUpper <> passdt.Rows(d).Item("DomainName").toupper Then
                    passdt.Rows.Remove(passdt.Rows(d))
                End If
            Next

            writerstring = New StringWriter()
            ' Only the data is written. The local check reads the XSD from the application folder
            ' separately.
            ds2.WriteXml(writerstring, XmlWriteMode.IgnoreSchema)
            xl = writerstring.ToString

            Dim ep As New Encrypt(clientdomain)

            encryptedstring = ep.EncryptData(xl)
            Dim sw As StreamWriter
            ' The StreamWriter overwrites any existing cache. If the folder does not exist, it
            ' throws, and the Catch only logs the error.
            sw = New StreamWriter(Environ("Appdata") & "\MisaTor\encodedlicense.xml")
            sw.Write(encryptedstring)
            sw.Close()
            WriteLog(bolLog, "Local license file downloaded to " & Environ("Appdata") & "\MisaTor\encodedlicense.xml")

        Catch ex As Exception
            Dim errorline As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in DownloadLocalLicenseFile: Line number " & errorline & " : " & ex.Message)
            WriteExceptionLog("ERROR: in DownloadLocalLicenseFile: Line number " & errorline & " : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Works out clientdomain, then checks the Pro and Std licenses for export and import. From the
    ''' results it sets the licensed flags, document limits and status-menu texts, and enables or
    ''' hides the Pro-only controls. Pro always takes precedence over Std.
    ''' </summary>
    Private Sub CheckLicenses()

        Dim skey As Microsoft.Win32.RegistryKey
        ' The user key is opened read-only and created if it is missing. Later it is only read,
        ' for BatchSize.
        skey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)
        If skey Is Nothing Then
            skey = My.Computer.Registry.CurrentUser.CreateSubKey(SOFTWARE_REG_ENTRY)
        End If

        Dim skeymachine As Microsoft.Win32.RegistryKey
        ' If the machine key is absent, tempdomain and testdomain stay empty and the detected
        ' domain is used.
        skeymachine = My.Computer.Registry.LocalMachine.OpenSubKey(SOFTWARE_REG_ENTRY, False)
        Dim tempdomain As String = ""
        Dim testdomain As String = ""


        Dim doclimit As String
        Dim exportlicensefile As String = ""
        Dim importlicensefile As String = ""
        Dim importproFile As String = ""
        Dim exportproFile As String = ""
        Dim importexpirydate As Date
        Dim importProexpirydate As Date
        Dim exportexpirydate As Date
        Dim exportProexpirydate As Date

        If Not skeymachine Is Nothing Then
            tempdomain = skeymachine.GetValue("tempdomain", "")

            ' A temp domain is accepted only with the "temp." prefix. StartsWith is
            ' case-sensitive, unlike the = comparisons under Option Compare Text.
            If Not tempdomain.StartsWith("temp.") Then
                tempdomain = ""
            End If
            If chkDebug.Checked = True Then
                WriteLog(True, "DEBUG: TempDomain=" & tempdomain)
            End If
            testdomain = skeymachine.GetValue("testdomain", "")
            If chkDebug.Checked = True Then
                WriteLog(True, "DEBUG: TestDomain=" & testdomain)
            End If
        End If


        If tempdomain <> "" Then
            WriteLog(bolLog, "Temp domain set to " & tempdomain)
        End If
        If testdomain <> "" Then
            WriteLog(bolLog, "Test domain set to " & testdomain)
        End If


        ' The order of precedence is testdomain, then the temp domain, then the machine's DNS
        ' domain, then the user's UPN domain, then the machine name. With tempdomain "temp.x" and
        ' an empty testdomain, clientdomain becomes "temp.x".
        If tempdomain = "" Then
            clientdomain = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties.DomainName
        Else
            clientdomain = tempdomain
        End If


        If testdomain <> "" Then
            clientdomain = testdomain
        End If
        If clientdomain = "" Then
            clientdomain = GetDomainFromUserUPN()
        End If
        If clientdomain = "" Then
            clientdomain = Environment.MachineName
        End If

        WriteLog(bolLog, "Client Domain: " & clientdomain)
        WriteLog(bolLog, "OfflineMode: " & bolOffline.ToString)

        WriteLog(bolLog, "Checking Export license")
        ' The Std product is checked only when Pro is not licensed. exportproFile receives the
        ' location ("online" or "local"), and that value appears in the log and menu text.
        ExportProlicensestatus = CheckEncodedLicense("ucexportworkpro", exportProexpirydate, exportproFile, False)

        If ExportProlicensestatus <> "licensed" Then
            Exportlicensestatus = CheckEncodedLicense("ucexportwork", exportexpirydate, exportlicensefile, False)
        End If

        WriteLog(bolLog, "Checking Import license")
        ImportProlicensestatus = CheckEncodedLicense("garvotraworkpro", importProexpirydate, importproFile, False)

        If ImportProlicensestatus <> "licensed" Then
            Importlicensestatus = CheckEncodedLicense("garvotrawork", importexpirydate, importlicensefile, False)
        End If

        If tempdomain = "" Then
            tsLicense.Text = "Licenses for " & clientdomain
        Else
            tsLicense.Text = "Licenses for (Temp Domain) " & clientdomain
        End If

        ' A licensed Pro sets both export limits from the user's BatchSize value, falling back to
        ' batchnum if the value is missing or not numeric. Expired or absent Pro sets both limits
        ' to 10.
        Select Case ExportProlicensestatus
            Case "licensed"
                bolLicensedExportPro = True
                bolLicensedExport = False
                WriteLog(bolLog, "Export Pro Licensed to " & clientdomain & " (" & exportproFile & " - expires " & exportProexpirydate.ToLongDateString & ")")
                tsmUCExportLicense.Text = "Export Pro license " & exportproFile & " - expires " & exportProexpirydate.ToString("d MMM yyyy")
                If Not skey Is Nothing Then
                    ' GetValue returns the default batchnum text when the value is missing.
                    ' IsNumeric then guards the assignment to the limit fields.
                    doclimit = skey.GetValue("BatchSize", batchnum.ToString)
                    If IsNumeric(doclimit) Then
                        doclimitexport = doclimit
                        doclimitexportpro = doclimit
                    Else
                        doclimitexport = batchnum
                        doclimitexportpro = batchnum
                    End If
                    txtBatchSize.Text = doclimitexport.ToString
                Else
                    doclimitexport = batchnum
                    doclimitexportpro = batchnum
                End If
                WriteLog(bolLog, "Batch Size set to " & doclimitexport.ToString)
            Case "expired"
                bolLicensedExportPro = False
                WriteLog(bolLog, "Export Pro License expired on " & exportProexpirydate.ToLongDateString & " for " & clientdomain)
                tsmUCExportLicense.Text = "Export Pro License expired on " & exportProexpirydate.ToString("d MMM yyyy")
                doclimitexport = 10
                doclimitexportpro = 10
            Case Else
                bolLicensedExportPro = False
                WriteLog(bolLog, "No Export Pro license found for " & clientdomain)
                tsmUCExportLicense.Text = "No Export Pro license found"
                doclimitexport = 10
                doclimitexportpro = 10
        End Select

        ' Std results are applied only without Pro. When Pro has expired, the Std "expired" and
        ' "not found" messages are suppressed, so with Pro expired and no Std license the menu
        ' keeps "Export Pro License expired on ...".
        If bolLicensedExportPro = False Then
            Select Case Exportlicensestatus
                Case "licensed"
                    bolLicensedExport = True
                    WriteLog(bolLog, "Export Std Licensed to " & clientdomain & " (" & exportlicensefile & " - expires " & exportexpirydate.ToLongDateString & ")")
                    tsmUCExportLicense.Text = "Export Std license " & exportlicensefile & " - expires " & exportexpirydate.ToString("d MMM yyyy")
                    If Not skey Is Nothing Then
                        doclimit = skey.GetValue("BatchSize", batchnum.ToString)
                        If IsNumeric(doclimit) Then
                            doclimitexport = doclimit
                            doclimitexportpro = 10
                        Else
                            doclimitexport = batchnum
                            doclimitexportpro = batchnum
                        End If
                        txtBatchSize.Text = doclimitexport.ToString
                    Else
                        doclimitexport = batchnum
                        doclimitexportpro = 10
                    End If
                    WriteLog(bolLog, "Batch Size set to " & doclimitexport.ToString)
                Case "expired"
                    bolLicensedExport = False
                    If ExportProlicensestatus <> "expired" Then
                        WriteLog(bolLog, "Export Std License expired on " & exportexpirydate.ToLongDateString & " for " & clientdomain)
                        tsmUCExportLicense.Text = "Export Std License expired on " & exportexpirydate.ToString("d MMM yyyy")
                    End If
                    doclimitexport = 10
                    doclimitexportpro = 10
                Case Else
                    bolLicensedExport = False
                    If ExportProlicensestatus <> "expired" Then
                        WriteLog(bolLog, "No Export Std license found for " & clientdomain)
                        tsmUCExportLicense.Text = "No Export Std license found"
                    End If
                    doclimitexport = 10
                    doclimitexportpro = 10
            End Select
        End If
        Select Case ImportProlicensestatus
            Case "licensed"
                bolLicensedImportPro = True
                bolLicensedImport = False
                WriteLog(bolLog, "Import Pro Licensed to " & clientdomain & " (" & importproFile & " - expires " & importProexpirydate.ToLongDateString & ")")
                tsmGarvoTraLicense.Text = "Import Pro license " & importproFile & " - expires " & importProexpirydate.ToString("d MMM yyyy")
                ' Import limits become -1 when licensed, rather than taking a batch size; the
                ' registry BatchSize is not read for import.
                doclimitimport = -1
                doclimitimportpro = -1
            Case "expired"
                bolLicensedImportPro = False
                WriteLog(bolLog, "Import Pro License expired on " & importProexpirydate.ToLongDateString & " for " & clientdomain)
                tsmGarvoTraLicense.Text = "Import Pro License expired on " & importProexpirydate.ToString("d MMM yyyy")
                doclimitimport = 10
                doclimitimportpro = 10
            Case Else
                bolLicensedImport = False
                WriteLog(bolLog, "No Import Pro license found for " & clientdomain)
                tsmGarvoTraLicense.Text = "No Import Pro license found"
                doclimitimport = 10
                doclimitimportpro = 10
        End Select
        ' The same pattern as export applies here: Std is applied only without Pro, and its
        ' failure messages are skipped when Pro has expired, so the Pro expiry text stays visible.
        If bolLicensedImportPro = False Then
            Select Case Importlicensestatus
                Case "licensed"
                    bolLicensedImport = True
                    WriteLog(bolLog, "Import Std Licensed to " & clientdomain & " (" & importlicensefile & " - expires " & importexpirydate.ToLongDateString & ")")
                    tsmGarvoTraLicense.Text = "Import Std license " & importlicensefile & " - expires " & importexpirydate.ToString("d MMM yyyy")
                    doclimitimport = -1
                    doclimitimportpro = 10
                Case "expired"
                    bolLicensedImport = False
                    If ImportProlicensestatus <> "expired" Then
                        WriteLog(bolLog, "Import Std License expired on " & importexpirydate.ToLongDateString & " for " & clientdomain)
                        tsmGarvoTraLicense.Text = "Import Std License expired on " & importexpirydate.ToString("d MMM yyyy")

                    End If
                    doclimitimport = 10
                    doclimitimportpro = 10
                Case Else
                    bolLicensedImport = False
                    If ImportProlicensestatus <> "expired" Then
                        WriteLog(bolLog, "No Import Std license found for " & clientdomain)
                        tsmGarvoTraLicense.Text = "No Import Std license found"

                    End If
                    doclimitimport = 10
                    doclimitimportpro = 10
            End Select
        End If

        ' " (Disabled)" is appended after the license text has been chosen, so it follows whatever
        ' message was set above.
        If bolDisableImport = True Then
            tsmGarvoTraLicense.Text &= " (Disabled)"
        End If

        If bolDisableExport = True Then
            tsmUCExportLicense.Text &= " (Disabled)"
        End If

        ' These labels are visible only when Import Pro is not licensed. The test-report button is
        ' enabled only with Import Pro.
        If bolLicensedImportPro Then
            Me.lblImportProCSV.Visible = False
            Me.lblImportProPST.Visible = False
            Me.lblImportProZIP.Visible = False
            btnTestReport.Enabled = True
        Else
            Me.lblImportProCSV.Visible = True
            Me.lblImportProPST.Visible = True
            Me.lblImportProZIP.Visible = True
            btnTestReport.Enabled = False
        End If

        ' Without Export Pro, the report option is unchecked and every report setting control is
        ' disabled. The licensed branch only hides the label and re-enables nothing.
        If bolLicensedExportPro Then
            Me.lblExportReporting.Visible = False
        Else
            Me.lblExportReporting.Visible = True
            Me.chkExportReport.Checked = False
            Me.chkExportReport.Enabled = False
            Me.btnSelectLogo.Enabled = False
            Me.txtWidth.Enabled = False
            Me.txtHighlightColour.Enabled = False
            Me.btnSaveReportSettings.Enabled = False
        End If

        ' Both keys are closed only after every registry read above is finished; either may be
        ' Nothing if it was never opened.
        If skey IsNot Nothing Then
            skey.Close()
        End If
        If skeymachine IsNot Nothing Then
            skeymachine.Close()
        End If

    End Sub

End Class
