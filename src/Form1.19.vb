' Handles the export plumbing for Form1: it copies a downloaded stream to its target with progress
' and optional MD5 hashing, picks temp file names, pauses on rate limits, and records exceptions
' in a capped tree. It also writes delimited metadata rows and an HTML report with a collapsible
' table of contents. Metadata and report output go either to files in the export folder or, when
' IsZipExport is set, into the shared in-memory buffers _metadataLines and _reportLines under
' _zipLock. WriteMetadataHeader must run before the WriteMetadata rows. WriteReportStart must run
' before WriteReportRow, because it resets the indent counters and, in zip mode, clears the report
' buffer. Option Compare Text makes every = and Select Case string comparison here
' case-insensitive, so "tab", ".SVG" or "y" also match.
Option Compare Text

Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports iwhost
Imports iwto
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Microsoft.WindowsAPICodePack.Shell
Imports Newtonsoft.Json
Imports SharpCompress.Archives
Imports SharpCompress.Common

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' TreeView Progress

    ' Zip in memory specifics


    ' Download file
    Private Sub CopyDownload(source As Stream, target As Stream, md5 As MD5, length As Long, li As ListViewItem, progressText As String)

        ' Each read pulls up to 1024 * 1280 = 1,310,720 bytes, so a 10 MB file takes about eight
        ' iterations.
        Dim bufferSize = 1024 * 1280
        Dim buffer() As Byte = New Byte(bufferSize - 1) {}

        Dim bytesDownloaded As Long = 0
        ' Starting at -1 guarantees that the first chunk produces a progress update, even when it
        ' rounds down to 0%.
        Dim lastReportedPercent As Integer = -1

        ' The first read happens before the loop; a Read result of 0 marks the end of the stream
        ' and ends the loop.
        Dim bytesRead As Integer = source.Read(buffer, 0, buffer.Length)

        While bytesRead > 0
            target.Write(buffer, 0, bytesRead)
            If md5 IsNot Nothing Then
                ' Each chunk is fed into the incremental hash in order. The hash is complete only
                ' after TransformFinalBlock is called on it, which this method does not do.
                md5.TransformBlock(buffer, 0, bytesRead, Nothing, 0)
            End If
            bytesDownloaded += bytesRead
            If length > 0 Then
                ' The multiplication is done in Long before the integer division, which avoids
                ' overflow on large files. For example, 655,360 of 2,000,000 bytes gives
                ' 65,536,000 \ 2,000,000 = 32.
                Dim percent As Integer = CInt(bytesDownloaded * 100 \ length)
                ' Progress is posted only when the whole-number percentage changes, so the UI gets
                ' roughly one update per percentage point however many chunks arrive.
                If percent <> lastReportedPercent Then
                    lastReportedPercent = percent
                    ' BeginInvoke queues the update on the UI thread without waiting, so the
                    ' download loop is never blocked by painting.
                    BeginInvoke(Sub() SetProgress(percent.ToString & "%" & progressText, li))
                End If
            End If
            bytesRead = source.Read(buffer, 0, buffer.Length)
        End While

        ' A length of zero or less means the size is unknown and no check is made. A stream that
        ' ends early raises IOException, so the caller can discard the partial target.
        If length > 0 AndAlso bytesDownloaded <> length Then
            Throw New IOException(String.Format("Download incomplete: received {0:N0} of {1:N0} bytes", bytesDownloaded, length))
        End If

    End Sub

    ' Temp location in which to write an in-flight download before renaming into place.
    ' Placed alongside the destination when an export root is known; otherwise in the system
    ' temp folder (directory-add and report download paths may run before _zipExportBasePath is set).
    Private Function GetDownloadTempFile() As String
        Dim baseDir As String = _zipExportBasePath
        ' The export root is used only if it is set and exists on disk; otherwise the file goes to
        ' the system temp folder.
        If String.IsNullOrEmpty(baseDir) OrElse Not Directory.Exists(baseDir) Then baseDir = Path.GetTempPath()
        ' Format "N" gives 32 hex digits with no hyphens, so every call returns a distinct name
        ' and concurrent downloads cannot share a temp file.
        Return Path.Combine(baseDir, "~ucexport_" & Guid.NewGuid().ToString("N") & ".tmp")
    End Function

    ' Best-effort removal of a partial temp file after an aborted download.
    Private Sub TryDeleteFile(filePath As String)
        ' A failure here is logged as a warning and not rethrown, so cleanup never replaces the
        ' error that caused the abort.
        Try
            If File.Exists(filePath) Then File.Delete(filePath)
        Catch ex As Exception
            WriteLog(bolLog, "WARNING: could not delete partial file " & filePath & " : " & ex.Message)
        End Try
    End Sub

    ' Traffic optimisation
    Private Sub TrafficOptimisation(response As HttpWebResponse)
        ' A missing header falls back to "n/a" and does not pause. Only an exact "0" sleeps the
        ' calling thread for one second before the caller continues.
        If (If(response.Headers("x-ratelimit-remaining"), "n/a") = "0") Then
            WriteLog(True, "x-ratelimit reached, pausing for 1 second...")
            System.Threading.Thread.Sleep(1000)
        End If

        ' Debug output is a single line joined with " | ", for example "Status Code: 200 OK |
        ' x-ratelimit-remaining: 42 | x-ratelimit-reset: n/a | x-ratelimit-limit: 60".
        If chkDebug.Checked AndAlso response IsNot Nothing Then
            Dim bits As New List(Of String)()
            bits.Add("Status Code: " & CInt(response.StatusCode).ToString() & " " & response.StatusCode.ToString())
            bits.Add("x-ratelimit-remaining: " & (If(response.Headers("x-ratelimit-remaining"), "n/a")))
            bits.Add("x-ratelimit-reset: " & (If(response.Headers("x-ratelimit-reset"), "n/a")))
            bits.Add("x-ratelimit-limit: " & (If(response.Headers("x-ratelimit-limit"), "n/a")))
            WriteLog(bolLog, "DEBUG: " & String.Join(" | ", bits))

        End If

    End Sub

    ' Exception Handling
    Public Function WriteException(msg As String,
                           Optional ByVal parentnode As TreeNode = Nothing,
                           Optional c As System.Drawing.Color = Nothing) As TreeNode

        ' A Color argument passed as Nothing arrives as Color.Empty, so the default colour is red.
        If c.IsEmpty Then c = Color.Red

        ' Only top-level messages increase exceptioncount and the tab caption. Child nodes under a
        ' parent are added without counting and are written to the log indented by a tab.
        If parentnode Is Nothing Then
            exceptioncount += 1
            tabExceptions.Text = "Exceptions (" & exceptioncount.ToString & ")"
            ' The oldest root node is dropped once ExceptionMaxNodes is reached, which keeps the
            ' tree bounded. The counter keeps rising, so the caption can exceed the number of
            ' nodes shown.
            If trvExceptions.Nodes.Count >= ExceptionMaxNodes Then
                trvExceptions.Nodes.RemoveAt(0)
            End If
            ' The new node is returned through the function name, so callers can pass it back as
            ' parentnode to attach detail lines beneath it.
            WriteException = trvExceptions.Nodes.Add(msg)
            WriteExceptionLog(msg)
        Else
            WriteException = parentnode.Nodes.Add(msg)
            WriteExceptionLog(vbTab & msg)
        End If

        WriteException.ForeColor = c

    End Function

    ' Metadata
    Public Sub WriteMetadataLine(ByRef strVal As String)

        'metadata write function to prevent thread issues
        If IsZipExport Then
            ' Holding _zipLock serialises the append with the other writers of the shared buffers,
            ' because export threads call this concurrently.
            SyncLock _zipLock
                Try
                    Dim metaEntry As Byte() = Encoding.UTF8.GetBytes(strVal & vbCrLf)
                    _metadataLines.AppendLine(strVal)
                Catch ex As Exception
                    WriteLog(bolLog, "ERROR: in WriteMetadataLine (ZIP): " & ex.Message)
                End Try
            End SyncLock
        Else

            ' Stream the line to the physical export directory (default / diagnostic / non-zip paths).
            Dim localfile As String = txtExportTo.Text
            ' With no export path the line is dropped after logging, and no retry is attempted.
            If String.IsNullOrWhiteSpace(localfile) Then
                WriteLog(bolLog, "ERROR: in WriteMetadataLine: Export location is empty, skipping metadata write")
                Exit Sub
            End If

            Dim metadatafile As String = IO.Path.Combine(localfile, "metadata.txt")
            Dim successful As Boolean = False
            Dim retrycount = 0
            ' Up to 10 attempts are made, with a one-second wait before each attempt after the
            ' first, so a persistent failure waits about 9 seconds. Each failed attempt also adds
            ' its own entry to the exceptions tree.
            While Not successful And retrycount < 10
                Dim sw As StreamWriter = Nothing
                Try
                    retrycount += 1
                    If retrycount > 1 Then
                        WriteLog(bolLog, "RETRYING....")
                        System.Threading.Thread.Sleep(1000)
                    End If
                    ' The folder is checked and recreated on every attempt, so a folder removed
                    ' between writes does not stop the export.
                    If Not IO.Directory.Exists(localfile) Then
                        IO.Directory.CreateDirectory(localfile)
                    End If
                    ' The file is opened for each line and closed in Finally, so no handle is held
                    ' between lines and another attempt can reopen it.
                    sw = IO.File.AppendText(metadatafile)
                    sw.AutoFlush = True
                    sw.WriteLine(strVal)
                    successful = True
                Catch ex As Exception
                    Dim strErrorLine As String = GetErrorLine(ex)
                    WriteLog(bolLog, "ERROR: in WriteMetadataLine: Line number " & strErrorLine & " : " & ex.Message)
                    WriteException("ERROR: in WriteMetadataLine: Line number " & strErrorLine & " : " & ex.Message)
                Finally
                    If sw IsNot Nothing Then
                        sw.Close()
                        sw = Nothing
                    End If
                End Try
            End While
        End If

    End Sub

    ''' <summary>
    ''' Builds one delimited row from the registry "Metadata" setting, a comma-separated list of
    ''' "key^Header" items. The key part selects the value, and the header part is used only by
    ''' WriteMetadataHeader. Any error is logged and shown in the exceptions tree, and the row is
    ''' skipped.
    ''' </summary>
    Private Sub WriteMetadata(ByRef document As Object, ByRef strFilename As String, Optional ByVal md5hash As String = "")
        If Not chkMetadata.Checked Then
            Exit Sub
        End If
        Try

            Dim strDelimiter As String = GetRegSetting("Delimiter", ",")
            ' The word Tab, in any case, is turned into a real tab character.
            If strDelimiter = "Tab" Then strDelimiter = vbTab
            Dim strMetadata As String = GetRegSetting("Metadata", "")
            Dim usequotes As Boolean = GetRegSetting("Quotes", "N") = "Y"
            ' With Quotes set to Y, every value is wrapped in double quotes; otherwise strq is
            ' empty and values are written bare.
            Dim strq As String = If(usequotes, """", "")
            Dim metadataitems As String()
            Dim valuetomap As String
            Dim valueitem As String
            Dim metadataline As String
            Dim values As New List(Of String)
            Dim imanagepath As String = ""
            metadataitems = strMetadata.Split(","c)
            For Each item As String In metadataitems
                Dim itemspl As String() = item.Split("^"c)
                ' Only the part before ^ chooses the value. It is trimmed and lowercased, so "
                ' DocNum^Number" maps to docnum.
                valueitem = itemspl(0).Trim().ToLower()

                Select Case valueitem
                    Case "filename"
                        valuetomap = strFilename
                    Case "md5"
                        valuetomap = md5hash
                    Case "imanagepath"
                        imanagepath = GetiManagePath(document)
                        ' The path is held aside and a placeholder is written instead, because one
                        ' document can have several paths, each needing its own row.
                        valuetomap = "<<imanagepath>>"
                    Case "comments", "comment"
                        valuetomap = GetDocValue(document, "comment")
                    Case "docnum"
                        valuetomap = GetDocValue(document, "document_number")
                    Case "docsize"
                        valuetomap = GetDocValue(document, "size")
                    Case "editdate"
                        ' All four date columns pass through FormatMetadataDate, so they share one
                        ' display format.
                        valuetomap = FormatMetadataDate(GetDocValue(document, "edit_date"))
                    Case "createdate"
                        valuetomap = FormatMetadataDate(GetDocValue(document, "create_date"))
                    Case "filecreatedate"
                        valuetomap = FormatMetadataDate(GetDocValue(document, "file_create_date"))
                    Case "filemodifydate"
                        valuetomap = FormatMetadataDate(GetDocValue(document, "file_edit_date"))

                    Case Else
                        ' Any other key is looked up directly in the document, so a new column
                        ' only needs a new setting entry and no code change.
                        valuetomap = GetDocValue(document, valueitem)

                End Select

                ' Line breaks and tabs become spaces, which keeps each record on one line and
                ' stops a tab delimiter from splitting a value.
                valuetomap = valuetomap.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ").Replace(vbTab, " ")
                If usequotes Then
                    ' Embedded quotes are removed rather than escaped. For example, 5" Binder
                    ' becomes "5 Binder" once wrapped.
                    valuetomap = valuetomap.Replace("""", "")
                End If

                values.Add(strq & valuetomap & strq)
            Next

            metadataline = String.Join(strDelimiter, values)

            ' Write record for each iManage path
            If imanagepath = "" Then
                WriteMetadataLine(metadataline)
            Else
                ' A path string such as "A\B~C\D" yields two rows that differ only in the path
                ' column.
                Dim filecount As String() = imanagepath.Split("~"c)
                For Each imgarrpath As String In filecount
                    Dim clonemetadata As String = metadataline.Replace("<<imanagepath>>", imgarrpath)
                    WriteMetadataLine(clonemetadata)
                Next
            End If
        Catch ex As Exception
            Dim strErrorLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in WriteMetadata: Line number " & strErrorLine & " : " & ex.Message)
            WriteException("ERROR: in WriteMetadata: Line number " & strErrorLine & " : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The document is late-bound, so ContainsKey and the indexer are resolved at run time. A
    ''' missing key, a Nothing value, or an object without those members all give an empty string.
    ''' </summary>
    Private Function GetDocValue(document As Object, key As String) As String
        ' Attempt to increase the reliability of metadata writes
        Try
            If document.ContainsKey(key) AndAlso document(key) IsNot Nothing Then
                Return document(key).ToString
            End If
        Catch
        End Try
        Return ""
    End Function

    Private Function FormatMetadataDate(s As String) As String
        ' An empty value stays empty rather than being parsed.
        If s = "" Then
            Return ""
        End If
        Try
            ' CDate parses using the current culture. Text it cannot parse is returned unchanged,
            ' so a bad date still appears in the row.
            Return (FormatDateTime(CDate(s), DateFormat.GeneralDate))
        Catch
            Return s
        End Try
    End Function

    ''' <summary>
    ''' Writes the column-title row using the part after ^ for each item, or the key itself when
    ''' there is no ^. For example, "docnum^Document Number,filename" gives "Document
    ''' Number,filename". Header text is not trimmed, unlike the keys in WriteMetadata.
    ''' </summary>
    Private Sub WriteMetadataHeader()
        If Not chkMetadata.Checked Then
            Exit Sub
        End If

        Try

            Dim strDelimiter As String = GetRegSetting("Delimiter", ",")
            If strDelimiter = "Tab" Then strDelimiter = vbTab
            Dim strMetadata As String = GetRegSetting("Metadata", "")
            ' The quoting rule matches WriteMetadata, so header and data columns line up when
            ' quotes are on.
            Dim strq As String = If(GetRegSetting("Quotes", "N") = "Y", """", "")
            Dim metadataitems As String()
            Dim metaheaderpart As String
            Dim metaheaditem As String
            Dim metadatahead As String
            Dim values As New List(Of String)
            metadataitems = strMetadata.Split(","c)
            For Each item As String In metadataitems
                Dim metaheader As String() = item.Split("^"c)
                metaheaderpart = If(metaheader.Length > 1, metaheader(1), metaheader(0))
                metaheaditem = strq & metaheaderpart & strq
                values.Add(metaheaditem)
            Next
            metadatahead = String.Join(strDelimiter, values)
            WriteMetadataLine(metadatahead)
        Catch ex As Exception
            Dim strErrorLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in WriteMetadataHeader: Line number " & strErrorLine & " : " & ex.Message)
            WriteException("ERROR: in WriteMetadataHeader: Line number " & strErrorLine & " : " & ex.Message)
        End Try

    End Sub

    ' Reporting in the repository
    Private Sub WriteReportStart(ByVal reportfilename As String, ByVal title As String, Optional ByVal overwrite As Boolean = False)

        Dim strHTMLHEADER As String
        Dim reportlogopath As String = txtReportLogo.Text
        Dim swreport As StreamWriter
        Dim imageadded As String = ""
        Dim imagepath As String
        Dim reportfilepath As String = System.IO.Path.GetDirectoryName(reportfilename)

        Try

            ' Add our header
            strHTMLHEADER = txtHTMLHeader.Text

            ' The template placeholders are filled from the report colour and font settings on the
            ' form before anything else is appended.
            strHTMLHEADER = strHTMLHEADER.Replace("{highlightcolour}", txtHighlightColour.Text)
            strHTMLHEADER = strHTMLHEADER.Replace("{fontfamily}", lblFontPreview.Text)
            strHTMLHEADER = strHTMLHEADER.Replace("{textcolour}", txtPrimaryColour.Text)

            ' Size-only and metadata-only runs produce no report; they return before the indent
            ' counters are reset or any file is touched.
            If bolJustSize OrElse IsMetadataOnlyExport Then
                Exit Sub
            End If

            If chkExportReport.Checked And bolLicensedExportPro Then

                ' On disk the report folder is created, and an existing report triggers a prompt
                ' unless overwrite is True. Answering No leaves the old report untouched. In zip
                ' mode there is no prompt because the report goes to memory.
                If Not IsZipExport Then
                    If Not IO.Directory.Exists(reportfilepath) Then
                        System.IO.Directory.CreateDirectory(reportfilepath)
                    End If
                    If Not overwrite Then
                        If IO.File.Exists(reportfilename) Then
                            If MessageBox.Show("An existing report is already in the export location, do you wish to continue and overwrite this report ?", "Previous Report Found", MessageBoxButtons.YesNo) = DialogResult.No Then
                                Exit Sub
                            End If
                        End If
                    End If
                End If

                ' Workspace report file?
                If reportWSfilename <> "" AndAlso reportfilename = reportWSfilename Then
                    ' Starting the workspace report resets only its own counter, so the nesting of
                    ' a main report that is already open is kept.
                    reportWSindentcount = 0
                Else
                    ' Starting the main report resets both counters.
                    reportindentcount = 0
                    reportWSindentcount = 0
                End If

                ' Add logo
                If IO.File.Exists(txtReportLogo.Text) Then

                    ' Check for svg images
                    If System.IO.Path.GetExtension(txtReportLogo.Text) = ".svg" Then

                        ' An SVG logo is embedded inline through SvgHelper, so no image file has
                        ' to sit beside the report.
                        imageadded &= SvgHelper.AddSvgToHtml(reportlogopath, txtWidth.Text & "px", "0px", "", "")
                        ' Add to header
                        strHTMLHEADER += imageadded
                    Else

                        ' Other logos are copied beside the report, overwriting any existing copy,
                        ' and referenced by bare file name so the link stays relative. In zip mode
                        ' no copy is made here, but the img tag still uses that file name.
                        If Not IsZipExport Then
                            ' This avoids a doubled backslash when the folder path already ends in
                            ' one.
                            If reportfilepath.EndsWith("\") Then
                                imagepath = reportfilepath + Path.GetFileName(txtReportLogo.Text)
                            Else
                                imagepath = reportfilepath + "\" + Path.GetFileName(txtReportLogo.Text)
                            End If
                            File.Copy(txtReportLogo.Text, imagepath, True)
                        End If
                        strHTMLHEADER += "<img src=""" & Path.GetFileName(txtReportLogo.Text) & """ width=""" & txtWidth.Text & """>"

                    End If

                End If

                strHTMLHEADER += "</body></html>"

                ' Block Quote the TOC
                strHTMLHEADER += "<BR><HR style=""BORDER-BOTTOM: 0px; BORDER-LEFT: 0px; BACKGROUND-COLOR: #6C6F70; HEIGHT: 20px; COLOR: #6C6F70; BORDER-TOP: 0px; BORDER-RIGHT: 0px""></HR>"
                strHTMLHEADER += "<BR><H1>Table of Contents </H1><BR>" 'NB double line break needed for nested oList
                strHTMLHEADER += "<H2>" & title & "</H2>"
                strHTMLHEADER += "<BR><H3>Content </H3><HR style = ""BORDER-BOTTOM: 0px; BORDER-LEFT: 0px; BACKGROUND-COLOR: #6C6F70; HEIGHT: 10px; COLOR: #6C6F70; BORDER-TOP: 0px; BORDER-RIGHT: 0px"" ></HR>"

                ' The style block and the Expand all and Collapse all buttons are placed just
                ' before the table-of-contents div whose rows they act on.
                strHTMLHEADER += CollapsibleReportHead()
                strHTMLHEADER += CollapsibleReportToolbar()
                ' Rows from WriteReportRow are appended inside this div. Its id, tableofcontent,
                ' is what the collapsible script searches for and where it stops walking up for
                ' folder paths.
                strHTMLHEADER += "<DIV id=tableofcontent>" 'set up start of table of contents

                If Not IsZipExport Then
                    ' Opening with append False truncates any earlier report, so the header always
                    ' starts a fresh file.
                    swreport = My.Computer.FileSystem.OpenTextFileWriter(reportfilename, False)
                    swreport.WriteLine(strHTMLHEADER)
                    swreport.Close()
                Else
                    ' The buffer is cleared first, which discards rows from any earlier report,
                    ' and the header becomes its first line.
                    SyncLock _zipLock
                        _reportLines.Clear()
                        _reportLines.AppendLine(strHTMLHEADER)
                    End SyncLock
                End If
            End If
        Catch ex As Exception
            Dim strErrorLine As String = GetErrorLine(ex)
            WriteLog(bolLog, "ERROR: in WriteReportStart: Line number " & strErrorLine & " : " & ex.Message)
            WriteException("ERROR: in WriteReportStart: Line number " & strErrorLine & " : " & ex.Message)
        End Try

    End Sub


    ' Collapsible report: expand/collapse for table-of-contents folder rows
    Private Function CollapsibleReportHead() As String
        ' CSS for the collapsible table of contents. A caret shows "-" while expanded and "+" when
        ' the li has class collapsed, which also hides its nested ol. The folder-node, folder-leaf
        ' and folder-row classes are added by the page script at load, not by the generated HTML.
        Dim h As String = ""
        h += "<style>"
        h += "#reporttoolbar{margin:8px 0 12px 0;}"
        h += "#reporttoolbar button{margin-right:6px;padding:3px 10px;cursor:pointer;}"
        h += "#tableofcontent li.folder-node>.caret{display:inline-block;width:1.1em;margin-right:4px;text-align:center;cursor:pointer;user-select:none;-webkit-user-select:none;color:#6C6F70;font-weight:bold;font-family:monospace;}"
        h += "#tableofcontent li.folder-node>.caret::before{content:'-';}"
        h += "#tableofcontent li.folder-node.collapsed>.caret::before{content:'+';}"
        h += "#tableofcontent li.folder-node.collapsed>ol{display:none;}"
        h += "#tableofcontent li.folder-leaf>.caret-spacer{display:inline-block;width:1.1em;margin-right:4px;font-family:monospace;}"
        h += "#tableofcontent li.folder-row>.folder-name{cursor:pointer;}"
        h += "#tableofcontent li.folder-row>.folder-name:hover{text-decoration:underline;}"
        h += "</style>"
        Return h
    End Function

    Private Function CollapsibleReportToolbar() As String
        ' The buttons call the window.reportExpandAll and window.reportCollapseAll functions
        ' defined in CollapsibleReportScript.
        Return "<div id=reporttoolbar><button type=button onclick=reportExpandAll()>Expand all</button><button type=button onclick=reportCollapseAll()>Collapse all</button></div>"
    End Function

    ''' <summary>
    ''' Builds a script that runs once the DOM is ready. Each li in the table of contents that has a
    ''' nested OL gets a clickable caret for expand and collapse. Each li with neither an OL nor a
    ''' link gets a spacer. In both cases the folder text is wrapped in a span that opens the
    ''' matching export folder. Document rows, which contain a link, are left as they are.
    ''' </summary>
    Private Function CollapsibleReportScript() As String
        Dim s As String = ""
        s += "<script>"
        s += "(function(){"
        s += "function childOL(li){for(var i=0;i<li.children.length;i++){if(li.children[i].tagName==='OL')return li.children[i];}return null;}"
        s += "function childA(li){for(var i=0;i<li.children.length;i++){if(li.children[i].tagName==='A')return li.children[i];}return null;}"
        ' Mirrors the same illegal-name substitution applied during export so the clicked text (and thus the path segment) matches on-disk folder names.
        s += "function cleanName(s){var o='';for(var i=0;i<s.length;i++){var c=s.charCodeAt(i),ch=s[i];"
        s += "if(c===92||c===47||c===58||c===124)o+='-';"   ' \ / : |  -> '-'
        s += "else if(c===42||c===63||c===9)o+=' ';"           ' * ? tab -> space
        s += "else if(c===60)o+='[';else if(c===62)o+=']';"    ' < > -> []
        s += "else if(c===34)o+=String.fromCharCode(39);"      ' " -> '
        s += "else o+=ch;}"
        ' Trailing dots and spaces are stripped after trimming. For example, "Q1 Report. " becomes
        ' "Q1 Report".
        s += "o=o.replace(/[\r\n]/g,' ');o=o.trim();o=o.replace(/[.\s]+$/,'');return o;}"
        ' Own (non-descendant) text of a row: join the direct-child text nodes with no separator.
        s += "function ownName(li){var sp=null;for(var i=0;i<li.children.length;i++){if(li.children[i].className==='folder-name'){sp=li.children[i];break;}}"
        ' Once wrapName has run, the folder-name span's text is used. Before that, only direct
        ' text nodes count, so text inside links or nested lists is ignored.
        s += "var t='';if(sp){t=sp.textContent;}else{for(var j=0;j<li.childNodes.length;j++){var n=li.childNodes[j];if(n.nodeType===3)t+=n.textContent;}}"
        s += "return t.replace(/\s+/g,' ').trim();}"
        ' Build this folder's relative path from export root by walking up the LI ancestors, cleaning only this folder's own name and percent-encoding each segment.
        s += "function relPath(li){var parts=[],cur=li;while(cur&&cur.id!=='tableofcontent'){"
        ' Only folder-row ancestors add segments. For example, folders "Client A" then "Matter: 1"
        ' give "Client%20A/Matter-%201", because the colon becomes a hyphen before encoding.
        s += "if(cur.tagName==='LI'&&cur.classList.contains('folder-row'))parts.unshift(encodeURIComponent(cleanName(ownName(cur))));cur=cur.parentNode;}return parts.join('/');}"
        ' The base is the report page URL with its fragment and file name removed, so the folder
        ' opens in a new tab relative to the report's own directory. An empty path does nothing.
        s += "function openFolder(li){var rel=relPath(li);if(!rel)return;var base=location.href.replace(/#.*$/,'').replace(/[^\/]*$/,'');window.open(base+rel+'/','_blank');}"
        ' Wrap the folder text that sits between the caret and the nested OL in a span.folder-name so a click opens the folder; keeps expand/collapse on the caret only.
        s += "function wrapName(li,marker){var span=document.createElement('span');span.className='folder-name';var moved=[];"
        ' Every child node before the first OL, apart from the marker, is collected, including any
        ' image tags, and then moved into the span.
        s += "for(var i=0;i<li.childNodes.length;i++){var n=li.childNodes[i];if(n===marker)continue;if(n.tagName==='OL')break;moved.push(n);}"
        s += "moved.forEach(function(n){span.appendChild(n);});"
        s += "if(marker.nextSibling)li.insertBefore(span,marker.nextSibling);else li.appendChild(span);"
        ' Stopping propagation keeps a click on a nested folder name from reaching the handlers of
        ' outer rows.
        s += "span.addEventListener('click',function(e){e.stopPropagation();openFolder(li);});}"
        s += "function init(){var root=document.getElementById('tableofcontent');if(!root)return;"
        ' Each li is classified only by its direct children: a child OL makes it a folder node,
        ' and the absence of a child A makes it a folder leaf.
        s += "root.querySelectorAll('li').forEach(function(li){"
        s += "if(childOL(li)){"
        s += "li.classList.add('folder-row');li.classList.add('folder-node');"
        s += "var c=document.createElement('span');c.className='caret';"
        s += "c.addEventListener('click',function(e){e.stopPropagation();li.classList.toggle('collapsed');});"
        ' The caret is inserted first, then the text is wrapped, so the span sits between the
        ' caret and the nested list.
        s += "li.insertBefore(c,li.firstChild);wrapName(li,c);"
        s += "}else if(!childA(li)){"
        s += "li.classList.add('folder-row');li.classList.add('folder-leaf');"
        s += "var sp=document.createElement('span');sp.className='caret-spacer';"
        s += "li.insertBefore(sp,li.firstChild);wrapName(li,sp);"
        s += "}});}"
        s += "window.reportExpandAll=function(){document.querySelectorAll('#tableofcontent li.folder-node').forEach(function(l){l.classList.remove('collapsed');});};"
        s += "window.reportCollapseAll=function(){document.querySelectorAll('#tableofcontent li.folder-node').forEach(function(l){l.classList.add('collapsed');});};"
        ' If the document has already finished parsing, init runs at once; otherwise it waits for
        ' DOMContentLoaded.
        s += "if(document.readyState==='loading')document.addEventListener('DOMContentLoaded',init);else init();"
        s += "})();"
        s += "</script>"
        Return s
    End Function

    ' Write a report row from a document found
    Private Sub WriteDocReportRow(document As Object, docexportedto As String, doccount As Integer)

        ' Any failure, including a document with neither name nor document_number, is logged and
        ' the row is skipped; nothing is added to the exceptions tree.
        Try

            Dim doc_ext As String = ""

            If document.containskey("extension") Then doc_ext = document("extension").ToString
            Dim E_name As String
            If (document.containskey("name")) Then
                ' The display text is name, a dot, then the extension. With no extension key it
                ' ends in a bare dot, such as "1234.".
                E_name = document("name")
            Else
                E_name = document("document_number").ToString
            End If
            ' The link is made relative by removing the export root text. For example,
            ' "C:\Export\Client\a.docx" with root "C:\Export" becomes "Client\a.docx".
            Dim reportbullet As String = docexportedto.Replace(txtExportTo.Text, "")
            If reportbullet.StartsWith("\") Then reportbullet = reportbullet.Substring(1)
            Dim lasttoc As New AllowedLevelValues
            ' Adjust last toc
            If doccount = 1 Then
                ' The first document in a folder uses Value1, which emits "</OL>" before its item;
                ' later documents use Value2, which adds a plain item.
                lasttoc = AllowedLevelValues.Value1
            Else
                lasttoc = AllowedLevelValues.Value2
            End If

            ' Workspace report selected and we have a workspace report file, and the workspace depth has been reached then we want to create a workspace report
            If chkWorkspaceReports.Checked AndAlso reportWSfilename <> "" AndAlso Not docexportedto.Length < reportWSDepth Then
                ' For the workspace report, the link is everything after the first reportWSDepth
                ' characters, which makes it relative to that report's location. The length test
                ' in the condition guarantees the Substring call cannot run past the end.
                WriteReportRow(reportWSfilename, lasttoc, E_name & "." & doc_ext, docexportedto.Substring(reportWSDepth, docexportedto.Length - reportWSDepth), "", doc_ext)
            End If

            WriteReportRow(reportfilename, lasttoc, E_name & "." & doc_ext, reportbullet, "", doc_ext)

        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in WriteDocReportRow: " & ex.Message)
        End Try

    End Sub


    Private Sub WriteReportRow(ByVal reportfilename As String, ByVal level As AllowedLevelValues, ByVal displaytext As String, ByVal doclink As String, Optional ByVal imagename As String = "", Optional ByVal extension As String = "")

        ' The same licence, size-only and metadata-only checks as WriteReportStart, so rows are
        ' never written to a report that was not started.
        If Not (chkExportReport.Checked And bolLicensedExportPro) Then Exit Sub
        If bolJustSize Then Exit Sub
        If IsMetadataOnlyExport Then Exit Sub

        ' The file name decides which indent counter this row adjusts.
        Dim isWorkspaceReport As Boolean = (reportWSfilename <> "" AndAlso reportfilename = reportWSfilename)

        ' Occurrences of the literal text \?\\ are removed from the link before it is HTML-encoded
        ' into the href.
        Dim relPath As String = doclink.Replace("\?\\", "")

        Dim image As String = GetReportImageTag(extension, imagename)
        Dim reporterrorrisk As String = ""
        ' Value1 closes the current nested list, then adds an item. Value2 adds an item to the
        ' current list. Value3 opens a nested list with its first item. Value4 writes raw text
        ' with no list tags or HTML encoding. Linked items open in a new tab.
        Select Case level
            Case AllowedLevelValues.Value1

                If Not doclink = "" Then
                    reporterrorrisk = "</OL>" &
                       "<LI><a href=""" & WebUtility.HtmlEncode(relPath) & """ target=""_blank""> " & image & WebUtility.HtmlEncode(displaytext) & "</a>"
                Else
                    reporterrorrisk = "</OL><LI>" & image & WebUtility.HtmlEncode(displaytext)
                End If
            Case AllowedLevelValues.Value2
                If Not doclink = "" Then
                    reporterrorrisk = "<LI><a href=""" & WebUtility.HtmlEncode(relPath) & """ target=""_blank""> " & image & WebUtility.HtmlEncode(displaytext) & "</a>"
                Else
                    reporterrorrisk = "<LI>" & image & WebUtility.HtmlEncode(displaytext)
                End If
            Case AllowedLevelValues.Value3
                If Not doclink = "" Then
                    reporterrorrisk = "<OL><LI><a href=""" & WebUtility.HtmlEncode(relPath) & """ target=""_blank""> " & image & WebUtility.HtmlEncode(displaytext) & "</a>"
                Else
                    reporterrorrisk = "<OL><LI>" & image & WebUtility.HtmlEncode(displaytext)
                End If

            Case AllowedLevelValues.Value4
                reporterrorrisk = image & displaytext
        End Select

        ' Adjust level of indentation
        Select Case level
            ' Value3 adds one to the open-list depth. Value1 and Value4 take one away but never go
            ' below zero. Value2 leaves the depth unchanged.
            Case AllowedLevelValues.Value3
                If isWorkspaceReport Then
                    reportWSindentcount += 1
                Else
                    reportindentcount += 1
                End If
            Case AllowedLevelValues.Value4, AllowedLevelValues.Value1
                If isWorkspaceReport Then
                    If reportWSindentcount > 0 Then reportWSindentcount -= 1
                Else
                    If reportindentcount > 0 Then reportindentcount -= 1
                End If
        End Select

        ' In zip mode the row joins the shared buffer under the lock. Otherwise the report file is
        ' opened in append mode and closed again for each row.
        If IsZipExport Then
            SyncLock _zipLock
                _reportLines.AppendLine(reporterrorrisk)
            End SyncLock
        Else
            Using sw As New StreamWriter(reportfilename, True)
                sw.WriteLine(reporterrorrisk)
            End Using
        End If

    End Sub

End Class
