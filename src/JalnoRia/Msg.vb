''' <summary>
''' Holds a string-table key and its format arguments, ready for Lang.Render.
''' </summary>
Friend Class Msg

    Public ReadOnly Key As String
    Public ReadOnly Args As Object()

    Public Sub New(key As String, ParamArray args As Object())
        Me.Key = key
        Me.Args = args
    End Sub

End Class
