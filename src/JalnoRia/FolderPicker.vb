' Shows the shell's folder selection dialog through COM and returns the chosen file-system path,
' or Nothing when the user cancels. Pick keeps the dialog's existing options and adds the
' folder-picking flags, then sets the title and OK label. If the initial folder exists, the dialog
' opens there. It shows the dialog modally, owned by the given WPF window, and turns the resulting
' shell item into a path string. The dialog object is released in every case.
Imports System.Runtime.InteropServices
Imports System.Windows

Module FolderPicker
    Private ReadOnly DialogClass As Guid =
        New Guid("dc1c5a9c-e88a-4dde-a5a1-60f82a20aef7") 'CLSID_FileOpenDialog

    Private Const FOS_PICKFOLDERS As UInteger = &H20
    Private Const FOS_FORCEFILESYSTEM As UInteger = &H40
    Private Const FOS_PATHMUSTEXIST As UInteger = &H800
    Private Const SIGDN_FILESYSPATH As UInteger = &H80058000UI

    <ComImport(), Guid("d57c7288-d4ad-4768-be02-9d969532d960"),
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IFileOpenDialog
        ''' <summary>
        ''' PreserveSig makes a failing HRESULT, including the one returned on cancel, come back as
        ''' a number instead of being thrown as an exception.
        ''' </summary>
        <PreserveSig()> Function Show(parent As IntPtr) As Integer
        Sub SetFileTypes()
        Sub SetFileTypeIndex()
        Sub GetFileTypeIndex()
        Sub Advise()
        Sub Unadvise()
        Sub SetOptions(fos As UInteger)
        Sub GetOptions(ByRef fos As UInteger)
        Sub SetDefaultFolder(item As IShellItem)
        Sub SetFolder(item As IShellItem)
        Sub GetFolder()
        Sub GetCurrentSelection()
        Sub SetFileName()
        Sub GetFileName()
        Sub SetTitle(<MarshalAs(UnmanagedType.LPWStr)> title As String)
        Sub SetOkButtonLabel(<MarshalAs(UnmanagedType.LPWStr)> text As String)
        Sub SetFileNameLabel()
        Sub GetResult(ByRef item As IShellItem)
        Sub AddPlace()
        Sub SetDefaultExtension()
        Sub Close()
        Sub SetClientGuid()
        Sub ClearClientData()
        Sub SetFilter()
        Sub GetResults()
        Sub GetSelectedItems()
    End Interface

    <ComImport(), Guid("43826d1e-e718-42ee-bc55-a1e261c37bfe"),
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IShellItem
        Sub BindToHandler()
        Sub GetParent()
        ''' <summary>
        ''' The shell allocates the returned string with the COM task allocator, so the caller must
        ''' free it, as Pick does with FreeCoTaskMem.
        ''' </summary>
        Sub GetDisplayName(sigdn As UInteger, ByRef name As IntPtr)
        Sub GetAttributes()
        Sub Compare()
    End Interface

    ''' <summary>
    ''' Returns an HRESULT in which zero means success and the item has been filled in.
    ''' </summary>
    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Private Function SHCreateItemFromParsingName(path As String, bindContext As IntPtr,
                                                 ByRef riid As Guid,
                                                 <MarshalAs(UnmanagedType.Interface)> ByRef item As IShellItem) As Integer
    End Function

    Public Function Pick(owner As Window, title As String, okLabel As String, initial As String) As String
        Dim dlg = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(DialogClass)), IFileOpenDialog)
        Try
            Dim options As UInteger
            dlg.GetOptions(options)
            ' The flags are OR-ed onto the current options so the dialog's own defaults are kept.
            dlg.SetOptions(options Or FOS_PICKFOLDERS Or FOS_FORCEFILESYSTEM Or FOS_PATHMUSTEXIST)
            dlg.SetTitle(title)
            dlg.SetOkButtonLabel(okLabel)

            ' If initial is Nothing, empty or not an existing folder, Directory.Exists returns
            ' False and the dialog opens at its own default location.
            If IO.Directory.Exists(initial) Then
                Dim iid = GetType(IShellItem).GUID
                Dim folderItem As IShellItem = Nothing
                ' If the shell item cannot be created, the starting folder is silently left unset.
                If SHCreateItemFromParsingName(initial, IntPtr.Zero, iid, folderItem) = 0 Then
                    dlg.SetFolder(folderItem)
                End If
            End If

            Dim owningHandle = New Interop.WindowInteropHelper(owner).Handle
            ' Any nonzero result, whether from cancel or from an error, is treated as no
            ' selection.
            If dlg.Show(owningHandle) <> 0 Then Return Nothing 'cancel

            Dim result As IShellItem = Nothing
            dlg.GetResult(result)
            Dim namePtr As IntPtr
            result.GetDisplayName(SIGDN_FILESYSPATH, namePtr)
            Try
                Return Marshal.PtrToStringUni(namePtr)
            Finally
                Marshal.FreeCoTaskMem(namePtr)
            End Try
        Finally
            Marshal.ReleaseComObject(dlg)
        End Try
    End Function
End Module
