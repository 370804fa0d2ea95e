Imports System.Runtime.InteropServices

Partial Public NotInheritable Class ModernFolderDialog

    ''' <summary>
    ''' The shell's FileOpenDialog coclass, which Show creates and casts to IFileOpenDialog.
    ''' </summary>
    <ComImport>
    <Guid("DC1C5A9C-E88A-4DDE-A5A1-60F82A20AEF7")>
    Private Class FileOpenDialog
    End Class

End Class
