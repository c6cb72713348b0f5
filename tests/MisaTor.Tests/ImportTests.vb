Imports System.IO.Compression
Imports System.Net
Imports Newtonsoft.Json.Linq

''' <summary>
''' Import folders and files into a workspace or folder. The menu items open a picker, so
''' these call what ImportHere calls with the picked paths: ImportFolder and ImportFile.
''' </summary>
Public Class ImportTests

    ''' <summary>
    ''' Every import test starts from this state: the form is connected, the author and both
    ''' document classes are filled, copy mode is on, the duplicate check is off and only known file
    ''' types are accepted. Tests change one of these before importing. The bolProcessing field is
    ''' set straight on the form rather than through a control.
    ''' </summary>
    Private Shared Function Ready(server As WorkServer) As TestForm
        Dim t As New TestForm()
        t.Connect(server)
        t.Form.cbAuthor.Text = "JSMITH" : t.Form.cbDocClass.Text = "DOC" : t.Form.cbEmailDocClass.Text = "EMAIL"
        t.Form.rbCopy.Checked = True : t.Form.chkCheckForDuplicates.Checked = False : t.Form.chkImportKnownOnly.Checked = True
        t.SetField("bolProcessing", True)
        Return t
    End Function

    ''' <summary>A new local folder holding the files given as "relative path", "content" pairs.</summary>
    Private Shared Function LocalTree(ParamArray files As String()) As String
        ' The first eight hex digits of a new GUID keep folders from separate tests and runs
        ' apart.
        Dim dir = Path.Combine(Path.GetTempPath(), "Import " & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(dir)
        ' The arguments are read in pairs, so an odd count indexes past the end and throws. With
        ' no arguments the result is an empty folder, which the zip test relies on.
        For i = 0 To files.Length - 1 Step 2
            Dim f = Path.Combine(dir, files(i))
            ' This creates the parents of nested paths such as "Sub/c.txt" before the write.
            ' CreateDirectory does nothing when the folder already exists.
            Directory.CreateDirectory(Path.GetDirectoryName(f))
            File.WriteAllText(f, files(i + 1))
        Next
        Return dir
    End Function

    ''' <summary>What ImportHere does with the folders picked in its dialog.</summary>
    Private Shared Sub ImportFolders(t As TestForm, target As String, kind As String, name As String, ParamArray dirs As String())
        ' The bar's Maximum is the sum of the Integer half of each tuple GetDirectoryStats returns
        ' for the picked folders. It is set, and Value reset to 0, before any folder is imported.
        t.Form.pbarImport.Maximum = dirs.Sum(Function(d) CType(t.Call("GetDirectoryStats", d), Tuple(Of Long, Integer)).Item2)
        t.Form.pbarImport.Value = 0
        For Each d In dirs
            t.Call("ImportFolder", d, target, kind, name)
        Next
    End Sub

    ''' <summary>
    ''' Only the file and target folder vary here. The tests read True as imported and False as
    ''' skipped, as happens for a duplicate or an unknown type.
    ''' </summary>
    Private Shared Function ImportFile(t As TestForm, file As String, folder As String) As Boolean
        Return CBool(t.Call("ImportFile", file, folder, "folder", "", "", "normal", Nothing, 0, 0, 0))
    End Function

    Private Shared Function Items(server As WorkServer, id As String) As IEnumerable(Of JToken)
        Return server.Get("/libraries/ACTIVE/folders/" & id & "/children")("data")
    End Function

    ''' <summary>Follows the names down from a workspace or folder on the server to the item of the last one.</summary>
    Private Shared Function Walk(server As WorkServer, id As String, ParamArray names As String()) As JToken
        ' With no names this returns Nothing. Each step looks up a child by exact name and then
        ' uses that child's id as the next parent. Documents are matched without their extension,
        ' so "a.txt" is found as "a". Single throws if a name matches none or several children.
        Dim item As JToken = Nothing
        For Each n In names
            item = Items(server, id).Single(Function(x) x("name").ToString() = n)
            id = item("id").ToString()
        Next
        Return item
    End Function

    Private Shared Function Content(server As WorkServer, doc As JToken) As String
        Using wc As New WebClient()
            ' An access token comes from the server's password-grant endpoint through an empty
            ' POST. It is sent as X-Auth-Token on the download of the document's content.
            wc.Headers("X-Auth-Token") = JObject.Parse(wc.UploadString(server.Url & "/auth/oauth2/token?grant_type=password&username=jsmith&password=secret1", ""))("access_token").ToString()
            Return wc.DownloadString(server.Url & "/api/v2/customers/1/libraries/ACTIVE/documents/" & doc("id").ToString() & "/download")
        End Using
    End Function

    <Fact>
    Public Sub ImportFoldersRecreatesTheTreeInAWorkspace()
        ' Three files, one of them in a subfolder, check both the file types and the nested folder
        ' structure.
        Dim dir = LocalTree("a.txt", "alpha", "b.pdf", "%PDF-1.4 beta", "Sub/c.txt", "gamma")
        Using server As New WorkServer(), t = Ready(server)
            ImportFolders(t, "ACTIVE!100", "workspace", "Acme Corp - General advice", dir)
            ' The import creates a folder named after the local folder under the target, so each
            ' walk starts with that name.
            Dim top = Path.GetFileName(dir), a = Walk(server, "ACTIVE!100", top, "a"), b = Walk(server, "ACTIVE!100", top, "b")
            ' Author and operator both come from cbAuthor, and class comes from cbDocClass.
            ' custom1 is checked as the string 1000.
            Assert.Equal({"ANSI", "DOC", "JSMITH", "JSMITH", "1000", "alpha"}, {a("type"), a("class"), a("author"), a("operator"), a("custom1"), Content(server, a)}.Select(Function(x) x.ToString()))
            Assert.Equal({"ACROBAT", "%PDF-1.4 beta"}, {b("type").ToString(), Content(server, b)})
            Assert.Equal("gamma", Content(server, Walk(server, "ACTIVE!100", top, "Sub", "c")))
            ' Ready chose rbCopy, so the source file must still be there.
            Assert.True(File.Exists(Path.Combine(dir, "a.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub ImportFilesWithMoveRemovesTheLocalFiles()
        Dim dir = LocalTree("one.txt", "first", "two.txt", "second")
        Using server As New WorkServer(), t = Ready(server)
            ' With rbMove, each successful import removes its source, so after two imports the
            ' folder has no files left.
            t.Form.rbMove.Checked = True
            Assert.True(ImportFile(t, Path.Combine(dir, "one.txt"), "ACTIVE!102"))
            Assert.True(ImportFile(t, Path.Combine(dir, "two.txt"), "ACTIVE!102"))
            Assert.Empty(Directory.GetFiles(dir))
            Assert.Equal("second", Content(server, Walk(server, "ACTIVE!102", "two")))
        End Using
    End Sub

    <Theory>
    <InlineData("memo")>
    <InlineData("Q&A")>
    Public Sub ADuplicateIsSkippedWhenTheCheckIsOn(name As String)
        ' The second case puts an ampersand in the name, a character with meaning in query
        ' strings. The duplicate match must handle that as well.
        Dim file = Path.Combine(LocalTree(name & ".txt", "same"), name & ".txt")
        Using server As New WorkServer(), t = Ready(server)
            t.Form.chkCheckForDuplicates.Checked = True
            Assert.True(ImportFile(t, file, "ACTIVE!102"))
            Assert.False(ImportFile(t, file, "ACTIVE!102"))
            ' After the second import is refused, exactly one document with that name exists, and
            ' the duplicate counter is 1.
            Assert.Single(Items(server, "ACTIVE!102").Where(Function(x) x("name").ToString() = name))
            Assert.Equal(1, t.Field("totalduplicatedocs"))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnknownTypeIsSkippedWhenKnownOnlyIsOn()
        Dim file = Path.Combine(LocalTree("data.xyz", "raw"), "data.xyz")
        Using server As New WorkServer(), t = Ready(server)
            ' Known-only is on from Ready, so the .xyz file is refused. The skip counter goes to
            ' 1, and the server still lists no type for that extension.
            Assert.False(ImportFile(t, file, "ACTIVE!102"))
            Assert.Equal(1, t.Field("totalskippedimportededdocs"))
            Assert.Empty(server.Get("/libraries/ACTIVE/types?app_extension=xyz")("data"))
            t.Form.chkImportKnownOnly.Checked = False
            Assert.True(ImportFile(t, file, "ACTIVE!102"))
            ' Once known-only is off, the same file is imported with its upper-cased extension as
            ' the type.
            Assert.Equal("XYZ", Walk(server, "ACTIVE!102", "data")("type").ToString())
        End Using
    End Sub

    <Fact>
    Public Sub TheTrialStopsAFolderImportAtItsLimit()
        ' Eleven files f1 to f11 are one more than the ten that are expected to arrive. Ready
        ' never sets bolLicensedImportPro.
        Dim dir = LocalTree(Enumerable.Range(1, 11).SelectMany(Function(i) {"f" & i & ".txt", "text " & i}).ToArray())
        Using server As New WorkServer(), t = Ready(server)
            ImportFolders(t, "ACTIVE!103", "folder", "Documents", dir)
            Assert.Equal(10, Items(server, Walk(server, "ACTIVE!103", Path.GetFileName(dir))("id").ToString()).Count)
            Assert.Contains(t.Form.lvProgress.Items.Cast(Of ListViewItem), Function(i) i.Text.StartsWith("No import license"))
        End Using
    End Sub

    <Fact>
    Public Sub AZipIsExtractedOnTheProPath()
        Dim dir = LocalTree()
        ' The writer is disposed before the archive, so its text is flushed into the entry before
        ' the zip is closed.
        Using zip = ZipFile.Open(Path.Combine(dir, "pack.zip"), ZipArchiveMode.Create), w As New StreamWriter(zip.CreateEntry("in/d.txt").Open())
            w.Write("delta")
        End Using
        Using server As New WorkServer(), t = Ready(server)
            t.SetField("bolLicensedImportPro", True)
            t.Form.chkExtractZipFiles.Checked = True
            ImportFolders(t, "ACTIVE!103", "folder", "Documents", dir)
            ' The archive becomes a folder named "pack.zip", with its inner "in" folder holding
            ' the extracted document.
            Assert.Equal("delta", Content(server, Walk(server, "ACTIVE!103", Path.GetFileName(dir), "pack.zip", "in", "d")))
        End Using
    End Sub

    <Fact>
    Public Sub ImportFoldersAddToBatchImportAddsAWorkspaceEntry()
        Using server As New WorkServer(), t = Ready(server)
            Dim node = t.Form.tvMyMatters.Nodes.Add("Acme Corp - General advice")
            ' The node's Tag becomes the entry's TargetId and its SelectedImageKey becomes its
            ' TargetType, as the asserts below check.
            node.Tag = "ACTIVE!100" : node.SelectedImageKey = "workspace"
            t.Form.tvMyMatters.SelectedNode = node
            t.Form.ImportFoldersAddToBatchImportToolStripMenuItem.PerformClick()
            Dim row = t.Form.lvBatchImports.Items.Cast(Of ListViewItem).Single()
            Assert.StartsWith("Folder import → Acme Corp - General advice  [", row.Text)
            ' row.Tag is read late-bound, through its TargetId and TargetType properties.
            Assert.Equal({"ACTIVE!100", "workspace"}, {row.Tag.TargetId, row.Tag.TargetType})
            Assert.DoesNotContain(t.Messages, Function(m) m.StartsWith("Endpoint failed"))
        End Using
    End Sub

End Class
