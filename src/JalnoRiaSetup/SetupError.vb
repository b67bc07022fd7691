''' <summary>An expected, user-facing failure during installation or removal. The
'''   <see cref="Msg.Key"/> is looked up in the language files.</summary>
Friend NotInheritable Class SetupError
  Inherits Exception

  Public ReadOnly Info As Msg

  Public Sub New(key As String, ParamArray args As Object())
    ' The key also becomes the exception message, so it is readable without the language files.
    MyBase.New(key)
    Info = New Msg(key, args)
  End Sub
End Class
