Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents btnAddPSTToBatchImport As Button
End Class
