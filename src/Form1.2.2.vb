' Prepares the export form's controls from iManage Work server data. It formats three list views,
' then calls the server's startup endpoint, which decides whether setup goes on. It then picks the
' library's caption locale and loads that library's field captions. Each caption in that locale is
' sorted into up to three places: the available-fields list, the three search-field combos and the
' export filename context menu. Last, the server's libraries plus four "%csv" entries fill the
' database combo. Option Compare Text makes this file's string comparisons ignore case.
Option Compare Text

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Returns False only when the startup call returns Nothing. An exception is logged and still
    ''' returns True, so callers cannot tell a partial setup from a full one.
    ''' </summary>
    Private Function SetControls() As Boolean
        ' Builds out the Work iManage Profile section

        If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Start SetControls")

        ' Setting True first means the Catch block below leaves the result as True.
        SetControls = True

        Try

            Dim newcolm As ColumnHeader

            ' The hidden zero-width first column holds the internal field id as the item text. The
            ' visible second column shows the caption label as a subitem and fills the list width.
            newcolm = lvAvailable.Columns.Add("iManage Name") : newcolm.Width = 0
            newcolm = lvAvailable.Columns.Add("Caption") : newcolm.Width = lvAvailable.Width
            lvAvailable.View = View.Details
            lvAvailable.GridLines = True
            lvAvailable.FullRowSelect = True
            lvAvailable.MultiSelect = True
            lvAvailable.Items.Clear()

            newcolm = lvmSelected.Columns.Add("iManage Name") : newcolm.Width = 0
            newcolm = lvmSelected.Columns.Add("Caption") : newcolm.Width = lvmSelected.Width
            lvmSelected.View = View.Details
            lvmSelected.GridLines = True
            lvmSelected.FullRowSelect = True
            lvmSelected.MultiSelect = True
            lvmSelected.Items.Clear()

            ' Batch imports use one visible column only, with no hidden id column.
            newcolm = lvBatchImports.Columns.Add("Import config files") : newcolm.Width = lvBatchImports.Width
            lvBatchImports.View = View.Details
            lvBatchImports.GridLines = True
            lvBatchImports.FullRowSelect = True
            lvBatchImports.MultiSelect = True

            ' Only this request builds the full server address; the later requests pass paths that
            ' begin with "/libraries".
            Dim URL As String = txtServerURL.Text & "/work/web/startup/init-data"

            Dim jsonData As Object
            bolAborted = False
            ' The response is late-bound, so the key lookups below are resolved at run time and
            ' throw if a key is absent.
            jsonData = RestCall(URL, "GET", bolAborted, "", 1, False, "SetControls")

            ' An empty response is treated as the user not being set up on the server, and the
            ' rest of the setup is skipped.
            If IsNothing(jsonData) = True Then
                MessageBox.Show("User " & userid & " is not configured in the iManage web database, please contact IT")
                SetControls = False
                Exit Function
            End If

            jsonData = jsonData("data")("all_captions")
            Try
                ' Any failed lookup falls back to "1033", including a library id missing from
                ' all_captions or one with no "0" entry.
                locale = jsonData(libraryid)("0")("locale")
            Catch ex As Exception
                locale = "1033"
            End Try

            URL = "/libraries/" & libraryid & "/captions?limit=999"
            ' Up to 999 captions are requested; the "data" array then replaces the whole response
            ' in the shared captions field.
            captions = RestCall(URL, "GET", Not bolAborted, "", 1, False, "SetControls")
            captions = captions("data")

            Dim lvItem As ListViewItem
            ' These three fixed entries are added before the server captions, so they always head
            ' the available list.
            lvItem = lvAvailable.Items.Add("filename") : lvItem.SubItems.Add("Filename")
            lvItem = lvAvailable.Items.Add("imanagepath") : lvItem.SubItems.Add("iManage Path")
            lvItem = lvAvailable.Items.Add("md5") : lvItem.SubItems.Add("MD5 Hash")

            'setup search fields
            cboSearchField1.Items.Clear()
            cboSearchField2.Items.Clear()
            cboSearchField3.Items.Clear()
            ' Owner is not a caption row, so it is added by hand as the first entry in each search
            ' combo.
            cboSearchField1.Items.Add("Owner (owner)") 'special case
            cboSearchField2.Items.Add("Owner (owner)") 'special case
            cboSearchField3.Items.Add("Owner (owner)") 'special case

            'setup export filename formatter
            BuildContextMenu(cmsExportFilenameFormat, "Default", "Default")
            BuildContextMenu(cmsExportFilenameFormat, "id", "id") 'special case
            ' Custom fields are grouped under this submenu; other fields go directly on the
            ' top-level menu.
            Dim SubMenu = CreateContextSubMenu(cmsExportFilenameFormat, "Custom Fields")

            For Each row In captions
                ' Captions in other locales are skipped, so each field appears once, in the chosen
                ' locale's label.
                If row("locale") = locale Then
                    ' The three Select Case blocks are independent. For example, "class" lands in
                    ' the available list, all three search combos and the export menu.
                    Select Case row("id")
                        Case Is = "comment", Is = "name", Is = "docnum", Is = "version", Is = "database", Is = "author", Is = "operator", Is = "last_user", Is = "type", Is = "class",
                         Is = "custom1", Is = "custom2", Is = "custom3", Is = "custom4", Is = "custom5", Is = "custom6", Is = "custom7", Is = "custom8", Is = "custom9", Is = "custom10",
                         Is = "custom11", Is = "custom12", Is = "custom13", Is = "custom14", Is = "custom15", Is = "custom16", Is = "custom17", Is = "custom18", Is = "custom19", "custom20",
                         Is = "custom21", Is = "custom22", Is = "custom23", Is = "custom24", Is = "custom25", Is = "custom26", Is = "custom27", Is = "custom28", Is = "custom29", "custom30",
                         Is = "editdate", Is = "createdate", Is = "docsize", Is = "default_security", Is = "extension", Is = "filecreatedate", Is = "filemodifydate"
                            lvItem = lvAvailable.Items.Add(row("id")) : lvItem.SubItems.Add(row("label"))
                    End Select

                    Select Case row("id")
                        ' Only class, subclass, custom1–custom12, custom29 and custom30 are
                        ' offered as search fields. Each combo entry reads "Label (id)".
                        Case Is = "class", Is = "subclass", Is = "custom1", Is = "custom2", Is = "custom3", Is = "custom4", Is = "custom5", Is = "custom6", Is = "custom7", Is = "custom8", Is = "custom9", "custom10",
                            Is = "custom11", Is = "custom12", Is = "custom29", "custom30"
                            AddSearchFields(cboSearchField1, row("label") & " (" & row("id") & ")")
                            AddSearchFields(cboSearchField2, row("label") & " (" & row("id") & ")")
                            AddSearchFields(cboSearchField3, row("label") & " (" & row("id") & ")")
                    End Select

                    Select Case row("id")
                        Case Is = "custom1", Is = "custom2", Is = "custom3", Is = "custom4", Is = "custom5", Is = "custom6", Is = "custom7", Is = "custom8", Is = "custom9", Is = "custom10",
                            Is = "custom11", Is = "custom12", Is = "custom13", Is = "custom14", Is = "custom15", Is = "custom16", Is = "custom17", Is = "custom18", Is = "custom19", Is = "custom20",
                            Is = "custom21", Is = "custom22", Is = "custom23", Is = "custom24", Is = "custom25", Is = "custom26", Is = "custom27", Is = "custom28", Is = "custom29", "custom30"
                            ' The menu value for custom fields is the lower-cased id, e.g.
                            ' "custom3", not the label.
                            BuildContextSubMenu(SubMenu, row("label"), row("id").ToString.ToLower())
                        Case Is = "name", Is = "version", Is = "extension", Is = "database", Is = "author", Is = "operator", Is = "last_user", Is = "type", Is = "class", Is = "subclass", "default_security"
                            ' These fields use the lower-cased label as their value, so a label
                            ' "Author" gives "author".
                            BuildContextMenu(cmsExportFilenameFormat, row("label"), row("label").ToString.ToLower())
                        Case Is = "docnum"
                            ' The remaining fields map to fixed value names that do not depend on
                            ' the label.
                            BuildContextMenu(cmsExportFilenameFormat, row("label"), "document_number")
                        Case Is = "docsize"
                            BuildContextMenu(cmsExportFilenameFormat, row("label"), "size")
                        Case Is = "editdate"
                            BuildContextMenu(cmsExportFilenameFormat, row("label"), "edit_date")
                        Case Is = "createdate"
                            BuildContextMenu(cmsExportFilenameFormat, row("label"), "create_date")
                        Case Is = "filemodifydate"
                            BuildContextMenu(cmsExportFilenameFormat, row("label"), "file_edit_date")
                        Case Is = "filecreatedate"
                            BuildContextMenu(cmsExportFilenameFormat, row("label"), "file_create_date")
                        Case Is = "comment"
                            BuildContextMenu(cmsExportFilenameFormat, row("label"), "comment")
                    End Select

                End If
            Next

            'get libraries
            URL = "/libraries"
            ' The library list comes from the server and replaces the combo's earlier items.
            jsonData = RestCall(URL, "GET", Not bolAborted, "", 1, False, "SetControls")
            jsonData = jsonData("data")
            cbxDatabases.Items.Clear()
            For Each row In jsonData
                cbxDatabases.Items.Add(row("id"))
            Next
            ' Four "%csv" entries are always added after the real libraries.
            cbxDatabases.Items.Add("%csv1")
            cbxDatabases.Items.Add("%csv2")
            cbxDatabases.Items.Add("%csv3")
            cbxDatabases.Items.Add("%csv4")
            ' The current library id becomes the combo's preselected text.
            cbxDatabases.Text = libraryid

        Catch ex As Exception

            ' Errors are written to both logs, and the setup stops at the step that failed.
            WriteLog(bolLog, "ERROR: in SetControls: " & ex.Message)
            WriteExceptionLog("ERROR: in SetControls: " & ex.Message)

        End Try

    End Function

End Class
