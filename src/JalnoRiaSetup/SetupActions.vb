Imports System.Windows

Partial Friend NotInheritable Class SetupShell
  ''' <summary>Runs one install or uninstall action. A failure is shown in the window,
  '''   which stays usable for another try.</summary>
  Private Function Attempt(action As Action) As Boolean
    Try
      action()
      Return True
    Catch ex As Exception
      ShowProblem(SetupProgram.Describe(ex))
    End Try
    Return False
  End Function
End Class

Partial Friend Module SetupProgram
  ''' <summary>Uninstall without the setup window: from the Apps list, or as the temp
  '''   copy that RelaunchFromTemp started with the id of the process it replaces.</summary>
  Public Sub UninstallFromApps(args As String())
    Dim parentId As Integer
    If args.Length > 1 AndAlso Integer.TryParse(args(1), parentId) Then
      ' The installed uninstall.exe can only be deleted once that process has ended.
      Try
        Using parent = Process.GetProcessById(parentId)
          parent.WaitForExit(30000)
        End Using
      Catch ex As ArgumentException
        'already ended
      End Try
    Else
      If Not ConfirmUninstall(Nothing) Then Return
      If Installation.RunningFromInstallFolder() Then
        Installation.RelaunchFromTemp()
        Return
      End If
    End If

    Dim text As String
    Dim icon = MessageBoxImage.Information
    Try
      Installation.Uninstall()
      text = Lang.T("setup_uninstalled")
    Catch ex As Exception
      text = Describe(ex)
      icon = MessageBoxImage.Warning
    End Try
    MessageBox.Show(text, Product.Name, MessageBoxButton.OK, icon)
    Installation.DeleteSelfLater()
  End Sub

  ''' <summary>The text for a failed install or uninstall: a SetupError's own message;
  '''   file, registry and shell link failures carry the system's message.</summary>
  Public Function Describe(ex As Exception) As String
    Dim known = TryCast(ex, SetupError)
    Return If(known IsNot Nothing, Lang.Render(known.Info), Lang.T("setup_failed", ex.Message))
  End Function
End Module
