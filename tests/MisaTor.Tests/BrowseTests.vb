Imports System.Reflection
Imports Newtonsoft.Json.Linq

''' <summary>The My Workspaces tree, Add to My Matters (frmMyMatters) and the workspace search.</summary>
Public Class BrowseTests

    ''' <summary>
    ''' After connecting, the My Workspaces tree is expected to hold nested categories, the server's
    ''' recent list and favourites. Double-clicking a workspace, a tab or another user's entry loads
    ''' its children, a right-click enables menu items by the user's access, and Refresh drops the
    ''' loaded children.
    ''' </summary>
    <Fact>
    Public Sub MyWorkspacesTreeShowsTheServersMattersAndExpands()
        Using server As New WorkServer(), t As New TestForm()
            t.Connect(server)
            Dim tv = t.Form.tvMyMatters
            ' The root order is fixed, and the later assertions index Nodes(0) to Nodes(3) by it:
            ' categories, subscriptions, recent matters, favourites.
            Assert.Equal({"My Matters", "Subscriptions", "Recent Matters", "My Favorites"}, Texts(tv))
            Assert.Equal({"Key clients", "Initech - Closed matter"}, Texts(tv.Nodes(0)))
            Assert.Equal({"Acme", "Acme Corp - General advice"}, Texts(tv.Nodes(0).Nodes(0)))   ' Globex: no access, left out
            Assert.Equal({"Mary Brown"}, Texts(tv.Nodes(1)))
            ' Recent Matters is checked against the server's own recent-workspaces list, so the
            ' expected names follow the seeded data and keep its order.
            Assert.Equal(Names(server.Get("/libraries/ACTIVE/recent-workspaces")("data")("results")), Texts(tv.Nodes(2)))
            Assert.Equal({"Acme Corp - Litigation", "Correspondence"}, Texts(tv.Nodes(3)))     ' the document shortcut is left out
            ' Each tag is selected, and the same double-click handler is called through
            ' TestForm.Call for all three node kinds. Tags are "LIBRARY!number" ids, except a
            ' user's node, which carries the user id.
            For Each tag In {"ACTIVE!100", "ACTIVE!105", "MBROWN"}   ' workspace, tab, another user's matters
                tv.SelectedNode = Find(tv.Nodes, tag)
                t.Call("tvMyMatters_DoubleClick", tv, EventArgs.Empty)
            Next
            ' Once expanded, the workspace must show exactly the names from the server's children
            ' endpoint, in the server's order.
            Assert.Equal(Names(server.Get("/libraries/ACTIVE/workspaces/ACTIVE!100/children")("data")), Texts(Find(tv.Nodes, "ACTIVE!100")))
            Assert.Equal({"Drafts"}, Texts(Find(tv.Nodes, "ACTIVE!105")))
            Assert.Equal({"Team matters", "Acme Corp - General advice"}, Texts(Find(tv.Nodes, "MBROWN")))
            ' Click raises a right-click through the NodeMouseClick handler. For ACTIVE!106 the
            ' folder box is expected to show its path below the workspace, "Pleadings\Drafts".
            Click(t, tv, "ACTIVE!106")
            Assert.True(t.Form.ImportFilesToolStripMenuItem.Enabled)
            Assert.Equal("Pleadings\Drafts", t.Form.txtWorkspaceFolder.Text)
            Click(t, tv, "ACTIVE!110")   ' read only for jsmith
            Assert.False(t.Form.ImportFoldersToolStripMenuItem.Enabled)
            ' Refresh rebuilds the tree. Find still locates the workspace by its tag, but the node
            ' has to come back without the children loaded before.
            t.Form.RefreshToolStripMenuItem.PerformClick()
            Assert.Empty(Find(tv.Nodes, "ACTIVE!100").Nodes)
        End Using
    End Sub

    ''' <summary>
    ''' Creates a new category under the first category from the Add to My Matters dialog and files
    ''' a search result there. The result must then appear in the dialog, on the server and in the
    ''' main tree.
    ''' </summary>
    <Fact>
    Public Sub AddToMyMattersFilesTheWorkspaceUnderANewCategory()
        Using server As New WorkServer(), t As New TestForm()
            t.Connect(server)
            Search(t, "ACTIVE", "Litigation")
            Dim d = AddToMyMatters(t, Sub(f)
                                          f.chkSelectCategory.Checked = True
                                          f.tvAddToMyMatters.SelectedNode = f.tvAddToMyMatters.Nodes(0)
                                          f.btnNewCategory.PerformClick()
                                          f.txtCategoryName.Text = "Closed"
                                          f.btnSaveCategory.PerformClick()
                                          f.btnAdd.PerformClick()
                                      End Sub)
            ' The dialog's top level still has a single category, because the new one is created
            ' as a child of the node selected before New Category.
            Assert.Equal({"Key clients"}, Texts(d.tvAddToMyMatters))
            Assert.Equal({"Acme", "Closed"}, Texts(d.tvAddToMyMatters.Nodes(0)))
            ' The new category is expected to be appended last under ACTIVE!200. Its id is
            ' assigned by the server, so it is read back from the response rather than written
            ' out.
            Dim cat = server.Get("/libraries/ACTIVE/users/JSMITH/my-matters/categories/ACTIVE!200/children")("data").Last
            Assert.Equal("Closed", cat("name").ToString)
            ' The filed workspace must be the first child of the new category, and its target id
            ' must be that of the searched workspace.
            Assert.Equal("ACTIVE!110", server.Get("/libraries/ACTIVE/users/JSMITH/my-matters/categories/" & cat("id").ToString & "/children")("data")(0)("target")("id").ToString)
            ' The main tree's first category shows the new category without a manual refresh.
            Assert.Contains("Closed", Texts(t.Form.tvMyMatters.Nodes(0).Nodes(0)))
        End Using
    End Sub

    ''' <summary>
    ''' A name of blanks must be refused, and Cancel must then leave both the dialog's tree and the
    ''' server's My Matters as they were.
    ''' </summary>
    <Fact>
    Public Sub EmptyCategoryNameAndCancelChangeNothing()
        Using server As New WorkServer(), t As New TestForm()
            t.Connect(server)
            Search(t, "ACTIVE", "Litigation")
            ' The JSON text is captured before and compared verbatim afterwards, so any write to
            ' My Matters, even one that leaves the same items, fails the test.
            Dim before = server.Get("/libraries/ACTIVE/users/JSMITH/my-matters/children").ToString
            Dim d = AddToMyMatters(t, Sub(f)
                                          f.chkSelectCategory.Checked = True
                                          f.btnNewCategory.PerformClick()
                                          ' Two spaces: a name made only of whitespace has to be
                                          ' rejected like an empty one.
                                          f.txtCategoryName.Text = "  "
                                          f.btnSaveCategory.PerformClick()
                                          f.btnCancel.PerformClick()
                                      End Sub)
            Assert.True(d.cancelled)
            ' No category node may have been added to the dialog's tree.
            Assert.Equal({"Key clients"}, Texts(d.tvAddToMyMatters))
            Assert.Equal(before, server.Get("/libraries/ACTIVE/users/JSMITH/my-matters/children").ToString)
        End Using
    End Sub

    ''' <summary>
    ''' Workspace search with paging, a custom-field criterion in another library, then Edit Search
    ''' restoring the criteria of a marked search.
    ''' </summary>
    <Fact>
    Public Sub WorkspaceSearchFindsByItsCriteriaInTheChosenLibrary()
        Using server As New WorkServer(), t As New TestForm()
            t.Connect(server)
            t.Form.txtNonDocItemLimit.Text = "1"   ' one a page: the cursor pages, each next page asked for
            Search(t, "ACTIVE", "Acme")
            ' The expected names are the server's results for "*Acme*": the search text is wrapped
            ' in asterisks as name_or_description, the same form the marked-list tag in
            ' ExportTests records.
            Assert.Equal(Names(server.Get("/libraries/ACTIVE/workspaces?name_or_description=*Acme*")("data")("results")), Texts(t.Form.tvSearch))
            ' The paged search is expected to raise exactly two messages through TestForm; their
            ' text is not checked.
            Assert.Equal(2, t.Messages.Count)
            t.Form.txtNonDocItemLimit.Text = "500"
            ' The field combo takes a label with the field key in parentheses. With ARCHIVE chosen
            ' and an empty search text, only this custom2 criterion filters.
            t.Form.cboSearchField1.Text = "Matter (custom2)"
            t.Form.txtSearchField1.Text = "0001"
            Search(t, "ARCHIVE", "")
            Assert.Equal({"Initech - Closed matter"}, Texts(t.Form.tvSearch))
            ' The count label reads "Found: N", here 1.
            Assert.Equal("Found: 1", t.Form.lblSearchCount.Text)
            Dim n = t.Form.tvSearch.Nodes(0)
            ' A right-click on the single result must enable Import Folders in the search menu
            ' before the node is opened.
            t.Call("tvSearch_NodeMouseClick", t.Form.tvSearch, New TreeNodeMouseClickEventArgs(n, MouseButtons.Right, 1, 0, 0))
            Assert.True(t.Form.tsmiSearchImportFolders.Enabled)
            t.Call("tvSearch_DoubleClick", t.Form.tvSearch, EventArgs.Empty)
            Assert.Equal({"Documents"}, Texts(n))
            ' Edit Search puts a search marked for export back into the criteria
            t.Form.btnAddSearchToMarked.PerformClick()
            ' The criteria are cleared first, so the later assertion proves Edit Search restored
            ' them from the marked item rather than leaving the old values.
            t.Form.cbxDatabases.Text = "" : t.Form.cboSearchField1.Text = "" : t.Form.txtSearchField1.Text = ""
            ' GetItemRect(0) gives the first marked row's bounds. Clicking two pixels inside its
            ' top-left corner lets the handler's hit test find that row.
            Dim r = t.Form.lvMarkedForExport.GetItemRect(0)
            t.Call("lvMarkedForExport_MouseClick", t.Form.lvMarkedForExport, New MouseEventArgs(MouseButtons.Right, 1, r.X + 2, r.Y + 2, 0))
            t.Form.EditSearchToolStripMenuItem.PerformClick()
            Assert.Equal({"ARCHIVE", "Matter (custom2)", "0001"}, {t.Form.cbxDatabases.Text, t.Form.cboSearchField1.Text, t.Form.txtSearchField1.Text})
        End Using
    End Sub

    ''' <summary>
    ''' Runs once with the labelled field and once with the bare key; both must end up as the same
    ''' custom1 criterion.
    ''' </summary>
    <Theory>
    <InlineData("Client (custom1)")>
    <InlineData("custom1")>
    Public Sub SearchFromACsvFileOfClientIds(field As String)
        Dim csv = Path.GetTempFileName()
        File.WriteAllText(csv, "ACTIVE,1000" & vbCrLf & "ARCHIVE,3000" & vbCrLf & "ACTIVE,1000" & vbCrLf)
        Using server As New WorkServer(), t As New TestForm()
            t.Connect(server)
            t.Form.txtCSVFile.Text = csv   ' as btnCSVFile's dialog sets it
            t.Form.cboSearchField1.Text = field
            ' %csv1 and %csv2 stand for the file's columns. Column 1 holds libraries and column 2
            ' client ids, and the results span both libraries the file lists.
            t.Form.txtSearchField1.Text = "%csv2"
            Search(t, "%csv1", "")
            ' Results are compared by tag in order: the ACTIVE rows come first and the ARCHIVE row
            ' last, as in the CSV.
            Assert.Equal({"ACTIVE!100", "ACTIVE!110", "ARCHIVE!500"}, t.Form.tvSearch.Nodes.Cast(Of TreeNode).Select(Function(x) CStr(x.Tag)))
            t.Form.btnAddSearchToMarked.PerformClick()
            ' The marked search keeps the placeholders and the CSV path unresolved, as "key=value"
            ' pairs joined by "~". The field is stored as its key custom1 whichever form was
            ' typed.
            Assert.Equal("database=%csv1~csvfile=" & csv & "~custom1=%csv2", CStr(t.Form.lvMarkedForExport.Items(0).Tag))
        End Using
        File.Delete(csv)
    End Sub

    <Fact>
    Public Sub SearchWithNoOrAnUnknownLibraryFindsNothing()
        Using server As New WorkServer(), t As New TestForm()
            t.Connect(server)
            Search(t, "", "Acme")
            Assert.Single(t.Messages)   ' Please select a database
            Search(t, "NOPE", "Acme")   ' the server's 404; the retry prompt is answered
            Assert.Empty(t.Form.tvSearch.Nodes)
            ' After the failed search the form's cursor must be back to the default and not left
            ' as a wait cursor.
            Assert.Equal(Cursors.Default, t.Form.Cursor)
        End Using
    End Sub

    ''' <summary>
    ''' Sets only the library and the search text before clicking. Other criteria, such as the
    ''' search fields or the CSV file, keep whatever the test set earlier.
    ''' </summary>
    Private Shared Sub Search(t As TestForm, db As String, text As String)
        t.Form.TabControl1.SelectedTab = t.Form.TabBrowse
        t.Form.cbxDatabases.Text = db
        t.Form.txtSearch.Text = text
        t.Form.btnWorkspaceSearch.PerformClick()
    End Sub

    ''' <summary>Opens Add to My Matters on the first search result and drives the dialog while it is shown.</summary>
    Private Shared Function AddToMyMatters(t As TestForm, drive As Action(Of MisaTor.frmMyMatters)) As MisaTor.frmMyMatters
        MisaTor.My.MyProject.Forms.m_Form1 = t.Form   ' frmMyMatters calls the program's Form1 through My.Forms
        ' TestForm's private _closer timer is fetched by reflection. It is stopped while the modal
        ' dialog is driven and started again once the menu click returns.
        Dim closer = CType(GetType(TestForm).GetField("_closer", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(t), Timer)
        Dim d As MisaTor.frmMyMatters = Nothing, err As Exception = Nothing
        ' The menu click shows the dialog modally and returns only when it closes. The dialog is
        ' therefore driven from this 20 ms timer, whose ticks run inside the dialog's message
        ' loop.
        Using drv As New Timer With {.Interval = 20}
            AddHandler drv.Tick, Sub()
                                     ' Until the dialog is among the open forms the tick simply
                                     ' returns, and the next tick looks again.
                                     d = Application.OpenForms.OfType(Of MisaTor.frmMyMatters).FirstOrDefault()
                                     If d Is Nothing Then Return
                                     ' The timer is stopped before driving, so the steps run once
                                     ' and a tick during their own message pumping cannot start
                                     ' them again.
                                     drv.Stop()
                                     Try
                                         drive(d)
                                     Catch ex As Exception
                                         ' A failure in the steps is kept and the dialog is
                                         ' closed, so the modal call returns; the exception is
                                         ' rethrown after cleanup.
                                         err = ex
                                         d.Close()
                                     End Try
                                 End Sub
            closer.Stop()
            drv.Start()
            ' The dialog acts on the selected search result, which is always the first one here.
            t.Form.tvSearch.SelectedNode = t.Form.tvSearch.Nodes(0)
            t.Form.AddToMyMattersToolStripMenuItem.PerformClick()
            closer.Start()
        End Using
        ' m_Form1 is cleared, so no later test reaches this disposed form through My.Forms.
        MisaTor.My.MyProject.Forms.m_Form1 = Nothing
        If err IsNot Nothing Then Throw err
        ' The closed dialog is returned; tests still read its tree and its cancelled field.
        Return d
    End Function

    Private Shared Sub Click(t As TestForm, tv As TreeView, tag As String)
        ' Simulates a right-click on the node with this tag. If Find returns Nothing, the handler
        ' receives an event with no node.
        t.Call("tvMyMatters_NodeMouseClick", tv, New TreeNodeMouseClickEventArgs(Find(tv.Nodes, tag), MouseButtons.Right, 1, 0, 0))
    End Sub

    ''' <summary>
    ''' Depth-first and parent before children: the first match in display order wins, and Nothing
    ''' means the tag is absent.
    ''' </summary>
    Private Shared Function Find(nodes As TreeNodeCollection, tag As String) As TreeNode
        For Each n As TreeNode In nodes
            If CStr(n.Tag) = tag Then Return n
            Dim f = Find(n.Nodes, tag)
            If f IsNot Nothing Then Return f
        Next
        Return Nothing
    End Function

    Private Shared Function Texts(parent As Object) As String()
        ' The parent is late bound, so both a TreeView and a TreeNode work. Only the direct
        ' children's texts are returned, in order.
        Return CType(parent.Nodes, TreeNodeCollection).Cast(Of TreeNode).Select(Function(n) n.Text).ToArray()
    End Function

    Private Shared Function Names(items As JToken) As String()
        ' The "name" of each JSON item, in the server's order, for comparison with tree texts.
        Return items.Select(Function(x) x("name").ToString).ToArray()
    End Function

End Class
