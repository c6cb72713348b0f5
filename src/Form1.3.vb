' Fills the form's field lists, search dropdowns, export-filename menu and library dropdown from
' the server's REST API, so that only fields the library defines for the user's locale are
' offered. SetControls first clears and sets up the list views. It then loads startup data to find
' the locale, fetches the library's captions, and sends each caption in that locale to one or more
' controls. Last, it fills the library list. Option Compare Text makes the string comparisons and
' Select Case matches below ignore case.
Option Compare Text

Imports System.IO
Imports System.Drawing.Printing
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SharpCompress.Archives
Imports SharpCompress.Archives.Zip
Imports IManage
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports iwTo14.iwTo14
Imports iwTo14.iwTo14.Work

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns False only when the startup call yields Nothing; any exception is logged and the
    ''' function still returns True.
    ''' </summary>
    Private Function SetControls() As Boolean

        Dim temp As Object
        Dim temp2 As Object

        If chkDebug.Checked = True Then
            WriteLog(True, "DEBUG: Start SetControls")
        End If

        ' Preset to True so every path that does not return early, including the Catch path,
        ' reports success.
        SetControls = True
        Try
            ' Initialize the controls
            ' Clear all the items
            lvAvailable.Columns.Clear()
            lvmSelected.Columns.Clear()
            lvBatchImports.Columns.Clear()
            ClearMenuItems(cmsExportFilenameFormat.Items)

            Dim col As ColumnHeader

            col = lvAvailable.Columns.Add("iManage Name")
            ' Each list row keeps the iManage field id as its item text in this zero-width column,
            ' and the visible label in the second column.
            col.Width = 0
            col = lvAvailable.Columns.Add("Caption")
            col.Width = lvAvailable.Width

            lvAvailable.View = View.Details
            lvAvailable.GridLines = True
            lvAvailable.FullRowSelect = True
            lvAvailable.MultiSelect = True
            lvAvailable.Items.Clear()

            col = lvmSelected.Columns.Add("iManage Name")
            col.Width = 0
            col = lvmSelected.Columns.Add("Caption")
            col.Width = lvmSelected.Width

            lvmSelected.View = View.Details
            lvmSelected.GridLines = True
            lvmSelected.FullRowSelect = True
            lvmSelected.MultiSelect = True
            lvmSelected.Items.Clear()

            col = lvBatchImports.Columns.Add("Import config files")
            col.Width = lvBatchImports.Width

            lvBatchImports.View = View.Details
            lvBatchImports.GridLines = True
            lvBatchImports.FullRowSelect = True
            lvBatchImports.MultiSelect = True

            ' Get the schema info
            Dim strURI As String = txtServerURL.Text & "/work/web/startup/init-data"
            ' The abort flag is reset here and then passed to each RestCall below.
            bolAborted = False
            ' Only this call builds the full URL from txtServerURL; the later calls pass paths
            ' starting with "/libraries".
            temp = RestCall(strURI, "GET", bolAborted, "", 1, False, "SetControls")
            If (temp Is Nothing) Then
                MessageBox.Show("User " & userid & " is not configured in the iManage web database, please contact IT")
                Return False
            End If
            Dim lvitem As ListViewItem

            'initialize captions
            temp = temp("data")("all_captions")

            Try
                ' Reads the locale from the "0" entry for the current library; if any key along
                ' that path is missing, the Catch falls back to "1033".
                locale = temp(libraryid)("0")("locale")
            Catch ex As Exception
                locale = "1033" ' default to US
            End Try
            ' Get the captions
            strURI = "/libraries/" & libraryid & "/captions?limit=999"
            captions = RestCall(strURI, "GET", bolAborted, "", 1, False, "SetControls")
            captions = captions("data")
            ' These three pseudo-fields are not server captions, so they are always listed first,
            ' whatever locale the library uses.
            lvitem = lvAvailable.Items.Add("filename")
            lvitem.SubItems.Add("Filename")
            lvitem = lvAvailable.Items.Add("imanagepath")
            lvitem.SubItems.Add("iManage Path")
            lvitem = lvAvailable.Items.Add("md5")
            lvitem.SubItems.Add("MD5 Hash")

            ' Clear the search dropdowns
            cboSearchField1.Items.Clear()
            cboSearchField2.Items.Clear()
            cboSearchField3.Items.Clear()
            ' Added by hand to each dropdown before the caption loop, so Owner is always the first
            ' entry.
            cboSearchField1.Items.Add("Owner (owner)") '# iManage 10.1, owner is not considered a custom field
            cboSearchField2.Items.Add("Owner (owner)") '# iManage 10.1, owner is not considered a custom field
            cboSearchField3.Items.Add("Owner (owner)") '# iManage 10.1, owner is not considered a custom field

            BuildContextMenu(cmsExportFilenameFormat, "Default", "Default")
            BuildContextMenu(cmsExportFilenameFormat, "id", "id")
            Dim customWorkExportFormatSubmenu As ToolStripItem = CreateContextSubMenu(cmsExportFilenameFormat, "Custom Fields")

            ' The three Select Case blocks run independently, so one caption can reach several
            ' controls: "custom1" is listed in lvAvailable, added to all three search dropdowns
            ' and placed in the Custom Fields submenu, while "docsize" goes only to lvAvailable
            ' and the top-level menu.
            For Each Caption In captions
                ' only display captions from the current locale
                If (Caption("locale") = locale) Then
                    Select Case Caption("id")
                        Case "comment", "name", "docnum", "version", "database", "author", "operator", "last_user", "type", "class", "custom1", "custom2", "custom3", "custom4", "custom5", "custom6", "custom7", "custom8", "custom9", "custom10", "custom11", "custom12", "custom13", "custom14", "custom15", "custom16", "custom17", "custom18", "custom19", "custom20", "custom21", "custom22", "custom23", "custom24", "custom25", "custom26", "custom27", "custom28", "custom29", "custom30", "editdate", "createdate", "docsize", "default_security", "extension", "filecreatedate", "filemodifydate"
                            lvitem = lvAvailable.Items.Add(Caption("id"))
                            lvitem.SubItems.Add(Caption("label"))
                    End Select
                    Select Case Caption("id")
                        ' "subclass" can be searched on and used in filenames, but it is not in
                        ' the lvAvailable list above.
                        Case "class", "subclass", "custom1", "custom2", "custom3", "custom4", "custom5", "custom6", "custom7", "custom8", "custom9", "custom10", "custom11", "custom12", "custom29", "custom30"
                            AddSearchFields(cboSearchField1, Caption("label") & " (" & Caption("id") & ")")
                            AddSearchFields(cboSearchField2, Caption("label") & " (" & Caption("id") & ")")
                            AddSearchFields(cboSearchField3, Caption("label") & " (" & Caption("id") & ")")
                    End Select

                    Select Case Caption("id")
                        Case "custom1", "custom2", "custom3", "custom4", "custom5", "custom6", "custom7", "custom8", "custom9", "custom10", "custom11", "custom12", "custom13", "custom14", "custom15", "custom16", "custom17", "custom18", "custom19", "custom20", "custom21", "custom22", "custom23", "custom24", "custom25", "custom26", "custom27", "custom28", "custom29", "custom30"
                            ' Custom fields go under the Custom Fields submenu, with the
                            ' lower-cased caption id as the key.
                            BuildContextSubMenu(customWorkExportFormatSubmenu, Caption("label"), Caption("id").ToString.ToLower)
                        Case "name", "version", "extension", "database", "author", "operator", "last_user", "type", "class", "subclass", "default_security"
                            BuildContextMenu(cmsExportFilenameFormat, Caption("label"), Caption("id").ToString.ToLower)
                        ' From here on, some caption ids map to different keys for the export
                        ' filename format, for example docnum becomes document_number and docsize
                        ' becomes size.
                        Case "docnum"
                            BuildContextMenu(cmsExportFilenameFormat, Caption("label"), "document_number")
                        Case "docsize"
                            BuildContextMenu(cmsExportFilenameFormat, Caption("label"), "size")
                        Case "editdate"
                            BuildContextMenu(cmsExportFilenameFormat, Caption("label"), "edit_date")
                        Case "createdate"
                            BuildContextMenu(cmsExportFilenameFormat, Caption("label"), "create_date")
                        Case "filemodifydate"
                            BuildContextMenu(cmsExportFilenameFormat, Caption("label"), "file_edit_date")
                        Case "filecreatedate"
                            BuildContextMenu(cmsExportFilenameFormat, Caption("label"), "file_create_date")
                        ' Both spellings give the same "comment" key, though only "comment" is
                        ' added to lvAvailable.
                        Case "comment", "comments"
                            BuildContextMenu(cmsExportFilenameFormat, Caption("label"), "comment")
                    End Select
                End If
            Next

            ' Retrieve library list
            strURI = "/libraries"
            temp2 = RestCall(strURI, "GET", bolAborted, "", 1, False, "SetControls")
            temp2 = temp2("data")
            cbxDatabases.Items.Clear()
            ' Each library's id is listed as a selectable database.
            For Each temp3 In temp2
                cbxDatabases.Items.Add(temp3("id"))
            Next
            ' inject virtual library names for the CSV export tool
            cbxDatabases.Items.Add("%csv1")
            cbxDatabases.Items.Add("%csv2")
            cbxDatabases.Items.Add("%csv3")
            cbxDatabases.Items.Add("%csv4")
            ' Shows the current library as the selected text, even if it is not among the listed
            ' items.
            cbxDatabases.Text = libraryid

        Catch ex As Exception
            ' Any exception goes to both the normal log and the exception log, and any controls
            ' filled before the failure keep their entries.
            WriteLog(bolLog, "ERROR: in SetControls: " & ex.Message)
            WriteExceptionLog("ERROR: in SetControls: " & ex.Message)
        End Try

    End Function

End Class
