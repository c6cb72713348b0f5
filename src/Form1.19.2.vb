' Builds the HTML export report. Each exported folder or document becomes one line of nested
' ordered-list markup. That line goes either straight to the report file in append mode or, for
' zip exports, into a shared in-memory buffer. WriteDocReportRow turns a document record into a
' row and hands it to WriteReportRow, which embeds an icon, picks list markup by level and keeps
' an indent counter for each report. WriteReportEnd closes the page and appends the script from
' CollapsibleReportScript; with the style and toolbar strings, that script turns the
' #tableofcontent list into a collapsible tree whose folder names open the matching exported
' folder.
Option Compare Text

Imports System.IO
Imports System.Text

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Report Methods"

    ''' <summary>
    ''' Style rules keyed to the classes that CollapsibleReportScript adds at load time: a collapsed
    ''' folder-node hides its child ol, and its caret's ::before content switches from '-' to '+'.
    ''' Leaves get a spacer of the same width so their names line up with folders.
    ''' </summary>
    Private Function CollapsibleReportHead() As String
        Dim returnValue As String = ""
        returnValue += "<style>"
        returnValue += "#reporttoolbar{margin:8px 0 12px 0;}"
        returnValue += "#reporttoolbar button{margin-right:6px;padding:3px 10px;cursor:pointer;}"
        returnValue += "#tableofcontent li.folder-node>.caret{display:inline-block;width:1.1em;margin-right:4px;text-align:center;cursor:pointer;user-select:none;-webkit-user-select:none;color:#6C6F70;font-weight:bold;font-family:monospace;}"
        returnValue += "#tableofcontent li.folder-node>.caret::before{content:'-';}"
        returnValue += "#tableofcontent li.folder-node.collapsed>.caret::before{content:'+';}"
        returnValue += "#tableofcontent li.folder-node.collapsed>ol{display:none;}"
        returnValue += "#tableofcontent li.folder-leaf>.caret-spacer{display:inline-block;width:1.1em;margin-right:4px;font-family:monospace;}"
        returnValue += "#tableofcontent li.folder-row>.folder-name{cursor:pointer;}"
        returnValue += "#tableofcontent li.folder-row>.folder-name:hover{text-decoration:underline;}"
        returnValue += "</style>"
        Return returnValue
    End Function
    Private Function CollapsibleReportToolbar() As String
        ' The onclick handlers call window.reportExpandAll and window.reportCollapseAll, which
        ' exist only once the script from CollapsibleReportScript has run.
        Return "<div id=reporttoolbar><button type=button onclick=reportExpandAll()>Expand all</button><button type=button onclick=reportCollapseAll()>Collapse all</button></div>"
    End Function
    Private Function CollapsibleReportScript() As String
        Dim returnValue As String = ""
        returnValue += "<script>"
        returnValue += "(function(){"
        ' The script is wrapped in an immediately invoked function so its helpers stay private;
        ' only the two toolbar functions are put on window. childOL and childA look at direct
        ' children only, so an anchor deeper in a nested list does not count.
        returnValue += "function childOL(li){for(var i=0;i<li.children.length;i++){if(li.children[i].tagName==='OL')return li.children[i];}return null;}"
        returnValue += "function childA(li){for(var i=0;i<li.children.length;i++){if(li.children[i].tagName==='A')return li.children[i];}return null;}"
        ' cleanName rebuilds a folder name as it would appear on disk: backslash, slash, colon and
        ' pipe become '-'; asterisk, question mark and tab become spaces; angle brackets become
        ' square brackets; a double quote becomes a single quote. Line breaks become spaces, and
        ' trailing dots and whitespace are stripped. Example: 'Q3: plan?' gives 'Q3- plan ' and
        ' then 'Q3- plan'.
        returnValue += "function cleanName(s){var o='';for(var i=0;i<s.length;i++){var c=s.charCodeAt(i),ch=s[i];"
        returnValue += "if(c===92||c===47||c===58||c===124)o+='-';"
        returnValue += "else if(c===42||c===63||c===9)o+=' ';"
        returnValue += "else if(c===60)o+='[';else if(c===62)o+=']';"
        returnValue += "else if(c===34)o+=String.fromCharCode(39);"
        returnValue += "else o+=ch;}"
        returnValue += "o=o.replace(/[\r\n]/g,' ');o=o.trim();o=o.replace(/[.\s]+$/,'');return o;}"
        ' Reads the name from the folder-name span that wrapName creates. Without that span it
        ' falls back to the li's own text nodes, which leaves out nested lists. Runs of whitespace
        ' collapse to one space.
        returnValue += "function ownName(li){var sp=null;for(var i=0;i<li.children.length;i++){if(li.children[i].className==='folder-name'){sp=li.children[i];break;}}"
        returnValue += "var t='';if(sp){t=sp.textContent;}else{for(var j=0;j<li.childNodes.length;j++){var n=li.childNodes[j];if(n.nodeType===3)t+=n.textContent;}}"
        returnValue += "return t.replace(/\s+/g,' ').trim();}"
        ' Walks up from the clicked li to the #tableofcontent root and prepends the cleaned,
        ' URL-encoded name of every folder-row li on the way. Document rows never get folder-row,
        ' so they add nothing to the path.
        returnValue += "function relPath(li){var parts=[],cur=li;while(cur&&cur.id!=='tableofcontent'){"
        returnValue += "if(cur.tagName==='LI'&&cur.classList.contains('folder-row'))parts.unshift(encodeURIComponent(cleanName(ownName(cur))));cur=cur.parentNode;}return parts.join('/');}"
        returnValue += "function openFolder(li){var rel=relPath(li);if(!rel)return;var base=location.href.replace(/#.*$/,'').replace(/[^\\/]*$/,'');window.open(base+rel+'/','_blank');}"
        ' Moves every child node before the first nested ol, except the caret or spacer marker,
        ' into a folder-name span placed right after the marker. The nodes are collected first
        ' because appending one to the span removes it from li.childNodes.
        returnValue += "function wrapName(li,marker){var span=document.createElement('span');span.className='folder-name';var moved=[];"
        returnValue += "for(var i=0;i<li.childNodes.length;i++){var n=li.childNodes[i];if(n===marker)continue;if(n.tagName==='OL')break;moved.push(n);}"
        returnValue += "moved.forEach(function(n){span.appendChild(n);});"
        returnValue += "if(marker.nextSibling)li.insertBefore(span,marker.nextSibling);else li.appendChild(span);"
        ' stopPropagation keeps the click from reaching handlers on enclosing folder rows.
        returnValue += "span.addEventListener('click',function(e){e.stopPropagation();openFolder(li);});}"
        ' querySelectorAll returns a static list, so inserting carets and spans does not disturb
        ' the loop. An li with a nested ol becomes a collapsible folder-node. An li with neither
        ' an ol nor a direct anchor becomes a folder-leaf. Rows holding a link are left as
        ' written.
        returnValue += "function init(){var root=document.getElementById('tableofcontent');if(!root)return;"
        returnValue += "root.querySelectorAll('li').forEach(function(li){"
        returnValue += "if(childOL(li)){"
        returnValue += "li.classList.add('folder-row');li.classList.add('folder-node');"
        returnValue += "var c=document.createElement('span');c.className='caret';"
        returnValue += "c.addEventListener('click',function(e){e.stopPropagation();li.classList.toggle('collapsed');});"
        returnValue += "li.insertBefore(c,li.firstChild);wrapName(li,c);"
        returnValue += "}else if(!childA(li)){"
        returnValue += "li.classList.add('folder-row');li.classList.add('folder-leaf');"
        returnValue += "var sp=document.createElement('span');sp.className='caret-spacer';"
        returnValue += "li.insertBefore(sp,li.firstChild);wrapName(li,sp);"
        returnValue += "}});}"
        returnValue += "window.reportExpandAll=function(){document.querySelectorAll('#tableofcontent li.folder-node').forEach(function(l){l.classList.remove('collapsed');});};"
        returnValue += "window.reportCollapseAll=function(){document.querySelectorAll('#tableofcontent li.folder-node').forEach(function(l){l.classList.add('collapsed');});};"
        ' The script is written near the end of the body, so the list is usually parsed already;
        ' waiting for DOMContentLoaded covers the case where it is not.
        returnValue += "if(document.readyState==='loading')document.addEventListener('DOMContentLoaded',init);else init();"
        returnValue += "})();"
        returnValue += "</script>"
        Return returnValue
    End Function

    ''' <summary>
    ''' The record is read late-bound as a dictionary. A record with neither 'name' nor
    ''' 'document_number' throws, and the catch logs it, so only this row is skipped.
    ''' </summary>
    Private Sub WriteDocReportRow(document As Object, docexportedto As String, doccount As Integer)
        Try
            Dim extension As String = ""
            If document.containskey("extension") Then extension = document("extension").ToString
            Dim doctitle As String
            If document.containskey("name") Then
                doctitle = document("name")
            Else
                doctitle = document("document_number").ToString
            End If
            ' Makes the link relative to the export root: with txtExportTo 'C:\Export' and
            ' docexportedto 'C:\Export\Proj\a.pdf' the link becomes 'Proj\a.pdf' once the leading
            ' backslash is dropped.
            Dim tempexportto = docexportedto.Replace(txtExportTo.Text, "")
            If tempexportto.StartsWith("\") Then tempexportto = tempexportto.Substring(1)
            ' The first document of a folder is written at Value1 and later ones at Value2;
            ' WriteReportRow writes a closing </OL> before the <LI> for Value1.
            Dim newDocLevel As Integer = If(doccount = 1, Form1.AllowedLevelValues.Value1, Form1.AllowedLevelValues.Value2)
            If chkWorkspaceReports.Checked AndAlso reportWSfilename <> "" Then
                ' The workspace report gets its own link, cut from the full path at reportWSDepth;
                ' paths shorter than that depth are not written there.
                If docexportedto.Length >= reportWSDepth Then
                    WriteReportRow(reportWSfilename, newDocLevel, doctitle & "." & extension, docexportedto.Substring(reportWSDepth, docexportedto.Length - reportWSDepth), "", extension)
                End If
            End If
            WriteReportRow(reportfilename, newDocLevel, doctitle & "." & extension, tempexportto, "", extension)
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in WriteDocReportRow: " & ex.Message)
        End Try
    End Sub

    Private Sub WriteReportRow(reportfilename As String, level As AllowedLevelValues, displaytext As String, doclink As String, Optional imagename As String = "", Optional extension As String = "")
        ' Nothing is written unless the report option is checked and bolLicensedExportPro is set,
        ' and nothing is written in a bolJustSize run.
        If chkExportReport.Checked = False Or bolLicensedExportPro = False Then Exit Sub
        If bolJustSize = True Then Exit Sub
        ' Chooses which indent counter to update. Under Option Compare Text the file name match is
        ' case-insensitive. When there is no workspace report, every row counts toward the main
        ' report.
        Dim isWorkspaceReports As Boolean = If(reportWSfilename <> "", reportfilename = reportWSfilename, False)
        ' Label and link are HTML-encoded so characters such as & or quotes in names cannot break
        ' the markup; every \?\\ sequence is removed from the link before encoding.
        Dim doclabel As String = System.Net.WebUtility.HtmlEncode(displaytext)
        Dim doclink2 As String = System.Net.WebUtility.HtmlEncode(doclink.Replace("\?\\", ""))
        Dim imagehtml As String = ""

        ' Get the icon image
        Dim iconImage As Image = Nothing
        Dim resizeImage As Boolean = False

        ' An extension wins over imagename: the system icon for that file type is used and shrunk,
        ' while a named resource image is embedded at its own size.
        If extension <> "" Then
            ' Call the GetFileIconForExtension function if the extension is provided
            iconImage = GetFileIconForExtension(extension)
            resizeImage = True 'resize the image down to 60% when using extension
        ElseIf imagename <> "" Then
            ' Otherwise, use the imagename
            iconImage = CType(My.Resources.ResourceManager.GetObject(imagename), Image)
            resizeImage = False
        End If

        ' Process the image if available
        If iconImage IsNot Nothing Then
            If resizeImage Then
                ' Calculate the new size (60% of the original)
                Dim newWidth As Integer = CInt(iconImage.Width * 0.6)
                Dim newHeight As Integer = CInt(iconImage.Height * 0.6)

                ' Resize the image
                Using resizedImage As New Bitmap(newWidth, newHeight)
                    Using g As Graphics = Graphics.FromImage(resizedImage)
                        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic 'default is optimized for speed
                        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality 'default is a compromise between speed and quality
                        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality 'default is  highest performance and lower image quality
                        g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality 'default is not to use highest quality mode
                        g.DrawImage(iconImage, 0, 0, newWidth, newHeight)
                    End Using
                    ' Convert the resized image to base64
                    Using ms As New MemoryStream()
                        ' Images are embedded as base64 PNG data URIs, so the report needs no
                        ' separate image files.
                        resizedImage.Save(ms, Imaging.ImageFormat.Png) ' Save as PNG
                        Dim base64 As String = Convert.ToBase64String(ms.ToArray())
                        imagehtml = "<img src=""data:image/png;base64," & base64 & """ alt="""" /> "
                    End Using
                End Using
                ' The icon from GetFileIconForExtension is no longer needed once encoded; the
                ' resource image in the other branch is not disposed here.
                iconImage.Dispose()
            Else
                ' Convert the original image to base64
                Using ms As New MemoryStream()
                    iconImage.Save(ms, Imaging.ImageFormat.Png) ' Save as PNG
                    Dim base64 As String = Convert.ToBase64String(ms.ToArray())
                    imagehtml = "<img src=""data:image/png;base64," & base64 & """ alt="""" /> "
                End Using
            End If
        End If

        Dim displaycode As String = ""
        ' Value1 closes the current nested list and starts a sibling item. Value2 adds an item to
        ' the open list. Value3 opens a nested list with its first item. Value4 writes bare text
        ' with no list tags. Only a non-empty doclink becomes an anchor, which opens in a new tab.
        Select Case level
            Case AllowedLevelValues.Value1
                If doclink <> "" Then
                    displaycode = String.Format("</OL><LI><a href=""{0}"" target=""_blank""> {1}{2}</a>", doclink2, imagehtml, doclabel)
                Else
                    displaycode = "</OL><LI>" & imagehtml & doclabel
                End If
            Case AllowedLevelValues.Value2
                If doclink <> "" Then
                    displaycode = String.Format("<LI><a href=""{0}"" target=""_blank""> {1}{2}</a>", doclink2, imagehtml, doclabel)
                Else
                    displaycode = "<LI>" & imagehtml & doclabel
                End If
            Case AllowedLevelValues.Value3
                If doclink <> "" Then
                    displaycode = String.Format("<OL><LI><a href=""{0}"" target=""_blank""> {1}{2}</a>", doclink2, imagehtml, doclabel)
                Else
                    displaycode = "<OL><LI>" & imagehtml & doclabel
                End If
            Case AllowedLevelValues.Value4
                displaycode = imagehtml & doclabel
        End Select

        'indent the number of directory levels
        Select Case level
            Case AllowedLevelValues.Value3
                If isWorkspaceReports Then
                    reportWSindentcount += 1
                Else
                    reportindentcount += 1
                End If
            Case AllowedLevelValues.Value1, AllowedLevelValues.Value4
                If isWorkspaceReports Then
                    If reportWSindentcount > 0 Then reportWSindentcount -= 1
                Else
                    If reportindentcount > 0 Then reportindentcount -= 1
                End If
        End Select

        ' For zip exports the shared buffer is appended to under _zipLock. Otherwise the report
        ' file is opened in append mode and closed for each row, so the row is on disk when the
        ' call returns.
        If IsZipExport Then
            SyncLock _zipLock
                _reportLines.AppendLine(displaycode)
            End SyncLock
        Else
            Using objreportwriter = New StreamWriter(reportfilename, True)
                objreportwriter.WriteLine(displaycode)
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing on any failure, and the row is then written without an icon.
    ''' </summary>
    Private Function GetFileIconForExtension(extension As String) As Image
        Try
            ' Ensure the extension starts with a dot
            If Not extension.StartsWith(".") Then extension = "." & extension
            ' Get the associated icon
            Dim tempFolder As String = Path.GetTempPath()  ' Get a temp directory
            ' The associated icon is looked up from a real file, so an empty file named temp plus
            ' the extension is created once in the temp folder and reused on later calls. For
            ' 'pdf' that file is temp.pdf.
            Dim TempFilePath As String = Path.Combine(tempFolder, "temp" & extension)
            If Not File.Exists(TempFilePath) Then File.Create(TempFilePath).Close()
            Using iconImage As Icon = Icon.ExtractAssociatedIcon(TempFilePath)
                If iconImage IsNot Nothing Then
                    ' ToBitmap returns a separate bitmap, so it stays valid after the Using block
                    ' disposes the icon.
                    Return iconImage.ToBitmap()
                End If
            End Using
        Catch ex As Exception
            ' Handle errors or return null/defaults
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Closes the two open DIVs, adds a grey rule, the footer and the collapsible-tree script, then
    ''' ends BODY and HTML. It applies the same bolJustSize, option and licence checks as
    ''' WriteReportRow and the same split between buffer and file append.
    ''' </summary>
    Private Sub WriteReportEnd(reportfilename As String)
        If bolJustSize Then Exit Sub
        If chkExportReport.Checked = True And bolLicensedExportPro = True Then
            Dim displaycode As String = ""
            displaycode = "</DIV>" &
                "<HR style=""BORDER-BOTTOM: 0px; BORDER-LEFT: 0px; BACKGROUND-COLOR: #6C6F70; HEIGHT: 10px; COLOR: #6C6F70; BORDER-TOP: 0px; BORDER-RIGHT: 0px""></HR>" &
                "</DIV><!-- Body End--><DIV id=footer></DIV>" & CollapsibleReportScript() & "</BODY></HTML>"
            If IsZipExport Then
                SyncLock _zipLock
                    _reportLines.AppendLine(displaycode)
                End SyncLock
            Else
                Dim oWrite As System.IO.StreamWriter
                oWrite = My.Computer.FileSystem.OpenTextFileWriter(reportfilename, True)
                oWrite.WriteLine(displaycode)
                oWrite.Close()
            End If
        End If
    End Sub

#End Region

End Class
