' Stand-in of Microsoft.Office.Interop.Outlook: only the types that MisaTor's fields declare. No
' Outlook runs here; nothing creates these.
Namespace Microsoft.Office.Interop.Outlook

    Public Interface Application
    End Interface

    Public Interface [NameSpace]
    End Interface

    Public Interface Folders
    End Interface

End Namespace
