' Validates a delimited CSV file and imports its rows as documents, either one document per row
' or, when the field mapping marks an "id" and a "version" column, as documents with versions.
' CSVImport is the entry point: it resets the shared counters and progress bar, reads the column
' roles from lvCSVImportFieldMappings, and for version imports first calls
' ValidateCSVForVersionImport, which loads the file into a DataTable through ConvertCsvToDataTable
' and checks it with FindDuplicateRows. That same DataTable is then handed to CSVVersionImport.
' Both import paths call ProcessCSVRow row by row, stop when bolProcessing is cleared or a license
' row limit is reached, and report to lvProgress and the log. Option Compare Text makes every =
' and <> string comparison in this file case-insensitive.
Option Compare Text

Imports iwhost
Imports System.IO
Imports System.IO.Compression
Imports System.Data
Imports System.Data.Odbc
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.InteropServices
Imports IWInterfaces
Imports System.Drawing.Printing
Imports System.ComponentModel
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports System.Threading
Imports System.Net.Http
Imports System.Data.Common
Imports System.Web
Imports SharpCompress
Imports Microsoft.WindowsAPICodePack

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when the file exists, both an "id" and a "version" column are mapped, the
    ''' data loads into the typed table, no id/version pair repeats and the first id or version
    ''' found empty is absent. Every failure is written in red to lvProgress and to the log. The
    ''' loaded table goes back through the ByRef dt, so CSVImport can pass it on to CSVVersionImport
    ''' without reading the file again.
    ''' </summary>
    Private Function ValidateCSVForVersionImport(ByRef dt As DataTable) As Boolean
        Dim bolSuccess As Boolean = True
        Dim delimiter As String = ","
        Dim currentRow As String()
        Dim strID As String
        Dim strVersion As String
        Dim ThisItem As ListViewItem
        Dim node As TreeNode
        Dim totalnumberofrows As Integer = 0
        Dim idfieldnumber As Integer = -1
        Dim versionfieldnumber As Integer = -1

        Try
            ' The field mapping list view must have at least four columns, because the role of
            ' each CSV column is read from SubItems(3) below.
            If lvCSVImportFieldMappings.Columns.Count > 3 Then
                'We have enough columns for an import
                If File.Exists(txtCSVImportFile.Text) Then
                    ' An empty delimiter box leaves the comma default.
                    If cboDelimiterImport.Text <> "" Then delimiter = cboDelimiterImport.Text
                    Dim MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser _
                       (txtCSVImportFile.Text, System.Text.Encoding.UTF8)
                    MyReader.Delimiters = New String() {delimiter}
                    MyReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                    MyReader.HasFieldsEnclosedInQuotes = True
                    'Read the header column names if selected, or just read the first row to get the column count if the first row contains data
                    If chkFirstRowFieldNames.Checked = True Then
                        currentRow = MyReader.ReadFields()
                        totalnumberofrows = System.IO.File.ReadAllLines(txtCSVImportFile.Text).Length - 1
                    Else
                        totalnumberofrows = System.IO.File.ReadAllLines(txtCSVImportFile.Text).Length
                    End If
                    'Now find the id and version fields
                    For index = 0 To lvCSVImportFieldMappings.Items.Count - 1
                        If lvCSVImportFieldMappings.Items(index).SubItems(3).Text.ToLower = "id" Then idfieldnumber = index
                        If lvCSVImportFieldMappings.Items(index).SubItems(3).Text.ToLower = "version" Then versionfieldnumber = index
                    Next
                    ' Both roles must be mapped, otherwise the file is rejected with "Version
                    ' fields not defined".
                    If idfieldnumber > -1 And versionfieldnumber > -1 Then
                        ' The version column index is passed so that column is typed Integer. A
                        ' version value that cannot be converted makes the row assignment throw,
                        ' and the Catch below then reports the failure.
                        dt = ConvertCsvToDataTable(txtCSVImportFile.Text, delimiter, chkFirstRowFieldNames.Checked, versionfieldnumber)
                        If dt Is Nothing Then
                            ThisItem = lvProgress.Items.Add("Unable to check CSV table, data is in the incorrect format")
                            ThisItem.EnsureVisible()
                            ThisItem.ForeColor = Color.Red
                            WriteLog(bolLog, "Unable to check CSV table, data is in the incorrect format")
                            bolSuccess = False
                        Else
                            'Check for duplicate id's in the dt
                            Dim duplicateRows As List(Of DataRow) = FindDuplicateRows(dt, idfieldnumber, versionfieldnumber)
                            If duplicateRows.Count > 0 Then
                                bolSuccess = False
                                For Each dr As DataRow In duplicateRows
                                    ThisItem = lvProgress.Items.Add("Duplicate id/version found for ID:" + dr.ItemArray(idfieldnumber).ToString + ", Version:" + dr.ItemArray(versionfieldnumber).ToString)
                                    ThisItem.EnsureVisible()
                                    ThisItem.ForeColor = Color.Red
                                    WriteLog(bolLog, "Duplicate id/version found for ID:" + dr.ItemArray(idfieldnumber).ToString + ", Version:" + dr.ItemArray(versionfieldnumber).ToString)
                                Next
                            Else
                                'Now check each row in the datatable, it should have a valid version and id
                                For Each dr As DataRow In dt.Rows
                                    strID = dr.ItemArray(idfieldnumber)
                                    strVersion = dr.ItemArray(versionfieldnumber)
                                    ThisItem = lvProgress.Items.Add("Checking version import data, ID:" + strID + ", Version:" + strVersion)
                                    ThisItem.EnsureVisible()
                                    If strID = "" Or strVersion = "" Then
                                        bolSuccess = False
                                        ThisItem = lvProgress.Items.Add("Rows found without version id or version data, ID: " + String.Join(", ", dr.ItemArray))
                                        ThisItem.EnsureVisible()
                                        ThisItem.ForeColor = Color.Red
                                        WriteLog(bolLog, "Rows found without version id or version data, ID: " + String.Join(", ", dr.ItemArray))
                                        Exit For
                                    End If
                                    ' Keeps the window responsive while a large table is checked.
                                    System.Windows.Forms.Application.DoEvents()
                                Next
                            End If
                        End If
                    Else
                        bolSuccess = False
                        ThisItem = lvProgress.Items.Add("Version fields not defined")
                        ThisItem.EnsureVisible()
                        ThisItem.ForeColor = Color.Red
                        WriteLog(bolLog, "Version fields not defined")
                    End If
                Else
                    bolSuccess = False
                    ThisItem = lvProgress.Items.Add("No csv file found")
                    ThisItem.EnsureVisible()
                    ThisItem.ForeColor = Color.Red
                    WriteLog(bolLog, "No csv file found")
                End If
            Else
                bolSuccess = False
                ThisItem = lvProgress.Items.Add("Not enough columns defined")
                ThisItem.EnsureVisible()
                ThisItem.ForeColor = Color.Red
                WriteLog(bolLog, "Not enough columns defined")
            End If
        Catch ex As Exception
            bolSuccess = False
            Dim strerrorline As String
            strerrorline = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in ValidateCSVForVersionImport: Line number " & strerrorline & " : " & ex.Message.ToString)
            ThisItem = lvProgress.Items.Add(ex.Message)
            ThisItem.ForeColor = Color.Red
            ThisItem.EnsureVisible()
            node = WriteException("Error in ValidateCSVForVersionImport routine")
            WriteException(ex.Message.ToString, node)
        End Try
        ValidateCSVForVersionImport = bolSuccess
    End Function


    ''' <summary>
    ''' Builds a key of the id and version text joined by "|" and flags every row whose key was
    ''' already seen. For example, rows (A,1), (A,2), (A,1) return only the third row, because the
    ''' first occurrence of each key is kept as the original. The key comparison uses the HashSet
    ''' default, so it is case-sensitive.
    ''' </summary>
    Public Function FindDuplicateRows(dt As DataTable, versionidfield As Integer, versionfield As Integer) As List(Of DataRow)
        Dim seenValues As New HashSet(Of String)
        Dim duplicates As New List(Of DataRow)
        Dim compositeKey As String
        For Each row As DataRow In dt.Rows
            compositeKey = row.ItemArray(versionidfield).ToString() + "|" + row.ItemArray(versionfield).ToString() ' Use a delimiter for clarity

            If seenValues.Contains(compositeKey) Then
                duplicates.Add(row)
            Else
                seenValues.Add(compositeKey)
            End If
        Next

        Return duplicates
    End Function
    ''' <summary>
    ''' Loads the whole file into a new DataTable. The column at versionfield is typed Integer, so a
    ''' numeric sort can later be applied to it, and every other column is String. Whether the first
    ''' row supplies the column names depends on chkFirstRowFieldNames. Without a header, columns
    ''' are named Column1, Column2, and so on, with the count taken from the first data row.
    ''' </summary>
    Public Function ConvertCsvToDataTable(csvFilePath As String, separator As String, fieldnames As Boolean, versionfield As Integer) As DataTable
        Dim dt As New DataTable()

        Using parser As New TextFieldParser(csvFilePath)
            parser.TextFieldType = FieldType.Delimited
            parser.SetDelimiters(separator)

            'Get the headers if selected
            If chkFirstRowFieldNames.Checked = True Then
                If Not parser.EndOfData Then
                    ' Header texts become DataColumn names, so two identical header names would
                    ' make Columns.Add throw.
                    Dim headers As String() = parser.ReadFields()
                    For index = 0 To headers.Count - 1
                        If index = versionfield Then
                            dt.Columns.Add(New DataColumn(headers(index), GetType(Integer)))
                        Else
                            dt.Columns.Add(New DataColumn(headers(index), GetType(String)))
                        End If
                    Next
                End If
            Else
                'No field names, the columns are defined from the first row of data
            End If
            ' Read the rest of the CSV file
            While Not parser.EndOfData
                Dim fields As String() = parser.ReadFields()
                ' Columns are created only once, so every later row is matched against the first
                ' row's field count. Extra fields make dr(i) throw, and missing fields leave the
                ' trailing columns DBNull.
                If dt.Columns.Count = 0 Then
                    For index = 0 To fields.Length - 1
                        If index = versionfield Then
                            dt.Columns.Add(New DataColumn("Column" & (index + 1).ToString, GetType(Integer)))
                        Else
                            dt.Columns.Add(New DataColumn("Column" & (index + 1).ToString, GetType(String)))
                        End If
                    Next
                End If
                Dim dr As DataRow = dt.NewRow()

                ' Populate row values
                For i As Integer = 0 To fields.Length - 1
                    ' Values are trimmed before storing. Assigning text to the Integer version
                    ' column converts it, e.g. " 3 " becomes 3.
                    dr(i) = fields(i).Trim()
                Next

                dt.Rows.Add(dr)
            End While
        End Using

        Return dt
    End Function
    ''' <summary>
    ''' Imports a validated table as documents with versions. The table is sorted by id and then
    ''' version, so all rows sharing an id are adjacent. The first row of each id creates a new
    ''' document through ProcessCSVRow in mode 0. Each following row with that id is added as a
    ''' version to the returned document_number, with mode 1, that number and the row's version
    ''' value. For example, rows (B,2), (A,1), (B,1) are processed as A new, B new, then B version 2
    ''' added to B's document.
    ''' </summary>
    Private Sub CSVVersionImport(ByVal dt As DataTable, ByVal csvfilenamefieldnumber As Integer, ByVal versionidfield As Integer, ByVal versionfield As Integer, ByVal typefield As Integer, ByVal csvfoldermapfieldnumber As Integer, ByVal bolTest As Boolean)
        Dim doclist As New List(Of String)
        Dim delimiter As String
        ' The separator from the delimiter box is kept in recordkey. The variable named delimiter
        ' holds the sort expression instead.
        Dim recordkey As String = ","
        Dim previousid As String = ""
        Dim previousdocnumber As Integer = 0
        Dim currentRow() As String    'This holds the CSV data
        Dim csvreturninfo As Object
        Dim ThisItem As ListViewItem
        Dim node As TreeNode
        Dim versionnumber As Integer = 0
        Try
            If File.Exists(txtCSVImportFile.Text) Then
                If cboDelimiterImport.Text <> "" Then recordkey = cboDelimiterImport.Text
                ' Builds an expression such as "ID ASC, Version ASC" from the column names. The
                ' version column is Integer, so version 2 sorts before 10; ids are strings and
                ' sort as text.
                delimiter = dt.Columns(versionidfield).ToString + " ASC, " + dt.Columns(versionfield).ToString + " ASC"
                dt.DefaultView.Sort = delimiter
                ' ToTable returns a new table in sorted order; the rows of dt itself keep their
                ' order.
                Dim sortedDT As DataTable = dt.DefaultView.ToTable()
                For Each dr As DataRow In sortedDT.Rows
                    ' pbarImport.Maximum was set by CSVImport from the file's line count, so each
                    ' table row advances the bar by one.
                    pbarImport.Value += 1
                    Dim intPercentProgress As Integer = CInt((pbarImport.Value / pbarImport.Maximum) * 100)
                    UpdateProgress(intPercentProgress, pbarImport.Value, pbarImport.Maximum)
                    ' Type values are lowercased before they are looked up in the batch ZIP and
                    ' directory lists. A row of either kind stops the whole version import at that
                    ' row, after the rows before it have already been processed.
                    If Not validBatchCSVImportZipTypes.Contains(dr.ItemArray(typefield).ToString.ToLower) And Not validBatchCSVImportDirectories.Contains(dr.ItemArray(typefield).ToString.ToLower) Then
                        'Only process non zip types and directories here
                        'These are batch import types which are processed individually
                        'Process the document, if the version id is new, use the ProcessCSVRow routine to add the new doc
                        'Else add a version to the existing doc
                        Debug.Print(dr.ItemArray(versionidfield).ToString + "," + dr.ItemArray(versionfield).ToString)
                        ' ProcessCSVRow takes a string array, so the row values, including the
                        ' Integer version, are turned back into trimmed text.
                        currentRow = dr.ItemArray.Select(Function(x) x.ToString.Trim).ToArray
                        ' A change of id marks the start of a new document. versionnumber counts
                        ' documents, not versions, and is used for the license limits below.
                        If dr.ItemArray(versionidfield).ToString <> previousid Then
                            'new version doc
                            versionnumber += 1
                            csvreturninfo = ProcessCSVRow(currentRow, csvfilenamefieldnumber, csvfoldermapfieldnumber, bolTest, 0, 0, 0, typefield)
                            previousid = dr.ItemArray(versionidfield).ToString 'Keep a record of the previous id so we can see when a new version is required
                            If Not csvreturninfo Is Nothing Then
                                previousdocnumber = csvreturninfo("document_number")
                            Else
                                ' A failed new-document call is not counted toward the license
                                ' limit.
                                versionnumber -= 1
                            End If
                        Else
                            'new version of the existing doc
                            csvreturninfo = ProcessCSVRow(currentRow, csvfilenamefieldnumber, csvfoldermapfieldnumber, bolTest, 1, previousdocnumber, dr.ItemArray(versionfield), typefield)
                        End If
                        ' Limits are checked after the row is processed, so the loop ends right
                        ' after the document that brings the count to the limit. Any further
                        ' versions of that document are not imported.
                        If versionnumber >= doclimitimportpro And bolLicensedImportPro = False And bolLicensedImport = True Then
                            ThisItem = lvProgress.Items.Add("No import pro license: Only 10 documents can be imported from a CSV file")
                            ThisItem.EnsureVisible()
                            ThisItem.ForeColor = Color.DarkOrange
                            WriteLog(bolLog, "No import pro license: Only 10 documents can be imported from a CSV file")
                            bolProcessing = False
                            Exit For
                        End If
                        ' With no import license at all, the lower doclimitimport applies instead
                        ' of doclimitimportpro.
                        If versionnumber >= doclimitimport And bolLicensedImport = False And bolLicensedImportPro = False Then
                            ThisItem = lvProgress.Items.Add("No import license: Only 10 documents can be imported from a CSV file")
                            ThisItem.EnsureVisible()
                            ThisItem.ForeColor = Color.DarkOrange
                            WriteLog(bolLog, "No import license: Only 10 documents can be imported from a CSV file")
                            bolProcessing = False
                            Exit For
                        End If
                        System.Windows.Forms.Application.DoEvents()
                        ' DoEvents lets other UI handlers run, and if one of them cleared
                        ' bolProcessing the import stops after the current row.
                        If bolProcessing = False Then Exit For
                    Else
                        ThisItem = lvProgress.Items.Add("Unable to do version imports with ZIP or DIRECTORIES specified as doc type values as these are used for batch imports")
                        ThisItem.EnsureVisible()
                        ThisItem.ForeColor = Color.Red
                        WriteLog(bolLog, "Unable to do version imports with ZIP or DIRECTORIES specified as doc type values as these are used for batch imports")
                        bolProcessing = False
                        Exit For
                    End If
                Next
                ' Cleared on every normal exit, so CSVImport's later steps do not see processing
                ' as still running.
                bolProcessing = False
            End If
        Catch ex As Exception
            Dim strerrorline As String
            strerrorline = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in CSVVersionImport: Line number " & strerrorline & " : " & ex.Message.ToString)
            WriteExceptionLog("ERROR: in CSVVersionImport: Line number " & strerrorline & " : " & ex.Message.ToString)
            ThisItem = lvProgress.Items.Add(ex.Message)
            ThisItem.ForeColor = Color.Red
            ThisItem.EnsureVisible()
            node = WriteException("Error in CSVVersionImport routine")
            WriteException(ex.Message.ToString, node)
        End Try

    End Sub

    ''' <summary>
    ''' Resets the totals, shows the progress tab and counts the file's lines for the progress bar.
    ''' It starts CalculateProgress on a background thread and then decides between a version import
    ''' and a plain row import. cancelCalculation is set True again once the import ends. The
    ''' summary of imported, duplicate, skipped and failed counts and the timing is written only
    ''' when the file exists and no exception occurred.
    ''' </summary>
    Private Sub CSVImport(ByVal bolTest As Boolean)
        Dim currentRow() As String    'This holds the CSV data
        Dim csvreturninfo As Object
        Dim ThisItem As ListViewItem
        Dim bolHasIDField As Boolean = False
        Dim bolHasversionField As Boolean = False
        Dim bolIsVersionImport As Boolean = False
        Dim versioncsvdatatable As New DataTable
        Dim idfieldnumber As Integer
        Dim versionfieldnumber As Integer
        Dim totalnumberofrows As Integer = 0
        Dim csvfoldermapfieldnumber As Integer
        Dim currentnumberofrows As Integer = 0
        Dim node As TreeNode
        Dim csvfilenamefieldnumber As Integer
        Dim recordkey As String = ","
        Dim csvtypefieldnumber As Integer
        Dim bolvalidcsvversionimport As Boolean = True
        ResetExceptions()
        ' These totals are shared with ProcessCSVRow's reporting and the summary below, so they
        ' must be zeroed before each run.
        totalduplicatedocs = 0
        totalfailedimportededdocs = 0
        totalimporteddocs = 0
        totalsize = 0
        Try
            WriteLog(bolLog, "Supervised Import Mode " & chkSupervisedImport.Checked.ToString)
            If File.Exists(txtCSVImportFile.Text) Then
                Dim stopwatch As New Stopwatch()
                stopwatch.Start()
                bolProcessing = True
                btnStopExport.Visible = True
                ' The line count is used as the progress maximum. ReadLines streams the file, so
                ' it is not held in memory just to count lines.
                Dim totalLines As Integer = System.Linq.Enumerable.Count(System.IO.File.ReadLines(txtCSVImportFile.Text))
                pbarImport.Maximum = totalLines
                pbarImport.Value = 0
                calculationThread = New System.Threading.Thread(AddressOf CalculateProgress)
                calculationThread.IsBackground = True   ' Allow the system to kill this thread should it not terminate as expected to avoid orphaned threads
                calculationThread.Start()
                cancelCalculation = False
                TabControl1.SelectedTab = tabProgress

                'Check if the csv includes a version field which will enable the application to check the data for versions 
                For Each item As ListViewItem In lvCSVImportFieldMappings.Items
                    If item.SubItems(3).Text.ToLower = "id" Then bolHasIDField = True
                    If item.SubItems(3).Text.ToLower = "version" Then bolHasversionField = True
                Next
                If bolHasIDField = True And bolHasversionField = True Then bolIsVersionImport = True Else bolIsVersionImport = False
                SetProgressView("Messages")
                'If we are importing files with versions, need to scan the csv for duplicate versions
                'The csv data is stored in the versioncsvdatatable
                If bolIsVersionImport = True Then
                    ' The table filled here is reused by CSVVersionImport, so validation must run
                    ' first.
                    bolvalidcsvversionimport = ValidateCSVForVersionImport(versioncsvdatatable)
                End If
                If bolvalidcsvversionimport = False Then
                    TabControl1.SelectedTab = tabProgress
                    ThisItem = lvProgress.Items.Add("CSV File failed version import testing")
                    ThisItem.EnsureVisible()
                    ThisItem.ForeColor = Color.Red
                    WriteLog(bolLog, "CSV File failed version import testing")
                Else
                    If cboDelimiterImport.Text <> "" Then recordkey = cboDelimiterImport.Text
                    WriteLog(bolLog, "CSV Import delimiter = " & recordkey)
                    Dim parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(txtCSVImportFile.Text, System.Text.Encoding.UTF8)
                    parser.Delimiters = New String() {recordkey}
                    parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                    ' The header row is read off the parser and is not counted in the progress
                    ' maximum. Its field names are used below to find the folder metadata column.
                    If chkFirstRowFieldNames.Checked = True Then
                        pbarImport.Maximum -= 1
                        currentRow = parser.ReadFields
                        totalnumberofrows = System.IO.File.ReadAllLines(txtCSVImportFile.Text).Length - 1
                    Else
                        totalnumberofrows = System.IO.File.ReadAllLines(txtCSVImportFile.Text).Length
                    End If
                    ' In metadata-map mode the folder column is found by header name, ignoring
                    ' case. Without a header, the combo box holds a 1-based column number, e.g.
                    ' "3" gives index 2, and text that is not a number makes CInt throw into the
                    ' Catch. In file-path mode the folder column is the <PATHANDFILENAME> column.
                    ' Otherwise the index stays 0.
                    If rbAddDocsBasedonMetadataMap.Checked = True Then
                        'Find the folder map info
                        If chkFirstRowFieldNames.Checked = True Then
                            For Index = 0 To currentRow.GetUpperBound(0)
                                If currentRow(Index).ToUpper = cboFolderMetadataField.Text.ToUpper Then
                                    csvfoldermapfieldnumber = Index
                                    Exit For
                                End If
                            Next
                        Else
                            'No first field headers 
                            csvfoldermapfieldnumber = CInt(cboFolderMetadataField.Text)
                            csvfoldermapfieldnumber -= 1
                        End If
                    Else
                        If rbAddDocsToFilepathFolders.Checked = True Then
                            For i = 0 To lvCSVImportFieldMappings.Items.Count - 1
                                If lvCSVImportFieldMappings.Items(i).SubItems(1).Text = "<PATHANDFILENAME>" Then
                                    csvfoldermapfieldnumber = i
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    'Work out which field is the path and filename
                    For i = 0 To lvCSVImportFieldMappings.Items.Count - 1
                        If lvCSVImportFieldMappings.Items(i).SubItems(1).Text = "<PATHANDFILENAME>" Then
                            csvfilenamefieldnumber = i
                        End If
                        If lvCSVImportFieldMappings.Items(i).SubItems(3).Text.ToLower = "id" Then
                            idfieldnumber = i
                        End If
                        If lvCSVImportFieldMappings.Items(i).SubItems(3).Text.ToLower = "version" Then
                            versionfieldnumber = i
                        End If
                        ' Check for csv column with 'type' if it exists
                        If lvCSVImportFieldMappings.Items(i).Tag IsNot Nothing Then
                            ' Tag is an Object, so ToLower is resolved at run time on whatever the
                            ' Tag holds.
                            If lvCSVImportFieldMappings.Items(i).Tag.ToLower = "type" Then
                                csvtypefieldnumber = i
                            End If
                        End If
                    Next
                    ' The version path works from the validated table, and the parser opened above
                    ' is not read further in that case.
                    If bolIsVersionImport = True Then
                        CSVVersionImport(versioncsvdatatable, csvfilenamefieldnumber, idfieldnumber, versionfieldnumber, csvtypefieldnumber, csvfoldermapfieldnumber, bolTest)
                    Else
                        ' Reads one record per pass until the end of the file, until bolProcessing
                        ' is cleared by another handler during DoEvents, or until a license limit
                        ' is reached. Each record becomes a new document with mode 0 and no
                        ' version.
                        While bolProcessing = True
                            If parser.EndOfData = False Then
                                pbarImport.Value += 1
                                Dim intPercentProgress As Integer = CInt((pbarImport.Value / pbarImport.Maximum) * 100)
                                UpdateProgress(intPercentProgress, pbarImport.Value, pbarImport.Maximum)
                                currentnumberofrows += 1
                                currentRow = parser.ReadFields 'Read the next line of data
                                'Create the doc
                                csvreturninfo = ProcessCSVRow(currentRow, csvfilenamefieldnumber, csvfoldermapfieldnumber, bolTest, 0, 0, 0, csvtypefieldnumber)
                            Else
                                bolProcessing = False
                            End If
                            ' Rows counted as duplicates are subtracted, so they do not use up the
                            ' limit. For example, 12 rows read with 2 duplicates count as 10.
                            If currentnumberofrows - totalduplicatedocs >= doclimitimportpro And bolLicensedImportPro = False And bolLicensedImport = True Then
                                ThisItem = lvProgress.Items.Add("No import pro license: Only 10 documents can be imported from a CSV file")
                                ThisItem.EnsureVisible()
                                ThisItem.ForeColor = Color.DarkOrange
                                WriteLog(bolLog, "No import pro license: Only 10 documents can be imported from a CSV file")
                                bolProcessing = False
                                Exit While
                            End If
                            If currentnumberofrows - totalduplicatedocs >= doclimitimport And bolLicensedImport = False And bolLicensedImportPro = False Then
                                ThisItem = lvProgress.Items.Add("No import license: Only 10 documents can be imported from a CSV file")
                                ThisItem.EnsureVisible()
                                ThisItem.ForeColor = Color.DarkOrange
                                WriteLog(bolLog, "No import license: Only 10 documents can be imported from a CSV file")
                                bolProcessing = False
                                Exit While
                            End If
                            System.Windows.Forms.Application.DoEvents()
                        End While
                    End If
                End If
                stopwatch.Stop()
                ' Set after the import ends, whether it finished, was stopped or hit a limit.
                cancelCalculation = True
                WriteLog(bolLog, "***************** Import Summary *****************")
                WriteLog(bolLog, "Number of docs imported from CSV: " & totalimporteddocs.ToString)
                WriteLog(bolLog, "Number of duplicate docs not imported from CSV: " & totalduplicatedocs.ToString)
                WriteLog(bolLog, "Number of skipped docs not imported from CSV: " & totalskippedimportededdocs.ToString)
                WriteLog(bolLog, "Number of failed imports from CSV: " & totalfailedimportededdocs.ToString)
                WriteLog(bolLog, "Time to import from (s): " & Math.Round((stopwatch.ElapsedMilliseconds / 1000), 3).ToString)
                ' The average is skipped when nothing was imported, which avoids dividing by zero.
                If totalimporteddocs > 0 Then WriteLog(bolLog, "Average import time per doc (s): " & Math.Round((stopwatch.ElapsedMilliseconds / 1000 / totalimporteddocs), 3).ToString)
                WriteLog(bolLog, "**************************************************")
                ThisItem = lvProgress.Items.Add("***************** Import Summary *****************")
                ThisItem = lvProgress.Items.Add("Number of docs imported from CSV: " & totalimporteddocs.ToString)
                ThisItem = lvProgress.Items.Add("Number of duplicate docs not imported from CSV: " & totalduplicatedocs.ToString)
                ThisItem = lvProgress.Items.Add("Number of skipped docs not imported from CSV: " & totalskippedimportededdocs.ToString)
                ThisItem = lvProgress.Items.Add("Number of failed imports from CSV: " & totalfailedimportededdocs.ToString)
                If totalimporteddocs > 0 Then ThisItem = lvProgress.Items.Add("Average import time per doc (s): " & Math.Round((stopwatch.ElapsedMilliseconds / 1000 / totalimporteddocs), 3).ToString)
                ' If the average line was not added, this scrolls to the failed-imports line
                ' instead.
                ThisItem.EnsureVisible()
                ThisItem = lvProgress.Items.Add("Finished")
                ThisItem.ForeColor = Color.Green
                ThisItem.EnsureVisible()
            End If
        Catch ex As Exception
            Dim strerrorline As String
            strerrorline = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in CSVImport: Line number " & strerrorline & " : " & ex.Message.ToString)
            ThisItem = lvProgress.Items.Add(ex.Message)
            ThisItem.ForeColor = Color.Red
            ThisItem.EnsureVisible()
            node = WriteException("Error in CSVImport routine")
            WriteException(ex.Message.ToString, node)
        End Try

    End Sub

End Class
