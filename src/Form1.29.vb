' Lets the user mark which CSV mapping rows hold a document's ID and version and give a row a
' default value, then checks and imports a CSV file in which several rows are versions of one
' document. ValidateCSVForVersionImport finds the marked rows in lvCSVImportFieldMappings and uses
' their positions as column indexes. It loads the file through ConvertCsvToDataTable, which opens
' it with OpenCSVParser after DetectTextFileEncoding has chosen an encoding, and returns the table
' through its ByRef argument. It rejects duplicate or blank ID/version pairs. CSVVersionImport
' sorts such a table by ID and version and sends the first row of each ID to ProcessCSVRow as a
' new document, and the later rows as versions of it. The methods share form fields such as
' csvPendingBadRows, csvRowFailed, csvRowFailReason, bolProcessing and the lvProgress list. With
' Option Compare Text, each = and <> between strings here ignores letter case.
Option Compare Text
#Const DEBUG = 1 ' Set to 1 when building a DEBUG version, 0 when building a RELEASE version

Imports System.Linq.Expressions
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Web
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Leaves at most one mapping row marked "ID" in sub-item 3: any earlier mark is cleared before
    ''' the selected row is marked. Any exception is silently ignored.
    ''' </summary>
    Private Sub SetUniqueIdentifierFieldToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetUniqueIdentifierFieldToolStripMenuItem.Click
        Try
            If lvCSVImportFieldMappings.SelectedItems.Count > 0 Then
                Dim item As ListViewItem
                For Each item In lvCSVImportFieldMappings.Items
                    ' Pads each row to four sub-items so that SubItems(3) exists. The selected row
                    ' is also padded here, because it is one of Items.
                    Do While item.SubItems.Count < 4
                        item.SubItems.Add("")
                    Loop

                    'set all to empty
                    If item.SubItems(3).Text = "ID" Then
                        item.SubItems(3).Text = ""
                    End If
                Next

                ' The loop variable is reused for the selected row, which the loop above has
                ' already padded.
                item = lvCSVImportFieldMappings.SelectedItems(0)

                'set field as ID field
                item.SubItems(3).Text = "ID"
                ' The mark is kept in both Text and Tag. Marking a row that was the Version row
                ' overwrites that mark, because both marks share sub-item 3.
                item.SubItems(3).Tag = "ID"
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Works the same way as the ID handler but for the "Version" mark, so at most one row is the
    ''' version field. Marking the current ID row as Version removes its ID mark.
    ''' </summary>
    Private Sub SetVersionFieldToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetVersionFieldToolStripMenuItem.Click
        Try
            If lvCSVImportFieldMappings.SelectedItems.Count > 0 Then
                Dim item As ListViewItem
                For Each item In lvCSVImportFieldMappings.Items
                    Do While item.SubItems.Count < 4
                        item.SubItems.Add("")
                    Loop

                    'set all to empty
                    If item.SubItems(3).Text = "Version" Then
                        item.SubItems(3).Text = ""
                    End If
                Next

                item = lvCSVImportFieldMappings.SelectedItems(0)

                item.SubItems(3).Text = "Version"
                item.SubItems(3).Tag = "Version"
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Stores the typed value in sub-item 2 of the selected row. InputBox returns an empty string
    ''' on Cancel, so Cancel clears an existing default. A row with fewer than three sub-items
    ''' throws, and the error is ignored.
    ''' </summary>
    Private Sub SetDefaultValueToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetDefaultValueToolStripMenuItem.Click
        Dim sDefaultValue As String = ""
        Try
            If lvCSVImportFieldMappings.SelectedItems.Count > 0 Then
                Dim item As ListViewItem = lvCSVImportFieldMappings.SelectedItems(0)
                Dim sdefaultValueSubItem As ListViewItem.ListViewSubItem = item.SubItems(2)
                sDefaultValue = InputBox("Enter default value: ", "", sdefaultValueSubItem.Text)
                sdefaultValueSubItem.Text = sDefaultValue
                sdefaultValueSubItem.Tag = sDefaultValue
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Returns True unless a check fails. On the paths that call ConvertCsvToDataTable, dt is
    ''' replaced with the loaded table. Each failure is reported in lvProgress in red and written to
    ''' the log.
    ''' </summary>
    Private Function ValidateCSVForVersionImport(ByRef dt As DataTable) As Boolean
        Dim strSeparator As String = ","
        Dim ReadData As String()
        Dim totalrows As Integer = 0
        Dim idfield As Integer = -1
        Dim versionfield As Integer = -1
        Dim itmX As ListViewItem
        Dim node As TreeNode

        Dim ivReturn As Integer = -1
        ValidateCSVForVersionImport = True
        Try
            ' Requires more than three list columns before any sub-item 3 of the mapping rows is
            ' read.
            If lvCSVImportFieldMappings.Columns.Count > 3 Then
                If IO.File.Exists(txtCSVImportFile.Text) Then 'file to process exists
                    'set the delimiter setting
                    If Not cboDelimiterImport.Text = "" Then
                        strSeparator = cboDelimiterImport.Text
                    End If

                    Dim parser As Microsoft.VisualBasic.FileIO.TextFieldParser = OpenCSVParser(txtCSVImportFile.Text)
                    Try
                        parser.Delimiters = {strSeparator}
                        parser.TextFieldType = FileIO.FieldType.Delimited
                        parser.HasFieldsEnclosedInQuotes = True

                        If chkFirstRowFieldNames.Checked = True Then
                            ReadData = parser.ReadFields()
                            totalrows = System.IO.File.ReadAllLines(txtCSVImportFile.Text).Length - 1
                        Else
                            totalrows = System.IO.File.ReadAllLines(txtCSVImportFile.Text).Length
                        End If
                    Finally
                        ' Closing in Finally releases the file before ConvertCsvToDataTable opens
                        ' it again.
                        parser.Close()
                    End Try
                    Dim filedcount As Integer
                    ' The position of a mapping row becomes the CSV column index, so the list
                    ' order must match the file's column order. If several rows carried the same
                    ' mark, the last one would win. A row with fewer than four sub-items throws
                    ' here and ends in the Catch with False.
                    For filedcount = 0 To lvCSVImportFieldMappings.Items.Count - 1
                        'get the ID and Version fields
                        If lvCSVImportFieldMappings.Items(filedcount).SubItems(3).Text.ToLower = "id" Then
                            idfield = filedcount
                        End If
                        If lvCSVImportFieldMappings.Items(filedcount).SubItems(3).Text.ToLower = "version" Then
                            versionfield = filedcount
                        End If
                    Next

                    If idfield > -1 And versionfield > -1 Then
                        ' The version column index is passed so that this column is typed Integer
                        ' in the table.
                        dt = ConvertCsvToDataTable(txtCSVImportFile.Text, strSeparator, chkFirstRowFieldNames.Checked, versionfield)
                        If (dt Is Nothing) Then
                            itmX = lvProgress.Items.Add("Unable to check CSV table, data is in the incorrect format")

                            itmX.EnsureVisible()
                            itmX.ForeColor = Color.Red
                            WriteLog(bolLog, "Unable to check CSV table, data is in the incorrect format")
                            Return False
                        End If
                        ' Every repeat of an ID/version pair is collected before anything is
                        ' reported, so all duplicates are listed in one run.
                        Dim duplicaterows As List(Of DataRow) = FindDuplicateRows(dt, idfield, versionfield)

                        If duplicaterows.Count > 0 Then
                            ValidateCSVForVersionImport = False
                            For Each row As DataRow In duplicaterows
                                Dim myduplicatevid As String = row.ItemArray(idfield).ToString
                                Dim myduplicateversion As String = row.ItemArray(versionfield).ToString
                                itmX = lvProgress.Items.Add("Duplicate id/version found for ID:" & myduplicatevid & ", Version:" & myduplicateversion)

                                itmX.EnsureVisible()
                                itmX.ForeColor = Color.Red
                                WriteLog(bolLog, "Duplicate id/version found for ID:" & myduplicatevid & ", Version:" & myduplicateversion)

                            Next
                            ' Leaves with the False already set above, so the blank-value checks
                            ' below are skipped.
                            Exit Function
                        End If

                        ' Assigning a cell to a String converts it, so an Integer version such as
                        ' 3 becomes "3". A DBNull cell cannot be converted and throws, which ends
                        ' in the Catch.
                        For Each row As DataRow In dt.Rows
                            Dim myvid As String = row.ItemArray(idfield)
                            Dim myversion As String = row.ItemArray(versionfield)
                            itmX = lvProgress.Items.Add("Checking version import data, ID:" & myvid & ", Version:" & myversion)
                            itmX.EnsureVisible()
                            ' The first row with an empty ID or version stops the check. Rows
                            ' whose version was not numeric, including blank ones, never reached
                            ' the table, so in practice this mostly catches empty IDs.
                            If myvid = "" Or myversion = "" Then
                                ValidateCSVForVersionImport = False
                                itmX = lvProgress.Items.Add("Rows found without version id or version data, ID: " & String.Join(", ", row.ItemArray))

                                itmX.EnsureVisible()
                                itmX.ForeColor = Color.Red
                                WriteLog(bolLog, "Rows found without version id or version data, ID: " & String.Join(", ", row.ItemArray))
                                Exit Function
                            End If

                            ' Lets the progress list repaint while a large table is checked.
                            Application.DoEvents()
                        Next
                    Else
                        ValidateCSVForVersionImport = False
                        itmX = lvProgress.Items.Add("Version fields not defined")

                        itmX.EnsureVisible()
                        itmX.ForeColor = Color.Red
                        WriteLog(bolLog, "Version fields not defined")
                    End If
                Else
                    ValidateCSVForVersionImport = False
                    itmX = lvProgress.Items.Add("No csv file found")

                    itmX.EnsureVisible()
                    itmX.ForeColor = Color.Red
                    WriteLog(bolLog, "No csv file found")
                End If
            Else
                ValidateCSVForVersionImport = False
                itmX = lvProgress.Items.Add("Not enough columns defined")

                itmX.EnsureVisible()
                itmX.ForeColor = Color.Red
                WriteLog(bolLog, "Not enough columns defined")

            End If
        Catch ex As Exception
            ' Any exception, including a mapping row without sub-item 3, ends the check with
            ' False.
            ValidateCSVForVersionImport = False
            Dim errLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ValidateCSVForVersionImport: Line number " & errLine & " : " & ex.Message)

            itmX = lvProgress.Items.Add(ex.Message)
            itmX.ForeColor = Color.Red
            itmX.EnsureVisible()
            node = WriteException("Error in ValidateCSVForVersionImport routine", Nothing)
            WriteException(ex.Message, node)
        End Try
    End Function

    ''' <summary>
    ''' Builds a key of ID and version text joined by "|" and returns every row whose key was
    ''' already seen, not the first occurrence. Example: rows (A,1), (A,2), (A,1), (A,1) return the
    ''' third and fourth rows. The HashSet uses the default comparer, so "a|1" and "A|1" count as
    ''' different keys.
    ''' </summary>
    Public Function FindDuplicateRows(ByVal dt As DataTable, ByVal versionidfield As Integer, ByVal versionfield As Integer) As List(Of DataRow)
        Dim seen As New HashSet(Of String)()
        Dim duplicates As New List(Of DataRow)()

        For Each row As DataRow In dt.Rows
            ' Combine key fields (adjust as needed)
            Dim key As String = row.ItemArray(versionidfield).ToString & "|" & row.ItemArray(versionfield).ToString


            If seen.Contains(key) Then
                duplicates.Add(row) ' Add duplicate
            Else
                seen.Add(key)
            End If
        Next

        Return duplicates ' Return rows that appear more than once
    End Function

    ''' <summary>
    ''' Loads the file into a DataTable and reads the header setting from chkFirstRowFieldNames.
    ''' With a header row, the header names become the columns and the version column is typed
    ''' Integer. Rows that cannot be read or stored go into csvPendingBadRows instead of the table.
    ''' </summary>
    Public Function ConvertCsvToDataTable(ByVal csvFilePath As String, _
                                          ByVal separator As String, _
                                          ByVal fieldnames As Boolean, _
                                          ByVal versionfield As Integer) As DataTable

        Dim dt As New DataTable()

        ' Open the CSV file


        Using parser As Microsoft.VisualBasic.FileIO.TextFieldParser = OpenCSVParser(csvFilePath)
            parser.TextFieldType = FileIO.FieldType.Delimited
            ' The delimiter comes from the caller, such as the delimiter combo box value.
            parser.SetDelimiters(separator)

            If chkFirstRowFieldNames.Checked Then
                ' An empty file leaves the table with no columns and no rows.
                If Not parser.EndOfData Then
                    Dim headers() As String = parser.ReadFields()
                    For i As Integer = 0 To (headers.Count - 1)
                        If i = versionfield Then
                            ' The version column is typed Integer, so a non-numeric version fails
                            ' when the row is filled and is recorded as a bad row. Versions such
                            ' as "01" and "1" become the same number. Without a header row,
                            ' columns are created from the data rows.
                            dt.Columns.Add(New DataColumn(headers(i), GetType(Integer)))
                        Else
                            dt.Columns.Add(New DataColumn(headers(i), GetType(String)))
                        End If
                    Next
                End If
            Else
                'no need to prepare a datatable with column headers
            End If
            ' Cleared on every call, so bad rows from an earlier load are not reported again.
            csvPendingBadRows.Clear()
            ' Process each row
            While Not parser.EndOfData
                Dim csvRowFailReason As String = ""
                Dim csvRowFailMessage As String = Nothing
                Dim csvLineNumber As Integer
                Dim currentRow As String() = ReadCSVRecord(parser, csvLineNumber, csvRowFailReason, csvRowFailMessage)

                If csvRowFailReason = "" Then
                    ' The field count is checked only when headers fixed the columns. Without
                    ' headers, rows of different lengths are accepted and the table grows to fit
                    ' them.
                    If chkFirstRowFieldNames.Checked AndAlso dt.Columns.Count > 0 Then
                        csvRowFailReason = CheckCSVFieldCount(currentRow, dt.Columns.Count)
                    End If
                End If

                If csvRowFailReason = "" Then
                    Try
                        ' Add data row
                        Do While dt.Columns.Count < currentRow.Length
                            ' Adds columns named Column1, Column2 and so on. Example: with no
                            ' header, versionfield 2 and a first row of four fields, Column3 is
                            ' created while Count is 2, so it is typed Integer and the others are
                            ' String.
                            dt.Columns.Add(New DataColumn("Column" & (dt.Columns.Count + 1), If(dt.Columns.Count = versionfield, GetType(Integer), GetType(String))))
                        Loop
                        Dim dataRow As DataRow = dt.NewRow()
                        For i As Integer = 0 To currentRow.Length - 1
                            ' Values are trimmed before they are stored. Writing non-numeric text
                            ' into the Integer version column throws here, and the row is then
                            ' never added. A row shorter than the table leaves its remaining cells
                            ' DBNull.
                            dataRow(i) = currentRow(i).Trim()
                        Next
                        dt.Rows.Add(dataRow)
                    Catch bexseplit As Exception
                        csvRowFailReason = "Invalid value: " & bexseplit.Message
                    End Try
                End If

                ' We have to record if one or more field values is invalid
                If csvRowFailReason <> "" Then
                    ' Keeps the raw fields, line number, reason and message, so the rejected row
                    ' can be reported later.
                    csvPendingBadRows.Add(Tuple.Create(currentRow, csvLineNumber, csvRowFailReason, csvRowFailMessage))
                End If

            End While
        End Using

        ' The table is returned even when every data row was rejected.
        Return dt
    End Function

    ''' <summary>
    ''' Chooses the encoding by byte order mark first. Without a mark, the whole file must decode as
    ''' strict UTF-8, and a plain ASCII file passes that test. A file that fails the decode gets the
    ''' platform default encoding. A file that cannot be read gets UTF-8 and a warning in the log.
    ''' </summary>
    Private Function DetectTextFileEncoding(filePath As String) As Encoding
        Try
            ' FileShare.ReadWrite lets the file be opened while another process still has it open
            ' for writing.
            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ' An upper bound of 3 gives four bytes, enough for the longest mark checked here.
                Dim bom(3) As Byte
                ' A file shorter than four bytes gives a smaller len, so each test first checks
                ' that len has enough bytes.
                Dim len As Integer = fs.Read(bom, 0, 4)

                ' BOMをチェックしてAuto-Detectを試みる
                If len >= 3 AndAlso bom(0) = &HEF AndAlso bom(1) = &HBB AndAlso bom(2) = &HBF Then
                    ' UTF-8(BOMあり)
                    Return New UTF8Encoding(True)
                ElseIf len >= 4 AndAlso bom(0) = &HFF AndAlso bom(1) = &HFE AndAlso bom(2) = &H0 AndAlso bom(3) = &H0 Then
                    ' UTF-32LE
                    Return Encoding.UTF32
                ElseIf len >= 2 AndAlso bom(0) = &HFF AndAlso bom(1) = &HFE Then
                    ' UTF-16LE
                    Return Encoding.Unicode
                ElseIf len >= 2 AndAlso bom(0) = &HFE AndAlso bom(1) = &HFF Then
                    ' UTF-16BE
                    Return Encoding.BigEndianUnicode
                End If

                ' BOMで判別出来なかった場合、UTF-8と仮定して読み込むことができるか試してみる。

                fs.Position = 0L
                ' The decoder is created to throw on invalid bytes, which moves control to the
                ' DecoderFallbackException handler.
                Dim utf8Decoder As Decoder = New UTF8Encoding(False, True).GetDecoder()
                ' The file is read in 64 KB pieces, so a large file is not held in memory during
                ' detection.
                Dim buf As Byte() = New Byte(65535) {}
                Dim i As Integer = fs.Read(buf, 0, buf.Length)
                While i > 0
                    ' Passing False keeps a multi-byte character split across two pieces pending
                    ' instead of rejecting it.
                    utf8Decoder.GetCharCount(buf, 0, i, False)
                    i = fs.Read(buf, 0, buf.Length)
                End While
                ' 読み込めた場合
                utf8Decoder.GetCharCount(buf, 0, 0, True)
                Return New UTF8Encoding(False)
            End Using
        Catch ex As DecoderFallbackException
            ' UTF8として読み込めない
        Catch ex As Exception
            WriteLog(bolLog, "WARNING: could not detect encoding of " & filePath & " : " & ex.Message & " - using UTF-8")
            Return New UTF8Encoding(False)
        End Try

        ' Reached only when strict UTF-8 decoding failed.
        Return Encoding.Default
    End Function

    ''' <summary>
    ''' Encoding detection reads the file once before parsing begins, and the chosen encoding is
    ''' logged by its web name.
    ''' </summary>
    Private Function OpenCSVParser(filePath As String) As Microsoft.VisualBasic.FileIO.TextFieldParser
        Dim ofileencoding As Encoding = DetectTextFileEncoding(filePath)
        WriteLog(bolLog, "Reading " & filePath & " as " & ofileencoding.WebName)
        ' The True argument lets the reader still act on a byte order mark if it finds one.
        Return New Microsoft.VisualBasic.FileIO.TextFieldParser(filePath, ofileencoding, True)
    End Function


    ''' <summary>
    ''' The integer parameters are column indexes into dt. bolTest is passed through to
    ''' ProcessCSVRow, and in test mode failed rows are not written to the failed-row file.
    ''' </summary>
    Private Sub CSVVersionImport(ByVal dt As DataTable, ByVal csvfilenamefieldnumber As Integer, ByVal versionidfield As Integer, ByVal versionfield As Integer, ByVal typefield As Integer, ByVal csvfoldermapfieldnumber As Integer, ByVal bolTest As Boolean)
        Dim uniqueList As New List(Of String)()
        Dim seperator As String = ","
        ' Starts empty, so a row with a non-empty ID always begins a new document.
        Dim sLastId As String = ""
        Dim cf As Object
        Dim itmX As ListViewItem
        Dim node As TreeNode
        Try
            If IO.File.Exists(txtCSVImportFile.Text) Then 'file to process exists

                ' Holds the number of the document created from the current ID's first row, which
                ' its later versions are attached to.
                Dim lastdocnumber As Integer = 0
                Dim docsImported As Integer = 0
                ' Set when the first row of the current ID produced no document, so later rows
                ' with that ID are skipped.
                Dim bolfirstversionimportred As Boolean = False
                'set the delimiter setting
                If Not cboDelimiterImport.Text = "" Then
                    seperator = cboDelimiterImport.Text
                End If

                Dim sort As String = dt.Columns(versionidfield).ToString & " ASC, " & _
                    dt.Columns(versionfield).ToString & " ASC"

                ' Sorting by ID and then version puts every version of a document together with
                ' the lowest version first, which the sLastId check below depends on. The version
                ' column is Integer, so 10 sorts after 9.
                dt.DefaultView.Sort = sort

                ' ToTable copies the rows in sorted order. Looping over dt.Rows directly would
                ' ignore the sort.
                Dim sortedtable As DataTable = dt.DefaultView.ToTable
                For Each row As DataRow In sortedtable.Rows

                    ' Each row moves the bar by one step. Example: a value of 3 with a maximum of
                    ' 8 gives 37.5, which converts to 38.
                    pbarImport.Value += 1
                    Dim percntg As Integer = (pbarImport.Value / pbarImport.Maximum) * 100
                    UpdateProgress(percntg, pbarImport.Value, pbarImport.Maximum)

                    ' The type value is lowercased before lookup. A row whose type is a ZIP type
                    ' or a directory entry stops the whole import at that row.
                    If Not (validBatchCSVImportZipTypes.Contains(row.ItemArray(typefield).ToString.ToLower) _
                        Or validBatchCSVImportDirectories.Contains(row.ItemArray(typefield).ToString.ToLower)) Then
                        Debug.Print(row.ItemArray(versionidfield).ToString & "," & row.ItemArray(versionfield).ToString)

                        ' Turns every cell into trimmed text, so an Integer version becomes digits
                        ' and DBNull becomes an empty string.
                        Dim strings() As String = Array.ConvertAll(row.ItemArray, Function(x) x.ToString.Trim)
                        ' The comparison ignores letter case, so IDs that differ only in case are
                        ' treated as one document when they are next to each other.
                        If Not row.ItemArray(versionidfield).ToString = sLastId Then
                            'get the last official document number for this folder
                            docsImported = docsImported + 1
                            ' The zeros ask ProcessCSVRow to create a new document. The result is
                            ' read with a "document_number" key, and Nothing means no document was
                            ' made.
                            cf = ProcessCSVRow(strings, csvfilenamefieldnumber, csvfoldermapfieldnumber, bolTest, 0, 0, 0, typefield)
                            sLastId = row.ItemArray(versionidfield).ToString
                            ' csvRowFailed and csvRowFailReason are read straight after the call,
                            ' so they describe this row.
                            If csvRowFailed = True Then
                                totalfailedimportededdocs += 1
                                If bolTest = False Then
                                    WriteCSVFailedRow(strings, -1, csvRowFailReason, csvfilenamefieldnumber, False, Nothing)
                                End If
                            End If

                            If IsNothing(cf) = False Then
                                lastdocnumber = cf("document_number")
                                bolfirstversionimportred = False
                            Else
                                ' A document that was not created does not count toward the
                                ' license limit.
                                docsImported = docsImported - 1
                                bolfirstversionimportred = True
                                If bolTest = True Then
                                    ' In test mode the flag is always cleared, so later versions
                                    ' still go through ProcessCSVRow. The skip branch below is
                                    ' therefore only reached when bolTest is False.
                                    bolfirstversionimportred = False
                                End If
                            End If

                        Else
                            If bolfirstversionimportred = True Then
                                totalfailedimportededdocs += 1
                                WriteCSVFailedRow(strings, -1, "Skipped - first version of this document was not imported", csvfilenamefieldnumber, False, Nothing)
                            Else
                                ' The 1, the document number and the row's version ask
                                ' ProcessCSVRow to add this row as a version of the document
                                ' created above.
                                cf = ProcessCSVRow(strings, csvfilenamefieldnumber, csvfoldermapfieldnumber, bolTest, 1, lastdocnumber, row.ItemArray(versionfield), typefield)
                                If csvRowFailed = True Then
                                    totalfailedimportededdocs += 1
                                    If bolTest = False Then
                                        WriteCSVFailedRow(strings, -1, csvRowFailReason, csvfilenamefieldnumber, False, Nothing)
                                    End If
                                End If
                            End If

                        End If
                        ' The limits count documents, not versions, and are checked after each
                        ' row. Example: with a limit of 10, the row that creates the tenth
                        ' document is processed and the loop stops, so later versions of that
                        ' document are not imported.
                        If docsImported >= doclimitimportpro And bolLicensedImportPro = False And bolLicensedImport = True Then
                            itmX = lvProgress.Items.Add("No import pro license: Only 10 documents can be imported from a CSV file")

                            itmX.EnsureVisible()
                            itmX.ForeColor = Color.DarkOrange
                            WriteLog(bolLog, "No import pro license: Only 10 documents can be imported from a CSV file")
                            ' Clearing bolProcessing puts the form back in its idle state before
                            ' leaving early.
                            bolProcessing = False
                            Exit Sub
                        End If
                        If docsImported >= doclimitimport And bolLicensedImport = False And bolLicensedImportPro = False Then
                            itmX = lvProgress.Items.Add("No import license: Only 10 documents can be imported from a CSV file")

                            itmX.EnsureVisible()
                            itmX.ForeColor = Color.DarkOrange
                            WriteLog(bolLog, "No import license: Only 10 documents can be imported from a CSV file")
                            bolProcessing = False
                            Exit Sub
                        End If

                        ' Lets a Stop click run, which sets bolProcessing to False and is checked
                        ' right after.
                        Application.DoEvents()
                        If bolProcessing = False Then
                            'user pressed the Stop button
                            Return
                        End If
                    Else
                        ' The rest of the file is not processed once such a row appears, even if
                        ' earlier rows were imported.
                        itmX = lvProgress.Items.Add("Unable to do version imports with ZIP or DIRECTORIES specified as doc type values as these are used for batch imports")

                        itmX.EnsureVisible()
                        itmX.ForeColor = Color.Red
                        WriteLog(bolLog, "Unable to do version imports with ZIP or DIRECTORIES specified as doc type values as these are used for batch imports")
                        bolProcessing = False
                        Exit Sub

                    End If


                Next
                ' Reached only after every row has been processed. A missing file leaves
                ' bolProcessing unchanged.
                bolProcessing = False
            End If
        Catch ex As Exception
            ' The error is written to the run log, the exception log, the progress list and the
            ' exception tree.
            Dim errLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in CSVVersionImport: Line number " & errLine & " : " & ex.Message)
            WriteExceptionLog("ERROR: in CSVVersionImport: Line number " & errLine & " : " & ex.Message)

            itmX = lvProgress.Items.Add(ex.Message)
            itmX.ForeColor = Color.Red
            itmX.EnsureVisible()
            node = WriteException("Error in CSVVersionImport routine", Nothing)
            WriteException(ex.Message, node)
        End Try
    End Sub


End Class
