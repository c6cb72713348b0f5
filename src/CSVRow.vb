''' <summary>
''' Holds three public strings per row, imanagefield, value and defaultvalue, with no logic.
''' </summary>
Public Class CSVRow
    Public imanagefield As String
    Public value As String
    Public defaultvalue As String
End Class
