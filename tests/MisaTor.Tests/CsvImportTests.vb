Imports System.ComponentModel
Imports System.IO.Compression

''' <summary>CSV import into a workspace: field and folder mappings, check data, run; its settings file.</summary>
Public Class CsvImportTests

    ''' <summary>
    ''' xUnit creates a new class instance for each test, so each test gets its own temp folder.
    ''' </summary>
    Private dir As String = Path.Combine(Path.GetTempPath(), "csv" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Set by the header theory. Prepare and Map read it for the header line, the first-row option
    ''' and the folder column's name.
    ''' </summary>
    Private header As Boolean = True

    ''' <summary>
    ''' Writes the rows' files (none for "missing*") and the CSV File,Name,Type,Folder,DocId,Version, signs
    ''' in as mbrown, reads the CSV on the CSV Import tab, maps File, Name and Type (and DocId, Version as
    ''' the version fields when asked), imports into Acme's workspace from My Matters and files by Folder.
    ''' </summary>
    Private Sub Prepare(t As TestForm, server As WorkServer, versions As Boolean, ParamArray rows As String())
        Directory.CreateDirectory(dir)
        ' Files are written for every row except those named "missing*", which check data must
        ' flag, and ".zip" rows, whose archive the test writes itself after Prepare.
        For Each r In rows.Select(Function(x) x.Split(","c)).Where(Function(x) Not x(0).StartsWith("missing") AndAlso Not x(0).EndsWith(".zip"))
            ' The content includes the file and Name. For example "Content of a1.txt for Memo A"
            ' is 11+6+5+6 = 28 characters, the size the document assertions expect.
            File.WriteAllText(Path.Combine(dir, r(0)), "Content of " & r(0) & " for " & r(1))
        Next
        ' Each row is padded with commas to 6 columns, so "a1.txt,Memo A,ANSI,Letters" gains two.
        ' Path.Combine makes its first column an absolute path, and the header line is kept only
        ' when header is True.
        File.WriteAllLines(Path.Combine(dir, "list.csv"), {"File,Name,Type,Folder,DocId,Version"}.Take(If(header, 1, 0)).Concat(rows.Select(Function(x) Path.Combine(dir, x) & New String(","c, 5 - x.Count(Function(c) c = ","c)))))
        t.Connect(server, "mbrown", "secret2")
        ' The fields follow the CSV's column order; "" leaves Folder unmapped. Without versions,
        ' Take(4) drops the ID and Version mappings.
        Map(t, {"<PATHANDFILENAME>", "name", "type", "", "ID", "Version"}.Take(If(versions, 6, 4)).ToArray())
        t.Form.tvMyMatters.SelectedNode = t.Form.tvMyMatters.Nodes(0).Nodes.Cast(Of TreeNode).First(Function(n) CStr(n.Tag) = "ACTIVE!100")
        t.Form.ImportFromCSVToolStripMenuItem.PerformClick()
        t.Form.TabControl2.SelectedTab = t.Form.tabCSVFolders
        t.Form.rbAddDocsBasedonMetadataMap.Checked = True
        ' Without a header the folder column is named by its 1-based position: Folder is the 4th
        ' column.
        t.Form.cboFolderMetadataField.Text = If(header, "Folder", "4")
        ' Reading the metadata is expected to fill the folder mapping list with the Folder values,
        ' which Assign then edits.
        t.Form.btnGetCSVMetadata.PerformClick()
        t.Form.cbDocClass.Text = "DOC"
        t.Form.cbAuthor.Text = "MBROWN"
    End Sub

    ''' <summary>Reads dir's list.csv on the CSV Import tab and maps its columns in order to the fields, ID and Version ("" maps none).</summary>
    Private Sub Map(t As TestForm, fields As String())
        t.Form.TabControl1.SelectedTab = t.Form.tabImportCSV
        t.Form.txtCSVImportFile.Text = Path.Combine(dir, "list.csv")
        t.Form.chkFirstRowFieldNames.Checked = header
        ' The file is read first; raising the menu's Opening event then lets it build its field
        ' items before they are clicked.
        t.Call("ReadCSVImportFile")
        t.Call("ctmImportCSVFieldMappings_Opening", t.Form.ctmImportCSVFieldMappings, New CancelEventArgs())
        ' Each field is paired with its column index, and blank fields are skipped.
        For Each m In fields.Select(Function(f, i) Tuple.Create(i, f)).Where(Function(x) x.Item2 <> "")
            For Each it As ListViewItem In t.Form.lvCSVImportFieldMappings.Items
                ' Exactly the column's row is selected, so the menu action maps only that column.
                it.Selected = it.Index = m.Item1
            Next
            Select Case m.Item2
                Case "ID" : t.Form.SetUniqueIdentifierFieldToolStripMenuItem.PerformClick()
                Case "Version" : t.Form.SetVersionFieldToolStripMenuItem.PerformClick()
                ' Fields other than ID and Version are found among the menu's items by their Tag,
                ' the field key.
                Case Else : t.Form.IManageFieldToolStripMenuItem.DropDownItems.Cast(Of ToolStripItem).First(Function(x) CStr(x.Tag) = m.Item2).PerformClick()
            End Select
        Next
    End Sub

    ''' <summary>Sets the folder of a value, as Assign to Folder does.</summary>
    Private Shared Sub Assign(t As TestForm, value As String, folder As String)
        ' Single requires the value to be listed exactly once. Sub-item 1 holds its folder.
        t.Form.lvCSVFolderMappings.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = value).SubItems(1).Text = folder
    End Sub

    Private Shared Function Docs(server As WorkServer, folder As String) As String()
        ' latest=false returns every version. Only documents are kept, each as
        ' "name|version|class|type|author|size", sorted so the server's order does not matter.
        Return server.Get("/libraries/ACTIVE/folders/" & folder & "/children?latest=false", "mbrown", "secret2")("data").Where(Function(d) d("wstype").ToString() = "document").
            Select(Function(d) String.Join("|", {"name", "version", "class", "type", "author", "size"}.Select(Function(k) d(k).ToString()))).OrderBy(Function(s) s).ToArray()
    End Function

    Private Shared Function Folder(server As WorkServer, parent As String, name As String) As String
        ' Single fails if no child, or more than one, has this name.
        Return server.Get("/libraries/ACTIVE/" & parent & "/children", "mbrown", "secret2")("data").Single(Function(f) f("name").ToString() = name)("id").ToString()
    End Function

    Private Shared Function Progress(t As TestForm) As String()
        Return t.Form.lvProgress.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray()
    End Function

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub RunImportFilesEachRowWithItsProfileAndVersionsInTheMappedFolders(withHeader As Boolean)
        header = withHeader
        Using server As New WorkServer(), t As New TestForm()
            ' a1 and a2 share the Name "Memo A" and the DocId "A", with versions 1 and 2, so they
            ' must become one document with two versions.
            Prepare(t, server, True, "a1.txt,Memo A,ANSI,Letters,A,1", "b1.txt,Note B,ANSI,Misc,B,1", "a2.txt,Memo A,ANSI,Letters,A,2")
            Assign(t, "Letters", "Correspondence\Letters")
            Assign(t, "Misc", "%01 Files")   ' %01: the workspace's custom1
            t.Form.btnRunCSVImport.PerformClick()

            Assert.Contains("Number of docs imported from CSV: 3", Progress(t))
            ' Folder ACTIVE!102 already holds the "Advice memo" (class CORR, size 34). The
            ' imported rows take class DOC and the author chosen in Prepare.
            Assert.Equal({"Advice memo|1|CORR|ANSI|MBROWN|34", "Memo A|1|DOC|ANSI|MBROWN|28", "Memo A|2|DOC|ANSI|MBROWN|28"}, Docs(server, "ACTIVE!102"))
            Dim memo = server.Get("/libraries/ACTIVE/folders/ACTIVE!102/children?latest=false", "mbrown", "secret2")("data").Where(Function(d) d("name").ToString() = "Memo A")
            ' Both versions must carry one document number.
            Assert.Single(memo.Select(Function(d) d("document_number").ToString()).Distinct())
            ' "%01 Files" became "1000 Files", so %01 was replaced by the workspace's custom1
            ' value.
            Assert.Equal({"Note B|1|DOC|ANSI|MBROWN|28"}, Docs(server, Folder(server, "workspaces/ACTIVE!100", "1000 Files")))
        End Using
    End Sub

    <Fact>
    Public Sub CheckCsvDataFlagsTheRowWhoseFileIsMissingAndImportsNothing()
        Using server As New WorkServer(), t As New TestForm()
            Prepare(t, server, False, "a1.txt,Memo A,ANSI,Letters", "missing.txt,Gone,ANSI,Letters")
            Assign(t, "Letters", "Correspondence\Letters")
            t.Form.btnTestCSVImport.PerformClick()

            Dim p = Progress(t)
            
            ' Both rows report their import location, so the missing file does not stop the
            ' location check.
            Assert.Equal(2, p.Count(Function(s) s = "Import location will be Acme Corp - General advice\Correspondence\Letters"))
            Assert.Single(p, "File not found")
            Assert.Contains("Number of failed imports from CSV: 1", p)
            ' The folder keeps only its seeded document; the check imported nothing.
            Assert.Equal({"Advice memo|1|CORR|ANSI|MBROWN|34"}, Docs(server, "ACTIVE!102"))
            ' A check run must leave no "_failed_" file beside the CSV.
            Assert.Empty(Directory.GetFiles(dir, "*_failed_*"))
        End Using
    End Sub

    <Fact>
    Public Sub ZipRowIsExtractedIntoAFolderOfItsName()
        Using server As New WorkServer(), t As New TestForm()
            ' The archive is written after Prepare, because Prepare skips ".zip" rows.
            Prepare(t, server, False, "docs.zip,Bundle,ZIP,Letters")
            Using zip = ZipFile.Open(Path.Combine(dir, "docs.zip"), ZipArchiveMode.Create)
                For Each n In {"x.txt", "y.txt"}
                    Using w As New StreamWriter(zip.CreateEntry(n).Open())
                        w.Write("Zipped " & n)
                    End Using
                Next
            End Using
            Assign(t, "Letters", "Correspondence\Letters")
            t.Form.chkExtractZipFiles.Checked = True
            t.Form.btnRunCSVImport.PerformClick()

            ' The archive's entries x and y are imported into a folder named "docs.zip" under
            ' ACTIVE!102. Each holds 12 bytes, the length of "Zipped x.txt".
            Assert.Equal({"x|1|DOC|ANSI|MBROWN|12", "y|1|DOC|ANSI|MBROWN|12"}, Docs(server, Folder(server, "folders/ACTIVE!102", "docs.zip")))
        End Using
    End Sub

    <Fact>
    Public Sub ClassAndAuthorPickersOfferAndCheckTheLibrarysValues()
        Using server As New WorkServer(), t As New TestForm()
            t.Connect(server, "mbrown", "secret2")
            Dim items = Function(cb As ComboBox) String.Join(",", cb.Items.Cast(Of Object))
            t.Form.cbEmailDocClass.Text = "MAI"
            ' KeyUp filters by the typed "MAI", which must leave only EMAIL in the list.
            t.Call("cbEmailDocClass_KeyUp", t.Form.cbEmailDocClass, New KeyEventArgs(Keys.I))
            Assert.Equal("EMAIL", items(t.Form.cbEmailDocClass))
            t.Form.cbDocClass.Text = "CORR"
            t.Call("cbDocClass_KeyUp", t.Form.cbDocClass, New KeyEventArgs(Keys.R))
            ' Choosing CORR fills the sub-classes with IN and OUT.
            Assert.Equal("CORR|IN,OUT", items(t.Form.cbDocClass) & "|" & items(t.Form.cbDocSubClass))
            t.Form.cbAuthor.Text = "SMI"
            t.Call("cbAuthor_DropDown", t.Form.cbAuthor, EventArgs.Empty)
            ' "SMI" matches JSMITH, so the author filter matches inside the id and not only at its
            ' start.
            Assert.Equal("JSMITH", items(t.Form.cbAuthor))
            t.Form.cbAuthor.Text = "NOBODY"
            t.Call("cbAuthor_Leave", t.Form.cbAuthor, EventArgs.Empty)
            t.Call("cbDocClass_Leave", t.Form.cbDocClass, EventArgs.Empty)
            ' The unknown author is cleared when focus leaves, while the valid class CORR stays.
            Assert.Equal("|CORR", t.Form.cbAuthor.Text & "|" & t.Form.cbDocClass.Text)
            t.Form.cbDocSubClass.Text = "NONE"   ' the sub-class is checked, not the e-mail class
            t.Call("cbDocSubClass_Leave", t.Form.cbDocSubClass, EventArgs.Empty)
            ' The unknown sub-class is cleared, but the e-mail class keeps "MAI" even though it is
            ' not a class of the library.
            Assert.Equal("|MAI", t.Form.cbDocSubClass.Text & "|" & t.Form.cbEmailDocClass.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SavedSettingsLoadBackIntoTheMappings()
        Dim cfg = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".cfg")
        ' Each row is rendered as its Tag, ":" and its sub-item texts joined by "/", so mappings
        ' compare as plain strings.
        Dim rowsOf = Function(lv As ListView) lv.Items.Cast(Of ListViewItem).Select(Function(i) CStr(i.Tag) & ":" & String.Join("/", i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))).ToArray()
        Dim fields, folders As String()
        Using server As New WorkServer(), t As New TestForm()
            Prepare(t, server, True, "a1.txt,Memo A,ANSI,Letters,A,1")
            Assign(t, "Letters", "Correspondence\Letters")
            fields = rowsOf(t.Form.lvCSVImportFieldMappings)
            folders = rowsOf(t.Form.lvCSVFolderMappings)
            ' Saves the tab's controls to the file, tagged with the type "csvimport".
            t.Call("SaveConfigSettings", cfg, "csvimport", t.Form.tabImportCSV.Controls)
        End Using
        ' fresh:=False starts a second program instance with the stored settings, so the load has
        ' to come from the file alone.
        Using t As New TestForm(fresh:=False)
            Assert.Equal("csvimport", t.Call("GetConfigType", cfg))
            t.Call("LoadConfigSettings", cfg)
            ' The mapped columns keep their field key as Tag; DocId and Version keep theirs in the
            ' last sub-item.
            Assert.Equal({"<PATHANDFILENAME>:File/<PATHANDFILENAME>//", "name:Name/Description//", "type:Type/Type//", ":Folder///", ":DocId///ID", ":Version///Version"}, rowsOf(t.Form.lvCSVImportFieldMappings))
            Assert.Equal(fields, rowsOf(t.Form.lvCSVImportFieldMappings))
            Assert.Equal(folders, rowsOf(t.Form.lvCSVFolderMappings))
            ' The workspace id, the folder field and both radio choices must be restored as well.
            Assert.Equal("ACTIVE!100|Folder|True|True", t.Form.lblWorkspaceID.Text & "|" & t.Form.cboFolderMetadataField.Text & "|" & t.Form.rbCSVImportIntoWorkspace.Checked & "|" & t.Form.rbAddDocsBasedonMetadataMap.Checked)
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseRowFindsEachRowsWorkspaceInThatLibraryFromClientAndMatter()
        Using server As New WorkServer(), t As New TestForm()
            Directory.CreateDirectory(dir)
            File.WriteAllText(Path.Combine(dir, "c1.txt"), "Closing memo")
            ' Matter 0001 is the custom2 value that finds ARCHIVE's closed workspace in the browse
            ' search.
            File.WriteAllLines(Path.Combine(dir, "list.csv"), {"File,Name,Client,Matter", Path.Combine(dir, "c1.txt") & ",Final memo,3000,0001"})
            t.Connect(server)
            Map(t, {"<PATHANDFILENAME>", "name", "custom1", "custom2"})
            ' The client and matter rows are ticked as the columns that locate each row's
            ' workspace.
            t.Form.lvCSVImportFieldMappings.Items(2).Checked = True
            t.Form.lvCSVImportFieldMappings.Items(3).Checked = True
            ' InputText answers the program's input prompt. It is cleared right after, so no later
            ' prompt receives it.
            TestForm.InputText = "ARCHIVE"
            t.Form.AddDatabaseNameToolStripMenuItem.PerformClick()
            TestForm.InputText = Nothing
            t.Form.TabControl2.SelectedTab = t.Form.tabCSVFolders
            t.Form.rbCSVImportIntoMetadataWorkspaces.Checked = True
            t.Form.rbAddDocsToSameFolder.Checked = True
            t.Form.txtWorkspaceFolder.Text = "Documents"
            t.Form.cbDocClass.Text = "DOC"
            t.Form.cbAuthor.Text = "JSMITH"
            t.Form.btnTestCSVImport.PerformClick()
            Assert.Contains("Import location will be Initech - Closed matter\Documents", Progress(t))
            t.Form.TabControl1.SelectedTab = t.Form.tabImportCSV
            t.Form.btnRunCSVImport.PerformClick()

            ' The document must arrive in ARCHIVE!501, the Documents folder of the workspace that
            ' was found.
            Assert.Contains("Final memo", server.Get("/libraries/ARCHIVE/folders/ARCHIVE!501/children", "jsmith", "secret1")("data").Select(Function(d) d("name").ToString()))
        End Using
    End Sub

End Class
