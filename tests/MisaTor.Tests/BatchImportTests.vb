''' <summary>Batch imports (add, reorder, remove, clear, import now), against the WorkServer stand-in.</summary>
Public Class BatchImportTests

    ''' <summary>Adds a CSV, a ZIP and a folder entry to the batch list, each into Documents of workspace ACTIVE!100.</summary>
    Private Shared Sub AddEntries(t As TestForm, dir As String)
        ZipImportTests.Target(t, "ACTIVE!103")
        ' CSV: one row naming a file, mapped to <PATHANDFILENAME>, into the folder chosen in My Workspaces
        File.WriteAllText(Path.Combine(dir, "csvdoc.txt"), "echo")
        File.WriteAllText(Path.Combine(dir, "list.csv"), "File" & vbCrLf & Path.Combine(dir, "csvdoc.txt") & vbCrLf)
        t.Form.ImportFromCSVToolStripMenuItem.PerformClick()
        t.Form.rbAddDocsToSameFolder.Checked = True
        t.Form.cboDelimiterImport.Text = ","
        t.Form.chkFirstRowFieldNames.Checked = True
        TestForm.Pick = Path.Combine(dir, "list.csv")
        t.Form.btnSelectCSVImportFile.PerformClick()
        t.Form.lvCSVImportFieldMappings.Items(0).Selected = True
        t.Call("ctmImportCSVFieldMappings_Opening", Nothing, New ComponentModel.CancelEventArgs())
        t.Form.IManageFieldToolStripMenuItem.DropDownItems.Cast(Of ToolStripItem).First(Function(i) i.Text = "<PATHANDFILENAME>").PerformClick()
        TestForm.Pick = Path.Combine(dir, "csv.cfg")
        t.Form.SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.PerformClick()
        ' ZIP, from the folder chosen in My Workspaces
        t.Form.ImportFromZIPToolStripMenuItem.PerformClick()
        t.Form.txtZipFile.Text = ZipImportTests.MakeZip("case.zip")
        TestForm.Pick = Path.Combine(dir, "zip.cfg")
        t.Form.SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.PerformClick()
        ' Folder
        Directory.CreateDirectory(Path.Combine(dir, "fold"))
        File.WriteAllText(Path.Combine(dir, "fold", "f.txt"), "foxtrot")
        TestForm.Pick = Path.Combine(dir, "fold")
        t.Form.ImportFoldersAddToBatchImportToolStripMenuItem.PerformClick()
        TestForm.Pick = Nothing
    End Sub

    ''' <summary>Drops the entry at index from at dy pixels below the top of the entry at index onto, as a drag in the list does.</summary>
    Private Shared Sub Drag(t As TestForm, from As Integer, onto As Integer, dy As Integer)
        Dim lv = t.Form.lvBatchImports
        t.SetField("_batchDragItem", lv.Items(from))   ' what ItemDrag keeps before DoDragDrop, which waits on the mouse
        Dim p = lv.PointToScreen(New Drawing.Point(2, lv.Items(onto).GetBounds(ItemBoundsPortion.Entire).Top + dy))
        t.Call("lvBatchImports_DragDrop", lv, New DragEventArgs(Nothing, 0, p.X, p.Y, DragDropEffects.Move, DragDropEffects.Move))
    End Sub

    ''' <summary>The names of the documents the entries import, in the order the server numbered them.</summary>
    Private Shared Function Imported(server As WorkServer) As String()
        Return server.Get("/libraries/ACTIVE/documents?sort_order=asc&limit=999")("data")("results").Select(Function(d) d("name").ToString()).
            Where(Function(n) {"csvdoc", "a", "b", "c", "top", "f"}.Contains(n)).ToArray()
    End Function

    Private Shared Function Kinds(t As TestForm) As String()
        Return t.Form.lvBatchImports.Items.Cast(Of ListViewItem).Select(Function(i) i.ImageKey).ToArray()
    End Function

    <Fact>
    Public Sub ImportNowRunsEachEntryThroughItsImporterInListOrder()
        Dim dir = Path.GetDirectoryName(ZipImportTests.MakeZip("x.zip"))
        Using server As New WorkServer(), t As New TestForm()
            ZipImportTests.Ready(t, server)
            AddEntries(t, dir)
            Drag(t, 2, 0, 2)
            Assert.Equal({"folder", "csv", "zip"}, Kinds(t))
            ' the entries bring their own settings: what the tabs now show is not used
            t.Form.txtCSVImportFile.Text = "" : t.Form.lvCSVImportFieldMappings.Items.Clear() : t.Form.txtZipFile.Text = "" : t.Form.txtZipRootImportID.Text = ""
            t.Form.btnBatchImportNow.PerformClick()
            Dim got = ZipImportTests.Contents(server, "folders/ACTIVE!103")
            Assert.Equal({"foxtrot", "echo", "alpha", "charlie"}, {got("fold/f.txt"), got("csvdoc.txt"), got("case.zip/docs/a.txt"), got("case.zip/docs/sub/c.txt")})
            Assert.Equal({"f", "csvdoc", "a", "b", "c", "top"}, Imported(server))
        End Using
    End Sub

    <Fact>
    Public Sub DraggedEntriesMoveAndRemovedOrClearedEntriesAreNotRun()
        Dim dir = Path.GetDirectoryName(ZipImportTests.MakeZip("x.zip"))
        Using server As New WorkServer(), t As New TestForm()
            ZipImportTests.Ready(t, server)
            AddEntries(t, dir)
            Dim h = t.Form.lvBatchImports.Items(0).Bounds.Height
            Drag(t, 0, 1, h - 2)
            Assert.Equal({"zip", "csv", "folder"}, Kinds(t))
            Drag(t, 0, 2, h + 20)
            Assert.Equal({"csv", "folder", "zip"}, Kinds(t))
            t.Form.lvBatchImports.Items(2).Selected = True
            t.Form.RemoveEntryToolStripMenuItem.PerformClick()
            t.Form.btnBatchImportNow.PerformClick()
            Assert.Equal({"csvdoc", "f"}, Imported(server))
            t.Form.TabControl1.SelectedTab = t.Form.tabBatchImports
            t.Form.btnBatchImportsClear.PerformClick()
            Assert.Empty(Kinds(t))
            t.Form.btnBatchImportNow.PerformClick()
            Assert.Contains(t.Messages, Function(m) m.Contains("There are no batch imports in the list to run"))
        End Using
    End Sub

End Class
