''' <summary>A localizable message: a language key plus optional arguments.</summary>
Friend NotInheritable Class Msg
  ''' <summary>
  ''' Key is the language key and is never translated itself.
  ''' </summary>
  Public ReadOnly Key As String
  Public ReadOnly Args As Object()

  Public Sub New(key As String, ParamArray args As Object())
    Me.Key = key
    ' ParamArray yields an empty array, not Nothing, when no arguments are given.
    Me.Args = args
  End Sub
End Class
