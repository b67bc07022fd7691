''' <summary>
''' Holds fixed product identity strings and the command-line switches for tray start and uninstall.
''' </summary>
Friend Module Product
    Public Const Name As String = "NORRETRA 3MF CLEANER"
    Public Const Version As String = "1.2"
    Public Const Publisher As String = "NORRETRA"
    Public Const ExeName As String = "NORRETRA 3MF CLEANER.exe"
    Public Const TrayArg As String = "--tray"
    Public Const UninstallArg As String = "/uninstall"
End Module
