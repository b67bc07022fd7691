''' <summary>
''' An expected, user-facing failure while cleaning a file. Info holds the language key and its
''' arguments; Conversion turns it into the outcome's message.
''' </summary>
Friend NotInheritable Class ConvertError
    Inherits Exception

    Public ReadOnly Info As Msg

    Public Sub New(key As String, ParamArray args As Object())
        ' The key doubles as the exception message, so it reads without the language table.
        MyBase.New(key)
        Info = New Msg(key, args)
    End Sub
End Class
