Option Compare Text

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.IO
Imports System.Data
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Data.Common
Imports System.Diagnostics
Imports System.IO.Path
Imports Microsoft.VisualBasic.FileIO
Imports WinForms = System.Windows.Forms
Imports System.ComponentModel
Imports System.Web.Script.Serialization
Imports System.Net
Imports System.Net.Mail
Imports System.Security.AccessControl
Imports System.Xml
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web
Imports Newtonsoft.Json
Imports IWHost
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.Net.NetworkInformation

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Fields"

#End Region 'Fields

#Region "Methods"

    ''' <summary>
    ''' Builds the export-filename context menu, whose entries insert placeholders into the filename
    ''' format box, and decides at start-up which export and import products are licensed for this
    ''' machine's domain. CheckLicenses works out the client domain, then calls CheckEncodedLicense
    ''' for each Pro product and, only when that is not licensed, for its standard product.
    ''' CheckEncodedLicense tries the online license file first and falls back to a locally cached
    ''' encrypted copy; both paths hand decrypted XML to CheckLicenseXML, which matches the domain
    ''' and product and reads the expiry date. An online match makes CheckLicenseXML call
    ''' DownloadLocalLicenseFile, which rewrites that local cache. The status strings, location and
    ''' the form-level clientdomain are shared state threaded through these calls, so clientdomain
    ''' has to be set before any check runs.
    ''' </summary>
    Private Sub BuildContextMenu(cms As ContextMenuStrip, name As String, tag As String)
        Dim tmp As ToolStripMenuItem = New ToolStripMenuItem(name)
        ' Every item created here and in BuildContextSubMenu routes to mnuAddField_Click, which
        ' reads the Tag to decide what to insert, so the tag must be the bare placeholder name
        ' without braces, or "default".
        AddHandler tmp.Click, AddressOf Me.mnuAddField_Click
        tmp.Tag = tag
        cms.Items.Add(tmp)
    End Sub

    ''' <summary>
    ''' Returned as ToolStripItem although it is a ToolStripMenuItem; a caller must cast it back
    ''' before passing it to BuildContextSubMenu, which adds children to its DropDownItems.
    ''' </summary>
    Private Function CreateContextSubMenu(cms As ContextMenuStrip, submenuname As String) As ToolStripItem
        Dim tmp As ToolStripMenuItem = New ToolStripMenuItem(submenuname)
        cms.Items.Add(tmp)
        Return tmp
    End Function

    Private Sub BuildContextSubMenu(tsmi As ToolStripMenuItem, name As String, tag As String)
        Dim tmp As ToolStripMenuItem = New ToolStripMenuItem(name)
        AddHandler tmp.Click, AddressOf Me.mnuAddField_Click
        tmp.Tag = tag
        tsmi.DropDownItems.Add(tmp)
    End Sub

    ''' <summary>
    ''' Shared handler for all placeholder menu items; it always edits txtExportFilenameFormat,
    ''' whichever menu raised it.
    ''' </summary>
    Private Sub mnuAddField_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim textbox As TextBox
        Dim defaulttext As ToolStripMenuItem = CType(sender, ToolStripMenuItem)

        textbox = txtExportFilenameFormat

        ' Tag is read late-bound from sender; "default" in any letter case replaces the whole
        ' format with the standard pattern and returns, discarding whatever the user had typed.
        If sender.tag.ToString.ToLower = "default" Then
            textbox.Text = "{name} ({document_number}v{version}).{extension}"
            Exit Sub
        End If

        ' Any other tag is wrapped in braces and inserted at the caret, replacing selected text;
        ' e.g. tag "version" with the caret after "{name} " gives "{name} {version}". The caret
        ' then moves to the end of the text, not just after the insert.
        textbox.SelectedText = "{" & sender.tag + "}"
        textbox.SelectionStart = textbox.TextLength
    End Sub

    Private Sub AddSearchFields(cb As ComboBox, s As String)
        cb.Items.Add(s)
    End Sub

    ''' <summary>
    ''' Returns "nolicense", "licensed", "expired" or "Error", and reports through ByRef where the
    ''' answer came from ("online", "local", "missing" or "Error") and the expiry date found.
    ''' forceonline True stops the local cache from being tried.
    ''' </summary>
    Private Function CheckEncodedLicense(ByRef licenseproduct As String, ByRef expirydate As Date, ByRef location As String, forceonline As Boolean) As String
        Dim ds As New DataSet
        ' Same cache path that DownloadLocalLicenseFile writes to; the schema file instead comes
        ' from the application folder and is not written by this code.
        Dim clientlicensefile As String = Environ("Appdata") & "\MisaTor\encodedlicense.xml"
        Dim clientxsdfile As String = System.Windows.Forms.Application.StartupPath & "\encodedlicense.xsd"
        Dim decodedtext, encodedtext As String : decodedtext = ""
        Dim reader As StreamReader
        Dim responseStream As System.IO.Stream
        Dim xsdStream As System.IO.Stream
        Dim request As System.Net.HttpWebRequest
        Dim request2 As System.Net.HttpWebRequest
        Dim response As System.Net.HttpWebResponse
        Dim response2 As System.Net.HttpWebResponse
        Dim bolLicenseFound As Boolean = False
        Dim status As String = "nolicense"
        Try

            ' In offline mode the online attempt is skipped entirely and status stays "nolicense",
            ' so the local cache is the only source.
            If bolOffline Then
                status = "nolicense"
            Else
                'First try online file
                Try
                    location = "online"
                    request = CType(System.Net.HttpWebRequest.Create(onlinelicensefile), HttpWebRequest)
                    request2 = CType(System.Net.HttpWebRequest.Create(onlinexsdfile), HttpWebRequest)

                    ' Both responses are requested before the status check, so a failure fetching
                    ' the schema also aborts the online attempt and lands in the catch below.
                    response = CType(request.GetResponse(), System.Net.HttpWebResponse)
                    response2 = CType(request2.GetResponse(), System.Net.HttpWebResponse)
                    If response.StatusCode = HttpStatusCode.OK Then
                        responseStream = response.GetResponseStream
                        xsdStream = response2.GetResponseStream
                        reader = New StreamReader(responseStream)
                        'Get the absolute contents of the file
                        encodedtext = reader.ReadToEnd()
                        ' The online file is decrypted with onlineencryptionpassword, whereas the
                        ' local branch uses clientdomain as the key.
                        Dim mydecrypt As New Encrypt(onlineencryptionpassword)
                        decodedtext = mydecrypt.DecryptData(encodedtext)
                        ' The schema goes into this method's own DataSet; CheckLicenseXML parses
                        ' the decoded text into a separate DataSet.
                        ds.ReadXmlSchema(xsdStream)
                    Else
                        location = "missing"
                        decodedtext = ""
                        ' Throwing sends control to the catch below, which logs and sets location
                        ' to "missing", so the local fallback is still tried.
                        Throw New Exception("Could Not retrieve document from the URL, response code:  " & response.StatusCode)
                    End If
                    ' status is passed ByRef and overwritten by CheckLicenseXML, which is how
                    ' "licensed" or "expired" reach the return value.
                    bolLicenseFound = CheckLicenseXML(licenseproduct, decodedtext, expirydate, location, status)

                Catch ex As Exception
                    WriteLog(bolLog, "ERROR: in CheckEncodedLicense 2: " & ex.Message)
                    WriteLog(bolLog, "ERROR: Failed trying to check online license files: " & onlinelicensefile & ", " & onlinexsdfile)
                    WriteExceptionLog("ERROR: in CheckEncodedLicense 2: " & ex.Message)
                    WriteExceptionLog("ERROR: Failed trying to check online license files: " & onlinelicensefile & ", " & onlinexsdfile)
                    location = "missing"
                    decodedtext = ""
                    bolLicenseFound = False
                End Try
            End If

            ' Under Option Compare Text this comparison ignores case, so the "Error" that
            ' CheckLicenseXML writes to location when the XML cannot be interpreted blocks the
            ' local fallback; an online "expired" result blocks it too, because status is no
            ' longer "nolicense".
            If status = "nolicense" And Not location = "error" Then
                'If no online file try local file 
                If File.Exists(clientlicensefile) And File.Exists(clientxsdfile) And Not forceonline Then
                    Try
                        location = "local"
                        reader = My.Computer.FileSystem.OpenTextFileReader(clientlicensefile)
                        'Get the absolute contents of the file
                        encodedtext = reader.ReadToEnd()
                        reader.Close()

                        ' Uses clientdomain as the key, the same value DownloadLocalLicenseFile
                        ' passes when it writes the cache.
                        Dim mydecrypt As New Encrypt(clientdomain)
                        decodedtext = mydecrypt.DecryptData(encodedtext)
                        ds.ReadXmlSchema(clientxsdfile)

                        bolLicenseFound = CheckLicenseXML(licenseproduct, decodedtext, expirydate, location, status)
                    Catch ex As Exception
                        WriteLog(bolLog, "ERROR in CheckEncodedLicense 1: " & ex.Message)
                        WriteLog(bolLog, "Failed trying To check local license files: " & clientlicensefile & ", " & clientxsdfile)
                        WriteExceptionLog("ERROR in CheckEncodedLicense 1: " & ex.Message)
                        WriteExceptionLog("Failed trying To check local license files: " & clientlicensefile & ", " & clientxsdfile)
                        location = "missing"
                        decodedtext = ""
                        bolLicenseFound = False
                    End Try
                End If
            End If

        Catch ex As Exception
            ' Any failure outside the two inner handlers reports "Error" and sets expirydate to
            ' the current time so callers still have a date to show.
            location = "Error"
            status = "Error"
            expirydate = Now
            Dim sLineNumber As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in CheckEncodedLicense: Line number " & sLineNumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in CheckEncodedLicense: Line number " & sLineNumber & " : " & ex.Message)
        End Try

        Return status

    End Function

    ''' <summary>
    ''' Returns True only when a Domain entry matches clientdomain ignoring case, lists
    ''' licenseproduct among its Domain_Product child rows, and that product's expiry lies in the
    ''' future. status is reset to "nolicense" first and set to "licensed" or "expired" on a product
    ''' match; location becomes "Error" when the XML cannot be read or walked.
    ''' </summary>
    Private Function CheckLicenseXML(licenseproduct As String, decodedtext As String, ByRef expirydate As Date, ByRef location As String, ByRef status As String) As Boolean
        Dim ds As New DataSet
        Dim expirydate2, expirymonth, expiryday, expiryyear As String
        Dim permissions As String
        Dim reader As System.IO.StringReader
        Dim domainstr As String
        Dim domains() As String

        Try
            CheckLicenseXML = False
            status = "nolicense"

            ' Empty text, as left by a failed fetch, keeps the result False and status "nolicense"
            ' without parsing.
            If Not decodedtext = "" Then
                reader = New System.IO.StringReader(decodedtext)
                Dim reader1 As Xml.XmlReader = Xml.XmlReader.Create(reader)
                ds.ReadXml(reader1)

                ' The decoded XML must yield a Domain table with DomainName and a Domain_Product
                ' relation; with no Domain table, table is Nothing and the loop throws into the
                ' catch, setting location to "Error".
                Dim table As DataTable = ds.Tables("Domain")
                For Each row As DataRow In table.Rows
                    Debug.Print(row("DomainName"))
                    ' DomainName may hold several domains separated by commas; each piece is
                    ' compared exactly as split, with no trimming, so "a.com, b.com" yields "
                    ' b.com" with a leading space.
                    If row("DomainName").ToString.Contains(",") Then
                        domains = row("DomainName").ToString.Split(",")
                        For Each domainstr In domains
                            If clientdomain.ToUpper = domainstr.ToUpper Then
                                For Each row2 As DataRow In row.GetChildRows("Domain_Product")
                                    If row2("ProductName").toupper = licenseproduct.ToUpper Then
                                        expirydate2 = row2("expirydate")
                                        ' expirydate text is read as day/month/year: "31/12/2030"
                                        ' gives day 31, month 12, year 2030. Fewer than three
                                        ' parts or non-numeric parts throw into the catch.
                                        expiryday = expirydate2.Split("/")(0)
                                        expirymonth = expirydate2.Split("/")(1)
                                        expiryyear = expirydate2.Split("/")(2)
                                        expirydate = New Date(CInt(expiryyear), CInt(expirymonth), CInt(expiryday))

                                        ' The built date has no time, so it is midnight at the
                                        ' start of that day; a license dated 31/12/2030 is already
                                        ' reported expired during 31 December 2030 itself.
                                        If expirydate > Now Then
                                            ' Only a match from the online file refreshes the
                                            ' local cache; local matches leave it untouched.
                                            If location = "online" Then DownloadLocalLicenseFile(ds)
                                            CheckLicenseXML = True
                                            status = "licensed"
                                        Else
                                            status = "expired"
                                        End If

                                        ' Stops at the first row for the product, so duplicate
                                        ' product rows under the same domain are not consulted.
                                        Exit For
                                    End If
                                Next
                                ' This leaves only the loop over the comma-separated names, so the
                                ' outer loop goes on to later Domain rows, which can change status
                                ' again if they also match.
                                Exit For
                            End If
                        Next
                    Else
                        If clientdomain.ToUpper = row("DomainName").toupper Then
                            For Each row2 As DataRow In row.GetChildRows("Domain_Product")
                                If row2("ProductName").toupper = licenseproduct.ToUpper Then
                                    expirydate2 = row2("expirydate")
                                    expiryday = expirydate2.Split("/")(0)
                                    expirymonth = expirydate2.Split("/")(1)
                                    expiryyear = expirydate2.Split("/")(2)
                                    expirydate = New Date(CInt(expiryyear), CInt(expirymonth), CInt(expiryday))

                                    If expirydate > Now Then
                                        If location = "online" Then DownloadLocalLicenseFile(ds)
                                        CheckLicenseXML = True
                                        status = "licensed"
                                    Else
                                        status = "expired"
                                    End If

                                    Exit For
                                End If
                            Next
                            ' Here Exit For leaves the loop over Domain rows, so the first
                            ' single-name row matching the domain decides the result even when its
                            ' product list lacks licenseproduct.
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Dim sLineNumber As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in CheckLicenseXML: Line number " & sLineNumber & " : " & ex.Message)
            WriteLog(bolLog, "Failed trying to interpret " & location & " license XML")
            WriteExceptionLog("ERROR: in CheckLicenseXML: Line number " & sLineNumber & " : " & ex.Message)
            WriteExceptionLog("Failed trying to interpret " & location & " license XML")
            ' Passed back ByRef; CheckEncodedLicense then skips the local fallback because
            ' location equals "error" under text comparison.
            location = "Error"
        End Try

    End Function

    ''' <summary>
    ''' Writes the cache read by the local branch of CheckEncodedLicense: a copy of the online
    ''' dataset trimmed to this domain, serialized as XML without schema, encrypted with
    ''' clientdomain and stored under the AppData path. Failures, such as a missing folder, are
    ''' logged and otherwise ignored.
    ''' </summary>
    Private Sub DownloadLocalLicenseFile(ds As DataSet)
        Dim newds As New DataSet
        Dim domaintable As New DataTable
        Dim documenttypetable As New DataTable

        Try
            ' Works on a copy so removing rows does not alter the dataset CheckLicenseXML is still
            ' iterating.
            newds = ds.Copy
            Dim parentdomaintable As DataTable = newds.Tables("Domain")

            Dim Count As Int32 = parentdomaintable.Rows.Count - 1
            ' Walks backwards so removing row i does not shift the rows not yet visited.
            For i As Integer = Count To 0 Step -1
                ' Compares the whole DomainName, so a comma-separated row is removed unless it
                ' equals the client domain exactly; the cache then keeps only rows naming this
                ' domain alone.
                If clientdomain.ToUpper <> parentdomaintable.Rows(i)("DomainName").toupper Then
                    parentdomaintable.Rows.Remove(parentdomaintable.Rows(i))
                End If
            Next

            Dim stringWriter As New System.IO.StringWriter()
            ' Written without schema; the local branch instead loads the schema from
            ' encodedlicense.xsd beside the executable.
            newds.WriteXml(stringWriter, Data.XmlWriteMode.IgnoreSchema)
            Dim localXML As String = stringWriter.ToString()

            Dim myencrypt As New Encrypt(clientdomain)
            Dim encodedtext As String = myencrypt.EncryptData(localXML)

            ' A StreamWriter opened on a path overwrites any existing cache rather than appending.
            Dim writer As New StreamWriter(Environ("Appdata") & "\MisaTor\encodedlicense.xml")
            writer.Write(encodedtext)
            writer.Close()
            WriteLog(bolLog, "Local license file downloaded to " & Environ("Appdata") & "\MisaTor\encodedlicense.xml")

        Catch ex As Exception
            Dim sLineNumber As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in DownloadLocalLicenseFile: Line number " & sLineNumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in DownloadLocalLicenseFile: Line number " & sLineNumber & " : " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Resolves clientdomain, runs the product checks, and turns the results into the form's
    ''' licensed flags, document limits, menu texts and the state of Pro-only controls.
    ''' </summary>
    Private Sub CheckLicenses()
        Dim rkMachine As Microsoft.Win32.RegistryKey
        Dim rkUser As Microsoft.Win32.RegistryKey
        Dim expirydateExport, expirydateExportPro, expirydateImport, expirydateImportPro As Date
        Dim locationExport As String : locationExport = ""
        Dim locationExportPro As String : locationExportPro = ""
        Dim locationImport As String : locationImport = ""
        Dim locationImportPro As String : locationImportPro = ""


        ' The per-user key is created when absent, so rkUser is normally available when BatchSize
        ' is read below.
        rkUser = My.Computer.Registry.CurrentUser.OpenSubKey(MisaTor.Form1.SOFTWARE_REG_ENTRY, False)
        If rkUser Is Nothing Then
            rkUser = My.Computer.Registry.CurrentUser.CreateSubKey(MisaTor.Form1.SOFTWARE_REG_ENTRY)
        End If

        rkMachine = My.Computer.Registry.LocalMachine.OpenSubKey(MisaTor.Form1.SOFTWARE_REG_ENTRY, False)
        Dim tempdomain As String : tempdomain = ""
        Dim testdomain As String : testdomain = ""

        If Not rkMachine Is Nothing Then
            ' A tempdomain value counts only when it starts with "temp." (case-sensitive);
            ' anything else is discarded.
            tempdomain = rkMachine.GetValue("tempdomain", "")
            If Not tempdomain.StartsWith("temp.") Then tempdomain = ""
            testdomain = rkMachine.GetValue("testdomain", "")
        End If

        If Not tempdomain = "" Then WriteLog(bolLog, "Temp domain set to " & tempdomain)
        If Not testdomain = "" Then WriteLog(bolLog, "Test domain set to " & testdomain)

        ' Precedence for clientdomain: testdomain from the machine key, then a valid tempdomain,
        ' then the network domain; if still empty, the domain from the user's UPN, then the
        ' machine name. E.g. tempdomain "temp.x" with testdomain "y" gives "y".
        If tempdomain = "" Then
            clientdomain = Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties.DomainName
        Else
            clientdomain = tempdomain
        End If

        If Not testdomain = "" Then
            clientdomain = testdomain
        End If

        If clientdomain = "" Then clientdomain = GetDomainFromUserUPN()

        If clientdomain = "" Then clientdomain = Environment.MachineName

        WriteLog(bolLog, "Client Domain: " & clientdomain)
        WriteLog(bolLog, "OfflineMode: " & bolOffline.ToString)

        WriteLog(bolLog, "Checking Export license")
        ' Pro is checked first; the standard product is checked only when Pro is not licensed, so
        ' the standard status field is not updated otherwise.
        ExportProlicensestatus = CheckEncodedLicense("ucexportworkpro", expirydateExportPro, locationExportPro, False)
        If Not ExportProlicensestatus = "licensed" Then
            Exportlicensestatus = CheckEncodedLicense("ucexportwork", expirydateExport, locationExport, False)
        End If
        WriteLog(bolLog, "Checking Import license")
        ImportProlicensestatus = CheckEncodedLicense("garvotraworkpro", expirydateImportPro, locationImportPro, False)
        If Not ImportProlicensestatus = "licensed" Then
            Importlicensestatus = CheckEncodedLicense("garvotrawork", expirydateImport, locationImport, False)
        End If

        ' The label says Temp Domain whenever a valid tempdomain exists, even when testdomain
        ' overrode clientdomain.
        If tempdomain = "" Then
            tsLicense.Text = "Licenses for " & clientdomain
        Else
            tsLicense.Text = "Licenses for (Temp Domain) " & clientdomain
        End If

        Select Case ExportProlicensestatus
            Case "licensed"
                bolLicensedExportPro = True
                bolLicensedExport = False
                WriteLog(bolLog, "Export Pro Licensed to " & clientdomain & " (" & locationExportPro & " - expires " & expirydateExportPro.ToLongDateString & ")")
                tsmUCExportLicense.Text = "Export Pro license " & locationExportPro & " - expires " & expirydateExportPro.ToString("d MMM yyyy")
                If Not rkUser Is Nothing Then
                    ' BatchSize comes from the user key, defaulting to batchnum; a numeric value
                    ' sets both export limits, anything else falls back to batchnum.
                    Dim batchlimit As String = rkUser.GetValue("BatchSize", batchnum.ToString)
                    If IsNumeric(batchlimit) Then
                        doclimitexport = CInt(batchlimit)
                        doclimitexportpro = CInt(batchlimit)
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
                WriteLog(bolLog, "Export Pro License expired on " & expirydateExportPro.ToLongDateString & " for " & clientdomain)
                tsmUCExportLicense.Text = "Export Pro License expired on " & expirydateExportPro.ToString("d MMM yyyy")
                ' Expired or missing Pro sets both export limits to 10; the standard block below
                ' may still raise them.
                doclimitexport = 10
                doclimitexportpro = 10
            Case Else
                bolLicensedExportPro = False
                WriteLog(bolLog, "No Export Pro license found for " & clientdomain)
                tsmUCExportLicense.Text = "No Export Pro license found"
                doclimitexport = 10
                doclimitexportpro = 10
        End Select

        ' Standard export is evaluated only without a licensed Pro, and overwrites the limits set
        ' in the Pro branch.
        If Not bolLicensedExportPro Then
            Select Case Exportlicensestatus
                Case "licensed"
                    bolLicensedExport = True
                    WriteLog(bolLog, "Export Std Licensed to " & clientdomain & " (" & locationExport & " - expires " & expirydateExport.ToLongDateString & ")")
                    tsmUCExportLicense.Text = "Export Std license " & locationExport & " - expires " & expirydateExport.ToString("d MMM yyyy")
                    If Not rkUser Is Nothing Then
                        Dim batchlimit As String = rkUser.GetValue("BatchSize", batchnum.ToString)
                        If IsNumeric(batchlimit) Then
                            doclimitexport = CInt(batchlimit)
                            ' A standard license keeps the Pro limit at 10 while the general limit
                            ' follows BatchSize; a non-numeric BatchSize sets both to batchnum.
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
                    ' When Pro has expired, its expiry message stays on the menu item instead of
                    ' the standard one.
                    If Not ExportProlicensestatus = "expired" Then
                        WriteLog(bolLog, "Export Std License expired on " & expirydateExport.ToLongDateString & " for " & clientdomain)
                        tsmUCExportLicense.Text = "Export Std License expired on " & expirydateExport.ToString("d MMM yyyy")
                    End If
                    doclimitexport = 10
                    doclimitexportpro = 10

                Case Else
                    bolLicensedExport = False
                    If Not ExportProlicensestatus = "expired" Then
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
                WriteLog(bolLog, "Import Pro Licensed to " & clientdomain & " (" & locationImportPro & " - expires " & expirydateImportPro.ToLongDateString & ")")
                tsmGarvoTraLicense.Text = "Import Pro license " & locationImportPro & " - expires " & expirydateImportPro.ToString("d MMM yyyy")
                ' Import limits become -1 when licensed and 10 otherwise; no batch setting applies
                ' to import.
                doclimitimport = -1
                doclimitimportpro = -1
            Case "expired"
                bolLicensedImportPro = False
                WriteLog(bolLog, "Import Pro License expired on " & expirydateImportPro.ToLongDateString & " for " & clientdomain)
                tsmGarvoTraLicense.Text = "Import Pro License expired on " & expirydateImportPro.ToString("d MMM yyyy")
                doclimitimport = 10
                doclimitimportpro = 10
            Case Else
                bolLicensedImport = False
                WriteLog(bolLog, "No Import Pro license found for " & clientdomain)
                tsmGarvoTraLicense.Text = "No Import Pro license found"
                doclimitimport = 10
                doclimitimportpro = 10
        End Select

        If Not bolLicensedImportPro Then
            Select Case Importlicensestatus
                Case "licensed"
                    bolLicensedImport = True
                    WriteLog(bolLog, "Import Std Licensed to " & clientdomain & " (" & locationImport & " - expires " & expirydateImport.ToLongDateString & ")")
                    tsmGarvoTraLicense.Text = "Import Std license " & locationImport & " - expires " & expirydateImport.ToString("d MMM yyyy")
                    doclimitimport = -1
                    doclimitimportpro = 10
                Case "expired"
                    bolLicensedImport = False
                    If Not ImportProlicensestatus = "expired" Then
                        WriteLog(bolLog, "Import Std License expired on " & expirydateImport.ToLongDateString & " for " & clientdomain)
                        tsmGarvoTraLicense.Text = "Import Std License expired on " & expirydateImport.ToString("d MMM yyyy")
                    End If
                    doclimitimport = 10
                    doclimitimportpro = 10

                Case Else
                    bolLicensedImport = False
                    If Not ImportProlicensestatus = "expired" Then
                        WriteLog(bolLog, "No Import Std license found for " & clientdomain)
                        tsmGarvoTraLicense.Text = "No Import Std license found"
                    End If
                    doclimitimport = 10
                    doclimitimportpro = 10
            End Select
        End If

        ' The Disabled suffix is appended after the license text is final, so it shows whatever
        ' the status.
        If bolDisableImport Then tsmGarvoTraLicense.Text &= " (Disabled)"
        If bolDisableExport Then tsmUCExportLicense.Text &= " (Disabled)"

        ' Pro-only import labels are shown and the report test button disabled unless Import Pro
        ' is licensed.
        If bolLicensedImportPro Then
            lblImportProCSV.Visible = False
            lblImportProPST.Visible = False
            lblImportProZIP.Visible = False
            btnTestReport.Enabled = True
        Else
            lblImportProCSV.Visible = True
            lblImportProPST.Visible = True
            lblImportProZIP.Visible = True
            btnTestReport.Enabled = False
        End If

        ' Without Export Pro, reporting is unchecked and its settings controls disabled; with it,
        ' only the notice label is hidden and the controls keep their current state.
        If Not bolLicensedExportPro Then
            lblExportReporting.Visible = True
            chkExportReport.Checked = False
            chkExportReport.Enabled = False
            btnSelectLogo.Enabled = False
            txtWidth.Enabled = False
            txtHighlightColour.Enabled = False
            btnSaveReportSettings.Enabled = False
        Else
            lblExportReporting.Visible = False
        End If

        ' rkMachine is Nothing when the machine key does not exist, hence the checks before
        ' closing.
        If rkUser IsNot Nothing Then rkUser.Close()
        If rkMachine IsNot Nothing Then rkMachine.Close()
    End Sub

#End Region 'Methods

End Class
