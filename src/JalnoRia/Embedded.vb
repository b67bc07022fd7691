Imports System.IO
Imports System.Windows.Markup

''' <summary>
''' Each member finds resources by manifest name in the executing assembly through Open, so a
''' missing name always raises FileNotFoundException.
''' </summary>
Friend Module Embedded

    Public Function Open(name As String) As Stream
        Dim stream As Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(name)
        ' A missing resource throws instead of returning Nothing.
        If stream Is Nothing Then Throw New FileNotFoundException(name)
        ' The caller owns the returned stream and must dispose it, as ReadAll and LoadXaml do with
        ' Using.
        Return stream
    End Function

    Public Function ReadAll(name As String) As Byte()
        ' Copies the whole resource into memory.
        Using stream As Stream = Open(name), buffer As New MemoryStream()
            stream.CopyTo(buffer)
            Return buffer.ToArray()
        End Using
    End Function

    Public Function LoadXaml(name As String) As Object
        Using stream As Stream = Open(name)
            ' Load builds the whole object before the stream is disposed; callers cast the result,
            ' as Theme does to ResourceDictionary.
            Return XamlReader.Load(stream)
        End Using
    End Function

End Module
