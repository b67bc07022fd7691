Imports System.IO

Module Paths
    ''' <summary>
    ''' Every other path in this module is built from this folder, so changing it moves settings,
    ''' history and logs together.
    ''' </summary>
    Public ReadOnly AppDir As String =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".JALNORIA")

    Public ReadOnly NeedDir As String = Path.Combine(AppDir, "need")
    Public ReadOnly Logs As String = Path.Combine(AppDir, "Logs")
    Public ReadOnly HistoryFile As String = Path.Combine(AppDir, "History.ini")
    Public ReadOnly SettingsFile As String = Path.Combine(AppDir, "Settings.ini")
    Public ReadOnly LogFile As String = Path.Combine(Logs, "errlog.txt")
End Module
