' Stand-in of the document server's Work REST API, for local runs and tests of MisaTor.
' The in-memory store: seeded once from seed.json at start; every answer is computed from it.
' Objects (workspaces, folders, categories, shortcuts, documents) are JObjects keyed by id.
' Fields whose name starts with "_" are internal and never sent.
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Load reads the seed file once and builds the object graph in this order: workspaces with their
''' folder trees, then documents with their bytes kept in Content, then categories and shortcuts.
''' Shortcuts are queued until every target exists, because AddShortcut throws a 404 ApiError for an
''' unknown target. Add registers each object in both All and Objs. It also raises the per-library
''' counters, so that NewId and NewDocNumber start above the highest seeded number. Links between
''' objects live in the internal _parent, _folders and _target fields. Children, DocsIn, WsOf and
''' Access walk these links, and Pub builds an object's outgoing form with computed flags.
''' </summary>
Public Class ApiError
    Inherits Exception
    Public ReadOnly Status As Integer
    Public ReadOnly Code As String
    Public Sub New(status As Integer, code As String, message As String)
        MyBase.New(message)
        Me.Status = status
        Me.Code = code
    End Sub
End Class

Public Class Session
    Public Token As String
    Public Refresh As String
    Public User As String
    Public Scope As String
    Public Expires As Date
End Class

Public Module Store
    Public ReadOnly Gate As New Object()
    Public Seed As JObject
    Public CustomerId As String
    Public Lifetime As Integer = 1800
    Public ReadOnly Users As New Dictionary(Of String, JObject)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly All As New List(Of JObject)
    Public ReadOnly Objs As New Dictionary(Of String, JObject)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Content As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Sessions As New Dictionary(Of String, Session)
    Public ReadOnly Refreshes As New Dictionary(Of String, Session)
    Private ReadOnly NextId As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly NextDoc As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)

    ' ---------- small helpers ----------
    Public Function ParseJson(text As String) As JToken
        Using r As New JsonTextReader(New StringReader(text)) With {.DateParseHandling = DateParseHandling.None}
            Return JToken.ReadFrom(r)
        End Using
    End Function

    Public Function S(o As JToken, key As String) As String
        If o Is Nothing OrElse o.Type <> JTokenType.Object Then Return ""
        Dim t = o(key)
        If t Is Nothing OrElse t.Type = JTokenType.Null Then Return ""
        Return CStr(If(TypeOf t Is JValue, CType(t, JValue).Value, t.ToString()))
    End Function

    Public Function Strs(t As JToken) As List(Of String)
        If t Is Nothing OrElse t.Type <> JTokenType.Array Then Return New List(Of String)
        Return t.Select(Function(x) x.ToString()).ToList()
    End Function

    Public Function LibOf(id As String) As String
        Dim i = id.IndexOf("!"c)
        Return If(i < 0, "", id.Substring(0, i))
    End Function

    Public Function Find(id As String) As JObject
        Dim o As JObject = Nothing
        If id IsNot Nothing AndAlso Objs.TryGetValue(id, o) Then Return o
        Return Nothing
    End Function

    Public Function IsDoc(o As JObject) As Boolean
        Dim t = S(o, "wstype")
        Return t = "document" OrElse t = "email"
    End Function

    Public Function WildMatch(value As String, pattern As String) As Boolean
        If pattern.Contains("*") Then
            Return Regex.IsMatch(value, "^" & Regex.Escape(pattern).Replace("\*", ".*") & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End If
        Return String.Equals(value, pattern, StringComparison.OrdinalIgnoreCase)
    End Function

    ' "5", "=5", "<5", ">5", "<=5", ">=5" as the code sends them in document_number / document_version.
    Public Function NumMatch(n As Long, spec As String) As Boolean
        spec = spec.Trim()
        For Each op In {"<=", ">=", "<", ">", "="}
            If spec.StartsWith(op) Then
                Dim v = Long.Parse(spec.Substring(op.Length).Trim(), CultureInfo.InvariantCulture)
                Select Case op
                    Case "<=" : Return n <= v
                    Case ">=" : Return n >= v
                    Case "<" : Return n < v
                    Case ">" : Return n > v
                    Case Else : Return n = v
                End Select
            End If
        Next
        Return n = Long.Parse(spec, CultureInfo.InvariantCulture)
    End Function

    Public Function ToUtc(text As String) As DateTimeOffset
        Dim d As DateTimeOffset
        If DateTimeOffset.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, d) Then Return d.ToUniversalTime()
        Throw New ApiError(400, "InvalidDate", "Not a date: " & text)
    End Function

    ' Dates are kept and sent as UTC ISO strings to the second, e.g. 2024-01-10T09:00:00Z.
    Public Function IsoDate(text As String) As String
        Return ToUtc(text).UtcDateTime.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture)
    End Function

    Public Function NowIso() As String
        Return Date.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture)
    End Function

    ' ---------- ids ----------
    Private Sub Track(id As String)
        Dim lb = LibOf(id), num = id.Substring(id.IndexOf("!"c) + 1)
        Dim n As Long
        If num.Contains(".") Then
            If Long.TryParse(num.Split("."c)(0), n) Then NextDoc(lb) = Math.Max(If(NextDoc.ContainsKey(lb), NextDoc(lb), 1), n + 1)
        ElseIf Long.TryParse(num, n) Then
            NextId(lb) = Math.Max(If(NextId.ContainsKey(lb), NextId(lb), 1), n + 1)
        End If
    End Sub

    Public Function NewId(lb As String) As String
        If Not NextId.ContainsKey(lb) Then NextId(lb) = 1
        Dim n = NextId(lb)
        NextId(lb) = n + 1
        Return lb & "!" & n.ToString()
    End Function

    Public Function NewDocNumber(lb As String) As Long
        If Not NextDoc.ContainsKey(lb) Then NextDoc(lb) = 1
        Dim n = NextDoc(lb)
        NextDoc(lb) = n + 1
        Return n
    End Function

    Public Sub Add(o As JObject)
        Dim id = S(o, "id")
        If Objs.ContainsKey(id) Then Throw New InvalidDataException("Duplicate id in seed: " & id)
        All.Add(o)
        Objs(id) = o
        Track(id)
    End Sub

    ' ---------- loading ----------
    Public Sub Load(path As String)
        Seed = CType(ParseJson(File.ReadAllText(path)), JObject)
        CustomerId = S(Seed("customer"), "id")
        If Seed("token_lifetime_seconds") IsNot Nothing Then Lifetime = CInt(Seed("token_lifetime_seconds"))
        For Each u As JObject In Seed("users")
            Users(S(u, "id")) = u
        Next
        For Each w As JObject In Seed("workspaces")
            AddTree(w, "", "")
        Next
        For Each d As JObject In Seed("documents")
            AddSeedDocument(d)
        Next
        Dim pending As New List(Of Tuple(Of String, String, String))   ' (parent key, target id, owner)
        For Each c As JObject In If(Seed("categories"), New JArray())
            AddCategory(c, S(c, "owner"), "", pending)
        Next
        For Each u In Users.Values
            For Each t In Strs(u("my_matters"))
                pending.Add(Tuple.Create("mm:" & S(u, "id"), t, S(u, "id")))
            Next
            For Each t In Strs(u("favorites"))
                pending.Add(Tuple.Create("fav:" & S(u, "id"), t, S(u, "id")))
            Next
            If u("recent") Is Nothing Then u("recent") = New JArray()
        Next
        For Each p In pending
            AddShortcut(p.Item1, p.Item2, p.Item3)
        Next
    End Sub

    Private Sub AddTree(n As JObject, parentId As String, wsId As String)
        Dim o = CType(n.DeepClone(), JObject)
        o.Remove("children")
        Dim id = S(o, "id")
        o("database") = LibOf(id)
        If parentId = "" Then
            o("wstype") = "workspace"
            If o("acl") IsNot Nothing Then o("_acl") = o("acl") : o.Remove("acl")
            If o("create_date") Is Nothing Then o("create_date") = "2024-01-01T09:00:00Z"
            If o("edit_date") Is Nothing Then o("edit_date") = S(o, "create_date")
            wsId = id
        Else
            o("wstype") = "folder"
            If o("folder_type") Is Nothing Then o("folder_type") = "regular"
            o("parent_id") = parentId
            o("workspace_id") = wsId
            o("_parent") = parentId
            If o("owner") Is Nothing Then o("owner") = S(Find(wsId), "owner")
            If o("default_security") Is Nothing Then o("default_security") = "inherit"
        End If
        Add(o)
        For Each c As JObject In If(n("children"), New JArray())
            AddTree(c, id, wsId)
        Next
    End Sub

    Private Sub AddCategory(c As JObject, owner As String, parentId As String, pending As List(Of Tuple(Of String, String, String)))
        Dim id = S(c, "id")
        Dim o As New JObject From {{"id", id}, {"name", S(c, "name")}, {"wstype", "folder"}, {"folder_type", "category"},
                                   {"database", LibOf(id)}, {"owner", owner}, {"_parent", If(parentId = "", "mm:" & owner, parentId)}}
        Add(o)
        For Each t In Strs(c("items"))
            pending.Add(Tuple.Create(id, t, owner))
        Next
        For Each sc As JObject In If(c("categories"), New JArray())
            AddCategory(sc, owner, id, pending)
        Next
    End Sub

    Public Function AddShortcut(parentKey As String, targetId As String, owner As String) As JObject
        Dim t = Find(targetId)
        If t Is Nothing Then Throw New ApiError(404, "NotFound", "No such object: " & targetId)
        Dim kind As String = If(IsDoc(t), "document_shortcut", S(t, "wstype") & "_shortcut")
        Dim o As New JObject From {{"id", NewId(LibOf(targetId))}, {"name", S(t, "name")}, {"wstype", kind},
                                   {"database", LibOf(targetId)}, {"owner", owner}, {"_target", S(t, "id")}, {"_parent", parentKey}}
        Add(o)
        Return o
    End Function

    Private Sub AddSeedDocument(d As JObject)
        Dim o = CType(d.DeepClone(), JObject)
        For Each k In {"content", "content_base64", "attachments", "date", "folders"}
            o.Remove(k)
        Next
        Dim id = S(o, "id"), num = id.Substring(id.IndexOf("!"c) + 1).Split("."c)
        o("database") = LibOf(id)
        o("document_number") = Long.Parse(num(0))
        o("version") = Integer.Parse(num(1))
        If o("wstype") Is Nothing Then o("wstype") = "document"
        Dim dt = If(S(d, "date") = "", "2024-01-01T09:00:00Z", S(d, "date"))
        For Each k In {"create_date", "edit_date", "file_create_date", "file_edit_date"}
            o(k) = IsoDate(If(S(o, k) = "", dt, S(o, k)))
        Next
        For Each f In Strs(d("folders"))   ' the profile fields of the workspace the document is filed in
            For Each pr In Profile(WsOf(Find(f))).Properties()
                If o(pr.Name) Is Nothing Then o(pr.Name) = pr.Value.DeepClone()
            Next
        Next
        If S(o, "operator") = "" Then o("operator") = S(o, "author")
        If S(o, "last_user") = "" Then o("last_user") = S(o, "author")
        o("_folders") = If(d("folders"), New JArray())
        o("_history") = New JArray(New JObject From {{"activity", "import"}, {"activity_code", 1}, {"user", S(o, "author")}, {"activity_date", S(o, "create_date")}})
        Dim bytes = SeedBytes(d)
        Content(id) = bytes
        o("size") = bytes.Length
        Dim atts As New JArray()
        Dim i = 0
        For Each a As JObject In If(d("attachments"), New JArray())
            i += 1
            Dim ab = SeedBytes(a)
            Content(id & "|" & i.ToString()) = ab
            atts.Add(New JObject From {{"id", i.ToString()}, {"name", S(a, "name")}, {"size", ab.Length},
                                       {"extension", Path.GetExtension(S(a, "name")).TrimStart("."c)}})
        Next
        If d("attachments") IsNot Nothing Then o("_attachments") = atts
        Add(o)
    End Sub

    Private Function SeedBytes(x As JObject) As Byte()
        If x("content_base64") IsNot Nothing Then Return Convert.FromBase64String(S(x, "content_base64"))
        Return Encoding.UTF8.GetBytes(S(x, "content"))
    End Function

    ' ---------- relations ----------
    Public Function Children(parentKey As String) As List(Of JObject)
        Return All.Where(Function(o) String.Equals(S(o, "_parent"), parentKey, StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

    Public Function FiledIn(d As JObject, folderId As String) As Boolean
        Return Strs(d("_folders")).Any(Function(f) String.Equals(f, folderId, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function DocsIn(folderId As String) As List(Of JObject)
        Return All.Where(Function(o) IsDoc(o) AndAlso FiledIn(o, folderId)).ToList()
    End Function

    Public Function Versions(lb As String, number As Long) As List(Of JObject)
        Return All.Where(Function(o) IsDoc(o) AndAlso S(o, "database") = lb AndAlso CLng(o("document_number")) = number).
                   OrderBy(Function(o) CInt(o("version"))).ToList()
    End Function

    ' Keeps the highest version of each document number.
    Public Function LatestOnly(docs As IEnumerable(Of JObject)) As List(Of JObject)
        Return docs.GroupBy(Function(d) S(d, "database") & "!" & S(d, "document_number")).
                    Select(Function(g) g.OrderByDescending(Function(d) CInt(d("version"))).First()).ToList()
    End Function

    Public Function WsOf(o As JObject) As JObject
        If o Is Nothing Then Return Nothing
        Select Case S(o, "wstype")
            Case "workspace" : Return o
            Case "folder" : Return Find(S(o, "workspace_id"))
            Case "document", "email"
                For Each f In Strs(o("_folders"))
                    Dim w = WsOf(Find(f))
                    If w IsNot Nothing Then Return w
                Next
        End Select
        Return Nothing
    End Function

    Public Function LibAllowed(user As String, lb As String) As Boolean
        Dim u As JObject = Nothing
        If Not Users.TryGetValue(user, u) OrElse u("libraries") Is Nothing Then Return True
        Return Strs(u("libraries")).Any(Function(l) String.Equals(l, lb, StringComparison.OrdinalIgnoreCase))
    End Function

    ' "full", "read" or "none": the library list of the user, then the acl of the workspace the object is in.
    Public Function Access(user As String, o As JObject) As String
        If Not LibAllowed(user, S(o, "database")) Then Return "none"
        Dim w = WsOf(o)
        If w Is Nothing Then Return "full"
        Dim a = S(w("_acl"), user).ToLowerInvariant()
        Return If(a = "", "full", a)
    End Function

    Public Function Profile(w As JObject) As JObject
        Dim p As New JObject()
        If w Is Nothing Then Return p
        For Each pr In w.Properties().Where(Function(x) x.Name.StartsWith("custom") OrElse x.Name = "class" OrElse x.Name = "subclass")
            p(pr.Name) = pr.Value.DeepClone()
        Next
        Return p
    End Function

    ' The public view of an object, with the computed fields the client reads.
    Public Function Pub(o As JObject, user As String) As JObject
        Dim r As New JObject()
        For Each p In o.Properties()
            If Not p.Name.StartsWith("_") Then r.Add(p.Name, p.Value.DeepClone())
        Next
        Dim id = S(o, "id")
        Select Case S(o, "wstype")
            Case "workspace"
                r("has_subfolders") = Children(id).Count > 0
            Case "folder"
                r("has_subfolders") = Children(id).Any(Function(c) S(c, "wstype") = "folder")
                r("has_documents") = If(S(o, "folder_type") = "category", Children(id).Count > 0, DocsIn(id).Count > 0)
                If S(o, "folder_type") <> "category" Then
                    r("profile") = Profile(WsOf(o))
                    r("workspace_name") = S(WsOf(o), "name")
                End If
            Case "workspace_shortcut", "folder_shortcut", "document_shortcut"
                Dim t = Find(S(o, "_target"))
                If t Is Nothing OrElse Access(user, t) = "none" Then
                    r("target") = JValue.CreateNull()
                Else
                    r("target") = New JObject From {{"id", S(t, "id")}, {"name", S(t, "name")}, {"database", S(t, "database")}, {"wstype", S(t, "wstype")}}
                End If
        End Select
        Return r
    End Function
End Module
