Imports System.Runtime.InteropServices

''' <summary>The Windows shell link COM interface. Members stay in vtable order; the
'''   parameterless ones only hold the slots Shortcut never calls.</summary>
<ComImport(), Guid("000214F9-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IShellLinkW
  Sub GetPath()
  Sub GetIDList()
  Sub SetIDList()
  Sub GetDescription()
  Sub SetDescription(<MarshalAs(UnmanagedType.LPWStr)> name As String)
  Sub GetWorkingDirectory()
  Sub SetWorkingDirectory(<MarshalAs(UnmanagedType.LPWStr)> dir As String)
  Sub GetArguments()
  Sub SetArguments(<MarshalAs(UnmanagedType.LPWStr)> args As String)
  Sub GetHotkey()
  Sub SetHotkey()
  Sub GetShowCmd()
  Sub SetShowCmd()
  Sub GetIconLocation()
  Sub SetIconLocation(<MarshalAs(UnmanagedType.LPWStr)> iconPath As String, index As Integer)
  Sub SetRelativePath()
  Sub Resolve()
  Sub SetPath(<MarshalAs(UnmanagedType.LPWStr)> file As String)
End Interface
