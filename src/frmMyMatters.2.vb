' Shows a dialog that adds a shortcut built from wsid and wsname to a user's My Matters, either at
' the root or under a category the user picks in a tree. The caller fills the public fields before
' showing the form and reads cancelled afterwards. Ticking the category box enlarges the form and,
' on first use, fills the tree through GetCategories, which walks every category level through
' RecurseCategories and keeps each category id in the node's Tag. Categories created from the form
' are posted and then inserted into the tree from the response, so the tree is never reloaded.
' Each handler logs and swallows its own errors.
Option Compare Text
Imports System.Collections.Generic
Imports System.Linq
Imports Newtonsoft.Json
Public Class frmMyMatters

    ''' <summary>
    ''' libraryid and userid form the prefix of every request path, so they must be set before the
    ''' form loads: Load runs CheckCategory, which fetches categories if the box starts checked.
    ''' </summary>
    Public libraryid As String
    Public userid As String
    ''' <summary>
    ''' Sent as the "id" and "name" of the shortcut posted by btnAdd_Click.
    ''' </summary>
    Public wsid As String
    Public wsname As String
    ''' <summary>
    ''' Set True by Cancel and False after Add, even when the POST failed. Closing the window any
    ''' other way leaves it unchanged.
    ''' </summary>
    Public cancelled As Boolean
    ''' <summary>
    ''' Its negation is passed as the third argument of the GET calls only. The POST calls pass the
    ''' JSON body in that position.
    ''' </summary>
    Public bolAborted As Boolean

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        cancelled = True
        Me.Close()
    End Sub

    Private Sub chkSelectCategory_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSelectCategory.CheckedChanged
        CheckCategory()
    End Sub

    ''' <summary>
    ''' Switches between two layouts using the form's MinimumSize and MaximumSize heights. The tree
    ''' sits at y 37 with height 331, and btnNewCategory_Click moves it to 68 with height 300, so
    ''' its bottom edge stays at 368 (37+331 = 68+300) in both layouts.
    ''' </summary>
    Private Sub CheckCategory()
        If chkSelectCategory.Checked = True Then
            Me.Height = Me.MaximumSize.Height
            tvAddToMyMatters.Location = New Point(13, 37)
            tvAddToMyMatters.Height = 331
            tvAddToMyMatters.Visible = True
            btnNewCategory.Visible = True
            GetCategories()
        Else
            ' Hiding the name box and its buttons here means re-checking the box always returns to
            ' the plain tree layout.
            Me.Height = Me.MinimumSize.Height
            tvAddToMyMatters.Visible = False
            btnNewCategory.Visible = False
            txtCategoryName.Visible = False
            btnSaveCategory.Visible = False
            btnCancelCategory.Visible = False
        End If
    End Sub

    Private Sub frmMyMatters_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CheckCategory()
    End Sub

    ''' <summary>
    ''' Fetches only while the tree is empty, so toggling the checkbox never refetches or duplicates
    ''' nodes. Each level is capped at 500 items by the limit in the query.
    ''' </summary>
    Private Sub GetCategories()
        Try
            If tvAddToMyMatters.Nodes.Count = 0 Then
                Dim uri As String
                uri = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/children?limit=500&type=categories"
                Dim category As Object = Form1.RestCall(uri, "GET", Not bolAborted, , , , "GetCategories")
                ' Each item needs "name" and "id". The id goes into Tag because later request
                ' paths are built from the selected node's Tag.
                For Each cat As Object In category("data")
                    Dim newNode As TreeNode = tvAddToMyMatters.Nodes.Add(cat("name"))
                    newNode.Tag = cat("id")
                    newNode.ImageKey = "category"
                    newNode.SelectedImageKey = "selectedcategory"
                    ' call recursive function to get the sub-categories under the categories
                    RecurseCategories(cat, newNode)
                Next
            End If
        Catch ex As Exception
            ' get the line number
            Dim st As New StackTrace(ex, True)
            ' Takes the text after the first ":line " in the trace. If the trace has no line info,
            ' IndexOf gives -1 and the substring starts at index 5 (-1+6), so most of the trace is
            ' logged instead.
            Dim intposition As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            intposition = intposition.Replace(vbCrLf, "")
            Form1.WriteLog(Form1.bolLog, "ERROR: in Adding to My Matters - GetCategories: Line number " & intposition & " : " & ex.Message)
            Form1.WriteException("ERROR: in Adding to My Matters - GetCategories: Line number " & intposition & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first walk that issues one GET per category, leaves included, so n categories cost n+1
    ''' requests counting the top-level call. Recursion ends when a category's "data" is empty. A
    ''' failure is caught here, so the caller's loop carries on with the next sibling and the tree
    ''' keeps whatever nodes were already added.
    ''' </summary>
    Private Sub RecurseCategories(ByVal parentcat As Object, ByVal parentnode As TreeNode)
        Try
            Dim uri As String
            uri = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/categories/" + parentcat("id") + "/children?limit=500&children_type=categories"
            Dim category As Object = Form1.RestCall(uri, "GET", Not bolAborted, , , , "RecurseCategories")
            For Each cat As Object In category("data")
                Dim newNode As TreeNode = parentnode.Nodes.Add(cat("name"))
                newNode.Tag = cat("id")
                newNode.ImageKey = "category"
                newNode.SelectedImageKey = "selectedcategory"
                ' call recursive function to get the sub-categories under the categories
                RecurseCategories(cat, newNode)
            Next
        Catch ex As Exception
            ' get the line number
            Dim st As New StackTrace(ex, True)
            Dim intposition As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            intposition = intposition.Replace(vbCrLf, "")
            Form1.WriteLog(Form1.bolLog, "ERROR: in Adding to My Matters - RecurseCategories: Line number " & intposition & " : " & ex.Message)
            Form1.WriteException("ERROR: in Adding to My Matters - RecurseCategories: Line number " & intposition & " : " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Runs for any mouse button. Clicking empty space sets SelectedNode to Nothing, which makes
    ''' Add post to the root and Save create a top-level category.
    ''' </summary>
    Private Sub tvAddToMyMatters_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvAddToMyMatters.MouseDown
        '*** Select The Node On Right Click Like Left ***
        tvAddToMyMatters.SelectedNode = tvAddToMyMatters.GetNodeAt(e.X, e.Y)
    End Sub

    ''' <summary>
    ''' Only a checked box together with a selected node posts to a category; the other two branches
    ''' post to the root. The form closes after the Try block, so it closes whether or not the
    ''' request succeeded.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Try
            Dim uri As String
            If chkSelectCategory.Checked = True Then
                If tvAddToMyMatters.SelectedNode IsNot Nothing Then
                    ' Tag holds the category id stored when the node was created.
                    uri = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/categories/" + tvAddToMyMatters.SelectedNode.Tag + "/shortcuts"

                    Dim objNode As New Dictionary(Of String, Object)
                    objNode.Add("id", wsid)
                    objNode.Add("name", wsname)
                    Form1.WriteLog(Form1.bolLog, "Adding " & wsname & " to My Matters category folder " & tvAddToMyMatters.SelectedNode.Text)
                    Form1.RestCall(uri, "POST", JsonConvert.SerializeObject(objNode), , , , "btnAdd_Click")
                Else
                    uri = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/shortcuts"

                    Dim objNode As New Dictionary(Of String, Object)
                    objNode.Add("id", wsid)
                    objNode.Add("name", wsname)
                    Form1.WriteLog(Form1.bolLog, "Adding " & wsname & " to My Matters root folder")
                    Form1.RestCall(uri, "POST", JsonConvert.SerializeObject(objNode), , , , "btnAdd_Click")
                End If
            Else
                uri = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/shortcuts"

                Dim objNode As New Dictionary(Of String, Object)
                objNode.Add("id", wsid)
                objNode.Add("name", wsname)
                Form1.WriteLog(Form1.bolLog, "Adding " & wsname & " to My Matters root folder")
                Form1.RestCall(uri, "POST", JsonConvert.SerializeObject(objNode), , , , "btnAdd_Click")
            End If
        Catch ex As Exception
            ' get the line number
            Dim st As New StackTrace(ex, True)
            Dim intposition As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            intposition = intposition.Replace(vbCrLf, "")
            Form1.WriteLog(Form1.bolLog, "ERROR: in Adding to My Matters - btnAdd_Click: Line number " & intposition & " : " & ex.Message)
            Form1.WriteException("ERROR: in Adding to My Matters - btnAdd_Click: Line number " & intposition & " : " & ex.Message)
        End Try
        cancelled = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Posts to the My Matters categories collection only when a node is selected; with no
    ''' selection nothing is sent.
    ''' </summary>
    Private Sub NewCategoryToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim uri As String
            Dim catname As String
            If tvAddToMyMatters.SelectedNode IsNot Nothing Then
                uri = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/categories/"

                Dim objNode As New Dictionary(Of String, Object)
                objNode.Add("name", catname)
                Form1.WriteLog(Form1.bolLog, "Adding " & wsname & " to My Matters category folder " & tvAddToMyMatters.SelectedNode.Text)
                Form1.RestCall(uri, "POST", JsonConvert.SerializeObject(objNode), , , , "NewCategoryToolStripMenuItem_Click")
            Else
            End If
        Catch ex As Exception
            ' get the line number
            Dim st As New StackTrace(ex, True)
            Dim intposition As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            intposition = intposition.Replace(vbCrLf, "")
            Form1.WriteLog(Form1.bolLog, "ERROR: in Adding to My Matters - NewCategoryToolStripMenuItem: Line number " & intposition & " : " & ex.Message)
            Form1.WriteException("ERROR: in Adding to My Matters - NewCategoryToolStripMenuItem: Line number " & intposition & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shrinks the tree from the top to make room for the name box while keeping its bottom at 368.
    ''' </summary>
    Private Sub btnNewCategory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNewCategory.Click
        tvAddToMyMatters.Location = New Point(13, 68)
        tvAddToMyMatters.Height = 300
        txtCategoryName.Visible = True
        btnSaveCategory.Visible = True
        btnCancelCategory.Visible = True
    End Sub

    ''' <summary>
    ''' Restores the expanded layout that CheckCategory sets.
    ''' </summary>
    Private Sub btnCancelCategory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelCategory.Click
        tvAddToMyMatters.Location = New Point(13, 37)
        tvAddToMyMatters.Height = 331
        txtCategoryName.Visible = False
        btnSaveCategory.Visible = False
        btnCancelCategory.Visible = False
    End Sub

    ''' <summary>
    ''' A blank name does nothing. The selected node decides the parent: with none, the category is
    ''' created at the top level; otherwise it is created under the category in that node's Tag. The
    ''' name box stays visible and keeps its text after saving.
    ''' </summary>
    Private Sub btnSaveCategory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveCategory.Click
        Try
            Dim uri As String
            If Not txtCategoryName.Text = "" Then
                Dim newcat As Object
                If tvAddToMyMatters.SelectedNode Is Nothing Then
                    uri = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/categories"

                    Dim objNode As New Dictionary(Of String, Object)
                    objNode.Add("name", txtCategoryName.Text)
                    Form1.WriteLog(Form1.bolLog, "Adding new Category " & txtCategoryName.Text & " to My Matters")
                    newcat = Form1.RestCall(uri, "POST", JsonConvert.SerializeObject(objNode), , , , "btnSaveCategory_Click")
                Else
                    uri = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/categories/" + tvAddToMyMatters.SelectedNode.Tag + "/categories"

                    Dim objNode As New Dictionary(Of String, Object)
                    objNode.Add("name", txtCategoryName.Text)
                    Form1.WriteLog(Form1.bolLog, "Adding new Category " & txtCategoryName.Text & " to My Matters under category " & tvAddToMyMatters.SelectedNode.Text)
                    newcat = Form1.RestCall(uri, "POST", JsonConvert.SerializeObject(objNode), , , , "btnSaveCategory_Click")
                End If
                ' Expects the response to carry data.name and data.id; if it is Nothing, the tree
                ' is left untouched.
                If Not newcat Is Nothing Then
                    ' Uses the same SelectedNode test as the request above, so the node lands
                    ' where the server put the category.
                    Dim parentNodes As TreeNodeCollection = If(tvAddToMyMatters.SelectedNode Is Nothing, tvAddToMyMatters.Nodes, tvAddToMyMatters.SelectedNode.Nodes)
                    Dim newNode As TreeNode = parentNodes.Add(newcat("data")("name"))
                    newNode.Tag = newcat("data")("id")
                    newNode.ImageKey = "category"
                    newNode.SelectedImageKey = "selectedcategory"
                    If newNode.Parent IsNot Nothing Then newNode.Parent.Expand()
                    ' Moving the selection to the new category means a second Save nests under it,
                    ' and Add targets it if the box is checked.
                    tvAddToMyMatters.SelectedNode = newNode
                End If
            End If
        Catch ex As Exception
            ' get the line number
            Dim st As New StackTrace(ex, True)
            Dim intposition As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            intposition = intposition.Replace(vbCrLf, "")
            Form1.WriteLog(Form1.bolLog, "ERROR: in Adding to My Matters - NewCategoryToolStripMenuItem: Line number " & intposition & " : " & ex.Message)
            Form1.WriteException("ERROR: in Adding to My Matters - NewCategoryToolStripMenuItem: Line number " & intposition & " : " & ex.Message)
        End Try
    End Sub
End Class
