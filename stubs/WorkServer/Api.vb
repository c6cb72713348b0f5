' Stand-in of the document server's Work REST API, for local runs and tests of MisaTor.
' Routing and the endpoint handlers. Only the endpoints and fields that MisaTor calls and reads.
' Paths are served under /api/v2/customers/{id}/ and, the same, under /work/api/v2/customers/{id}/.
Imports System.Globalization

Public Module Api
    Private Delegate Function Handler(r As Req, v As Dictionary(Of String, String)) As Resp
    Private ReadOnly Routes As New List(Of Tuple(Of String, String, Handler))
    Private Const DefaultLimit As Integer = 500

    ' Query keys that steer listing and paging rather than match a field.
    Private ReadOnly Control As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "paging_mode", "sort_order", "include_subtree", "total", "limit", "offset", "cursor", "results", "latest",
        "container_id", "exclude_emails", "email_only", "exclude_docs", "exclude_shortcuts", "include_folders",
        "group_by_conversation", "timezone_offset", "profile_fields", "create_date", "edit_date", "document_number",
        "document_version", "anywhere", "comments", "create_date_from", "create_date_to", "edit_date_from",
        "edit_date_to", "name_or_description", "libraries", "type_filter", "children_type"}

    Private Sub R(method As String, pattern As String, h As Handler)
        Routes.Add(Tuple.Create(method, pattern, h))
    End Sub

    Sub New()
        R("GET", "", Function(q, v) Data(New JObject From {{"id", Seed("customer")("id")}, {"name", S(Seed("customer"), "name")}}))
        R("GET", "libraries", Function(q, v) Data(New JArray(Seed("libraries").Where(Function(l) LibAllowed(q.User, S(l, "id"))).
                                                          Select(Function(l) New JObject From {{"id", S(l, "id")}, {"name", S(l, "name")}, {"type", "worksite"}}))))
        R("GET", "libraries/{lib}/captions", AddressOf Captions)
        R("GET", "libraries/{lib}/classes", Function(q, v) Data(Lookup(Seed("classes"), q, AddressOf ClassView, v("lib"))))
        R("GET", "libraries/{lib}/classes/{cls}", Function(q, v) Data(ClassView(One(Seed("classes"), v("cls")), v("lib"))))
        R("GET", "libraries/{lib}/classes/{cls}/subclasses", Function(q, v) Data(New JArray(Strs(One(Seed("classes"), v("cls"))("subclasses")).
                                                          Select(Function(x) New JObject From {{"id", x}, {"parent", v("cls").ToUpperInvariant()}, {"database", v("lib")}}))))
        R("GET", "libraries/{lib}/users", Function(q, v) Data(Lookup(Seed("users"), q, AddressOf UserView, v("lib"))))
        R("GET", "libraries/{lib}/users/{uid}/role", Function(q, v) Resp.Json(New JObject From {{"user_id", UserOf(v("uid"))("id")}, {"role_alias", S(UserOf(v("uid")), "role")}, {"database", v("lib")}}))
        R("GET", "libraries/{lib}/roles/{role}", AddressOf RoleGet)
        R("GET", "libraries/{lib}/users/{uid}/groups", AddressOf UserGroups)
        R("GET", "libraries/{lib}/groups/{grp}/members", Function(q, v) Data(New JArray(Strs(One(Seed("groups"), v("grp"))("members")).
                                                          Select(Function(m) New JObject From {{"id", m}, {"full_name", S(UserOf(m), "name")}}))))
        R("GET", "libraries/{lib}/types", Function(q, v) Data(Lookup(Seed("types"), q, AddressOf TypeView, v("lib"))))
        R("POST", "libraries/{lib}/types", AddressOf TypeAdd)
        R("GET", "libraries/{lib}/customs/{field}/{cid}", AddressOf CustomGet)
        R("GET", "libraries/{lib}/users/{uid}/my-matters/children", Function(q, v) Data(ListOf(Children("mm:" & UserOf(v("uid"))("id").ToString()), q, "type")))
        R("GET", "libraries/{lib}/users/{uid}/my-matters/categories/{cat}/children", Function(q, v) Data(ListOf(Children(Category(v("cat"))("id").ToString()), q, "children_type")))
        R("GET", "libraries/{lib}/users/{uid}/my-matters/subscriptions", Function(q, v) Data(New JArray(Strs(UserOf(v("uid"))("subscriptions")).
                                                          Select(Function(m) New JObject From {{"wstype", "my_matters_subscription"}, {"userid", m}, {"full_name", S(UserOf(m), "name")}, {"database", v("lib")}}))))
        R("POST", "libraries/{lib}/users/{uid}/my-matters/categories", Function(q, v) NewCategory(q, v, "mm:" & S(UserOf(v("uid")), "id")))
        R("POST", "libraries/{lib}/users/{uid}/my-matters/categories/{cat}/categories", Function(q, v) NewCategory(q, v, S(Category(v("cat")), "id")))
        R("POST", "libraries/{lib}/users/{uid}/my-matters/shortcuts", Function(q, v) NewShortcut(q, v, "mm:" & S(UserOf(v("uid")), "id")))
        R("POST", "libraries/{lib}/users/{uid}/my-matters/categories/{cat}/shortcuts", Function(q, v) NewShortcut(q, v, S(Category(v("cat")), "id")))
        R("GET", "libraries/{lib}/recent-workspaces", AddressOf Recent)
        R("GET", "libraries/{lib}/my-favorites/children", Function(q, v) Data(ListOf(Children("fav:" & q.User), q, "")))
        R("GET", "workspaces", Function(q, v) SearchWorkspaces(q, ""))
        R("GET", "libraries/{lib}/workspaces", Function(q, v) SearchWorkspaces(q, v("lib")))
        R("GET", "libraries/{lib}/workspaces/{id}", Function(q, v) Data(Pub(Container(q, v("id"), "workspace"), q.User)))
        R("GET", "libraries/{lib}/workspaces/{id}/children", AddressOf ContainerChildren)
        R("GET", "libraries/{lib}/workspaces/{id}/operations", AddressOf Operations)
        R("POST", "libraries/{lib}/workspaces/{id}/folders", Function(q, v) NewFolder(q, Container(q, v("id"), "workspace")))
        R("GET", "libraries/{lib}/tabs/{id}/children", AddressOf ContainerChildren)
        R("POST", "libraries/{lib}/tabs/{id}/folders", Function(q, v) NewFolder(q, Container(q, v("id"), "tab")))
        R("GET", "libraries/{lib}/folders", Function(q, v) Data(New JArray(All.Where(Function(o) S(o, "wstype") = "folder" AndAlso S(o, "database") = v("lib") AndAlso
                                                          q.Qv("email") <> "" AndAlso String.Equals(S(o, "email"), q.Qv("email"), StringComparison.OrdinalIgnoreCase)).Select(Function(o) Pub(o, q.User)))))
        R("GET", "libraries/{lib}/folders/{id}", Function(q, v) Data(Pub(Container(q, v("id"), "folder"), q.User)))
        R("PATCH", "libraries/{lib}/folders/{id}", AddressOf FolderPatch)
        R("GET", "libraries/{lib}/folders/{id}/children", AddressOf ContainerChildren)
        R("POST", "libraries/{lib}/folders/{id}/children/browse", AddressOf ContainerChildren)
        R("GET", "libraries/{lib}/folders/{id}/operations", AddressOf Operations)
        R("GET", "libraries/{lib}/folders/{id}/path", Function(q, v) Data(PathOf(Container(q, v("id"), "folder"), q.User)))
        R("POST", "libraries/{lib}/folders/{id}/subfolders", Function(q, v) NewFolder(q, Container(q, v("id"), "folder")))
        R("POST", "libraries/{lib}/folders/{id}/documents", Function(q, v) Upload(q, Container(q, v("id"), "folder"), False))
        R("POST", "libraries/{lib}/folders/{id}/documents/supervised", Function(q, v) Upload(q, Container(q, v("id"), "folder"), True))
        R("GET", "libraries/{lib}/search-folders/{id}", AddressOf SearchFolder)
        R("GET", "libraries/{lib}/documents", AddressOf SearchDocuments)
        R("GET", "libraries/{lib}/documents/reserve", AddressOf Reserve)
        R("POST", "libraries/{lib}/documents/reserve", AddressOf Reserve)
        R("GET", "libraries/{lib}/documents/{id}", Function(q, v) Data(Pub(Doc(q, v("id")), q.User)))
        R("GET", "libraries/{lib}/documents/{id}/download", Function(q, v) Download(Doc(q, v("id"))))
        R("GET", "libraries/{lib}/documents/{id}/history", Function(q, v) Data(New JArray(CType(Doc(q, v("id"))("_history"), JArray).Reverse())))
        R("POST", "libraries/{lib}/documents/{id}/history", AddressOf HistoryAdd)
        R("GET", "libraries/{lib}/documents/{id}/path", Function(q, v) Data(New JArray(Strs(Doc(q, v("id"))("_folders")).Select(Function(f) Find(f)).
                                                          Where(Function(f) f IsNot Nothing).Select(Function(f) PathOf(f, q.User)))))
        R("GET", "libraries/{lib}/email/{id}", AddressOf EmailGet)
        R("GET", "libraries/{lib}/email/{id}/attachments/{att}/download", AddressOf AttachmentGet)
    End Sub

    ' ---------- dispatch ----------
    Public Function Dispatch(r As Req) As Resp
        Dim p = r.Path
        If p.StartsWith("/work/api/", StringComparison.OrdinalIgnoreCase) Then p = p.Substring(5)
        p = p.TrimEnd("/"c)
        If p.Equals("/auth/oauth2/token", StringComparison.OrdinalIgnoreCase) Then
            If r.Method <> "POST" Then Throw New ApiError(405, "MethodNotAllowed", "Use POST")
            Return TokenGrant(r)
        End If
        Authenticate(r)
        If p.Equals("/api", StringComparison.OrdinalIgnoreCase) AndAlso r.Method = "GET" Then Return ApiInfo(r)
        If p.Equals("/work/web/startup/init-data", StringComparison.OrdinalIgnoreCase) AndAlso r.Method = "GET" Then Return InitData(r)
        Const prefix = "/api/v2/customers/"
        If Not p.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Throw New ApiError(404, "NotFound", "No such endpoint: " & r.Path)
        Dim segs = p.Substring(prefix.Length).Split("/"c).Select(Function(x) Uri.UnescapeDataString(x)).ToArray()
        If segs(0) <> CustomerId Then Throw New ApiError(404, "NotFound", "No such customer: " & segs(0))
        segs = segs.Skip(1).ToArray()
        Dim pathMatched = False
        For Each rt In Routes
            Dim v As Dictionary(Of String, String) = Nothing
            If Not Match(segs, rt.Item2, v) Then Continue For
            pathMatched = True
            If rt.Item1 <> r.Method Then Continue For
            If v.ContainsKey("lib") Then CheckLibrary(r, v("lib"))
            Return rt.Item3(r, v)
        Next
        If pathMatched Then Throw New ApiError(405, "MethodNotAllowed", r.Method & " is not allowed on " & r.Path)
        Throw New ApiError(404, "NotFound", "No such endpoint: " & r.Path)
    End Function

    Private Function Match(segs As String(), pattern As String, ByRef v As Dictionary(Of String, String)) As Boolean
        Dim ps = If(pattern = "", New String() {}, pattern.Split("/"c))
        If ps.Length <> segs.Length Then Return False
        v = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To ps.Length - 1
            If ps(i).StartsWith("{") Then
                v(ps(i).Trim("{"c, "}"c)) = segs(i)
            ElseIf Not ps(i).Equals(segs(i), StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Sub CheckLibrary(r As Req, lb As String)
        If Not Seed("libraries").Any(Function(l) String.Equals(S(l, "id"), lb, StringComparison.OrdinalIgnoreCase)) Then Throw New ApiError(404, "NotFound", "No such library: " & lb)
        If Not LibAllowed(r.User, lb) Then Throw New ApiError(403, "Forbidden", "No access to library " & lb)
    End Sub

    Private Function Data(x As JToken, Optional status As Integer = 200) As Resp
        Return Resp.Json(New JObject From {{"data", x}}, status)
    End Function

    ' ---------- sign-in ----------
    Private Function TokenGrant(r As Req) As Resp
        Dim f = FormFields(r)
        Dim g As String = Nothing, user As String, scope As String
        f.TryGetValue("grant_type", g)
        Select Case If(g, "")
            Case "password"
                Dim u As JObject = Nothing
                If Not Users.TryGetValue(If(FormField(f, "username"), ""), u) OrElse S(u, "password") <> FormField(f, "password") Then
                    Return Resp.Json(New JObject From {{"error", "invalid_grant"}, {"error_description", "Invalid username or password"}}, 400)
                End If
                user = S(u, "id")
                scope = If(FormField(f, "scope"), "user")
                If scope.Equals("admin", StringComparison.OrdinalIgnoreCase) AndAlso
                   Not Seed("groups").Any(Function(gr) S(gr, "id") = "NRTADMIN" AndAlso Strs(gr("members")).Contains(user, StringComparer.OrdinalIgnoreCase)) Then
                    Return Resp.Json(New JObject From {{"error", "invalid_scope"}, {"error_description", "The admin scope is for members of NRTADMIN only"}}, 400)
                End If
            Case "trusted"
                ' The desktop host's sign-in as the machine's user: the user whose windows_user it is.
                Dim u = Users.Values.FirstOrDefault(Function(x) String.Equals(S(x, "windows_user"), FormField(f, "username"), StringComparison.OrdinalIgnoreCase))
                If u Is Nothing Then Return Resp.Json(New JObject From {{"error", "invalid_grant"}, {"error_description", "No user for this Windows account"}}, 400)
                user = S(u, "id")
                scope = "user"
            Case "refresh_token"
                Dim old As Session = Nothing
                If Not Refreshes.TryGetValue(If(FormField(f, "refresh_token"), ""), old) Then
                    Return Resp.Json(New JObject From {{"error", "invalid_grant"}, {"error_description", "Unknown or used refresh token"}}, 400)
                End If
                Refreshes.Remove(old.Refresh)
                user = old.User
                scope = old.Scope
            Case Else
                Return Resp.Json(New JObject From {{"error", "unsupported_grant_type"}, {"error_description", "grant_type must be password, trusted or refresh_token"}}, 400)
        End Select
        Dim ses As New Session With {.Token = Guid.NewGuid().ToString("N"), .Refresh = Guid.NewGuid().ToString("N"), .User = user, .Scope = scope,
                                   .Expires = Date.UtcNow.AddSeconds(Lifetime)}
        Sessions(ses.Token) = ses
        Refreshes(ses.Refresh) = ses
        Return Resp.Json(New JObject From {{"access_token", ses.Token}, {"refresh_token", ses.Refresh}, {"token_type", "bearer"},
                                           {"expires_in", Lifetime}, {"scope", scope}})
    End Function

    Private Function FormField(f As Dictionary(Of String, String), k As String) As String
        Dim v As String = Nothing
        Return If(f.TryGetValue(k, v), v, Nothing)
    End Function

    ' The token is checked on every call; a call in time moves its expiry on by the lifetime.
    Private Sub Authenticate(r As Req)
        Dim ses As Session = Nothing
        If r.Token = "" OrElse Not Sessions.TryGetValue(r.Token, ses) Then Throw New ApiError(401, "Unauthorized", "Missing or unknown X-Auth-Token")
        If ses.Expires < Date.UtcNow Then
            Sessions.Remove(r.Token)
            Throw New ApiError(401, "Unauthorized", "The token has expired")
        End If
        ses.Expires = Date.UtcNow.AddSeconds(Lifetime)
        r.Sess = ses
        r.User = ses.User
    End Sub

    Private Function ApiInfo(r As Req) As Resp
        Dim u = UserOf(r.User)
        Dim libs = New JArray(Seed("libraries").Where(Function(l) LibAllowed(r.User, S(l, "id"))).Select(Function(l) S(l, "id")))
        Return Data(New JObject From {
            {"user", New JObject From {{"id", S(u, "id")}, {"name", S(u, "name")}, {"email", S(u, "email")}, {"customer_id", Seed("customer")("id")}}},
            {"work", New JObject From {{"preferred_library", S(u, "preferred_library")}, {"libraries", libs}}},
            {"auth", New JObject From {{"scope", r.Sess.Scope}}}})
    End Function

    Private Function CaptionList(lb As String) As JArray
        Return New JArray(Seed("captions").Select(Function(c) New JObject From {{"id", S(c, "id")}, {"label", S(c, "label")},
                                                                                {"locale", If(S(c, "locale") = "", 1033, CInt(c("locale")))}, {"database", lb}}))
    End Function

    Private Function InitData(r As Req) As Resp
        Dim caps As New JObject()
        For Each l In Seed("libraries").Where(Function(x) LibAllowed(r.User, S(x, "id")))
            caps(S(l, "id")) = CaptionList(S(l, "id"))
        Next
        Return Data(New JObject From {{"all_captions", caps}, {"user", New JObject From {{"id", r.User}}}})
    End Function

    Private Function Captions(r As Req, v As Dictionary(Of String, String)) As Resp
        Return Data(New JArray(CaptionList(v("lib")).Take(Limit(r))))
    End Function

    ' ---------- lookups: classes, users, types, customs, roles, groups ----------
    Private Function One(list As JToken, id As String) As JObject
        Dim o = list.FirstOrDefault(Function(x) String.Equals(S(x, "id"), id, StringComparison.OrdinalIgnoreCase))
        If o Is Nothing Then Throw New ApiError(404, "NotFound", "Not found: " & id)
        Return CType(o, JObject)
    End Function

    Private Function UserOf(id As String) As JObject
        Dim u As JObject = Nothing
        If Not Users.TryGetValue(id, u) Then Throw New ApiError(404, "NotFound", "No such user: " & id)
        Return u
    End Function

    ' alias= exact id; query= part of id or description; limit=.
    Private Function Lookup(list As JToken, r As Req, view As Func(Of JToken, String, JObject), lb As String) As JArray
        Dim items = list.Where(Function(x) (r.Qv("alias") = "" OrElse String.Equals(S(x, "id"), r.Qv("alias"), StringComparison.OrdinalIgnoreCase)) AndAlso
                                          (r.Qv("app_extension") = "" OrElse String.Equals(S(x, "app_extension"), r.Qv("app_extension"), StringComparison.OrdinalIgnoreCase)) AndAlso
                                          (r.Qv("query") = "" OrElse (S(x, "id") & " " & S(x, "description") & " " & S(x, "name")).IndexOf(r.Qv("query"), StringComparison.OrdinalIgnoreCase) >= 0))
        Return New JArray(items.Take(Limit(r)).Select(Function(x) view(x, lb)))
    End Function

    Private Function ClassView(c As JToken, lb As String) As JObject
        Return New JObject From {{"id", S(c, "id")}, {"description", S(c, "description")}, {"database", lb},
                                 {"subclass_required", c("subclass_required") IsNot Nothing AndAlso CBool(c("subclass_required"))},
                                 {"required_fields", If(c("required_fields"), New JArray()).DeepClone()}}
    End Function

    Private Function UserView(u As JToken, lb As String) As JObject
        Return New JObject From {{"id", S(u, "id")}, {"full_name", S(u, "name")}, {"email", S(u, "email")}, {"database", lb}}
    End Function

    Private Function TypeView(t As JToken, lb As String) As JObject
        Dim o = CType(t.DeepClone(), JObject)
        o("database") = lb
        If o("description") Is Nothing Then o("description") = S(t, "id")
        Return o
    End Function

    Private Function TypeAdd(r As Req, v As Dictionary(Of String, String)) As Resp
        Dim b = r.Json()
        Dim id = S(b, "id").ToUpperInvariant()
        If id = "" OrElse S(b, "app_extension") = "" Then Throw New ApiError(400, "BadRequest", "id and app_extension are required")
        If Seed("types").Any(Function(x) String.Equals(S(x, "id"), id, StringComparison.OrdinalIgnoreCase)) Then Throw New ApiError(409, "Conflict", "Type exists: " & id)
        Dim t As New JObject From {{"id", id}, {"app_extension", S(b, "app_extension")}, {"description", If(S(b, "description") = "", id, S(b, "description"))}}
        CType(Seed("types"), JArray).Add(t)
        Return Data(TypeView(t, v("lib")), 201)
    End Function

    Private Function CustomGet(r As Req, v As Dictionary(Of String, String)) As Resp
        Dim list = If(Seed("customs")(v("field").ToLowerInvariant()), New JArray())
        Dim c = list.FirstOrDefault(Function(x) String.Equals(S(x, "id"), v("cid"), StringComparison.OrdinalIgnoreCase) AndAlso
                                                (r.Qv("parent_alias") = "" OrElse String.Equals(S(x, "parent"), r.Qv("parent_alias"), StringComparison.OrdinalIgnoreCase)))
        If c Is Nothing Then Throw New ApiError(404, "NotFound", "No " & v("field") & " value " & v("cid"))
        Dim o = CType(c.DeepClone(), JObject)
        If o("parent") IsNot Nothing Then o("parent_alias") = o("parent") : o.Remove("parent")
        o("database") = v("lib")
        Return Data(o)
    End Function

    Private Function RoleGet(r As Req, v As Dictionary(Of String, String)) As Resp
        Dim role = One(Seed("roles"), v("role"))
        Return Data(New JObject From {{"id", S(role, "id")}, {"database", v("lib")},
                                      {"m2_bits", New JObject From {{"document_view", role("document_view") IsNot Nothing AndAlso CBool(role("document_view"))}}}})
    End Function

    Private Function UserGroups(r As Req, v As Dictionary(Of String, String)) As Resp
        Dim uid = S(UserOf(v("uid")), "id")
        Return Data(New JArray(Seed("groups").Where(Function(g) Strs(g("members")).Contains(uid, StringComparer.OrdinalIgnoreCase) AndAlso
                                                               (r.Qv("alias") = "" OrElse String.Equals(S(g, "id"), r.Qv("alias"), StringComparison.OrdinalIgnoreCase))).
                                              Select(Function(g) New JObject From {{"id", S(g, "id")}, {"database", v("lib")}})))
    End Function

    ' ---------- my matters, favourites, recent ----------
    Private Function Category(id As String) As JObject
        Dim c = Find(id)
        If c Is Nothing OrElse S(c, "folder_type") <> "category" Then Throw New ApiError(404, "NotFound", "No such category: " & id)
        Return c
    End Function

    ' type=categories / children_type=categories keep only the categories.
    Private Function ListOf(items As List(Of JObject), r As Req, typeKey As String) As JArray
        If typeKey <> "" AndAlso r.Qv(typeKey).StartsWith("categor", StringComparison.OrdinalIgnoreCase) Then items = items.Where(Function(o) S(o, "folder_type") = "category").ToList()
        Return New JArray(items.Skip(Offset(r)).Take(Limit(r)).Select(Function(o) Pub(o, r.User)))
    End Function

    Private Function NewCategory(r As Req, v As Dictionary(Of String, String), parentKey As String) As Resp
        Dim owner = S(UserOf(v("uid")), "id")
        If Not owner.Equals(r.User, StringComparison.OrdinalIgnoreCase) Then Throw New ApiError(403, "Forbidden", "Only the owner can change these matters")
        Dim name = S(r.Json(), "name").Trim()
        If name = "" Then Throw New ApiError(400, "BadRequest", "name is required")
        Dim o As New JObject From {{"id", NewId(v("lib"))}, {"name", name}, {"wstype", "folder"}, {"folder_type", "category"},
                                   {"database", v("lib")}, {"owner", owner}, {"_parent", parentKey}}
        Add(o)
        Return Data(Pub(o, r.User), 201)
    End Function

    Private Function NewShortcut(r As Req, v As Dictionary(Of String, String), parentKey As String) As Resp
        Dim owner = S(UserOf(v("uid")), "id")
        If Not owner.Equals(r.User, StringComparison.OrdinalIgnoreCase) Then Throw New ApiError(403, "Forbidden", "Only the owner can change these matters")
        Dim target = Find(S(r.Json(), "id"))
        If target Is Nothing OrElse Access(r.User, target) = "none" Then Throw New ApiError(404, "NotFound", "No such object: " & S(r.Json(), "id"))
        Dim existing = Children(parentKey).FirstOrDefault(Function(o) String.Equals(S(o, "_target"), S(target, "id"), StringComparison.OrdinalIgnoreCase))
        If existing IsNot Nothing Then Return Data(Pub(existing, r.User))
        Return Data(Pub(AddShortcut(parentKey, S(target, "id"), owner), r.User), 201)
    End Function

    Private Function Recent(r As Req, v As Dictionary(Of String, String)) As Resp
        Dim items = Strs(UserOf(r.User)("recent")).Select(Function(id) Find(id)).Where(Function(o) o IsNot Nothing).ToList()
        Return Data(New JObject From {{"results", New JArray(items.Take(Limit(r)).Select(Function(o) Pub(o, r.User)))}})
    End Function

    Private Sub Touch(user As String, ws As JObject)
        Dim rec = CType(UserOf(user)("recent"), JArray)
        For Each t In rec.Where(Function(x) String.Equals(x.ToString(), S(ws, "id"), StringComparison.OrdinalIgnoreCase)).ToList()
            t.Remove()
        Next
        rec.Insert(0, S(ws, "id"))
    End Sub

    ' ---------- workspaces and folders ----------
    Private Function SearchWorkspaces(r As Req, lb As String) As Resp
        Dim items = All.Where(Function(o) S(o, "wstype") = "workspace" AndAlso (lb = "" OrElse S(o, "database").Equals(lb, StringComparison.OrdinalIgnoreCase)) AndAlso
                                          Access(r.User, o) <> "none" AndAlso WorkspaceMatches(o, r)).ToList()
        If r.Qv("sort_order") = "desc" Then items.Reverse()
        Return Paged(items, r)
    End Function

    Private Function WorkspaceMatches(w As JObject, r As Req) As Boolean
        Dim nd = r.Qv("name_or_description")
        If nd <> "" AndAlso Not WildMatch(S(w, "name"), nd) AndAlso Not WildMatch(S(w, "description"), nd) Then Return False
        For Each kv In r.Q
            If Control.Contains(kv.Key) Then Continue For
            If Not WildMatch(S(w, kv.Key.ToLowerInvariant()), kv.Value) Then Return False
        Next
        Return True
    End Function

    ' Finds a workspace / folder / tab by id and checks that the user may see it.
    Private Function Container(r As Req, id As String, kind As String) As JObject
        Dim o = Find(id)
        Dim ok = o IsNot Nothing AndAlso (If(kind = "workspace", S(o, "wstype") = "workspace", S(o, "wstype") = "folder"))
        If kind = "tab" AndAlso ok Then ok = S(o, "folder_type") = "tab"
        If Not ok Then Throw New ApiError(404, "NotFound", "No such " & kind & ": " & id)
        If Access(r.User, o) = "none" Then Throw New ApiError(403, "Forbidden", "No access to " & id)
        Return o
    End Function

    Private Function ContainerChildren(r As Req, v As Dictionary(Of String, String)) As Resp
        Dim o = Find(v("id"))
        If o Is Nothing OrElse Not (S(o, "wstype") = "workspace" OrElse S(o, "wstype") = "folder") Then Throw New ApiError(404, "NotFound", "No such container: " & v("id"))
        If Access(r.User, o) = "none" Then Throw New ApiError(403, "Forbidden", "No access to " & v("id"))
        Dim p As New Dictionary(Of String, String)(r.Q, StringComparer.OrdinalIgnoreCase)
        If r.Method = "POST" Then   ' children/browse: {"limit":n,"filters":{...}}
            Dim b = r.Json()
            If b("limit") IsNot Nothing Then p("limit") = S(b, "limit")
            If b("filters") IsNot Nothing Then
                For Each f In CType(b("filters"), JObject).Properties()
                    p(f.Name) = CStr(CType(f.Value, JValue).Value).ToLowerInvariant()
                Next
            End If
        End If
        If S(o, "wstype") = "workspace" Then Touch(r.User, o)
        Dim fl = Function(k As String, d As Boolean) If(p.ContainsKey(k), p(k).Equals("true", StringComparison.OrdinalIgnoreCase), d)
        Dim name = If(p.ContainsKey("name"), p("name"), "")
        Dim items As New List(Of JObject)
        If fl("include_folders", True) Then
            items.AddRange(Children(S(o, "id")).Where(Function(c) (S(c, "wstype") = "folder" OrElse Not fl("exclude_shortcuts", False)) AndAlso
                                                                (name = "" OrElse WildMatch(S(c, "name"), name))))
        End If
        If S(o, "wstype") = "folder" AndAlso Not fl("exclude_docs", False) Then
            Dim docs = DocsIn(S(o, "id")).Where(Function(d) DocMatches(d, p)).ToList()
            If fl("latest", True) Then docs = LatestOnly(docs)
            items.AddRange(docs.OrderByDescending(Function(d) CLng(d("document_number"))).ThenByDescending(Function(d) CInt(d("version"))))
        End If
        Dim lim = If(p.ContainsKey("limit"), Integer.Parse(p("limit")), DefaultLimit)
        Dim off = If(p.ContainsKey("offset"), Integer.Parse(p("offset")), 0)
        Dim res = Data(New JArray(items.Skip(off).Take(lim).Select(Function(x) Pub(x, r.User))))
        If fl("total", False) Then res = Resp.Json(New JObject From {{"data", New JArray(items.Skip(off).Take(lim).Select(Function(x) Pub(x, r.User)))}, {"total_count", items.Count}})
        Return res
    End Function

    Private Function Operations(r As Req, v As Dictionary(Of String, String)) As Resp
        Dim o = Find(v("id"))
        If o Is Nothing Then Throw New ApiError(404, "NotFound", "No such container: " & v("id"))
        Dim a = Access(r.User, o)
        If a = "none" Then Throw New ApiError(403, "Forbidden", "No access to " & v("id"))
        Dim full = a = "full"
        Dim ft = If(S(o, "wstype") = "workspace", "workspace", S(o, "folder_type"))
        Return Data(New JObject From {{"add_folders", full AndAlso (ft = "workspace" OrElse ft = "tab" OrElse ft = "regular")},
                                      {"add_content", full AndAlso ft = "regular"}, {"view", True}, {"edit", full}})
    End Function

    Private Function NewFolder(r As Req, parent As JObject) As Resp
        If Access(r.User, parent) <> "full" Then Throw New ApiError(403, "Forbidden", "No right to add folders to " & S(parent, "id"))
        If S(parent, "folder_type") = "search" OrElse S(parent, "folder_type") = "category" Then Throw New ApiError(400, "BadRequest", "A " & S(parent, "folder_type") & " folder holds no folders")
        Dim b = r.Json()
        Dim name = S(b, "name").Trim()
        If name = "" Then Throw New ApiError(400, "BadRequest", "name is required")
        Dim ws = WsOf(parent)
        Dim o As New JObject From {{"id", NewId(S(parent, "database"))}, {"name", name}, {"wstype", "folder"}, {"folder_type", "regular"},
                                   {"database", S(parent, "database")}, {"owner", r.User}, {"parent_id", S(parent, "id")}, {"workspace_id", S(ws, "id")},
                                   {"default_security", If(S(b, "default_security") = "", "inherit", S(b, "default_security"))}, {"_parent", S(parent, "id")}}
        If S(b, "description") <> "" Then o("description") = S(b, "description")
        Add(o)
        Return Data(Pub(o, r.User), 201)
    End Function

    Private Function FolderPatch(r As Req, v As Dictionary(Of String, String)) As Resp
        Dim o = Container(r, v("id"), "folder")
        If Access(r.User, o) <> "full" Then Throw New ApiError(403, "Forbidden", "No right to change " & v("id"))
        For Each p In r.Json().Properties()
            Select Case p.Name
                Case "name", "email", "description", "default_security" : o(p.Name) = p.Value.DeepClone()
                Case Else : Throw New ApiError(400, "BadRequest", "Field cannot be changed: " & p.Name)
            End Select
        Next
        Return Data(Pub(o, r.User))
    End Function

    ' From the workspace (or top category) down to the container itself.
    Private Function PathOf(o As JObject, user As String) As JArray
        Dim chain As New List(Of JObject)
        Dim cur = o
        While cur IsNot Nothing
            chain.Insert(0, cur)
            cur = Find(S(cur, "_parent"))
        End While
        Return New JArray(chain.Select(Function(c) New JObject From {{"id", S(c, "id")}, {"name", S(c, "name")}, {"wstype", S(c, "wstype")}, {"database", S(c, "database")}}))
    End Function

    Private Function SearchFolder(r As Req, v As Dictionary(Of String, String)) As Resp
        Dim o = Container(r, v("id"), "folder")
        If S(o, "folder_type") <> "search" Then Throw New ApiError(404, "NotFound", "Not a search folder: " & v("id"))
        Return Data(Pub(o, r.User))
    End Function

    ' ---------- documents ----------
    Private Function DocMatches(d As JObject, p As Dictionary(Of String, String)) As Boolean
        Dim g = Function(k As String) If(p.ContainsKey(k), p(k), "")
        If g("exclude_emails") = "true" AndAlso S(d, "wstype") = "email" Then Return False
        If g("email_only") = "true" AndAlso S(d, "wstype") <> "email" Then Return False
        If g("document_number") <> "" AndAlso Not NumMatch(CLng(d("document_number")), g("document_number")) Then Return False
        If g("document_version") <> "" AndAlso Not NumMatch(CLng(d("version")), g("document_version")) Then Return False
        If g("comments") <> "" AndAlso Not WildMatch(S(d, "comment"), g("comments")) Then Return False
        ' Here "anywhere" is only a case-insensitive substring test over the name, the comment and
        ' the raw file bytes read as UTF-8, so a word inside a compressed file such as a .docx
        ' never matches; the Work server instead looks words up in its full-text index of document
        ' content.
        If g("anywhere") <> "" Then
            Dim word = g("anywhere").Trim("*"c)
            Dim hay = S(d, "name") & " " & S(d, "comment") & " " & Encoding.UTF8.GetString(Content(S(d, "id")))
            If hay.IndexOf(word, StringComparison.OrdinalIgnoreCase) < 0 Then Return False
        End If
        For Each k In {"create_date", "edit_date"}
            If g(k & "_from") <> "" AndAlso ToUtc(S(d, k)) < ToUtc(g(k & "_from")) Then Return False
            If g(k & "_to") <> "" AndAlso ToUtc(S(d, k)) > ToUtc(g(k & "_to")) Then Return False
        Next
        For Each kv In p
            If Control.Contains(kv.Key) Then Continue For
            If Not WildMatch(S(d, kv.Key.ToLowerInvariant()), kv.Value) Then Return False
        Next
        Return True
    End Function

    Private Function SearchDocuments(r As Req, v As Dictionary(Of String, String)) As Resp
        Dim lb = v("lib")
        Dim inScope As Func(Of JObject, Boolean) = Function(d) True
        Dim cid = r.Qv("container_id")
        If cid <> "" Then
            Dim c = Find(cid)
            If c Is Nothing Then Throw New ApiError(404, "NotFound", "No such container: " & cid)
            If Access(r.User, c) = "none" Then Throw New ApiError(403, "Forbidden", "No access to " & cid)
            Dim ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {cid}
            If r.Qv("include_subtree") <> "false" Then   ' the subtree unless include_subtree=false
                Dim stack As New Stack(Of String)({cid})
                While stack.Count > 0
                    For Each ch In Children(stack.Pop()).Where(Function(x) S(x, "wstype") = "folder")
                        If ids.Add(S(ch, "id")) Then stack.Push(S(ch, "id"))
                    Next
                End While
            End If
            inScope = Function(d) Strs(d("_folders")).Any(Function(f) ids.Contains(f))
        End If
        Dim docs = All.Where(Function(d) IsDoc(d) AndAlso S(d, "database").Equals(lb, StringComparison.OrdinalIgnoreCase) AndAlso inScope(d) AndAlso
                                         Access(r.User, d) <> "none" AndAlso DocMatches(d, r.Q)).ToList()
        If r.Qv("latest") <> "false" Then docs = LatestOnly(docs)
        If r.Qv("sort_order") = "asc" Then
            docs = docs.OrderBy(Function(d) CLng(d("document_number"))).ThenBy(Function(d) CInt(d("version"))).ToList()
        Else
            docs = docs.OrderByDescending(Function(d) CLng(d("document_number"))).ThenByDescending(Function(d) CInt(d("version"))).ToList()
        End If
        Return Paged(docs, r)
    End Function

    ' {"data":{"results":[...],"total_count":n},"cursor":"..."}; the cursor always points past this page,
    ' so a page after the last one comes back empty.
    Private Function Paged(items As List(Of JObject), r As Req) As Resp
        Dim off = Offset(r), lim = Limit(r)
        Dim page = items.Skip(off).Take(lim).ToList()
        Dim d As New JObject From {{"results", New JArray(page.Select(Function(x) Pub(x, r.User)))}}
        If r.Qv("total") = "true" Then d("total_count") = items.Count
        Dim cur = Convert.ToBase64String(Encoding.UTF8.GetBytes("offset:" & (off + page.Count).ToString())).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        Return Resp.Json(New JObject From {{"data", d}, {"cursor", cur}})
    End Function

    Private Function Limit(r As Req) As Integer
        If r.Qv("limit") = "" Then Return DefaultLimit
        Dim n = Integer.Parse(r.Qv("limit"), CultureInfo.InvariantCulture)
        If n < 1 Then Throw New ApiError(400, "BadRequest", "limit must be at least 1")
        Return n
    End Function

    Private Function Offset(r As Req) As Integer
        If r.Qv("cursor") <> "" Then
            Try
                Dim c = r.Qv("cursor").Replace("-"c, "+"c).Replace("_"c, "/"c)
                c = c.PadRight(c.Length + (4 - c.Length Mod 4) Mod 4, "="c)
                Dim t = Encoding.UTF8.GetString(Convert.FromBase64String(c))
                If t.StartsWith("offset:") Then Return Integer.Parse(t.Substring(7))
            Catch ex As FormatException
            End Try
            Throw New ApiError(400, "BadRequest", "Invalid cursor")
        End If
        Return If(r.Qv("offset") = "", 0, Integer.Parse(r.Qv("offset"), CultureInfo.InvariantCulture))
    End Function

    ' "LIB!12.3", or "LIB!12" for the latest version.
    Private Function Doc(r As Req, id As String) As JObject
        Dim d = Find(id)
        If d Is Nothing AndAlso Not id.Contains(".") AndAlso id.Contains("!") Then
            Dim n As Long
            If Long.TryParse(id.Substring(id.IndexOf("!"c) + 1), n) Then d = Versions(LibOf(id), n).LastOrDefault()
        End If
        If d Is Nothing OrElse Not IsDoc(d) Then Throw New ApiError(404, "NotFound", "No such document: " & id)
        If Access(r.User, d) = "none" Then Throw New ApiError(403, "Forbidden", "No access to " & id)
        Return d
    End Function

    Private Function Download(d As JObject) As Resp
        Dim ext = S(d, "extension")
        Return Resp.File(Content(S(d, "id")), S(d, "name") & If(ext = "", "", "." & ext))
    End Function

    Private Function HistoryAdd(r As Req, v As Dictionary(Of String, String)) As Resp
        Dim d = Doc(r, v("id"))
        Dim a = r.Json()("audit")
        If a Is Nothing OrElse a.Type <> JTokenType.Object Then Throw New ApiError(400, "BadRequest", "audit is required")
        Dim e = CType(a.DeepClone(), JObject)
        If e("user") Is Nothing Then e("user") = r.User
        e("activity_date") = NowIso()
        CType(d("_history"), JArray).Add(e)
        Return Data(e, 201)
    End Function

    Private Function Reserve(r As Req, v As Dictionary(Of String, String)) As Resp
        Return Data(New JObject From {{"document_number", NewDocNumber(v("lib"))}, {"database", v("lib")}})
    End Function

    Private Function EmailGet(r As Req, v As Dictionary(Of String, String)) As Resp
        Dim d = Doc(r, v("id"))
        If S(d, "wstype") <> "email" Then Throw New ApiError(404, "NotFound", "Not an email: " & v("id"))
        Dim o = Pub(d, r.User)
        o("attachments") = If(d("_attachments"), New JArray()).DeepClone()
        Return Data(o)
    End Function

    Private Function AttachmentGet(r As Req, v As Dictionary(Of String, String)) As Resp
        Dim d = Doc(r, v("id"))
        Dim a = If(d("_attachments"), New JArray()).FirstOrDefault(Function(x) S(x, "id") = v("att"))
        If a Is Nothing Then Throw New ApiError(404, "NotFound", "No such attachment: " & v("att"))
        Return Resp.File(Content(S(d, "id") & "|" & S(a, "id")), S(a, "name"))
    End Function

    ' POST .../folders/{id}/documents[/supervised], multipart: "profile" = {"doc_profile":{...},...} and the file.
    Private Function Upload(r As Req, folder As JObject, supervised As Boolean) As Resp
        Dim prof As JObject = Nothing, fileName As String = Nothing, bytes As Byte() = Nothing
        Multipart(r, prof, fileName, bytes)
        Dim dp = TryCast(prof("doc_profile"), JObject)
        If dp Is Nothing Then Throw New ApiError(400, "BadRequest", "doc_profile is required")
        If S(folder, "folder_type") <> "regular" Then Throw New ApiError(400, "BadRequest", "Documents can only be filed in a regular folder")
        If Access(r.User, folder) <> "full" Then Throw New ApiError(403, "Forbidden", "No right to add content to " & S(folder, "id"))
        Dim lb = S(folder, "database")
        Dim ext = If(S(dp, "extension") <> "", S(dp, "extension"), Path.GetExtension(If(fileName, "")).TrimStart("."c)).ToLowerInvariant()
        If S(dp, "class") = "" OrElse Not Seed("classes").Any(Function(c) String.Equals(S(c, "id"), S(dp, "class"), StringComparison.OrdinalIgnoreCase)) Then
            Throw New ApiError(400, "InvalidClass", "Unknown or missing class: " & S(dp, "class"))
        End If
        If S(dp, "type") <> "" AndAlso Not Seed("types").Any(Function(t) String.Equals(S(t, "id"), S(dp, "type"), StringComparison.OrdinalIgnoreCase)) Then
            Throw New ApiError(400, "InvalidType", "Unknown type: " & S(dp, "type"))
        End If
        Dim isEmail = ext = "msg" OrElse ext = "eml"
        If isEmail Then   ' the same message filed again: the existing email comes back with its activity_date
            Dim same = All.FirstOrDefault(Function(d) S(d, "wstype") = "email" AndAlso S(d, "database") = lb AndAlso Content(S(d, "id")).SequenceEqual(bytes))
            If same IsNot Nothing Then
                If Not FiledIn(same, S(folder, "id")) Then CType(same("_folders"), JArray).Add(S(folder, "id"))
                Dim o = Pub(same, r.User)
                o("activity_date") = NowIso()
                Return Data(o)
            End If
        End If
        Dim num As Long, ver = 1
        Dim prior As JObject = Nothing
        If supervised Then
            If Not String.Equals(r.Sess.Scope, "admin", StringComparison.OrdinalIgnoreCase) Then Throw New ApiError(403, "Forbidden", "Supervised import needs a token with admin scope")
            If S(prof, "supervised_import_type") = "specify_doc_num" Then
                num = Long.Parse(S(dp, "document_number"))
                ver = If(S(dp, "version") = "", 1, Integer.Parse(S(dp, "version")))
                If Find(lb & "!" & num.ToString() & "." & ver.ToString()) IsNot Nothing Then Throw New ApiError(409, "Conflict", "Document " & num.ToString() & " version " & ver.ToString() & " exists")
                prior = Versions(lb, num).LastOrDefault()
            Else
                num = NewDocNumber(lb)
            End If
        Else
            num = NewDocNumber(lb)
        End If
        Dim n As New JObject()
        For Each p In dp.Properties()
            Select Case p.Name
                Case "size", "document_number", "version", "id", "database", "wstype", "extension" ' set below
                Case Else : n(p.Name) = p.Value.DeepClone()
            End Select
        Next
        For Each pr In Profile(WsOf(folder)).Properties()   ' missing profile fields come from the workspace
            If n(pr.Name) Is Nothing OrElse S(n, pr.Name) = "" Then n(pr.Name) = pr.Value.DeepClone()
        Next
        Dim stamp = NowIso()
        n("id") = lb & "!" & num.ToString() & "." & ver.ToString()
        n("database") = lb
        n("document_number") = num
        n("version") = ver
        n("wstype") = If(isEmail, "email", "document")
        n("extension") = ext
        n("size") = bytes.Length
        If S(n, "name") = "" Then n("name") = Path.GetFileNameWithoutExtension(If(fileName, "untitled"))
        If S(n, "author") = "" Then n("author") = r.User
        If S(n, "operator") = "" Then n("operator") = r.User
        n("last_user") = r.User
        For Each k In {"create_date", "edit_date"}
            n(k) = If(supervised AndAlso S(dp, k) <> "", IsoDate(S(dp, k)), stamp)
        Next
        n("file_create_date") = If(S(dp, "file_create_date") <> "", IsoDate(S(dp, "file_create_date")), stamp)
        n("file_edit_date") = If(S(dp, "file_edit_date") <> "", IsoDate(S(dp, "file_edit_date")), stamp)
        Dim folders = If(prior Is Nothing, New JArray(), CType(prior("_folders").DeepClone(), JArray))
        If Not Strs(folders).Contains(S(folder, "id"), StringComparer.OrdinalIgnoreCase) Then folders.Add(S(folder, "id"))
        n("_folders") = folders
        n("_history") = New JArray(New JObject From {{"activity", "import"}, {"activity_code", 1}, {"user", r.User}, {"activity_date", stamp}})
        Content(S(n, "id")) = bytes
        Add(n)
        Return Data(Pub(n, r.User), 201)
    End Function
End Module
