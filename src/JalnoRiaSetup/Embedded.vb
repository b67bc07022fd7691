Imports System.Windows
Imports System.Windows.Markup

''' <summary>Access to the payload embedded in the setup assembly, and to its own
'''   XAML views.</summary>
Friend Module Embedded
  ''' <summary>Opens an embedded resource by its manifest resource name.</summary>
  Public Function Open(name As String) As IO.Stream
    Dim stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(name)
    ' GetManifestResourceStream returns Nothing for an unknown name; this turns it into an error
    ' naming the resource.
    If stream Is Nothing Then Throw New IO.FileNotFoundException(name)
    Return stream
  End Function

  Public Function ReadAll(name As String) As Byte()
    Using stream = Open(name)
      Using memory As New IO.MemoryStream()
        ' Copied into memory because the resource stream is disposed on return.
        stream.CopyTo(memory)
        Return memory.ToArray()
      End Using
    End Using
  End Function

  ''' <summary>Parses embedded XAML into a live object; named elements are then
  '''   found with FindName.</summary>
  Public Function LoadXaml(name As String) As Object
    Using stream = Open(name)
      ' The stream is disposed right after Load, which reads it fully.
      Return XamlReader.Load(stream)
    End Using
  End Function
End Module
