' Builds a .lnk by creating the shell link COM object from its CLSID and setting its target,
' arguments, description, and icon index 0. The working directory is the target's folder. The
' missing link folder is created, the link is saved through IPersistFile, and it is released in
' Finally.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

''' <summary>Writes .lnk shortcut files through the IShellLink COM API, so nothing
'''   here needs Windows Script Host.</summary>
Friend Module Shortcut
  Private ReadOnly ShellLinkClass As New Guid("00021401-0000-0000-C000-000000000046")

  Public Sub Create(linkPath As String, target As String, arguments As String)
    Dim link = DirectCast(Activator.CreateInstance(Type.GetTypeFromCLSID(ShellLinkClass)), IShellLinkW)
    Try
      link.SetPath(target)
      link.SetArguments(arguments)
      link.SetWorkingDirectory(IO.Path.GetDirectoryName(target))
      link.SetIconLocation(target, 0)
      link.SetDescription(Product.Name)
      IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(linkPath))
      DirectCast(link, IPersistFile).Save(linkPath, True)
    Finally
      ' Releases the COM object even when a setter or Save throws.
      Marshal.FinalReleaseComObject(link)
    End Try
  End Sub
End Module
