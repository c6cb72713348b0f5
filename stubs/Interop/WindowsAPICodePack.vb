' Stand-in of Microsoft.WindowsAPICodePack's common file dialog, which no package registry serves for
' this build. CommonOpenFileDialog shows the Windows Forms folder or file dialog and returns its choice.
Imports System.Windows.Forms

Namespace Microsoft.WindowsAPICodePack.Dialogs

    Public Enum CommonFileDialogResult
        None = 0
        Ok = 1
        Cancel = 2
    End Enum

    Public Class CommonOpenFileDialog
        Implements IDisposable

        Public Property Title As String = ""
        Public Property IsFolderPicker As Boolean
        Public Property Multiselect As Boolean
        Public Property RestoreDirectory As Boolean
        Public ReadOnly Property FileNames As New List(Of String)

        Public ReadOnly Property FileName As String
            Get
                Return If(FileNames.Count > 0, FileNames(0), "")
            End Get
        End Property

        Public Function ShowDialog() As CommonFileDialogResult
            FileNames.Clear()
            If IsFolderPicker Then
                ' Multiselect is ignored for folders here, since FolderBrowserDialog returns one
                ' path; the Code Pack's folder picker can return several.
                Using fbd As New FolderBrowserDialog With {.Description = Title}
                    If fbd.ShowDialog() <> DialogResult.OK Then Return CommonFileDialogResult.Cancel
                    FileNames.Add(fbd.SelectedPath)
                End Using
            Else
                Using ofd As New OpenFileDialog With {.Title = Title, .Multiselect = Multiselect, .RestoreDirectory = RestoreDirectory}
                    If ofd.ShowDialog() <> DialogResult.OK Then Return CommonFileDialogResult.Cancel
                    FileNames.AddRange(ofd.FileNames)
                End Using
            End If
            Return CommonFileDialogResult.Ok
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
