Imports System.IO.Compression

''' <summary>ZIP import (select, browse, reload, import from here; its settings), against the WorkServer stand-in.</summary>
Public Class ZipImportTests

    ''' <summary>
    ''' Four entries: a file at the top, one under docs, and two under docs/sub. This covers the
    ''' tree, subfolder selection and files at the root. Tests compare what the server ends up
    ''' holding against this map.
    ''' </summary>
    Public Shared ReadOnly ZipFiles As New Dictionary(Of String, String) From {
        {"docs/a.txt", "alpha"}, {"docs/sub/b.txt", "bravo"}, {"docs/sub/c.txt", "charlie"}, {"top.txt", "delta"}}

    ''' <summary>Writes a ZIP of ZipFiles (or a plain file when zip is False) into a new temp folder.</summary>
    Public Shared Function MakeZip(name As String, Optional zip As Boolean = True) As String
        ' The random folder keeps the returned file's own name, so tests can rely on names such as
        ' case.zip and notes.zip.
        Dim file = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName(), name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        ' A plain text file with a .zip name lets tests check that non-ZIP input is refused.
        If Not zip Then IO.File.WriteAllText(file, "not a zip") : Return file
        ' Each entry's writer is disposed before the next entry is created, because an archive in
        ' Create mode allows only one open entry stream at a time.
        Using a = ZipFile.Open(file, ZipArchiveMode.Create)
            For Each kv In ZipFiles
                Using w As New StreamWriter(a.CreateEntry(kv.Key).Open())
                    w.Write(kv.Value)
                End Using
            Next
        End Using
        Return file
    End Function

    ''' <summary>Signs in and sets the import author and classes that the importers check.</summary>
    Public Shared Sub Ready(t As TestForm, server As WorkServer)
        ' The author and document classes are set after connecting.
        t.Connect(server)
        t.Form.cbAuthor.Text = "JSMITH"
        t.Form.cbDocClass.Text = "DOC"
        t.Form.cbEmailDocClass.Text = "EMAIL"
    End Sub

    ''' <summary>Adds a workspace node (and a folder node under it) to My Workspaces and selects the last.</summary>
    Public Shared Sub Target(t As TestForm, Optional folderId As String = Nothing)
        ' The node's Tag carries the server id of the target container. Without folderId, the
        ' workspace itself stays selected as the target.
        Dim n = t.Form.tvMyMatters.Nodes.Add("ACTIVE!100", "Acme Corp - General advice", "workspace", "workspace")
        n.Tag = "ACTIVE!100"
        ' With folderId, the child folder node becomes the selection, so imports go into that
        ' folder instead.
        If folderId IsNot Nothing Then n = n.Nodes.Add(folderId, "Documents", "folder", "folder") : n.Tag = folderId
        t.Form.tvMyMatters.SelectedNode = n
    End Sub

    ''' <summary>"folder/…/name.ext" → content of every document under a container of the server.</summary>
    Public Shared Function Contents(server As WorkServer, container As String, Optional prefix As String = "") As Dictionary(Of String, String)
        ' Walks the server tree depth-first, adding folder names to prefix. For example, document
        ' b.txt in folder sub under docs becomes the key "docs/sub/b.txt".
        Dim res As New Dictionary(Of String, String)
        ' limit=999 returns all children in one response for these small test trees.
        For Each c In server.Get("/libraries/ACTIVE/" & container & "/children?limit=999")("data")
            If c("wstype").ToString() = "folder" Then
                ' Nested results are copied into this map. A later duplicate key would overwrite
                ' an earlier one.
                For Each kv In Contents(server, "folders/" & c("id").ToString(), prefix & c("name").ToString() & "/") : res(kv.Key) = kv.Value : Next
            Else
                Using wc As New Net.WebClient()
                    ' A new token is fetched for each document downloaded.
                    wc.Headers("X-Auth-Token") = Newtonsoft.Json.Linq.JObject.Parse(wc.UploadString(server.Url & "/auth/oauth2/token?grant_type=password&username=jsmith&password=secret1", ""))("access_token").ToString()
                    ' The key joins name and extension with a dot, so documents stored without
                    ' their extension still match the ZipFiles keys.
                    res(prefix & c("name").ToString() & "." & c("extension").ToString()) = wc.DownloadString(server.Url & "/api/v2/customers/1/libraries/ACTIVE/documents/" & c("id").ToString() & "/download")
                End Using
            End If
        Next
        Return res
    End Function

    Private Shared Function Node(t As TestForm, ParamArray path As String()) As TreeNode
        ' Starts at the first root node, the ZIP itself, and follows child keys. Node(t) gives the
        ' root and Node(t, "docs", "sub") the nested folder. A missing key gives Nothing, and the
        ' next step then throws.
        Dim n = t.Form.tvZIPFolders.Nodes(0)
        For Each p In path : n = n.Nodes(p) : Next
        Return n
    End Function

    <Fact>
    Public Sub ReloadShowsTreeAndImportFromHereRecreatesFoldersAndFiles()
        Dim zip = MakeZip("case.zip")
        Using server As New WorkServer(), t As New TestForm()
            Ready(t, server)
            Target(t)
            ' The menu item is expected to bring up the ZIP import controls.
            t.Form.ImportFromZIPToolStripMenuItem.PerformClick()
            t.Form.txtZipFile.Text = zip
            t.Form.btnReload.PerformClick()
            ' Reload must show a single root named after the file, with docs\sub under it.
            ' FullPath uses the tree's default backslash separator.
            Assert.Equal("case.zip", t.Form.tvZIPFolders.Nodes.Cast(Of TreeNode).Single().Text)
            Assert.Equal("case.zip\docs\sub", Node(t, "docs").Nodes.Cast(Of TreeNode).Single().FullPath)
            t.Form.chkViewZipFiles.Checked = True
            ' The handler is invoked directly with built event arguments. With the file view on,
            ' the list must show only the two files in sub.
            t.Call("tvZIPFolders_NodeMouseClick", t.Form.tvZIPFolders, New TreeNodeMouseClickEventArgs(Node(t, "docs", "sub"), MouseButtons.Left, 1, 0, 0))
            Assert.Equal({"b.txt", "c.txt"}, t.Form.lvZipFiles.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).OrderBy(Function(s) s))
            ' With extension removal on, importing the root is expected to create a folder named
            ' "case", not "case.zip".
            t.Form.chkRemoveZipExtension.Checked = True
            t.Form.tvZIPFolders.SelectedNode = Node(t)
            t.Form.ImportFromHereToolStripMenuItem.PerformClick()
            ' Only keys under "case/" are kept, which drops documents the stub already holds.
            ' Substring(5) strips "case/" so the rest can be compared with ZipFiles.
            Dim got = Contents(server, "workspaces/ACTIVE!100").Where(Function(kv) kv.Key.StartsWith("case/"))
            Assert.Equal(ZipFiles.OrderBy(Function(kv) kv.Key), got.Select(Function(kv) New KeyValuePair(Of String, String)(kv.Key.Substring(5), kv.Value)).OrderBy(Function(kv) kv.Key))
        End Using
    End Sub

    <Fact>
    Public Sub ImportFromSubfolderIntoFolderTakesOnlyThatFolder()
        Using server As New WorkServer(), t As New TestForm()
            Ready(t, server)
            Target(t, "ACTIVE!103")
            t.Form.ImportFromZIPToolStripMenuItem.PerformClick()
            Dim zip = MakeZip("case.zip")
            ' A file beside the folder whose name starts with the folder's stays out.
            Using a = ZipFile.Open(zip, ZipArchiveMode.Update), w As New StreamWriter(a.CreateEntry("docs/subnotes.txt").Open())
                w.Write("echo")
            End Using
            t.Form.txtZipFile.Text = zip
            t.Form.btnReload.PerformClick()
            ' Importing docs/sub into folder ACTIVE!103 must bring in only b.txt and c.txt,
            ' keeping their docs/sub path under the target.
            t.Form.tvZIPFolders.SelectedNode = Node(t, "docs", "sub")
            t.Form.ImportFromHereToolStripMenuItem.PerformClick()
            ' Keys without "/" are documents lying directly in the folder, which the stub seeds,
            ' so only imported paths are compared.
            Dim got = Contents(server, "folders/ACTIVE!103").Where(Function(kv) kv.Key.Contains("/")).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value)
            Assert.Equal(New Dictionary(Of String, String) From {{"docs/sub/b.txt", "bravo"}, {"docs/sub/c.txt", "charlie"}}, got)
        End Using
    End Sub

    <Fact>
    Public Sub PathThatIsNoZipIsRefused()
        Using server As New WorkServer(), t As New TestForm()
            Ready(t, server)
            Target(t, "ACTIVE!103")
            t.Form.ImportFromZIPToolStripMenuItem.PerformClick()
            t.Form.txtZipFile.Text = MakeZip("case.zip")
            ' A valid ZIP is loaded first so the tree has nodes. Reloading with the non-ZIP file
            ' must then leave it empty.
            t.Form.btnReload.PerformClick()
            t.Form.txtZipFile.Text = MakeZip("notes.zip", False)
            t.Form.btnReload.PerformClick()
            Assert.Equal(0, t.Form.tvZIPFolders.Nodes.Count)
            ' With nothing selectable, import must be refused with a message, and the folder must
            ' still hold only its 3 seeded items.
            t.Form.ImportFromHereToolStripMenuItem.PerformClick()
            Assert.Contains(t.Messages, Function(m) m.Contains("Please select a folder in the ZIP file to import from"))
            Assert.Equal(3, Contents(server, "folders/ACTIVE!103").Count)
        End Using
    End Sub

    <Fact>
    Public Sub SavedSettingsOpenIntoTheZipTabAndOtherSettingsAreRefused()
        ' Two settings files sit beside the ZIP: one saved through the ZIP menu and one saved
        ' under the csvimport scope, so the ZIP loader's refusal of the wrong kind can be checked.
        Dim zip = MakeZip("case.zip"), cfg = zip & ".cfg", csv = zip & ".csv.cfg"
        Using server As New WorkServer()
            Using t As New TestForm()
                Ready(t, server)
                Target(t, "ACTIVE!103")
                t.Form.ImportFromZIPToolStripMenuItem.PerformClick()
                t.Form.txtZipFile.Text = zip
                t.Form.chkRemoveZipExtension.Checked = True
                t.Form.txtZIPPassword.Text = "secret"
                ' TestForm's timer answers the save dialog with this path.
                TestForm.Pick = cfg
                t.Form.SaveZIPImportSettingsToolStripMenuItem.PerformClick()
                ' Passing the CSV tab's controls saves only those controls, under the csvimport
                ' scope.
                t.Call("SaveConfigSettings", csv, "csvimport", t.Form.tabImportCSV.Controls)
            End Using
            ' fresh:=False keeps the registry written by the first form, so the second form opens
            ' like a relaunch.
            Using t As New TestForm(fresh:=False)
                Ready(t, server)
                TestForm.Pick = csv
                t.Form.OpenZIPImportSettingsToolStripMenuItem.PerformClick()
                ' The csvimport file must be refused with a message naming its kind, and the ZIP
                ' path must stay empty.
                Assert.Contains(t.Messages, Function(m) m.Contains("'csvimport' configuration, not a ZIP Import configuration"))
                Assert.Equal("", t.Form.txtZipFile.Text)
                TestForm.Pick = cfg
                t.Form.OpenZIPImportSettingsToolStripMenuItem.PerformClick()
                ' The ZIP path, target id and extension option come back, but the password does
                ' not. The tree is reloaded from the ZIP and its tab is selected.
                Assert.Equal({zip, "ACTIVE!103", ""}, {t.Form.txtZipFile.Text, t.Form.txtZipRootImportID.Text, t.Form.txtZIPPassword.Text})
                Assert.True(t.Form.chkRemoveZipExtension.Checked)
                Assert.Equal("case.zip", t.Form.tvZIPFolders.Nodes(0).Text)
                Assert.Same(t.Form.TabImportFromZIP, t.Form.TabControl1.SelectedTab)
            End Using
        End Using
    End Sub

End Class
