Imports System.IO

''' <summary>
''' The names the cleaner gives its files: outputs, temp files and backups. All of them sit beside
''' the source (or in its Clean subfolder), and none of them may look like new input to the watcher.
''' </summary>
Friend Module Names
    Private Const Prefix As String = "Clean_"
    Private Const Subfolder As String = "Clean"
    Private Const TempStart As String = "~"
    Private Const TempEnd As String = ".tmp"
    Private Const BackupEnd As String = ".bak"

    ''' <summary>
    ''' A fresh name beside the source, so the final move stays on the same volume. The random part
    ''' keeps FileMode.CreateNew from meeting a leftover of an earlier run.
    ''' </summary>
    Public Function Temp(source As String) As String
        ' "D:\a\box.3mf" gives "D:\a\~box.3f9a61c2.tmp".
        Return Path.Combine(Path.GetDirectoryName(source),
                            TempStart & Path.GetFileNameWithoutExtension(source) & "." &
                            Guid.NewGuid().ToString("N").Substring(0, 8) & TempEnd)
    End Function

    ''' <summary>
    ''' The output name for Prefix and Subfolder. Index 1 is the plain name; a taken name moves on to
    ''' "Clean_box (2).3mf" and so on, up to 99.
    ''' </summary>
    Public Function Output(source As String, mode As SaveMode, index As Integer) As String
        Dim dir = Path.GetDirectoryName(source)
        Dim name = Path.GetFileNameWithoutExtension(source)
        If index > 1 Then name &= " (" & index.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
        name &= Path.GetExtension(source)
        If mode = SaveMode.Subfolder Then Return Path.Combine(dir, Subfolder, name)
        Return Path.Combine(dir, Prefix & name)
    End Function

    ''' <summary>
    ''' Where Replace keeps the original when there is no recycle bin: "box.3mf.bak", then
    ''' "box.3mf.2.bak" and so on. The extension keeps it from counting as a project file.
    ''' </summary>
    Public Function Backup(source As String, index As Integer) As String
        If index = 1 Then Return source & BackupEnd
        Return source & "." & index.ToString(Globalization.CultureInfo.InvariantCulture) & BackupEnd
    End Function

    Public Function Is3mf(name As String) As Boolean
        Return String.Equals(Path.GetExtension(name), ".3mf", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Whether the file is one the cleaner wrote: a prefixed output, a temp file or a backup.
    ''' Outputs in the Clean subfolder are never listed, as the watcher does not look below its
    ''' folder.
    ''' </summary>
    Public Function IsOwnOutput(fullPath As String) As Boolean
        Dim name = Path.GetFileName(fullPath)
        Return name.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase) OrElse
            (name.StartsWith(TempStart, StringComparison.Ordinal) AndAlso name.EndsWith(TempEnd, StringComparison.OrdinalIgnoreCase)) OrElse
            name.EndsWith(BackupEnd, StringComparison.OrdinalIgnoreCase)
    End Function
End Module
