''' <summary>Configuration files and options, export reporting settings, licence menu.</summary>
Public Class SettingsTests

    ''' <summary>
    ''' Reads one value from the per-user registry key that TestForm clears and seeds, so a test can
    ''' check what the form stored. If the key is absent, OpenSubKey gives Nothing and the GetValue
    ''' call then throws.
    ''' </summary>
    Private Shared Function Reg(name As String) As Object
        Return Microsoft.Win32.Registry.CurrentUser.OpenSubKey(TestForm.RegKey).GetValue(name)
    End Function

    ''' <summary>
    ''' Each call creates a new, randomly named folder under the temp path, so files from one test
    ''' never collide with another's. The folders are left in place afterwards.
    ''' </summary>
    Private Shared Function NewDir() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    ''' <summary>
    ''' Mono starts a program named as the whole target when one is on PATH, so what the code hands
    ''' to Process.Start is seen here without a mail client or browser.
    ''' </summary>
    Private Shared Function Starts(target As String, act As Action) As Boolean
        ' Puts an executable shell script named exactly as target into a new folder. When run, the
        ' script creates the "started" marker file, so the marker's existence proves the code
        ' under test started that exact target.
        Dim bin = NewDir(), mark = Path.Combine(bin, "started"), oldPath = Environment.GetEnvironmentVariable("PATH")
        File.WriteAllText(Path.Combine(bin, target), "#!/bin/sh" & vbLf & "touch '" & mark & "'" & vbLf)
        ' WaitForExit makes sure the script is executable before PATH changes and act runs.
        Diagnostics.Process.Start("chmod", "+x """ & Path.Combine(bin, target) & """").WaitForExit()
        ' Prepending the folder puts the script ahead of anything else on PATH with the same name.
        Environment.SetEnvironmentVariable("PATH", bin & ":" & oldPath)
        Try
            act()
        Catch ex As ComponentModel.Win32Exception
            ' A Win32Exception from act means nothing named target could be started, so it gives
            ' False rather than failing the test with an error.
            Return False
        Finally
            ' PATH is restored in Finally, so later code sees the original search path even when
            ' act throws.
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
        ' The started process runs on its own, so this waits up to 5000 ms for the marker and
        ' gives False on timeout.
        Return Threading.SpinWait.SpinUntil(Function() File.Exists(mark), 5000)
    End Function

    <Fact>
    Public Sub SavedConfigurationLoadsBackIntoTheControls()
        Using t As New TestForm()
            Dim f = t.Form, cfg = Path.Combine(NewDir(), "all.cfg")
            ' Values go into a text box, a check box, the password box, the import id and a label
            ' before saving with the "All" scope.
            f.txtTimeout.Text = "45" : f.chkDebug.Checked = True : f.txtiManagePassword.Text = "secret1"
            f.txtZipRootImportID.Text = "7" : f.lblImportZIPLocation.Text = "Importing into WS\Docs"
            f.lvCSVFolderMappings.Items.Add("a|b;c").SubItems.Add("Client")
            ' Call finds the form's method by name through reflection, so non-public methods can
            ' be invoked.
            t.Call("SaveConfigSettings", cfg, "All")
            ' Every saved value is overwritten here, so the checks below can pass only if loading
            ' restores them.
            f.txtTimeout.Text = "9" : f.chkDebug.Checked = False : f.txtiManagePassword.Text = "typed"
            f.txtZipRootImportID.Text = "" : f.lblImportZIPLocation.Text = "" : f.lvCSVFolderMappings.Items.Clear()
            t.Call("LoadConfigSettings", cfg)
            ' The password is expected to stay "typed": loading leaves it alone, and the next
            ' check confirms the saved file never held it.
            Assert.Equal({"45", "True", "typed", "7", "Importing into WS\Docs"}, {f.txtTimeout.Text, f.chkDebug.Checked.ToString, f.txtiManagePassword.Text, f.txtZipRootImportID.Text, f.lblImportZIPLocation.Text})
            ' The first column contains | and ; characters, so this checks that mapping text with
            ' separators survives a save and load.
            Assert.Equal({"a|b;c", "Client"}, f.lvCSVFolderMappings.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))
            Assert.DoesNotContain("secret1", File.ReadAllText(cfg))
            ' Exit is expected to dispose the form and store its width. Reg must give back the
            ' Int32 900 for Assert.Equal to pass, not the string "900".
            f.Size = New Drawing.Size(900, 700)
            f.ExitToolStripMenuItem.PerformClick()
            Assert.True(f.IsDisposed)
            Assert.Equal(900, Reg("WindowWidth"))
        End Using
    End Sub

    <Fact>
    Public Sub NonNumericTimeoutIsRefused()
        Using t As New TestForm()
            Dim cfg = Path.Combine(NewDir(), "opts.cfg")
            ' One non-numeric value and one numeric value: "soon" must be dropped, leaving the
            ' timeout box empty, while 12 loads.
            File.WriteAllLines(cfg, {"txtTimeout=soon", "txtBatchSize=12"})
            t.Call("LoadConfigSettings", cfg)
            Assert.Equal({"", "12"}, {t.Form.txtTimeout.Text, t.Form.txtBatchSize.Text})
            ' Typing "2x" must clear the box, so the numeric check applies to direct edits as well
            ' as to loaded files.
            t.Form.txtBatchSize.Text = "2x"
            Assert.Equal("", t.Form.txtBatchSize.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TestReportWritesTheSavedSettings()
        ' The logo is SVG so the report can inline its markup at the LogoWidth size, as the
        ' expected "<svg viewBox" fragment with 120px shows.
        Dim dir = NewDir(), logo = Path.Combine(dir, "logo.svg")
        File.WriteAllText(logo, "<?xml version=""1.0""?><svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 8 8""><rect width=""8"" height=""8""/></svg>")
        ' ExportReport "Y" and LastExportLocation decide that test.html is written into dir.
        Using t As New TestForm(New Dictionary(Of String, String) From {{"ReportLogo", logo}, {"LogoWidth", "120"}, {"PrimaryColour", "112233"},
                                {"HighlightColour", "AA0000"}, {"ReportFont", "Georgia"}, {"ExportReport", "Y"}, {"LastExportLocation", dir}})
            ' The licence flag is set through reflection instead of by signing in to a server.
            t.SetField("bolLicensedExportPro", True)
            ' The typed highlight colour, not the registry's AA0000, must reach both the report
            ' and the registry, while the primary colour 112233 still comes from the registry.
            t.Form.txtHighlightColour.Text = "00AA00"
            ' Opening the written report needs a browser, which this machine lacks.
            Dim ex = Record.Exception(Sub() t.Call("Button1_Click", Nothing, EventArgs.Empty))
            ' MethodInfo.Invoke wraps a thrown exception in TargetInvocationException, so the
            ' browser failure shows up as the inner Win32Exception.
            Assert.True(ex Is Nothing OrElse TypeOf ex.InnerException Is ComponentModel.Win32Exception, ex?.ToString)
            Dim html = File.ReadAllText(Path.Combine(dir, "test.html"))
            ' Each fragment checks one thing: the font and primary colour, the link colour, the
            ' inlined logo, a sample nested folder list, and the closing tag showing the file was
            ' written out in full.
            For Each part In {"font-family: Georgia; color: #112233;", "a { color: #00AA00; }", "<svg viewBox=""0 0 8 8"" width=""120px"" ><rect", "<OL><LI>Sub Folder 1.1", "</HTML>"}
                Assert.Contains(part, html)
            Next
            Assert.Equal("00AA00", Reg("HighlightColour"))
        End Using
    End Sub

    <Fact>
    Public Sub LicenceMenuShowsTheTrialAndTheRequestNamesTheChosenProducts()
        ' The flag is seeded as "Y" so the test can see it reset to "N" by the version check that
        ' fails offline.
        Using server As New WorkServer(), t As New TestForm(New Dictionary(Of String, String) From {{"SupressNewVersionMessage", "Y"}})
            ' Offline, the newer-version check fails quietly: no dialog, no menu entry, flag reset.
            Assert.Empty(t.Messages)
            Assert.False(t.Form.tsmiNewerVersion.Visible)
            Assert.Equal("N", Reg("SupressNewVersionMessage"))
            ' The stub server holds no licences, so after connecting both menus must read "not
            ' found" and saving report settings must stay disabled.
            t.Connect(server)
            Assert.Equal({"No Export Std license found", "No Import Std license found"}, {t.Form.tsmUCExportLicense.Text, t.Form.tsmGarvoTraLicense.Text})
            Assert.False(t.Form.btnSaveReportSettings.Enabled)
            ' The domain is read from a private field so the expected message and mail body can be
            ' built from it.
            Dim domain = CStr(t.Field("clientdomain"))
            t.Form.EmailRequestForLicenseToolStripMenuItem.PerformClick()
            Assert.Contains(t.Messages, Function(m) m.StartsWith("License Request:") AndAlso m.Contains(domain))
            ' The request form is opened directly so its fields can be filled without going
            ' through the menu.
            Using f As New MisaTor.LicenseRequest()
                f.lblDomain.Text = domain
                f.Show()
                f.txtName.Text = "Ann" : f.txtCompany.Text = "Acme" : f.rb100.Checked = True
                f.chkUCExportWorkPro.Checked = True : f.chkGarvoTraWorkPro.Checked = True
                ' Checking the standard export edition must clear its Pro box, so the product list
                ' names the standard export and the Pro import.
                f.chkUCExportWork.Checked = True
                Assert.False(f.chkUCExportWorkPro.Checked)
                ' Fields are joined by %0D%0A, an encoded CRLF. Starts names its script with
                ' exactly this string, so any difference in the built link makes the check fail.
                Dim mail = "mailto:licensing@vendor.example?subject=CyneRo Work licensing request&body=License requested by: Ann%0D%0ACompany: Acme%0D%0ADomain: " &
                    domain & "%0D%0AProducts: UC Export Work Standard, UC Import Work Pro%0D%0ALicenses: Up to 100 users"
                Assert.True(Starts(mail, Sub() f.btnCompose.PerformClick()), "Compose did not start " & mail)
                Assert.True(f.IsDisposed)
            End Using
        End Using
    End Sub

End Class
