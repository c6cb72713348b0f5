Imports System.IO.Compression

''' <summary>PST import from a stand-in PST (a ZIP of mailbox folders holding .eml messages).</summary>
Public Class PstImportTests

    ''' <summary>
    ''' The archive has a .pst extension and holds three messages in two mailbox folders. Each spec
    ''' reads "entry path|subject|date".
    ''' </summary>
    Private Shared Function MakePst() As String
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".pst")
        Using zip = ZipFile.Open(file, ZipArchiveMode.Create)
            For Each m In {"Inbox/a.eml|Budget|2024-03-01", "Inbox/b.eml|Hearing|2024-03-05", "Sent Items/c.eml|Reply|2024-03-02"}
                Dim p = m.Split("|"c)
                Using w As New StreamWriter(zip.CreateEntry(p(0)).Open())
                    ' A blank CRLF line separates the headers from the body, as message format
                    ' requires. The Message-ID comes from the subject, so it is the same each time
                    ' the file is built.
                    w.Write("From: ""Ann Lee"" <ann@example.org>" & vbCrLf & "Subject: " & p(1) & vbCrLf & "Date: " & p(2) & " 10:00:00 +0000" & vbCrLf &
                            "Message-ID: <" & p(1) & "@example.org>" & vbCrLf & vbCrLf & "Body of " & p(1) & vbCrLf)
                End Using
            Next
        End Using
        Return file
    End Function

    <Fact>
    Public Sub ImportFromHereFilesEachMessageAsAnEmailInTheMatchingFolder()
        Using server As New WorkServer(), t As New TestForm()
            t.Connect(server)
            ' ViewPSTFile fills trvPSTFolders with one root node whose children are the mailbox
            ' folders.
            t.Call("ViewPSTFile", MakePst())
            Dim root = t.Form.trvPSTFolders.Nodes(0)
            Assert.Equal({"Inbox", "Sent Items"}, root.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray())
            t.Form.chkViewPSTMessages.Checked = True
            t.Form.trvPSTFolders.SelectedNode = root.Nodes(0)
            ' Selecting Inbox with message viewing on fills the virtual list with its two
            ' messages. The later-dated "Hearing" message comes first.
            Assert.Equal(2, t.Form.lvPSTMessages.VirtualListSize)
            Assert.StartsWith("2 messages in Inbox", t.Form.lblPSTMessageCount.Text)
            Assert.Equal("Hearing|Ann Lee", t.Form.lvPSTMessages.Items(0).Text & "|" & t.Form.lvPSTMessages.Items(0).SubItems(1).Text)   ' newest first

            t.Form.tvMyMatters.SelectedNode = t.Form.tvMyMatters.Nodes.Cast(Of TreeNode).Last().Nodes(1)   ' My Favorites \ Correspondence
            t.Form.ImportFromPSTToolStripMenuItem.PerformClick()
            Assert.Equal("Importing into \Correspondence", t.Form.lblImportPSTLocation.Text)
            t.Form.cbAuthor.Text = "JSMITH"
            t.Form.cbEmailDocClass.Text = "EMAIL"
            ' The handler is called directly with a right click on the root, so the menu item that
            ' follows acts on the whole mailbox.
            t.Call("trvPSTFolders_NodeMouseClick", t.Form.trvPSTFolders, New TreeNodeMouseClickEventArgs(root, MouseButtons.Right, 1, 0, 0))
            t.Form.tsmiImportPSTFolders.PerformClick()
            ' Three emails means every message in both mailbox folders was imported.
            Assert.Contains("Number of emails imported from PST: 3", t.Form.lvProgress.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
            t.Form.tsmiImportPSTFolders.PerformClick()   ' again: the same folders are reused and each message is a duplicate
            Assert.Contains("Number of duplicate emails not imported from PST: 3", t.Form.lvProgress.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))

            ' The top folder's email field must equal the part of its id after "!". For example,
            ' an id "ACTIVE!250" would need email "250".
            Dim top = server.Get("/libraries/ACTIVE/folders/ACTIVE!101/children")("data").Single(Function(f) f("name").ToString() = root.Text)
            Assert.Equal(top("id").ToString().Split("!"c)(1), top("email").ToString())
            Dim subs = server.Get("/libraries/ACTIVE/folders/" & top("id").ToString() & "/children")("data")
            ' Each spec reads "folder|subjects". The subjects are sorted before comparing, so the
            ' order the server returns does not matter.
            For Each expect In {"Inbox|Budget,Hearing", "Sent Items|Reply"}
                Dim folder = subs.Single(Function(f) f("name").ToString() = expect.Split("|"c)(0))
                Dim mails = server.Get("/libraries/ACTIVE/folders/" & folder("id").ToString() & "/children")("data")
                Assert.Equal(expect.Split("|"c)(1), String.Join(",", mails.Select(Function(d) d("name").ToString()).OrderBy(Function(x) x)))
                ' Each message is stored as an email in the class from cbEmailDocClass, with
                ' extension msg even though its source entry is .eml.
                Assert.All(mails, Sub(d) Assert.Equal("email|EMAIL|msg", d("wstype").ToString() & "|" & d("class").ToString() & "|" & d("extension").ToString()))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub MissingFileIsRefusedAndClearsTheTree()
        ' This test never connects to a server. Viewing a PST needs only the local file.
        Using t As New TestForm()
            t.Call("ViewPSTFile", MakePst())
            Assert.NotEmpty(t.Form.trvPSTFolders.Nodes)
            ' A path that does not exist empties the tree left from the earlier file and shows
            ' exactly one message.
            t.Call("ViewPSTFile", Path.Combine(Path.GetTempPath(), "none.pst"))
            Assert.Empty(t.Form.trvPSTFolders.Nodes)
            Assert.Single(t.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub OpeningTheTabAsksForATargetUntilOneIsChosen()
        Using server As New WorkServer(), t As New TestForm()
            t.Connect(server)
            ' Choosing the PST tab before any import target is set shows a prompt and switches
            ' back to the matters tab.
            t.Form.TabControl1.SelectedTab = t.Form.TabPST
            Assert.Contains(t.Messages, Function(m) m.Contains("Please select the Workspace/Folder to import into"))
            Assert.Same(t.Form.TabMyMatters, t.Form.TabControl1.SelectedTab)
            t.Form.tvMyMatters.SelectedNode = t.Form.tvMyMatters.Nodes.Cast(Of TreeNode).Last().Nodes(1)   ' My Favorites \ Correspondence
            t.Form.ImportFromPSTToolStripMenuItem.PerformClick()
            ' Once a target is chosen through the menu item, the PST tab stays selected.
            Assert.Same(t.Form.TabPST, t.Form.TabControl1.SelectedTab)
        End Using
    End Sub

End Class
