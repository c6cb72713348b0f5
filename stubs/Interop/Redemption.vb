' Stand-in of Redemption, the MAPI library MisaTor reads PST mailboxes with; no package registry
' serves a PST reader. Here a "PST" is a ZIP file whose folders are the mailbox folders and whose
' .eml files are its messages. The members MisaTor calls read that file.
Imports System.IO.Compression
Imports System.Text.RegularExpressions

Namespace Redemption

    Public Class RDOSession
        Public ReadOnly Property LoggedOn As Boolean
            Get
                Return _store IsNot Nothing
            End Get
        End Property

        Private _store As RDOPstStore

        Public Function LogonPstStore(path As String) As RDOPstStore
            Dim entries As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
            Using zip = ZipFile.OpenRead(path)
                For Each entry In zip.Entries
                    Using ms As New MemoryStream(), s = entry.Open()
                        s.CopyTo(ms)
                        entries(entry.FullName.Replace("\", "/")) = ms.ToArray()
                    End Using
                Next
            End Using
            _store = New RDOPstStore(entries)
            Return _store
        End Function

        Public Sub Logoff()
            _store = Nothing
        End Sub
    End Class

    Public Class RDOPstStore
        Friend ReadOnly Entries As Dictionary(Of String, Byte())

        Friend Sub New(entries As Dictionary(Of String, Byte()))
            Me.Entries = entries
        End Sub

        Public ReadOnly Property IPMRootFolder As RDOFolder
            Get
                Return New RDOFolder(Me, "")
            End Get
        End Property

        ''' <summary>A folder's EntryID is its path inside the file.</summary>
        Public Function GetFolderFromID(entryID As String) As RDOFolder
            Return New RDOFolder(Me, entryID)
        End Function
    End Class

    Public Class RDOFolder
        Private ReadOnly _store As RDOPstStore
        Private ReadOnly _path As String

        Friend Sub New(store As RDOPstStore, path As String)
            _store = store
            _path = path
        End Sub

        Public ReadOnly Property EntryID As String
            Get
                Return _path
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return If(_path = "", "Personal Folders", _path.TrimEnd("/"c).Split("/"c).Last())
            End Get
        End Property

        Public ReadOnly Property FolderPath As String
            Get
                Return "\\" & If(_path = "", "Personal Folders", "Personal Folders\" & _path.TrimEnd("/"c).Replace("/", "\"))
            End Get
        End Property

        Public ReadOnly Property DefaultMessageClass As String
            Get
                ' Every folder gives IPM.Note in this stub, whatever it holds; in Redemption, as
                ' in Outlook, a contacts or calendar folder gives its own class, such as
                ' IPM.Contact or IPM.Appointment.
                Return "IPM.Note"
            End Get
        End Property

        ''' <summary>The folders directly below this one, in name order.</summary>
        Public ReadOnly Property Folders As RDOFolders
            Get
                Dim names As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each key In _store.Entries.Keys
                    If key.StartsWith(_path, StringComparison.OrdinalIgnoreCase) Then
                        Dim rest = key.Substring(_path.Length)
                        Dim slash = rest.IndexOf("/"c)
                        If slash > 0 Then names.Add(_path & rest.Substring(0, slash + 1))
                    End If
                Next
                Return New RDOFolders(names.Select(Function(p) New RDOFolder(_store, p)).ToList())
            End Get
        End Property

        ''' <summary>The .eml messages directly in this folder, in name order.</summary>
        Public ReadOnly Property Items As RDOItems
            Get
                Dim mails = _store.Entries.Where(Function(kv) kv.Key.StartsWith(_path, StringComparison.OrdinalIgnoreCase) AndAlso
                                                     Not kv.Key.Substring(_path.Length).Contains("/") AndAlso
                                                     kv.Key.EndsWith(".eml", StringComparison.OrdinalIgnoreCase)).
                                     OrderBy(Function(kv) kv.Key, StringComparer.OrdinalIgnoreCase).
                                     Select(Function(kv) New RDOMail(kv.Value)).ToList()
                Return New RDOItems(mails)
            End Get
        End Property
    End Class

    Public Class RDOFolders
        Private ReadOnly _folders As List(Of RDOFolder)

        Friend Sub New(folders As List(Of RDOFolder))
            _folders = folders
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _folders.Count
            End Get
        End Property

        ''' <summary>1-based, as Redemption's collections are.</summary>
        Public Function Item(index As Integer) As RDOFolder
            Return _folders(index - 1)
        End Function
    End Class

    Public Class RDOItems
        Private ReadOnly _mails As List(Of RDOMail)

        Friend Sub New(mails As List(Of RDOMail))
            _mails = mails
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _mails.Count
            End Get
        End Property

        ''' <summary>1-based, as Redemption's collections are.</summary>
        Public Function Item(index As Integer) As RDOMail
            Return _mails(index - 1)
        End Function

        Public ReadOnly Property MAPITable As MAPITable
            Get
                Return New MAPITable(_mails)
            End Get
        End Property
    End Class

    ''' <summary>A table over the messages: set its Columns, Sort it, then read it row by row.</summary>
    Public Class MAPITable
        Private ReadOnly _mails As List(Of RDOMail)
        Private _columns As String() = {}
        Private _row As Integer

        Friend Sub New(mails As List(Of RDOMail))
            _mails = New List(Of RDOMail)(mails)
        End Sub

        Public Property Columns As String
            Get
                Return String.Join(", ", _columns)
            End Get
            Set(value As String)
                _columns = value.Split(","c).Select(Function(c) c.Trim()).ToArray()
            End Set
        End Property

        Public Sub Sort(column As String, descending As Boolean)
            Dim ordered = _mails.OrderBy(Function(m) m.GetValue(column)).ToList()
            If descending Then ordered.Reverse()
            _mails.Clear()
            _mails.AddRange(ordered)
        End Sub

        Public Sub GoToFirst()
            _row = 0
        End Sub

        ''' <summary>The next row as an array of the columns' values; Nothing past the last row.</summary>
        Public Function GetRow() As Object
            If _row >= _mails.Count Then Return Nothing
            Dim mail = _mails(_row)
            _row += 1
            Return _columns.Select(Function(c) mail.GetValue(c)).ToArray()
        End Function
    End Class

    ''' <summary>A message read from its .eml text.</summary>
    Public Class RDOMail
        Private ReadOnly _content As Byte()
        Private ReadOnly _headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(content As Byte())
            _content = content
            Dim raw = System.Text.Encoding.UTF8.GetString(content)
            Dim headerEnd = Regex.Match(raw, "\r?\n\r?\n")
            Dim head = If(headerEnd.Success, raw.Substring(0, headerEnd.Index), raw)
            For Each m As Match In Regex.Matches(Regex.Replace(head, "\r?\n[ \t]+", " "), "^([^:\r\n]+):[ \t]*(.*?)\r?$", RegexOptions.Multiline)
                If Not _headers.ContainsKey(m.Groups(1).Value) Then _headers(m.Groups(1).Value) = m.Groups(2).Value
            Next
        End Sub

        Private Function Header(name As String) As String
            Dim value As String = Nothing
            Return If(_headers.TryGetValue(name, value), Decode(value), Nothing)
        End Function

        ''' <summary>Decodes RFC 2047 encoded words (=?charset?B?...?= or =?charset?Q?...?=), as mail programs write headers that are not plain ASCII.</summary>
        Private Shared Function Decode(value As String) As String
            Return Regex.Replace(Regex.Replace(value, "(\?=)\s+(?==\?)", "$1"), "=\?([^?]+)\?([BbQq])\?([^?]*)\?=",
                Function(m)
                    Dim text = m.Groups(3).Value
                    Dim bytes = If(m.Groups(2).Value.ToUpperInvariant() = "B", Convert.FromBase64String(text),
                                   System.Text.Encoding.GetEncoding(28591).GetBytes(Regex.Replace(text.Replace("_", " "), "=([0-9A-Fa-f]{2})", Function(h) ChrW(Convert.ToInt32(h.Groups(1).Value, 16)))))
                    Return System.Text.Encoding.GetEncoding(m.Groups(1).Value).GetString(bytes)
                End Function)
        End Function

        Public ReadOnly Property Subject As String
            Get
                Return Header("Subject")
            End Get
        End Property

        Public ReadOnly Property SenderName As String
            Get
                Dim from = Header("From")
                If from Is Nothing Then Return ""
                Dim angle = from.IndexOf("<"c)
                Return If(angle > 0, from.Substring(0, angle).Trim().Trim(""""c), from)
            End Get
        End Property

        Public ReadOnly Property ReceivedTime As Object
            Get
                Dim d As Date
                ' The time comes from the Date header, which the sender's side writes, after a
                ' trailing parenthesised comment is cut off; a missing or unparsable date gives
                ' Nothing. Redemption's ReceivedTime is the time the message was delivered to the
                ' store.
                If Date.TryParse(Regex.Replace(If(Header("Date"), ""), "\s*\(.*\)$", ""), d) Then Return d
                Return Nothing
            End Get
        End Property

        ''' <summary>A MAPI property by its tag; PR_INTERNET_MESSAGE_ID (&amp;H1035001E) is the Message-ID header.</summary>
        Public ReadOnly Property Fields(tag As Integer) As Object
            Get
                ' Any tag other than PR_INTERNET_MESSAGE_ID gives Nothing in this stub, while
                ' Redemption's Fields reads whatever MAPI property the message holds.
                Return If(tag = &H1035001E, Header("Message-ID"), Nothing)
            End Get
        End Property

        ''' <summary>
        ''' This stub takes no format argument and writes the stored .eml bytes unchanged, whatever
        ''' the path's extension; Redemption's SaveAs takes an optional format and converts the
        ''' message to it.
        ''' </summary>
        Public Sub SaveAs(path As String)
            File.WriteAllBytes(path, _content)
        End Sub

        Friend Function GetValue(column As String) As Object
            Select Case column.ToLowerInvariant()
                Case "subject" : Return Subject
                Case "sendername" : Return SenderName
                Case "receivedtime" : Return ReceivedTime
            End Select
            Return Nothing
        End Function
    End Class

End Namespace
