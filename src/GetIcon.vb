Imports System.IO

''' <summary>
''' The icons the shell associates with a file type or a folder, at the size asked for.
''' </summary>
Public Class GetIcon

    Public Enum IconSize
        SHGFI_LARGEICON = 0
        SHGFI_SMALLICON = 1
    End Enum

    ''' <summary>The icon of a file extension, read from an empty temp file of that type.</summary>
    Public Shared Function GetFileIcon(ByVal extension As String, ByVal size As IconSize) As Bitmap
        If Not extension.StartsWith(".") Then extension = "." & extension
        Dim tempFilePath As String = Path.Combine(Path.GetTempPath(), "temp" & extension)
        If Not File.Exists(tempFilePath) Then File.Create(tempFilePath).Close()
        Return Sized(Icon.ExtractAssociatedIcon(tempFilePath), size)
    End Function

    Public Shared Function GetFolderIcon(ByVal folderpath As String, ByVal large As Boolean) As Bitmap
        Return Sized(If(File.Exists(folderpath), Icon.ExtractAssociatedIcon(folderpath), Nothing), If(large, IconSize.SHGFI_LARGEICON, IconSize.SHGFI_SMALLICON))
    End Function

    Private Shared Function Sized(ByVal ico As Icon, ByVal size As IconSize) As Bitmap
        Dim pixels As Integer = If(size = IconSize.SHGFI_SMALLICON, 16, 32)
        If ico Is Nothing Then ico = SystemIcons.WinLogo
        Using bmp = ico.ToBitmap()
            Return New Bitmap(bmp, pixels, pixels)
        End Using
    End Function

End Class
