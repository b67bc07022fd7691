''' <summary>Metadata of the product, written into the uninstall registry entry and
'''   used for shortcuts and launch arguments.</summary>
Friend Module Product
  ''' <summary>
  ''' Installation repeats this text as a literal for the folder and registry key; change both
  ''' together.
  ''' </summary>
  Public Const Name As String = "NORRETRA 3MF CLEANER"
  Public Const Version As String = "1.2"
  Public Const Publisher As String = "NORRETRA"
  ''' <summary>
  ''' Gives "NORRETRA 3MF CLEANER.exe".
  ''' </summary>
  Public Const ExeName As String = Name & ".exe"
  ''' <summary>Launch argument for silent start straight into the tray.</summary>
  Public Const TrayArg As String = "--tray"
  ''' <summary>Mode argument of the uninstaller, also used by the Apps list entry.</summary>
  Public Const UninstallArg As String = "/uninstall"
End Module
