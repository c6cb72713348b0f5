' Lets the user add a workspace shortcut to their My Matters list, either at the root or inside a
' chosen category, and create new categories along the way. Ticking the category checkbox enlarges
' the form and loads the category tree once, with one REST request per category, and each node
' stores its category id in Tag. The add and save handlers read the selected node's Tag to build
' their POST URLs. The public ids and names must be set before the form loads, because the load
' handler may already fetch categories. Option Compare Text makes string comparisons here
' case-insensitive.
Option Compare Text

Imports Newtonsoft.Json

Public Class frmMyMatters

    Public libraryid As String
    Public userid As String
    Public wsid As String
    Public wsname As String

    ''' <summary>
    ''' Set True only by the Cancel button; the Add button sets it False after its request, whether
    ''' or not that request succeeded.
    ''' </summary>
    Public cancelled As Boolean
    ''' <summary>
    ''' Only the category-loading calls read this field, passing it negated; btnAdd_Click and
    ''' btnSaveCategory_Click declare a local of the same name that hides it, so their requests pass
    ''' False.
    ''' </summary>
    Public bolAborted As Boolean

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        cancelled = True
        Me.Close()
    End Sub

    Private Sub chkSelectCategory_CheckedChanged(sender As Object, e As EventArgs) Handles chkSelectCategory.CheckedChanged
        CheckCategory()
    End Sub

    ''' <summary>
    ''' Switches between the enlarged layout (maximum height, tree at 13,37 and 331 high) and the
    ''' compact one, and runs both on load and whenever the checkbox changes.
    ''' </summary>
    Private Sub CheckCategory()
        If chkSelectCategory.Checked Then
            Me.Height = Me.MaximumSize.Height
            tvAddToMyMatters.Location = New System.Drawing.Point(13, 37)
            tvAddToMyMatters.Height = 331
            tvAddToMyMatters.Visible = True
            btnNewCategory.Visible = True
            ' Fetches only while the tree is still empty, so unticking and ticking again reuses
            ' the nodes already loaded.
            Call GetCategories()
        Else
            Me.Height = Me.MinimumSize.Height
            tvAddToMyMatters.Visible = False
            btnNewCategory.Visible = False
            ' Closing the new-category editor here means it does not reappear half-filled when the
            ' box is ticked again.
            Call HideNewCategory()
        End If
    End Sub

    Private Sub frmMyMatters_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CheckCategory()
    End Sub

    Private Sub GetCategories()
        Dim selnode As TreeNode
        Dim url As String
        Dim results As Object
        Dim category As Object
        Try

            ' The tree loads once per form instance; categories created later are added to it
            ' locally by btnSaveCategory_Click instead of being reloaded.
            If tvAddToMyMatters.Nodes.Count = 0 Then
                ' Only one page of up to 500 top-level categories is requested; this code does no
                ' paging.
                url = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/children?limit=500&type=categories"
                results = Form1.RestCall(url, "GET", Not bolAborted, "", 1, False, "GetCategories")

                ' Each entry must be indexable by "name" and "id"; if the call returns Nothing,
                ' indexing it throws and the catch below logs the error, leaving the tree as
                ' filled so far.
                For Each category In results("data")
                    selnode = tvAddToMyMatters.Nodes.Add(category("name"))
                    selnode.Tag = category("id")
                    selnode.ImageKey = "category"
                    selnode.SelectedImageKey = "selectedcategory"
                    ' Each top-level category triggers its own request for its children, so the
                    ' whole tree costs one GET per category.
                    Call RecurseCategories(category, selnode)
                Next
            End If

        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim linenum As String = st.ToString().Substring(st.ToString().IndexOf(":line ") + 6)
            linenum = linenum.Replace(vbCrLf, "")
            Form1.WriteLog(Form1.bolLog, "ERROR: in Adding to My Matters - GetCategories: Line number " & linenum & " : " & ex.Message)
            Form1.WriteException("ERROR: in Adding to My Matters - GetCategories: Line number " & linenum & " : " & ex.Message, Nothing, Nothing)
        End Try
    End Sub

    Private Sub RecurseCategories(parentcat As Object, parentnode As TreeNode)
        Dim url As String
        Dim results As Object
        Dim category As Object
        Dim selnode As TreeNode
        Try
            ' Asks only for child categories of parentcat, using children_type rather than the
            ' type parameter used at the top level.
            url = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/categories/" + parentcat("id") + "/children?limit=500&children_type=categories"
            results = Form1.RestCall(url, "GET", Not bolAborted, "", 1, False, "RecurseCategories")

            For Each category In results("data")
                selnode = parentnode.Nodes.Add(category("name"))
                selnode.Tag = category("id")
                selnode.ImageKey = "category"
                selnode.SelectedImageKey = "selectedcategory"
                ' Depth-first: a failure inside a child's call is caught by that call's own
                ' handler, so its siblings still load.
                Call RecurseCategories(category, selnode)
            Next

        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim linenum As String = st.ToString().Substring(st.ToString().IndexOf(":line ") + 6)
            linenum = linenum.Replace(vbCrLf, "")
            Form1.WriteLog(Form1.bolLog, "ERROR: in Adding to My Matters - RecurseCategories: Line number " & linenum & " : " & ex.Message)
            Form1.WriteException("ERROR: in Adding to My Matters - RecurseCategories: Line number " & linenum & " : " & ex.Message, Nothing, Nothing)
        End Try
    End Sub

    Private Sub tvAddToMyMatters_MouseDown(sender As Object, e As MouseEventArgs) Handles tvAddToMyMatters.MouseDown
        ' Selects the node under the pointer, including on a right click. Clicking empty space
        ' selects Nothing, which the add and save handlers then treat as the root.
        tvAddToMyMatters.SelectedNode = tvAddToMyMatters.GetNodeAt(e.X, e.Y)
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Dim url As String
        Dim bolAborted As Boolean
        Dim payload As Dictionary(Of String, Object)
        Try

            ' Only the case with the box ticked and a node selected posts to a category; the other
            ' two branches post the same payload to the root.
            If chkSelectCategory.Checked Then
                If tvAddToMyMatters.SelectedNode IsNot Nothing Then

                    'category selected
                    url = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/categories/" + tvAddToMyMatters.SelectedNode.Tag + "/shortcuts"
                    ' Serialised as a JSON object with the workspace id and name.
                    payload = New Dictionary(Of String, Object)
                    payload.Add("id", wsid)
                    payload.Add("name", wsname)
                    Form1.WriteLog(Form1.bolLog, "Adding " & wsname & " to My Matters category folder " & tvAddToMyMatters.SelectedNode.Text)
                    Form1.RestCall(url, "POST", bolAborted, JsonConvert.SerializeObject(payload), 1, False, "btnAdd_Click")

                Else

                    'no category, add to my matters root
                    url = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/shortcuts"
                    payload = New Dictionary(Of String, Object)
                    payload.Add("id", wsid)
                    payload.Add("name", wsname)
                    Form1.WriteLog(Form1.bolLog, "Adding " & wsname & " to My Matters root folder")
                    Form1.RestCall(url, "POST", bolAborted, JsonConvert.SerializeObject(payload), 1, False, "btnAdd_Click")

                End If
            Else

                'not using categories | add to mymatters root
                url = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/shortcuts"
                payload = New Dictionary(Of String, Object)
                payload.Add("id", wsid)
                payload.Add("name", wsname)
                Form1.WriteLog(Form1.bolLog, "Adding " & wsname & " to My Matters root folder")
                Form1.RestCall(url, "POST", bolAborted, JsonConvert.SerializeObject(payload), 1, False, "btnAdd_Click")

            End If

        Catch ex As Exception

            Dim st As New StackTrace(ex, True)
            Dim linenum As String = st.ToString().Substring(st.ToString().IndexOf(":line ") + 6)
            linenum = linenum.Replace(vbCrLf, "")
            Form1.WriteLog(Form1.bolLog, "ERROR: in Adding to My Matters - btnAdd_Click: Line number " & linenum & " : " & ex.Message)
            Form1.WriteException("ERROR: in Adding to My Matters - btnAdd_Click: Line number " & linenum & " : " & ex.Message, Nothing, Nothing)

        End Try

        ' Runs after the try block, so the form also closes with cancelled False when the POST
        ' threw.
        cancelled = False
        Me.Close()
    End Sub

    Private Sub btnNewCategory_Click(sender As Object, e As EventArgs) Handles btnNewCategory.Click
        ' Opens the name editor above the tree: the tree moves down from 37 to 68 and shrinks from
        ' 331 to 300, so its bottom edge stays at 368.
        tvAddToMyMatters.Location = New System.Drawing.Point(13, 68)
        tvAddToMyMatters.Height = 300
        txtCategoryName.Visible = True
        btnSaveCategory.Visible = True
        btnCancelCategory.Visible = True
        txtCategoryName.Focus()
    End Sub

    Private Sub btnCancelCategory_Click(sender As Object, e As EventArgs) Handles btnCancelCategory.Click
        Call HideNewCategory()
    End Sub

    ''' <summary>
    ''' Restores the layout set by CheckCategory and clears the name, so the next opening of the
    ''' editor starts empty.
    ''' </summary>
    Private Sub HideNewCategory()
        tvAddToMyMatters.Location = New System.Drawing.Point(13, 37)
        tvAddToMyMatters.Height = 331
        txtCategoryName.Text = ""
        txtCategoryName.Visible = False
        btnSaveCategory.Visible = False
        btnCancelCategory.Visible = False
    End Sub

    Private Sub txtCategoryName_KeyDown(sender As Object, e As KeyEventArgs) Handles txtCategoryName.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Suppressing the key press keeps Enter and Escape from reaching the text box. Enter
            ' saves and Escape closes the editor.
            e.SuppressKeyPress = True
            btnSaveCategory.PerformClick()
        ElseIf e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            Call HideNewCategory()
        End If
    End Sub

    Private Sub btnSaveCategory_Click(sender As Object, e As EventArgs) Handles btnSaveCategory.Click
        ' The node selected now becomes the parent: Nothing creates a top-level category, anything
        ' else a child of that node.
        Dim selnode As TreeNode = tvAddToMyMatters.SelectedNode
        Dim newCategoryName As String = txtCategoryName.Text.Trim()
        Dim bolAborted As Boolean = False

        ' Because the name is trimmed, a name made only of spaces is rejected and the focus stays
        ' in the box.
        If newCategoryName = "" Then
            txtCategoryName.Focus()
            Exit Sub
        End If

        Dim url As String
        Dim payload As Dictionary(Of String, Object)
        Dim result As Object = Nothing
        Dim created As Object
        Dim targetNodes As TreeNodeCollection
        Dim newnode As TreeNode

        Try
            payload = New Dictionary(Of String, Object)
            payload.Add("name", newCategoryName)

            If selnode Is Nothing Then
                url = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/categories"
                Form1.WriteLog(Form1.bolLog, "Adding new Category " & newCategoryName & " to My Matters")
            Else
                url = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/categories/" & CStr(selnode.Tag) & "/categories"
                Form1.WriteLog(Form1.bolLog, "Adding new Category " & newCategoryName & " to My Matters under category " & selnode.Text)
            End If

            result = Form1.RestCall(url, "POST", bolAborted, JsonConvert.SerializeObject(payload), 1, False, "btnSaveCategory_Click")
            created = GetCreatedCategory(result)

            If created Is Nothing Then
                Form1.WriteLog(Form1.bolLog, "ERROR: in Adding to My Matters - btnSaveCategory_Click: no category returned for " & newCategoryName)
                MessageBox.Show("Unable to create the category " & newCategoryName & ".", "Add to My Matters", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            ' The new node goes under the same parent the URL used, which keeps the tree in step
            ' with the server without a reload.
            targetNodes = If(selnode Is Nothing, tvAddToMyMatters.Nodes, selnode.Nodes)
            newnode = targetNodes.Add(CStr(created("name")))
            newnode.Tag = CStr(created("id"))
            newnode.ImageKey = "category"
            newnode.SelectedImageKey = "selectedcategory"

            ' Expanding the parent and selecting the new node makes it visible and the target of a
            ' following Add or nested category.
            If selnode IsNot Nothing Then selnode.Expand()
            tvAddToMyMatters.SelectedNode = newnode
            newnode.EnsureVisible()

            HideNewCategory()
            tvAddToMyMatters.Focus()

        Catch ex As Exception

            Dim st As New StackTrace(ex, True)
            Dim linenum As String = st.ToString().Substring(st.ToString().IndexOf(":line ") + 6)
            linenum = linenum.Replace(vbCrLf, "")
            Form1.WriteLog(Form1.bolLog, "ERROR: in Adding to My Matters - btnSaveCategory_Click: Line number " & linenum & " : " & ex.Message)
            Form1.WriteException("ERROR: in Adding to My Matters - btnSaveCategory_Click: Line number " & linenum & " : " & ex.Message, Nothing, Nothing)
            MessageBox.Show("Unable to create the category " & newCategoryName & "." & vbCrLf & ex.Message, "Add to My Matters", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        End Try
    End Sub

    ''' <summary>
    ''' Accepts result("data") as a single object, an Object array or an ArrayList, and uses the
    ''' first element of a collection. For example, if data holds two categories, the first one is
    ''' returned; if it is empty, Nothing is returned.
    ''' </summary>
    Private Function GetCreatedCategory(result As Object) As Object
        If result Is Nothing Then Return Nothing
        Try
            Dim data As Object = result("data")
            If TypeOf data Is Object() Then
                Dim arr() As Object = CType(data, Object())
                If arr.Length = 0 Then Return Nothing
                data = arr(0)
            ElseIf TypeOf data Is ArrayList Then
                Dim list As ArrayList = CType(data, ArrayList)
                If list.Count = 0 Then Return Nothing
                data = list(0)
            End If
            ' Both id and name are required because btnSaveCategory_Click reads both for the new
            ' node.
            If data IsNot Nothing AndAlso data("id") IsNot Nothing AndAlso data("name") IsNot Nothing Then Return data
        Catch

        End Try
        ' Reached when a check fails or an index lookup throws; the caller then reports that the
        ' category could not be created.
        Return Nothing
    End Function
End Class
