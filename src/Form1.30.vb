Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports iwinterfaces
Imports System.ComponentModel
Imports System.Data.OleDb
Imports MisaTor.Form1

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' CSV failed-row accounting (per-import)
    ' State for per-row CSV validation

    Private Sub CSVImport(ByVal bolTest As Boolean)
        Dim values() As String = Nothing
        Dim lvi As ListViewItem
        Dim iFolderMetadataIndex As Integer
        Dim iFilePathAndNameIndex As Integer
        Dim iRowCounter As Integer = 0
        Dim iFieldCounter As Integer = 0
        Dim tn As TreeNode
        Dim delimiter As String = ","
        Dim bolHasIDMapping As Boolean = False
        Dim bolHasVersionMapping As Boolean = False
        Dim bolVersionImport As Boolean = False
        Dim dt As New DataTable
        Dim CSVControlFileIDFieldNumber As Integer
        Dim CSVControlFileVersionFieldNumber As Integer
        Dim bolCSVValidated As Boolean = True
        Dim CSVTypeFieldNumber As Integer
        Dim iTotalNumberRows As Integer = 0
        Dim csvHeaderValueArray() As String = Nothing

        ResetExceptions()

        totalduplicatedocs = 0
        totalfailedimportededdocs = 0
        totalimporteddocs = 0
        totalskippedimportededdocs = 0
        totalsize = 0
        csvFailedRowCount = 0
        csvNotProcessedRowCount = 0

        Try

            Call WriteLog(bolLog, "Supervised Import Mode " & chkSupervisedImport.Checked.ToString)

            If File.Exists(txtCSVImportFile.Text) = True Then
                Dim sw As Stopwatch = Stopwatch.StartNew

                bolProcessing = True

                btnStopExport.Visible = True

                ' This reads the whole file once just to size the progress bar. The count is of
                ' physical lines, not records.
                Dim lineCount = File.ReadLines(txtCSVImportFile.Text).Count
                pbarImport.Maximum = lineCount
                pbarImport.Value = 0

                Call StartProgressTimer()

                TabControl1.SelectedTab = tabProgress

                For Each lvi In lvCSVImportFieldMappings.Items
                    If lvi.SubItems(3).Text.ToLower = "id" Then
                        bolHasIDMapping = True
                    End If
                    If lvi.SubItems(3).Text.ToLower = "version" Then
                        bolHasVersionMapping = True
                    End If
                Next

                ' A version import needs both an "id" and a "version" mapping. Either one alone
                ' gives a normal import.
                If bolHasIDMapping = True And bolHasVersionMapping = True Then
                    bolVersionImport = True
                Else
                    bolVersionImport = False
                End If

                Call SetProgressView("Messages")
                ' If version import selected, test the csv file for version import mapping and ensure that all the listed files exist. If they don't then exit the import
                If bolVersionImport = True Then
                    bolCSVValidated = ValidateCSVForVersionImport(dt)
                End If

                ' When validation fails, no rows are read and no failed-row file is started, but
                ' the summary below is still written.
                If bolCSVValidated = False Then
                    TabControl1.SelectedTab = tabProgress
                    lvi = lvProgress.Items.Add("CSV File failed version import testing")
                    lvi.EnsureVisible()
                    lvi.ForeColor = Color.Red
                    Call WriteLog(bolLog, "CSV File failed version import testing")
                Else

                    If cboDelimiterImport.Text <> "" Then
                        delimiter = cboDelimiterImport.Text
                    End If
                    Call WriteLog(bolLog, "CSV Import delimiter = " & delimiter)

                    Using MyReader As Microsoft.VisualBasic.FileIO.TextFieldParser = OpenCSVParser(txtCSVImportFile.Text)
                        MyReader.Delimiters = New String() {delimiter}
                        MyReader.TextFieldType = FileIO.FieldType.Delimited

                        If chkFirstRowFieldNames.Checked = True Then
                            ' The header line is not a record. Math.Max keeps Maximum from going
                            ' negative when the file is empty.
                            pbarImport.Maximum = Math.Max(0, pbarImport.Maximum - 1)
                            'The first row contains the field names, so read it here to skip it.
                            values = MyReader.ReadFields
                            csvHeaderValueArray = values
                            iRowCounter = 1
                            iTotalNumberRows = lineCount - 1
                        Else
                            iTotalNumberRows = lineCount
                        End If

                        If rbAddDocsBasedonMetadataMap.Checked = True Then
                            If chkFirstRowFieldNames.Checked = True Then
                                Dim intColumn As Integer
                                ' If no header name matches, iFolderMetadataIndex stays 0, which
                                ' is the first column.
                                For intColumn = 0 To values.GetUpperBound(0)
                                    If values(intColumn).ToUpper = cboFolderMetadataField.Text.ToUpper Then
                                        iFolderMetadataIndex = intColumn
                                        Exit For
                                    End If
                                Next
                            Else
                                ' The combo holds a 1-based column number when there is no header
                                ' row. Text that is not a number throws and is reported by the
                                ' Catch below.
                                iFolderMetadataIndex = CInt(cboFolderMetadataField.Text) - 1
                            End If
                        ElseIf rbAddDocsToFilepathFolders.Checked = True Then
                            Dim i As Integer
                            For i = 0 To lvCSVImportFieldMappings.Items.Count - 1
                                If lvCSVImportFieldMappings.Items(i).SubItems(1).Text = "<PATHANDFILENAME>" Then
                                    ' The position in the mapping list is used as the column
                                    ' index, so the mapping rows must follow the CSV column order.
                                    iFolderMetadataIndex = i
                                    Exit For
                                End If
                            Next
                        End If

                        Dim s As Integer
                        For s = 0 To lvCSVImportFieldMappings.Items.Count - 1
                            lvi = lvCSVImportFieldMappings.Items(s)
                            ' There is no Exit For here, so if several mappings match, the last
                            ' one wins.
                            If lvi.SubItems(1).Text = "<PATHANDFILENAME>" Then  'File name field index
                                iFilePathAndNameIndex = s
                            End If
                            If lvi.SubItems(3).Text.ToLower = "id" Then
                                CSVControlFileIDFieldNumber = s
                            End If
                            If lvi.SubItems(3).Text.ToLower = "version" Then
                                CSVControlFileVersionFieldNumber = s
                            End If
                            If Not lvi.Tag Is Nothing Then
                                If lvi.Tag.ToString.ToLower = "type" Then
                                    CSVTypeFieldNumber = s
                                End If
                            End If
                        Next

                        ' CSV failed-row detection: set up a failed-rows CSV (unless this is a test run) that
                        ' gets the header followed by any rows that fail, so they can be fixed and re-imported.
                        If bolTest = False Then
                            ' This must run before the pending rows are reported below:
                            ' WriteCSVFailedRow writes nothing while csvFailedRowFile is empty, so
                            ' rows reported earlier would be counted but never reach the file.
                            Call StartCSVFailedRowsFile(txtCSVImportFile.Text, csvHeaderValueArray, delimiter)
                        End If
                        ' Expected fields per row: the CSV header length if there is one, otherwise the
                        ' number of mapped import fields.
                        If csvHeaderValueArray Is Nothing Then
                            ' The header length is preferred, because the mapping list may not
                            ' list every column.
                            csvExpectedFieldCount = lvCSVImportFieldMappings.Items.Count
                        Else
                            csvExpectedFieldCount = csvHeaderValueArray.Length
                        End If

                        ' Record any rows that failed in the pre-scan against the failed-row file
                        For Each pending In csvPendingBadRows
                            Call ReportBadCSVRow(pending.Item1, pending.Item2, pending.Item3, pending.Item4, bolTest, iFilePathAndNameIndex)
                        Next
                        ' The list is cleared so the same rows are not reported again by a later
                        ' import.
                        csvPendingBadRows.Clear()

                        ' interrogate version import csv separately here. Simplifies the import process
                        If bolVersionImport = True Then
                            ' Stopped-import rows are copied only on the row-by-row path below,
                            ' not on this one.
                            CSVVersionImport(dt, iFilePathAndNameIndex, CSVControlFileIDFieldNumber, CSVControlFileVersionFieldNumber, CSVTypeFieldNumber, iFolderMetadataIndex, bolTest)
                        Else

                            While bolProcessing

                                'MyReader.EndOfData will be true when there are no characters left to read in the field list.
                                If MyReader.EndOfData = False Then
                                    Dim badReason As String
                                    Dim rawLine As String

                                    ' Maximum counts physical lines, and a quoted value can span
                                    ' lines. This guard keeps Value from going past Maximum, which
                                    ' a ProgressBar rejects with an exception.
                                    If pbarImport.Value < pbarImport.Maximum Then
                                        pbarImport.Value += 1
                                    End If
                                    ' This counts every record read, including bad and failed
                                    ' ones, and it is the figure the licence cap uses.
                                    iFieldCounter += 1

                                    badReason = ""
                                    rawLine = Nothing

                                    ' Read the next record - reads all of one row containing fields separated by the delimiter
                                    values = ReadCSVRecord(MyReader, iRowCounter, badReason, rawLine)

                                    If badReason = "" Then
                                        ' This is checked only when the record parsed.
                                        ' CheckCSVFieldCount takes values ByRef and may replace it
                                        ' with a trimmed copy, and that copy is what ProcessCSVRow
                                        ' receives.
                                        badReason = CheckCSVFieldCount(values, csvExpectedFieldCount)
                                    End If

                                    If badReason <> "" Then
                                        Call ReportBadCSVRow(values, iRowCounter, badReason, rawLine, bolTest, iFilePathAndNameIndex)
                                    Else

                                        Dim result As Object = ProcessCSVRow(values, iFilePathAndNameIndex, iFolderMetadataIndex, bolTest, 0, 0, 0, CSVTypeFieldNumber)
                                        ' csvRowFailed and csvRowFailReason are set through
                                        ' MarkCSVRowFailed. A row failed here counts once in
                                        ' totalfailedimportededdocs and, outside test runs, is
                                        ' copied with its reasons.
                                        If csvRowFailed = True Then
                                            totalfailedimportededdocs += 1
                                            If bolTest = False Then
                                                Call WriteCSVFailedRow(values, iRowCounter, csvRowFailReason, iFilePathAndNameIndex)
                                            End If
                                        End If
                                    End If
                                Else
                                    bolProcessing = False
                                End If

                                'Use this to restrict the number of imported docs if not licensed for imports
                                If iFieldCounter - totalduplicatedocs >= doclimitimportpro And bolLicensedImportPro = False And bolLicensedImport = True Then
                                    lvi = lvProgress.Items.Add("No import pro license: Only 10 documents can be imported from a CSV file")
                                    lvi.EnsureVisible()
                                    lvi.ForeColor = Color.DarkOrange
                                    Call WriteLog(bolLog, "No import pro license: Only 10 documents can be imported from a CSV file")
                                    bolProcessing = False
                                    Exit While
                                ElseIf iFieldCounter - totalduplicatedocs >= doclimitimport And bolLicensedImport = False And bolLicensedImportPro = False Then
                                    lvi = lvProgress.Items.Add("No import license: Only 10 documents can be imported from a CSV file")
                                    lvi.EnsureVisible()
                                    lvi.ForeColor = Color.DarkOrange
                                    Call WriteLog(bolLog, "No import license: Only 10 documents can be imported from a CSV file")
                                    bolProcessing = False
                                    Exit While
                                End If
                                ' The loop re-tests bolProcessing on every pass, so anything that
                                ' clears it while events are handled here ends the import after
                                ' the current row.
                                System.Windows.Forms.Application.DoEvents()

                            End While

                            ' If the import was stopped early, record the remaining (unprocessed) rows in the failed-row file
                            If bolTest = False AndAlso csvFailedRowFile <> "" Then
                                Dim nextBadReason As String
                                Dim nextRawLine As String
                                While Not MyReader.EndOfData
                                    nextBadReason = ""
                                    nextRawLine = Nothing
                                    values = ReadCSVRecord(MyReader, iRowCounter, nextBadReason, nextRawLine)
                                    Call WriteCSVFailedRow(values, iRowCounter, "Not processed - import stopped" & If(nextBadReason <> "", " (" & nextBadReason & ")", ""), iFilePathAndNameIndex, True, nextRawLine)
                                End While
                            End If
                        End If
                    End Using
                End If

                sw.Stop()
                Call StopProgressTimer()

                Call WriteLog(bolLog, "***************** Import Summary *****************")
                Call WriteLog(bolLog, "Number of docs imported from CSV: " & totalimporteddocs.ToString)
                Call WriteLog(bolLog, "Number of duplicate docs not imported from CSV: " & totalduplicatedocs.ToString)
                Call WriteLog(bolLog, "Number of skipped docs not imported from CSV: " & totalskippedimportededdocs.ToString)
                Call WriteLog(bolLog, "Number of failed imports from CSV: " & totalfailedimportededdocs.ToString)
                ' The failed-CSV lines appear only when at least one row was written to that file.
                If csvFailedRowCount + csvNotProcessedRowCount > 0 Then
                    Call WriteLog(bolLog, "Failed rows written to failed CSV: " & csvFailedRowCount.ToString)
                    If csvNotProcessedRowCount > 0 Then
                        Call WriteLog(bolLog, "Rows not processed (import stopped) also written to failed CSV: " & csvNotProcessedRowCount.ToString)
                    End If
                    Call WriteLog(bolLog, "Failed CSV: " & csvFailedRowFile)
                    Call WriteLog(bolLog, "Failure reasons: " & csvFailedReasonFile)
                End If
                Call WriteLog(bolLog, "Time to import from (s): " & Math.Round(sw.ElapsedMilliseconds / 1000, 3).ToString)
                If totalimporteddocs > 0 Then
                    ' This is guarded by the check above, so it never divides by zero imported
                    ' docs.
                    Call WriteLog(bolLog, "Average import time per doc (s): " & Math.Round((sw.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString)
                End If
                Call WriteLog(bolLog, "**************************************************")

                lvProgress.Items.Add("***************** Import Summary *****************")
                lvProgress.Items.Add("Number of docs imported from CSV: " & totalimporteddocs.ToString)
                lvProgress.Items.Add("Number of duplicate docs not imported from CSV: " & totalduplicatedocs.ToString)
                lvProgress.Items.Add("Number of skipped docs not imported from CSV: " & totalskippedimportededdocs.ToString)
                lvi = lvProgress.Items.Add("Number of failed imports from CSV: " & totalfailedimportededdocs.ToString)
                If csvFailedRowCount + csvNotProcessedRowCount > 0 Then
                    lvi = lvProgress.Items.Add("Failed rows written to failed CSV: " & csvFailedRowCount.ToString)
                    lvi.ForeColor = Color.Red
                    If csvNotProcessedRowCount > 0 Then
                        lvi = lvProgress.Items.Add("Rows not processed (import stopped) also written to failed CSV: " & csvNotProcessedRowCount.ToString)
                        lvi.ForeColor = Color.DarkOrange
                    End If
                    lvi = lvProgress.Items.Add("Failed CSV: " & csvFailedRowFile)
                    lvi.ForeColor = Color.Red
                End If
                If totalimporteddocs > 0 Then
                    lvi = lvProgress.Items.Add("Average import time per doc (s): " & Math.Round((sw.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString)
                End If
                ' lvi always refers to an item added above, at the latest the failed-imports line.
                lvi.EnsureVisible()

                lvi = lvProgress.Items.Add("Finished")
                lvi.ForeColor = Color.Green
                lvi.EnsureVisible()

            End If
        Catch ex As Exception
            Dim strLine As String = GetErrorLine(ex)
            Call WriteLog(bolLog, "ERROR: in CSVImport: Line number " & strLine & " : " & ex.Message)
            lvi = lvProgress.Items.Add(ex.Message)
            lvi.ForeColor = Color.Red
            lvi.EnsureVisible()
            tn = WriteException("Error in CSVImport routine")
            WriteException(ex.Message, tn)
        Finally
            ' Finally runs after errors as well. Clearing the capture paths means later calls to
            ' WriteCSVFailedRow write nothing until a new capture starts.
            Call StopProgressTimer()
            bolProcessing = False

            ' End per-import failed-row tracking (resets the file paths and header).
            Call StopCSVFailedRowsFile()
        End Try
    End Sub

    ' ==================== CSV failed-row handling ====================

    ' Start a new failed-row capture for a non-test import. The failed rows (with header) are written
    ' to <source>_failed_<timestamp><ext> next to the source CSV; failure reasons go to a sidecar CSV.
    Private Sub StartCSVFailedRowsFile(ByVal sourceCsv As String, ByVal header() As String, ByVal delim As String)
        ' The stamp has one-second resolution. Source data.txt gives data_failed_<stamp>.txt and
        ' data_failed_<stamp>_reasons.csv. Two captures of the same file in the same second share
        ' names, and the rows are appended to the existing files.
        Dim stamp = DateTime.Now.ToString("yyyyMMdd_HHmmss")
        Dim directory = Path.GetDirectoryName(sourceCsv)
        Dim fileName = Path.GetFileNameWithoutExtension(sourceCsv)
        Dim extension = Path.GetExtension(sourceCsv)
        ' A source file with no extension gets ".csv" for its failed-row file. The reasons file is
        ' always "_reasons.csv".
        If extension = "" Then extension = ".csv"

        csvFailedRowFile = Path.Combine(directory, fileName & "_failed_" & stamp & extension)
        csvFailedReasonFile = Path.Combine(directory, fileName & "_failed_" & stamp & "_reasons.csv")
        csvFailedHeader = header
        csvFailedDelim = delim
        ' The counts are reset here and at the start of each import.
        csvFailedRowCount = 0
        csvNotProcessedRowCount = 0
    End Sub

    ''' <summary>
    ''' The counts and the delimiter are left as they are. Only the paths and header are cleared.
    ''' </summary>
    Private Sub StopCSVFailedRowsFile()
        csvFailedRowFile = ""
        csvFailedReasonFile = ""
        csvFailedHeader = Nothing
    End Sub

    ' Mark the row currently being processed as failed, recording the first reason we hit
    Private Sub MarkCSVRowFailed(ByVal reason As String)
        ' Reasons are joined with " | ", and a reason already contained in the text is not added
        ' again. "A", then "B", then "A" gives "A | B".
        If csvRowFailed = False Then
            csvRowFailed = True
            csvRowFailReason = reason
        Else
            If csvRowFailReason.Contains(reason) = False Then
                csvRowFailReason &= " | " & reason
            End If
        End If
    End Sub

    ' Build a single CSV line from a set of fields
    Private Function ToCSVLine(ByVal fields As IEnumerable(Of String), ByVal delim As String) As String
        Return String.Join(delim, fields.Select(Function(f) CsvQuoteField(f, delim)))
    End Function

    ' Validate the number of fields parsed from a row against the expected count.
    ' Returns an empty string when the row looks structurally sound, otherwise a failure reason.
    ' Extra trailing cells that are all whitespace are dropped before the count is checked.
    Private Function CheckCSVFieldCount(ByRef fields() As String, ByVal expected As Integer) As String

        If fields Is Nothing Then
            Return "Row could not be read"
        ElseIf expected <= 0 Then
            Return ""
        Else
            ' Example with expected = 3: {a,b,c,"",""} is cut to {a,b,c} and passes. {a,b,c,d}
            ' fails with "expected 3, found 4" plus the unquoted-delimiter hint.
            If fields.Length > expected AndAlso fields.Skip(expected).All(Function(f) String.IsNullOrWhiteSpace(f)) Then
                fields = fields.Take(expected).ToArray
            End If
            If fields.Length <> expected Then
                Return "Wrong number of fields: expected " & expected.ToString & ", found " & fields.Length.ToString &
                    If(fields.Length > expected, " (check for an unquoted delimiter in a value)", "")
            End If
        End If
        Return ""
    End Function

    ' Report a structurally bad row: count it as a failure, log it and, unless this is a test run,
    ' write it to the failed rows and reasons files.
    Private Sub ReportBadCSVRow(ByVal fields() As String, ByVal rowNumber As Integer, ByVal reason As String, ByVal rawLine As String, ByVal bolTest As Boolean, ByVal filenamefieldnumber As Integer)
        Dim lvi As ListViewItem

        lvi = lvProgress.Items.Add("Row " & rowNumber.ToString & ": " & reason)
        lvi.ForeColor = Color.Red
        lvi.EnsureVisible()
        Call WriteLog(bolLog, "ERROR: CSV row " & rowNumber.ToString & ": " & reason)
        Call WriteException("ERROR: CSV row " & rowNumber.ToString & ": " & reason)
        ' Bad rows count as failed imports in test runs too. Only the file copy is skipped.
        totalfailedimportededdocs += 1
        If bolTest = False Then
            Call WriteCSVFailedRow(fields, rowNumber, reason, filenamefieldnumber, False, rawLine)
        End If
    End Sub

    ' Read the next CSV record, capturing the current row number, raw line (when available) and a
    ' failure reason if the line cannot be parsed into fields (e.g. an unmatched quote).
    Private Function ReadCSVRecord(ByVal tfp As Microsoft.VisualBasic.FileIO.TextFieldParser,
                                   ByRef rowNumber As Integer, ByRef badReason As String, ByRef rawLine As String) As String()

        badReason = ""
        rawLine = Nothing
        rowNumber = CInt(tfp.LineNumber)
        Try
            Return tfp.ReadFields
        Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
            ' ErrorLineNumber and ErrorLine describe the line that failed, which is not what
            ' LineNumber reports after the exception.
            rowNumber = CInt(tfp.ErrorLineNumber)
            rawLine = tfp.ErrorLine
            badReason = "Malformed line - could not be split into fields (check for unmatched quotes)"
            Return Nothing
        End Try
    End Function

    ' Append a failed row (and its failure reason) to the failed-row and reasons files.
    ' For a structurally bad row that couldn't be split into fields, rawLine is written as is.
    Private Sub WriteCSVFailedRow(ByVal fields() As String, ByVal rowNumber As Integer, ByVal reason As String, ByVal filenamefieldnumber As Integer, Optional ByVal notProcessed As Boolean = False, Optional ByVal rawLine As String = Nothing)

        ' Nothing is written when no capture is active (test runs, or after
        ' StopCSVFailedRowsFile), or when there is neither parsed fields nor raw text.
        If csvFailedRowFile = "" OrElse (fields Is Nothing AndAlso rawLine Is Nothing) Then Exit Sub
        Try
            ' The byte order mark is written when the files are created. Later appends go to files
            ' that already exist.
            Dim utf8 As New UTF8Encoding(True) ' byte order mark so Excel opens the file correctly
            ' On the first write create the files, starting with the original CSV header (if there is one)
            If IO.File.Exists(csvFailedRowFile) = False Then
                IO.File.WriteAllText(csvFailedRowFile, If(csvFailedHeader IsNot Nothing, ToCSVLine(csvFailedHeader, csvFailedDelim) & vbCrLf, ""), utf8)
                IO.File.WriteAllText(csvFailedReasonFile, ToCSVLine({"SourceRow", "File", "Reason"}, csvFailedDelim) & vbCrLf, utf8)
            End If
            ' Write the failed row itself; use the raw line when the row could not be split into fields
            If fields IsNot Nothing Then
                IO.File.AppendAllText(csvFailedRowFile, ToCSVLine(fields, csvFailedDelim) & vbCrLf, utf8)
            Else
                ' Trailing CR/LF are stripped so the appended vbCrLf leaves exactly one line break
                ' after the raw text.
                IO.File.AppendAllText(csvFailedRowFile, rawLine.TrimEnd(ControlChars.Cr, ControlChars.Lf) & vbCrLf, utf8)
            End If
            ' Write the failure reason with the source row number and the file name of the row
            Dim fileName As String = ""
            ' A short row may not reach the file-name column. In that case, or when only the raw
            ' line exists, the File column stays empty.
            If fields IsNot Nothing AndAlso filenamefieldnumber >= 0 AndAlso filenamefieldnumber <= fields.GetUpperBound(0) Then
                fileName = fields(filenamefieldnumber)
            End If
            ' A non-positive row number is written as an empty cell rather than as a number.
            IO.File.AppendAllText(csvFailedReasonFile, ToCSVLine({If(rowNumber > 0, rowNumber.ToString, ""), fileName, If(reason, "")}, csvFailedDelim) & vbCrLf, utf8)
            ' The counters are only incremented after both writes succeed. A failed write is
            ' logged below and not counted.
            If notProcessed = True Then
                csvNotProcessedRowCount += 1
            Else
                csvFailedRowCount += 1
                Call WriteLog(bolLog, "Row " & If(rowNumber > 0, rowNumber.ToString, "?") & " written to failed CSV: " & reason)
            End If
        Catch ex As Exception
            Call WriteLog(bolLog, "ERROR: writing failed CSV row to " & csvFailedRowFile & " : " & ex.Message)
        End Try
    End Sub

End Class
