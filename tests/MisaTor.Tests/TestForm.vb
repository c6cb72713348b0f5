Imports System.Reflection
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens Form1 as the program opens it and reaches its members. Modal message boxes that the code
''' shows are answered (and their text kept) so a test never waits on a person.
''' </summary>
Public Class TestForm
    Implements IDisposable

    Public Const RegKey As String = MisaTor.Form1.SOFTWARE_REG_ENTRY
    Public ReadOnly Form As MisaTor.Form1
    Public ReadOnly Messages As New List(Of String)
    Public Shared Answer As DialogResult = DialogResult.OK
    ''' <summary>The path that a file or folder dialog picks when it is answered (none when Nothing).</summary>
    Public Shared Pick As String
    ''' <summary>When set, typed into the text box of an input box before it is answered.</summary>
    Public Shared InputText As String
    Private WithEvents closer As New Timer With {.Interval = 200}

    ''' <summary>Opens the form on the given settings; unless fresh is False, those of earlier tests are gone.</summary>
    Public Sub New(Optional settings As Dictionary(Of String, String) = Nothing, Optional fresh As Boolean = True)
        If fresh Then Registry.CurrentUser.DeleteSubKeyTree(RegKey, False)
        Using key = Registry.CurrentUser.CreateSubKey(RegKey)
            If settings IsNot Nothing Then
                For Each kv In settings
                    If kv.Value Is Nothing Then key.DeleteValue(kv.Key, False) Else key.SetValue(kv.Key, kv.Value)
                Next
            End If
        End Using
        closer.Start()
        Form = New MisaTor.Form1()
        Form.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>Closes any other window that opened (message boxes, dialogs), keeping its text.</summary>
    Private Sub closer_Tick(sender As Object, e As EventArgs) Handles closer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f Is Form OrElse Not f.Visible OrElse Not f.Modal Then Continue For
            Dim body = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)   ' Mono draws a message box's text
            Messages.Add(f.Text & ": " & If(body?.GetValue(f), String.Join(" ", f.Controls.Cast(Of Control).Select(Function(c) c.Text))))
            Dim dlg = f.GetType().GetField("owner", BindingFlags.Instance Or BindingFlags.NonPublic)?.GetValue(f)   ' Mono's file and folder dialogs
            If Pick IsNot Nothing AndAlso TypeOf dlg Is FolderBrowserDialog Then CType(dlg, FolderBrowserDialog).SelectedPath = Pick
            If Pick IsNot Nothing AndAlso TypeOf dlg Is FileDialog Then
                GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dlg).Text = Pick
                GetType(FileDialog).GetField("openSaveButton", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dlg).PerformClick()
                Continue For
            End If
            For Each box In f.Controls.OfType(Of TextBox)().Where(Function(x) InputText IsNot Nothing)
                box.Text = InputText
            Next
            f.DialogResult = Answer
        Next
    End Sub

    ''' <summary>Signs in as the Connect button does, with the iManage user and password option or OAuth.</summary>
    Public Sub Connect(server As WorkServer, Optional user As String = "jsmith", Optional password As String = "secret1", Optional iManage As Boolean = True)
        Form.txtServerURL.Text = server?.Url
        Form.rbiManage.Checked = iManage
        Form.rbOAuth.Checked = Not iManage
        Form.txtiManageUserID.Text = user
        Form.txtiManagePassword.Text = password
        Form.btnConnect.PerformClick()
        Application.DoEvents()
    End Sub

    Public Function [Call](name As String, ParamArray args As Object()) As Object
        Dim m = GetType(MisaTor.Form1).GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).
            First(Function(x) x.Name = name AndAlso x.GetParameters().Length >= args.Length)
        Dim full = args.Concat(m.GetParameters().Skip(args.Length).Select(Function(p) p.DefaultValue)).ToArray()
        Return m.Invoke(Form, full)
    End Function

    Public Function Field(name As String) As Object
        Return GetType(MisaTor.Form1).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Form)
    End Function

    Public Sub SetField(name As String, value As Object)
        GetType(MisaTor.Form1).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).SetValue(Form, value)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        closer.Stop()
        Pick = Nothing
        Form.Dispose()
        Application.DoEvents()
    End Sub
End Class
