Imports System.Reflection

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Helpers"

    ''' <summary>Delegate for work that Invoke runs on the form's thread.</summary>
    Public Delegate Sub CrossThreadState()

    ''' <summary>IsZIPEncrypted's results that an import can go on with.</summary>
    Private Enum EncryptResult
        NotEncrypted = 0
        EncryptedNoPassword = 2
    End Enum

    ''' <summary>
    ''' Reads a key from a JSON object as the serializer returns it. A missing key, or an object
    ''' that is Nothing, gives Nothing.
    ''' </summary>
    Private Function GetVal(ByVal obj As Object, ByVal key As String) As Object
        Dim dict = TryCast(obj, IDictionary(Of String, Object))
        If dict Is Nothing OrElse Not dict.ContainsKey(key) Then Return Nothing
        Return dict(key)
    End Function

    ''' <summary>
    ''' JSON arrays as arrays, as the serializer gives them on .NET Framework; Mono's gives an
    ''' ArrayList, which has no Length.
    ''' </summary>
    Private Function AsJsonArrays(ByVal json As Object) As Object
        Dim dict = TryCast(json, IDictionary(Of String, Object))
        If dict IsNot Nothing Then
            For Each key In dict.Keys.ToList()
                dict(key) = AsJsonArrays(dict(key))
            Next
        ElseIf TypeOf json Is ArrayList Then
            Return CType(json, ArrayList).Cast(Of Object).Select(Function(x) AsJsonArrays(x)).ToArray()
        End If
        Return json
    End Function

    ''' <summary>Reads one of the program's settings under HKCU, or the default when it is not there.</summary>
    Private Function GetRegSetting(ByVal name As String, ByVal defaultvalue As String) As String
        Using regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY)
            If regKey Is Nothing Then Return defaultvalue
            Return regKey.GetValue(name, defaultvalue).ToString
        End Using
    End Function

    ''' <summary>
    ''' Whether the user can read the workspace. The answer is cached per workspace id until
    ''' Logout clears it.
    ''' </summary>
    Private Function CanReadWorkspace(ByVal workspaceid As String) As Boolean
        Dim access As String = Nothing
        If Not _wsAccessCache.TryGetValue(workspaceid, access) Then
            Dim response = RestCall("/libraries/" & workspaceid.Split("!")(0) & "/workspaces/" & workspaceid, "GET", bolAborted, "", 1, True, "CanReadWorkspace")
            access = If(GetVal(response, "data") Is Nothing, "N", "Y")
            _wsAccessCache(workspaceid) = access
        End If
        Return access = "Y"
    End Function

    ''' <summary>A line of the progress list shows the download's percentage.</summary>
    Private Sub SetProgress(ByVal progresstext As String, ByVal li As ListViewItem)
        li.Text = progresstext
    End Sub

    ''' <summary>Once the progress list holds ProgressMaxRows rows, its oldest ProgressTrimRows go.</summary>
    Private Sub TrimProgressList()
        If lvProgress.Items.Count < ProgressMaxRows Then Exit Sub
        lvProgress.BeginUpdate()
        For i As Integer = 1 To ProgressTrimRows
            lvProgress.Items.RemoveAt(0)
        Next
        lvProgress.EndUpdate()
    End Sub

    ''' <summary>Starts the clock of an import's time remaining, shown from the import progress bar.</summary>
    Private Sub StartProgressTimer()
        startTime = DateTime.MinValue
        tmrProgress.Start()
    End Sub

    Private Sub StopProgressTimer()
        tmrProgress.Stop()
        UpdateUI("", "")
    End Sub

    Private Sub tmrProgress_Tick(sender As Object, e As EventArgs) Handles tmrProgress.Tick
        If pbarImport.Maximum > 0 Then UpdateProgress(CInt(pbarImport.Value / pbarImport.Maximum * 100), pbarImport.Value, pbarImport.Maximum)
    End Sub

    ''' <summary>Long file paths do not apply inside a ZIP file.</summary>
    Private Sub ValidateCheckbox()
        chkUseLongFilePaths.Enabled = Not chkExportToZip.Checked
    End Sub

    ''' <summary>Version importing is offered only for a supervised import.</summary>
    Private Sub SetupCSVContextMenuOptions()
        VersionImportingToolStripMenuItem.Enabled = chkSupervisedImport.Checked
    End Sub

    ''' <summary>Writes each loaded assembly with its version and location to the log.</summary>
    Private Sub LogAssemblies()
        For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
            Try
                WriteLog(bolLog, "Assembly: " & asm.FullName & " " & asm.Location)
            Catch ex As Exception
                WriteLog(bolLog, "Assembly: " & asm.FullName)
            End Try
        Next
    End Sub

    ''' <summary>Quotes a CSV field that holds the delimiter, a quote or a line break, doubling its quotes.</summary>
    Private Function CsvQuoteField(ByVal field As String, ByVal delim As String) As String
        If field Is Nothing Then Return ""
        If field.Contains(delim) OrElse field.Contains("""") OrElse field.Contains(vbCr) OrElse field.Contains(vbLf) Then
            Return """" & field.Replace("""", """""") & """"
        End If
        Return field
    End Function

    ''' <summary>Removes and disposes the items of a menu.</summary>
    Private Sub ClearMenuItems(ByVal items As ToolStripItemCollection)
        For Each item As ToolStripItem In items.Cast(Of ToolStripItem).ToList()
            item.Dispose()
        Next
        items.Clear()
    End Sub

#End Region

End Class
