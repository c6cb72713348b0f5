Imports System.IO.Compression
Imports System.Net
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

''' <summary>
''' Export Now from the tree, the search results and the marked list, to folders or ZIP,
''' with its options, the metadata CSV and the HTML report; the marked list; Calculate Export Size
''' and Stop. Each test signs in as jsmith against a fresh WorkServer and exports into its own folder.
''' </summary>
Public Class ExportTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test has its own server, disposed in
    ''' Dispose.
    ''' </summary>
    Private ReadOnly server As New WorkServer()
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "export-" & Guid.NewGuid().ToString("N"))
    Private t As TestForm
    ''' <summary>
    ''' Cached by Client, so only one password grant is made per test.
    ''' </summary>
    Private token As String
    ''' <summary>
    ''' Ends with "/" because Files reports paths with forward slashes.
    ''' </summary>
    Private Const WS As String = "Acme Corp - General advice/"

    ''' <summary>The Acme workspace exported: sub-folders, a search folder, a tab, two versions of 1001 and an email.</summary>
    Private Shared ReadOnly AcmeFiles As String() = {
        "Correspondence/Letters/Advice memo (1002v1).txt", "Correspondence/Letters/Terms agreed (1020v1).msg",
        "Documents/Advice memo (1002v1).txt", "Documents/Budget (1003v1).pdf", "Documents/Engagement letter (1001v1).txt", "Documents/Engagement letter (1001v2).txt",
        "Pleadings/Drafts/Draft claim (1004v1).txt",
        "Text documents/Advice memo (1002v1).txt", "Text documents/Engagement letter (1001v1).txt", "Text documents/Engagement letter (1001v2).txt"}

    ''' <summary>Starts the program (with its default settings unless kept), signs in and chooses the export folder.</summary>
    Private Sub Open(Optional keepSettings As Boolean = False)
        ' The earlier form is disposed, so reopening with kept settings starts a new program
        ' instance that must read them back.
        t?.Dispose()
        Directory.CreateDirectory(dir)
        t = New TestForm(fresh:=Not keepSettings)
        t.Connect(server)
        t.Form.txtExportTo.Text = dir
    End Sub

    Private Shared Function Nodes(items As TreeNodeCollection) As IEnumerable(Of TreeNode)
        ' Flattens the tree with each parent before its children, so every loaded node can be
        ' searched by tag.
        Return items.Cast(Of TreeNode).SelectMany(Function(n) {n}.Concat(Nodes(n.Nodes)))
    End Function

    ''' <summary>Right-clicks the node with this Tag (opening the Acme workspace first when it is not loaded) and clicks the item.</summary>
    Private Sub Menu(tree As TreeView, tag As String, item As ToolStripItem)
        ' If the tag is not loaded yet, only workspace ACTIVE!100 is opened. Any other tag must
        ' already be visible after that.
        If Not Nodes(tree.Nodes).Any(Function(n) CStr(n.Tag) = tag) Then t.Call("TreeDoubleClick", Nodes(tree.Nodes).First(Function(n) CStr(n.Tag) = "ACTIVE!100"))
        tree.SelectedNode = Nodes(tree.Nodes).First(Function(n) CStr(n.Tag) = tag)
        ' A right-click tells the menu its tree (Mono's Control.WmContextMenu); the handlers read it there.
        GetType(ContextMenuStrip).GetMethod("SetSourceControl", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(tree.ContextMenuStrip, {tree})
        ' The item is clicked, and DoEvents then runs the messages the export or marking queued.
        item.PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>Shows the button's tab, as the user does, and clicks it.</summary>
    Private Sub Press(b As Button)
        ' Climbs the parents and selects every enclosing TabPage, so a button on nested tabs is
        ' shown as it would be to a user.
        Dim c As Control = b
        While c IsNot Nothing
            If TypeOf c Is TabPage Then CType(c.Parent, TabControl).SelectedTab = CType(c, TabPage)
            c = c.Parent
        End While
        b.PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>Opens the marked list's menu (which lists the saved lists) and clicks the sub-item of that name.</summary>
    Private Sub ListMenu(parent As ToolStripMenuItem, name As String)
        ' Showing the menu fills its saved-list sub-items. It is shown at the list's origin and
        ' closed after the click.
        t.Form.ctmMarkedforExport.Show(t.Form.lvMarkedForExport, Drawing.Point.Empty)
        ' Matches the sub-item's text ignoring case; First fails if no list has that name.
        parent.DropDownItems.Cast(Of ToolStripItem).First(Function(i) String.Equals(i.Text, name, StringComparison.OrdinalIgnoreCase)).PerformClick()
        t.Form.ctmMarkedforExport.Close()
        Application.DoEvents()
    End Sub

    Private Function Files() As String()
        ' Paths relative to the export folder, with "/" separators and ordinal order, so they
        ' compare directly with the literal lists.
        Return Directory.GetFiles(dir, "*", SearchOption.AllDirectories).Select(Function(f) f.Substring(dir.Length + 1).Replace("\", "/")).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
    End Function

    Private Function Progress() As String
        ' Joined with LF, so a check can span two lines, as the duplicate test does.
        Return String.Join(vbLf, t.Form.lvProgress.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
    End Function

    ''' <summary>A client signed in to the server as jsmith, for what it holds; paths are the customer's API's.</summary>
    Private Function Client() As WebClient
        Dim wc As New WebClient()
        ' Password grant against the server's token endpoint, made once; the token is reused for
        ' later clients.
        If token Is Nothing Then token = Newtonsoft.Json.Linq.JObject.Parse(wc.UploadString(server.Url & "/auth/oauth2/token?grant_type=password&username=jsmith&password=secret1", ""))("access_token").ToString()
        wc.Headers("X-Auth-Token") = token
        Return wc
    End Function

    Private Function Download(path As String) As Byte()
        Using wc = Client()
            ' Every API path is prefixed with "/api/v2/customers/1".
            Return wc.DownloadData(server.Url & "/api/v2/customers/1" & path)
        End Using
    End Function

    ''' <summary>The stored content of document "N.V" (the seed's ARCHIVE numbers start at 5000).</summary>
    Private Function Stored(numVer As String) As Byte()
        ' For example "5001.1" gives ARCHIVE and "ARCHIVE!5001.1", while "1003.1" gives ACTIVE.
        Dim lb = If(CInt(numVer.Split("."c)(0)) >= 5000, "ARCHIVE", "ACTIVE")
        Return Download("/libraries/" & lb & "/documents/" & lb & "!" & numVer & "/download")
    End Function

    ''' <summary>Every file named "... (NvV)..." holds the stored content of document N version V.</summary>
    Private Sub AssertStored(names As IEnumerable(Of String), read As Func(Of String, Byte()))
        For Each f In names
            ' "Budget (1003v1).pdf" yields "1003.1". Files without the pattern, such as index.html
            ' or metadata.txt, are skipped.
            Dim m = Regex.Match(Path.GetFileName(f), "\((\d+)v(\d+)\)")
            If m.Success Then Assert.Equal(Stored(m.Groups(1).Value & "." & m.Groups(2).Value), read(f))
        Next
    End Sub

    Private Sub AssertStoredFiles()
        AssertStored(Files(), Function(f) File.ReadAllBytes(Path.Combine(dir, f)))
    End Sub

    ''' <summary>The entries of the one ZIP file the export wrote.</summary>
    Private Function Zipped() As Dictionary(Of String, Byte())
        ' Exactly one file may match "export_" with 8 and 6 digits; Single fails otherwise.
        Using zip = ZipFile.OpenRead(Path.Combine(dir, Files().Single(Function(f) Regex.IsMatch(f, "^export_\d{8}_\d{6}\.zip$"))))
            ' Entries are copied into memory while the archive is still open, because it is
            ' disposed on return.
            Return zip.Entries.ToDictionary(Function(e) e.FullName, Function(e)
                                                                        Using s = e.Open(), m As New MemoryStream()
                                                                            s.CopyTo(m)
                                                                            Return m.ToArray()
                                                                        End Using
                                                                    End Function)
        End Using
    End Function

    Private Shared Function CsvLines(bytes As Byte()) As String()
        ' Splits on CR and LF and removes empty entries, so CRLF line ends leave no blank lines.
        Return Text.Encoding.UTF8.GetString(bytes).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>Files more small documents into a folder through the server's upload.</summary>
    Private Sub Upload(folder As String, count As Integer)
        Using c As New Http.HttpClient()
            ' The HTTP client reuses the cached token.
            c.DefaultRequestHeaders.Add("X-Auth-Token", Client().Headers("X-Auth-Token"))
            For i = 1 To count
                Using body As New Http.MultipartFormDataContent()
                    ' The profile is a JSON part named "profile", and the content is a part named
                    ' "file".
                    body.Add(New Http.StringContent("{""doc_profile"":{""name"":""Note " & i & """,""class"":""DOC"",""type"":""ANSI""}}"), """profile""")
                    body.Add(New Http.ByteArrayContent(Text.Encoding.UTF8.GetBytes("Note " & i)), """file""", """note.txt""")
                    ' .Result waits for each upload, and EnsureSuccessStatusCode throws if the
                    ' server refused it.
                    c.PostAsync(server.Url & "/api/v2/customers/1/libraries/ACTIVE/folders/" & folder & "/documents", body).Result.EnsureSuccessStatusCode()
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ExportFromTheTreeWritesTheWorkspaceAsStored()
        Open()
        ' With this option, AcmeFiles(1), the .msg, must get the date asserted below as its UTC
        ' write time.
        t.Form.cboEmailEdited.Text = "Email received date/time"
        Menu(t.Form.tvMyMatters, "ACTIVE!100", t.Form.ExportFromHereToolStripMenuItem)
        Assert.Equal(AcmeFiles.Select(Function(f) WS & f), Files())
        AssertStoredFiles()
        Assert.Equal(New Date(2024, 1, 15, 17, 46, 0), File.GetLastWriteTimeUtc(Path.Combine(dir, WS & AcmeFiles(1))))
        ' The export must be recorded in document 1001.1's history.
        Assert.Contains(server.Get("/libraries/ACTIVE/documents/ACTIVE!1001.1/history")("data"), Function(h) h("activity").ToString() = "export")
        Assert.Contains("Number of docs exported: 10", Progress())
    End Sub

    <Theory>
    <InlineData("Flat File (No Folders)", "", True)>
    <InlineData("Workspace Flat File (Folder for each workspace)", WS, False)>
    Public Sub ExportTypeAndFileNameFormatPlaceTheLatestVersions(exportType As String, folder As String, folderEndpoint As Boolean)
        Open()
        t.Form.cbExportType.Text = exportType
        ' The name is built from the document number, version, edit date (yyyyMMdd) and extension,
        ' for example "1003-1 20240203.pdf".
        t.Form.txtExportFilenameFormat.Text = "{document_number}-{version} {edit_date}.{extension}"
        t.Form.txtExportFilenameDateFormat.Text = "yyyyMMdd"
        ' Latest versions only leaves one file per document. Skipping search folders leaves out
        ' the Text documents copies, so 5 files remain.
        t.Form.chkLatestVersionsOnly.Checked = True
        t.Form.chkSkipSearchFolders.Checked = True
        ' Both endpoints must produce the same names; only the export type decides whether a
        ' workspace folder is added.
        t.Form.rbExportUsingFolderEndpoint.Checked = folderEndpoint
        t.Form.rbExportUsingDocumentEndpoint.Checked = Not folderEndpoint
        Menu(t.Form.tvMyMatters, "ACTIVE!100", t.Form.ExportFromHereToolStripMenuItem)
        Assert.Equal({"1001-2 20240112.txt", "1002-1 20240201.txt", "1003-1 20240203.pdf", "1004-1 20240301.txt", "1020-1 20240116.msg"}.Select(Function(f) folder & f), Files())
    End Sub

    <Fact>
    Public Sub ExportFromSearchResultsToFoldersAndToZip()
        Open()
        t.Form.txtSearch.Text = "Acme"
        Press(t.Form.btnWorkspaceSearch)
        ' Exports the single result ACTIVE!110, which holds one email.
        Menu(t.Form.tvSearch, "ACTIVE!110", t.Form.tsmSearchExport)
        Dim litigation = "Acme Corp - Litigation/Emails/RE- Hearing date (1005v1).msg"
        Assert.Equal({litigation}, Files())
        AssertStoredFiles()

        ' All results into one ZIP, with the metadata CSV, the report and the emails' NRL documents (pro).
        t.SetField("bolLicensedExportPro", True)
        ' A batch size of 2 is smaller than the number of documents, so the export needs several
        ' batches.
        t.Form.txtBatchSize.Text = "2"
        t.Form.chkExportToZip.Checked = True
        t.Form.chkExportNRLs.Checked = True
        t.Form.chkExportReport.Checked = True
        t.Form.chkMetadata.Checked = True
        t.Form.chkHeader.Checked = True
        ' Adds a metadata column with key docnum and header "Document Number".
        t.Form.lvmSelected.Items.Add("docnum").SubItems.Add("Document Number")
        Press(t.Form.btnExportSearch)
        Dim zip = Zipped()
        Assert.Equal(2, Files().Length)   ' the folder export and the ZIP: its CSV and report are inside
        ' Each email's NRL document is written to an "nrls (NvV)" folder beside it; both must hold
        ' 1001.2's content.
        Dim nrls = {WS & "Correspondence/Letters/nrls (1020v1)/Engagement letter.txt", "Acme Corp - Litigation/Emails/nrls (1005v1)/Engagement letter.txt"}
        Dim docs = AcmeFiles.Select(Function(f) WS & f).Concat(nrls).Concat({litigation}).ToArray()
        ' The key sets are compared in ordinal order, as Files sorts them.
        Assert.Equal(docs.Concat({"index.html", "metadata.txt"}).OrderBy(Function(f) f, StringComparer.Ordinal), zip.Keys.OrderBy(Function(f) f, StringComparer.Ordinal))
        AssertStored(docs, Function(f) zip(f))
        Assert.All(nrls, Sub(n) Assert.Equal(Stored("1001.2"), zip(n)))
        Dim csv = CsvLines(zip("metadata.txt"))
        Assert.Equal("Document Number", csv(0))
        ' One CSV row for each exported document, after the header.
        Assert.Equal(docs.Length, csv.Length - 1)
        ' A leading byte order mark is stripped before the check.
        Assert.StartsWith("<html>", Text.Encoding.UTF8.GetString(zip("index.html")).TrimStart(ChrW(&HFEFF)))
    End Sub

    <Fact>
    Public Sub ExportNowFromTheMarkedListWritesEachMarkedItem()
        Open()
        Menu(t.Form.tvMyMatters, "ACTIVE!101", t.Form.MarkForExportToolStripMenuItem)
        Menu(t.Form.tvMyMatters, "ARCHIVE!500", t.Form.MarkForExportToolStripMenuItem)
        t.Form.txtSearch.Text = "Litigation"
        ' Adds the search itself, not its results; the export runs the search again.
        Press(t.Form.btnAddSearchToMarked)
        Press(t.Form.btnExportNow)
        ' The marked folder is written as Correspondence/Letters, without the workspace's folder
        ' above it.
        Dim marked = {"Acme Corp - Litigation/Emails/RE- Hearing date (1005v1).msg", "Correspondence/Letters/Advice memo (1002v1).txt",
                      "Correspondence/Letters/Terms agreed (1020v1).msg", "Initech - Closed matter/Documents/Closing letter (5001v1).txt"}
        Assert.Equal(marked, Files())
        AssertStoredFiles()

        ' Again into a ZIP, with the metadata CSV's header.
        Directory.Delete(dir, True)
        Directory.CreateDirectory(dir)
        t.Form.chkExportToZip.Checked = True
        t.Form.chkMetadata.Checked = True
        t.Form.chkHeader.Checked = True
        t.Form.lvmSelected.Items.Add("docnum").SubItems.Add("Document Number")
        Press(t.Form.btnExportNow)
        Dim zip = Zipped()
        Assert.Single(Files())
        Assert.Equal(marked.Concat({"metadata.txt"}), zip.Keys.OrderBy(Function(f) f, StringComparer.Ordinal))
        AssertStored(marked, Function(f) zip(f))
        Dim csv = CsvLines(zip("metadata.txt"))
        Assert.Equal("Document Number", csv(0))
        ' One row for each document, holding only its number, sorted.
        Assert.Equal({"1002", "1005", "1020", "5001"}, csv.Skip(1).OrderBy(Function(l) l))
    End Sub

    <Fact>
    Public Sub AWorkspaceReachedTwiceKeepsItsFinishedWorkspaceReport()
        Open()
        t.SetField("bolLicensedExportPro", True)
        t.Form.chkExportReport.Checked = True
        t.Form.chkWorkspaceReports.Checked = True
        t.Form.txtBatchSize.Text = "100"
        Menu(t.Form.tvMyMatters, "ACTIVE!100", t.Form.MarkForExportToolStripMenuItem)
        t.Form.txtSearch.Text = "Acme"   ' finds the marked workspace again
        Press(t.Form.btnAddSearchToMarked)
        Press(t.Form.btnExportNow)
        Assert.Contains("Workspace already exported", Progress())
        ' The report must still list Correspondence and end with its closing tag after the second
        ' visit.
        Dim report = File.ReadAllText(Path.Combine(dir, WS & "Acme Corp - General advice.html"))
        Assert.Contains("Correspondence", report)
        Assert.EndsWith("</HTML>", report.TrimEnd())
    End Sub

    <Fact>
    Public Sub MarkedListIsMarkedSavedOpenedAndDeleted()
        Open()
        Menu(t.Form.tvMyMatters, "ACTIVE!101", t.Form.MarkForExportToolStripMenuItem)
        Menu(t.Form.tvMyMatters, "ARCHIVE!500", t.Form.MarkForExportToolStripMenuItem)
        ' Marking the same workspace twice must leave one entry, as the list below shows.
        Menu(t.Form.tvMyMatters, "ARCHIVE!500", t.Form.MarkForExportToolStripMenuItem)
        t.Form.txtSearch.Text = "Litigation"
        Press(t.Form.btnWorkspaceSearch)
        Menu(t.Form.tvSearch, "ACTIVE!110", t.Form.tslSearchMark)
        Press(t.Form.btnAddSearchToMarked)
        ' Each entry as its icon key and Tag, sorted, so the order of marking does not matter.
        Dim marked = Function() t.Form.lvMarkedForExport.Items.Cast(Of ListViewItem).Select(Function(i) i.ImageKey & " " & CStr(i.Tag)).OrderBy(Function(x) x, StringComparer.Ordinal).ToArray()
        Dim all = {"folder ACTIVE!101", "search database=ACTIVE~csvfile=~name_or_description=*Litigation*", "workspace ACTIVE!110", "workspace ARCHIVE!500"}
        Assert.Equal(all, marked())

        ' Answers the name prompt with "Team" and clears it after.
        TestForm.InputText = "Team"
        ListMenu(t.Form.SaveListToolStripMenuItem, "Save as new list")
        TestForm.InputText = Nothing
        Press(t.Form.btnClearMarked)
        Assert.Empty(marked())
        ListMenu(t.Form.OpenSavedListToolStripMenuItem, "Team")
        Assert.Equal(all, marked())

        t.Form.lvMarkedForExport.Items.Cast(Of ListViewItem).First(Function(i) i.ImageKey = "search").Selected = True
        t.Form.RemoveFromListToolStripMenuItem.PerformClick()
        Assert.Equal({all(0), all(2), all(3)}, marked())
        ListMenu(t.Form.DeleteSavedListToolStripMenuItem, "Team")
        ' Deleting the list removes its registry key under "Marked for Export".
        Assert.Null(Registry.CurrentUser.OpenSubKey(TestForm.RegKey & "Marked for Export\Team"))
    End Sub

    <Fact>
    Public Sub MetadataTabFieldsGiveTheMetadataCsvOfTheExport()
        Open()
        For Each item As ListViewItem In t.Form.lvAvailable.Items
            ' Fields are selected by their internal key in the Available list.
            item.Selected = {"filename", "md5", "docnum", "version", "author", "custom1"}.Contains(item.Text)
        Next
        t.Call("PictureBox1_Click", Nothing, EventArgs.Empty)   ' the arrow that adds the selected fields
        t.Form.cboDelimiter.Text = "|"
        t.Form.chkHeader.Checked = True
        t.Form.chkMetadata.Checked = True
        ' The metadata settings must be saved before the export, so the message is checked first.
        Press(t.Form.btnSaveMetadata)
        Assert.Contains(t.Messages, Function(m) m.Contains("Metadata settings saved"))
        Menu(t.Form.tvMyMatters, "ACTIVE!103", t.Form.ExportFromHereToolStripMenuItem)

        ' metadata.txt is written at the export root.
        Dim lines = File.ReadAllLines(Path.Combine(dir, "metadata.txt"))
        Assert.Equal("Filename|MD5 Hash|Document Number|Version|Author|Client", lines(0))
        ' One row for each of ACTIVE!103's four documents, after the header.
        Assert.Equal(4, lines.Length - 1)
        For Each row In lines.Skip(1).Select(Function(l) l.Split("|"c))
            Dim d = server.Get("/libraries/ACTIVE/documents/ACTIVE!" & row(2) & "." & row(3))("data")
            Dim bytes = Stored(row(2) & "." & row(3))
            ' The Filename column holds the full path of the exported file, whose bytes must equal
            ' the stored content.
            Assert.Equal(bytes, File.ReadAllBytes(row(0)))
            ' The MD5 is written as lowercase hex without dashes.
            Assert.Equal(BitConverter.ToString(System.Security.Cryptography.MD5.Create().ComputeHash(bytes)).Replace("-", "").ToLower(), row(1))
            Assert.Equal({d("author").ToString(), d("custom1").ToString()}, {row(4), row(5)})
        Next
    End Sub

    <Fact>
    Public Sub ReportUsesTheSavedReportSettingsAndAnSvgLogo()
        Open()
        ' The logo sits beside the export folder, so Dispose deletes it separately.
        Dim logo = dir & "-logo.svg"
        File.WriteAllText(logo, "<?xml version=""1.0""?><svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 8 8""><circle r=""4""/></svg>")
        t.Form.txtReportLogo.Text = logo
        t.Form.txtPrimaryColour.Text = "112233"
        t.Form.txtHighlightColour.Text = "445566"
        t.Form.chkExportReport.Checked = True
        t.SetField("bolLicensedExportPro", True)
        t.Form.btnSaveReportSettings.Enabled = True   ' as the licence check leaves it for Export Pro
        Press(t.Form.btnSaveReportSettings)
        Assert.Contains(t.Messages, Function(m) m.Contains("Report settings saved"))
        ' Reopening with kept settings proves the report settings are loaded back.
        Open(keepSettings:=True)
        t.SetField("bolLicensedExportPro", True)
        t.Form.chkExportReport.Checked = True   ' read back at start, then unticked by the trial licence check
        t.Form.txtBatchSize.Text = "100"
        Menu(t.Form.tvMyMatters, "ACTIVE!103", t.Form.ExportFromHereToolStripMenuItem)

        ' Backslashes are turned into "/" so the links match Files' paths.
        Dim html = File.ReadAllText(Path.Combine(dir, "index.html")).Replace("\", "/")
        ' The SVG must be inlined without its XML declaration and namespace, with a width of
        ' 300px.
        Assert.Contains("<svg viewBox=""0 0 8 8"" width=""300px"" ><circle r=""4""/></svg>", html)
        Assert.Contains("color: #112233", html)
        Assert.Contains("color: #445566", html)
        ' The four documents and index.html.
        Assert.Equal(5, Files().Length)
        ' Each document must be linked by its HTML-encoded relative path.
        Assert.All(Files().Where(Function(f) f <> "index.html"), Sub(f) Assert.Contains("href=""" & WebUtility.HtmlEncode(f) & """", html))
    End Sub

    <Fact>
    Public Sub ProExportAddsEmailAttachmentsAndOrphanedDocuments()
        Open()
        t.SetField("bolLicensedExportPro", True)
        t.Form.txtBatchSize.Text = "2"
        t.Form.chkAttachments.Checked = True
        t.Form.chkOrphaned.Checked = True
        Menu(t.Form.tvMyMatters, "ACTIVE!100", t.Form.ExportFromHereToolStripMenuItem)
        Assert.Empty(AcmeFiles.Select(Function(f) WS & f).Except(Files()))
        Dim read = Function(f As String) File.ReadAllBytes(Path.Combine(dir, WS & f))
        ' The attachment is saved as "Attch" plus its name and "(NvV)", with the bytes of
        ' attachment 1.
        Assert.Equal(Download("/libraries/ACTIVE/email/ACTIVE!1020.1/attachments/1/download"), read("Correspondence/Letters/Attch terms.txt (1020v1)"))
        Assert.Equal(Stored("1001.2"), read("Correspondence/Letters/Attch Engagement letter (1020v1)"))   ' the .nrl attachment's document
        ' Orphaned document 1021 is written under "Orphan".
        Assert.Equal(Stored("1021.1"), read("Orphan/Unfiled note (1021v1).txt"))
    End Sub

    <Fact>
    Public Sub TrialExportsTenDocumentsPerFolderAndNoProExtras()
        Open()
        ' Eleven notes are filed into ACTIVE!106, which already holds one draft, so the folder has
        ' more than 10.
        Upload("ACTIVE!106", 11)
        t.Form.txtBatchSize.Text = "50"
        t.Form.chkExportReport.Checked = True
        t.Form.chkAttachments.Checked = True
        t.Form.chkOrphaned.Checked = True
        Menu(t.Form.tvMyMatters, "ACTIVE!100", t.Form.ExportFromHereToolStripMenuItem)
        Assert.Equal(10, Files().Count(Function(f) f.StartsWith(WS & "Pleadings/Drafts/")))
        Assert.DoesNotContain(Files(), Function(f) f = "index.html" OrElse f.Contains("Attch") OrElse f.Contains("Orphan"))
        Assert.Contains("No export license: Only 10 documents per folder can be export", Progress())
    End Sub

    <Fact>
    Public Sub WithDocumentsOffOnlyEmailsAreExportedAndNoneFails()
        Open()
        t.Form.chkDocs.Checked = False
        t.Form.chkSkipSearchFolders.Checked = True
        Menu(t.Form.tvMyMatters, "ACTIVE!100", t.Form.ExportFromHereToolStripMenuItem)
        Assert.Equal({WS & "Correspondence/Letters/Terms agreed (1020v1).msg"}, Files())
        ' No exception nodes, so skipping documents counts as no failure.
        Assert.Equal(0, t.Form.trvExceptions.Nodes.Count)
    End Sub

    <Fact>
    Public Sub SkipEmptyFoldersLeavesOutAFolderWithNoDocuments()
        Open()
        ' Creates an empty sub-folder of ACTIVE!103 through the API.
        Client().UploadString(server.Url & "/api/v2/customers/1/libraries/ACTIVE/folders/ACTIVE!103/subfolders", "{""name"":""Empty""}")
        Menu(t.Form.tvMyMatters, "ACTIVE!103", t.Form.ExportFromHereToolStripMenuItem)
        ' ACTIVE!103 is written as "Documents" at the export root, so with the default setting its
        ' empty sub-folder must not appear.
        Assert.False(Directory.Exists(Path.Combine(dir, "Documents", "Empty")))
        t.Form.chkSkipEmptyFolders.Checked = False
        Menu(t.Form.tvMyMatters, "ACTIVE!103", t.Form.ExportFromHereToolStripMenuItem)
        Assert.True(Directory.Exists(Path.Combine(dir, "Documents", "Empty")))
    End Sub

    <Fact>
    Public Sub IgnoreDuplicatesLeavesTheFilesAlreadyExported()
        Open()
        t.Form.chkIgnoreDuplicateExports.Checked = True
        Menu(t.Form.tvMyMatters, "ACTIVE!103", t.Form.ExportFromHereToolStripMenuItem)
        Menu(t.Form.tvMyMatters, "ACTIVE!103", t.Form.ExportFromHereToolStripMenuItem)
        ' On the second export all 4 documents are duplicates and none is written again.
        Assert.Contains("Number of docs exported: 0" & vbLf & "Number of duplicate docs: 4", Progress())
        Assert.Equal(4, Files().Length)
    End Sub

    <Fact>
    Public Sub WithoutLongFilePathsAFileTooLongForItsFolderGoesToExtra()
        Open()
        ' Files written there must stay under 260 characters, the Windows path limit. The one that
        ' fits stays in Documents, and the others go to "Extra".
        Dim deep = dir & "/" & New String("d"c, 224 - dir.Length)   ' 225 long: its folders fit, their files do not
        Directory.CreateDirectory(deep)
        t.Form.txtExportTo.Text = deep
        Menu(t.Form.tvMyMatters, "ACTIVE!103", t.Form.ExportFromHereToolStripMenuItem)
        Dim written = Directory.GetFiles(deep, "*", SearchOption.AllDirectories)
        Assert.All(written, Sub(f) Assert.True(f.Length < 260, f))
        ' The parent folder names, sorted: one file in Documents and three in Extra.
        Assert.Equal({"Documents", "Extra", "Extra", "Extra"}, written.Select(Function(f) Path.GetFileName(Path.GetDirectoryName(f))).OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub CalculateExportSizeCountsAndWritesNothing()
        Open()
        ' Sums the stored sizes of the ten files; Result turns "(1001v2)" into "1001.2".
        Dim size = AcmeFiles.Sum(Function(f) Stored(Regex.Match(f, "\((\d+)v(\d+)\)").Result("$1.$2")).Length)
        Dim check = Sub()
                        Assert.Contains("Number of docs: 10", Progress())
                        ' Compared as Double, whatever numeric type totalsize holds.
                        Assert.Equal(CDbl(size), CDbl(t.Field("totalsize")))
                    End Sub
        ' Size is calculated from the tree, from the marked list and from a search result, and
        ' must match each time.
        Menu(t.Form.tvMyMatters, "ACTIVE!100", t.Form.CalculateSizeToolStripMenuItem)
        check()
        Menu(t.Form.tvMyMatters, "ACTIVE!100", t.Form.MarkForExportToolStripMenuItem)
        Press(t.Form.btnCalulateExportSize)
        check()
        t.Form.txtSearch.Text = "General advice"
        Press(t.Form.btnWorkspaceSearch)
        Menu(t.Form.tvSearch, "ACTIVE!100", t.Form.CalculateExportSizeToolStripMenuItem)
        check()
        ' Calculating must write no files.
        Assert.Empty(Files())
    End Sub

    <Fact>
    Public Sub StopEndsTheExportAfterTheCurrentDocument()
        Open()
        ' The 1 ms timer fires while the export pumps messages. Once "Exporting" shows it stops
        ' itself and presses Stop.
        Using clicker As New Timer With {.Interval = 1}
            AddHandler clicker.Tick, Sub()
                                         If Not Progress().Contains("Exporting") Then Return
                                         clicker.Stop()
                                         Press(t.Form.btnStopExport)
                                     End Sub
            clicker.Start()
            Menu(t.Form.tvMyMatters, "ACTIVE!100", t.Form.ExportFromHereToolStripMenuItem)
        End Using
        Assert.Contains("Export manually stopped", Progress())
        ' One or two files: the document in progress is finished before stopping.
        Assert.InRange(Files().Length, 1, 2)
    End Sub

    <Fact>
    Public Sub ExportWithNoLocationChosenAsksForOneAndWritesNothing()
        Open()
        t.Form.txtExportTo.Text = ""
        Menu(t.Form.tvMyMatters, "ACTIVE!100", t.Form.ExportFromHereToolStripMenuItem)
        Assert.Contains(t.Messages, Function(m) m.Contains("Please select an export location first"))
        ' The export must not start without a location.
        Assert.DoesNotContain("Export Finished", Progress())
        Assert.Empty(Files())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clears the shared InputText so no later test receives it, then disposes the form and
        ' server and deletes the folder and logo.
        TestForm.InputText = Nothing
        t?.Dispose()
        server.Dispose()
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
        File.Delete(dir & "-logo.svg")
    End Sub
End Class
