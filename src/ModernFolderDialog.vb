' Shows the shell's COM file-open dialog in folder-picking mode and returns the chosen file-system
' path, or Nothing when the user cancels. Show creates the dialog object, sets its title, options
' and optional starting folder, and runs it modally on the owner. It then takes the IShellItem
' result and asks it for its path. The private COM interfaces must list their methods in native
' vtable order for these calls to reach the right slots.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

<DesignerCategory("Code")>
Partial Public NotInheritable Class ModernFolderDialog

    ''' <summary>
    ''' Show combines all four flags: pick folders, only file-system items, an existing path, and no
    ''' recent-items entry.
    ''' </summary>
    <Flags>
    Private Enum FOS As UInteger
        PICKFOLDERS = &H20
        FORCEFILESYSTEM = &H40
        PATHMUSTEXIST = &H800
        DONTADDTORECENT = &H2000000
    End Enum

    Private Enum SIGDN As UInteger
        ''' <summary>
        ''' Asks GetDisplayName for a full file-system path rather than a display name.
        ''' </summary>
        FILESYSPATH = &H80058000UI
    End Enum

    Private Const S_OK As Integer = &H0
    ''' <summary>
    ''' This HRESULT is checked before ThrowExceptionForHR, so a cancelled dialog returns Nothing
    ''' instead of throwing.
    ''' </summary>
    Private Const CancelledHResult As Integer = -2147023673

    ''' <summary>
    ''' The private constructor means Show is called on the type and no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The owner must not be Nothing, because its Handle is read to parent the modal dialog.
    ''' </summary>
    Public Shared Function Show(owner As IWin32Window, title As String, initialFolder As String) As String
        Dim dialog = DirectCast(New FileOpenDialog(), IFileOpenDialog)

        Try
            dialog.SetTitle(title)
            dialog.SetOptions(FOS.PICKFOLDERS Or FOS.FORCEFILESYSTEM Or FOS.PATHMUSTEXIST Or FOS.DONTADDTORECENT)

            ' A blank or missing starting folder is skipped silently, and the dialog opens at a
            ' folder of its own choosing.
            If Not String.IsNullOrWhiteSpace(initialFolder) AndAlso IO.Directory.Exists(initialFolder) Then
                Dim initialItem As IShellItem = Nothing
                ' GetType(IShellItem).GUID reads the interface's Guid attribute. If the HRESULT is
                ' not S_OK, SetFolder is skipped rather than failing.
                If SHCreateItemFromParsingName(initialFolder, IntPtr.Zero, GetType(IShellItem).GUID, initialItem) = S_OK Then
                    dialog.SetFolder(initialItem)
                End If
            End If

            ' Show is declared PreserveSig, so its HRESULT comes back as an Integer instead of
            ' raising an exception.
            Dim result = dialog.Show(owner.Handle)
            If result = CancelledHResult Then
                Return Nothing
            End If

            ' Any result other than S_OK and cancel becomes a managed exception here.
            Marshal.ThrowExceptionForHR(result)

            Dim item As IShellItem = Nothing
            dialog.GetResult(item)

            Dim pathPtr As IntPtr = IntPtr.Zero
            ' GetDisplayName allocates the string with the COM task allocator. The inner Finally
            ' frees it even if the conversion throws.
            item.GetDisplayName(SIGDN.FILESYSPATH, pathPtr)
            Try
                Return Marshal.PtrToStringUni(pathPtr)
            Finally
                Marshal.FreeCoTaskMem(pathPtr)
            End Try
        Finally
            ' Releases the dialog's runtime wrapper on every path, including cancel and
            ' exceptions, so the COM object does not wait for garbage collection.
            Marshal.FinalReleaseComObject(dialog)
        End Try
    End Function

    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SHCreateItemFromParsingName(
        path As String,
        bindContext As IntPtr,
        <MarshalAs(UnmanagedType.LPStruct)> interfaceId As Guid,
        <Out, MarshalAs(UnmanagedType.Interface)> ByRef shellItem As IShellItem) As Integer
    End Function

    ''' <summary>
    ''' The IUnknown methods are implicit, and the methods after them must follow the native vtable
    ''' order exactly, which is why Show comes first. Reordering or removing an entry shifts every
    ''' later slot and calls the wrong native method.
    ''' </summary>
    <ComImport>
    <Guid("42F85136-DB7E-439C-85F1-E4075D135FC8")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IFileOpenDialog
        ''' <summary>
        ''' Returns the raw HRESULT so that Show can tell a cancel apart from a failure.
        ''' </summary>
        <PreserveSig>
        Function Show(owner As IntPtr) As Integer
        Sub SetFileTypes(count As UInteger, filters As IntPtr)
        Sub SetFileTypeIndex(index As UInteger)
        Sub GetFileTypeIndex(ByRef index As UInteger)
        Sub Advise(events As IntPtr, ByRef cookie As UInteger)
        Sub Unadvise(cookie As UInteger)
        Sub SetOptions(options As FOS)
        Sub GetOptions(ByRef options As FOS)
        Sub SetDefaultFolder(folder As IShellItem)
        Sub SetFolder(folder As IShellItem)
        Sub GetFolder(ByRef folder As IShellItem)
        Sub GetCurrentSelection(ByRef item As IShellItem)
        Sub SetFileName(name As String)
        Sub GetFileName(<MarshalAs(UnmanagedType.LPWStr)> ByRef name As String)
        Sub SetTitle(title As String)
        Sub SetOkButtonLabel(text As String)
        Sub SetFileNameLabel(label As String)
        Sub GetResult(ByRef item As IShellItem)
        Sub AddPlace(item As IShellItem, alignment As Integer)
        Sub SetDefaultExtension([extension] As String)
        Sub Close(result As Integer)
        Sub SetClientGuid(ByRef guid As Guid)
        Sub ClearClientData()
        Sub SetFilter(filter As IntPtr)
        Sub GetResults(results As IntPtr)
        Sub GetSelectedItems(items As IntPtr)
    End Interface

    ''' <summary>
    ''' Only GetDisplayName is called, but every earlier method must stay declared in vtable order
    ''' so that GetDisplayName lands on the third slot.
    ''' </summary>
    <ComImport>
    <Guid("43826D1E-E718-42EE-BC55-A1E261C37BFE")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IShellItem
        Sub BindToHandler(bindContext As IntPtr, ByRef handlerId As Guid, ByRef interfaceId As Guid, ByRef result As IntPtr)
        Sub GetParent(ByRef parent As IShellItem)
        Sub GetDisplayName(displayNameType As SIGDN, ByRef name As IntPtr)
        Sub GetAttributes(attributes As UInteger, ByRef result As UInteger)
        Sub Compare(other As IShellItem, hint As UInteger, ByRef order As Integer)
    End Interface

End Class
