' Watches a single folder, without subfolders, for .3mf files and raises Ready, GaveUp or Lost
' from its scanning code. A named mutex built from the folder's path allows only one watcher per
' folder within the session. FileSystemWatcher callbacks run on pool threads and only set the
' dirty flag. A DispatcherTimer calls Scan on the dispatcher thread once a second. The settled map
' records a size-and-time key for each file already accounted for, so a file that is rewritten can
' be told apart from one left untouched.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Threading

Partial Friend NotInheritable Class FolderWatch
    Implements IDisposable

    ''' <summary>
    ''' A file that has been noticed but not yet handed on, with its key and the time it was first
    ''' seen.
    ''' </summary>
    Private NotInheritable Class Candidate
        Public Key As String
        Public FirstSeen As DateTime
    End Class

    Public ReadOnly Folder As String
    Private ReadOnly mode As Func(Of SaveMode)
    Private ReadOnly folderLock As Threading.Mutex
    Private ReadOnly watcher As FileSystemWatcher
    Private ReadOnly timer As DispatcherTimer
    ''' <summary>
    ''' Starts at 1 so the first tick scans even if no event has arrived; it is written with
    ''' Interlocked because watcher threads set it.
    ''' </summary>
    Private dirty As Integer = 1
    Private lastScan As DateTime = DateTime.MinValue
    Private ReadOnly waiting As New Dictionary(Of String, Candidate)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Maps each full path to its KeyOf value. Like waiting, it ignores case to match Windows path
    ''' behaviour.
    ''' </summary>
    Private ReadOnly settled As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Event Ready(path As String)
    Public Event GaveUp(path As String)
    Public Event Lost(reason As Msg)

    Public Shared Function Start(folder As String, mode As Func(Of SaveMode), ByRef problem As Msg) As FolderWatch
        If Not Directory.Exists(folder) Then
            problem = New Msg("watch_missing", folder)
            Return Nothing
        End If
        Dim created As Boolean
        ' The mutex is requested as initially owned. If created comes back False, another holder
        ' already has the name and the watch is refused.
        Dim mtx = New Threading.Mutex(True, LockName(folder), created)
        If Not created Then
            mtx.Dispose()
            problem = New Msg("watch_taken")
            Return Nothing
        End If
        Try
            Return New FolderWatch(folder, mode, mtx)
        Catch ex As Exception
            ' The mutex is released here because a failed constructor leaves no instance whose
            ' Dispose could release it.
            mtx.ReleaseMutex()
            mtx.Dispose()
            problem = New Msg("watch_failed", ex.Message)
            Return Nothing
        End Try
    End Function

    Private Shared Function LockName(folder As String) As String
        ' The path is made full, stripped of a trailing separator and upper-cased, so "C:\Prints\"
        ' and "c:\prints" map to the same lock. Hashing gives a 64-character hex name free of
        ' backslashes.
        Dim canonical = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar).ToUpperInvariant()
        Using sha = SHA256.Create()
            Dim digest = sha.ComputeHash(Encoding.UTF8.GetBytes(canonical))
            Return "Local\JALNORIA_" & BitConverter.ToString(digest).Replace("-", "")
        End Using
    End Function

    Private Sub New(folder As String, mode As Func(Of SaveMode), folderLock As Threading.Mutex)
        Me.Folder = folder
        Me.mode = mode
        Me.folderLock = folderLock
        ' Files already present at start are recorded as settled so that starting the watch does
        ' not queue them; a file that vanishes mid-read is skipped.
        For Each f In ListFiles()
            Try
                settled(f.FullName) = KeyOf(f)
            Catch ex As Exception
            End Try
        Next
        watcher = New FileSystemWatcher(folder) With {
            .IncludeSubdirectories = False,
            .NotifyFilter = NotifyFilters.FileName Or NotifyFilters.Size Or NotifyFilters.LastWrite
        }
        AddHandler watcher.Created, AddressOf MarkDirty
        AddHandler watcher.Changed, AddressOf MarkDirty
        AddHandler watcher.Renamed, AddressOf MarkDirty
        ' A watcher error, such as an overflowed event buffer, only marks the folder dirty, so the
        ' next tick rescans and catches any events that were dropped.
        AddHandler watcher.Error, Sub(s, e) Threading.Interlocked.Exchange(dirty, 1)
        watcher.EnableRaisingEvents = True
        ' Background priority lets the scans yield to input and rendering on the UI thread.
        timer = New DispatcherTimer(DispatcherPriority.Background) With {
            .Interval = TimeSpan.FromMilliseconds(1000)
        }
        AddHandler timer.Tick, AddressOf Scan
        timer.Start()
    End Sub

    Private Sub MarkDirty(sender As Object, e As FileSystemEventArgs)
        Threading.Interlocked.Exchange(dirty, 1)
    End Sub

    Public Sub Settle(path As String)
        Try
            Dim f = New FileInfo(path)
            ' Accepts only files directly inside this folder, comparing DirectoryName with Folder
            ' as strings while ignoring case.
            If f.Exists AndAlso String.Equals(f.DirectoryName, Folder, StringComparison.OrdinalIgnoreCase) Then
                settled(f.FullName) = KeyOf(f)
                waiting.Remove(f.FullName)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Forgets every file, so on the next tick even files that were present at start are treated as
    ''' unseen.
    ''' </summary>
    Public Sub RescanAll()
        settled.Clear()
        waiting.Clear()
        Threading.Interlocked.Exchange(dirty, 1)
    End Sub

    Private Function ListFiles() As List(Of FileInfo)
        Dim dir = New DirectoryInfo(Folder)
        ' The *.3mf pattern is only a prefilter; every match is checked again with Names.Is3mf,
        ' and files for which Names.IsOwnOutput is true are dropped.
        Return dir.EnumerateFiles("*.3mf", SearchOption.TopDirectoryOnly) _
            .Where(Function(f) Names.Is3mf(f.Name) AndAlso Not Names.IsOwnOutput(f.FullName)) _
            .ToList()
    End Function

    Private Shared Function KeyOf(f As FileInfo) As String
        f.Refresh()
        ' For example, a 2048-byte file gives "2048|" followed by its UTC write-time ticks; any
        ' change in size or write time changes the key.
        Return f.Length.ToString(Globalization.CultureInfo.InvariantCulture) & "|" &
               f.LastWriteTimeUtc.Ticks.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function HasFreshOutput(f As FileInfo) As Boolean
        Dim m = mode()
        ' In Replace mode no file ever counts as having fresh output.
        If m = SaveMode.Replace Then Return False
        ' Checks outputs numbered 1 to 99 in order and stops at the first missing number. For
        ' example, if outputs 1 and 2 exist and 2 is at least as new as the source, the result is
        ' True at n = 2.
        For n = 1 To 99
            Dim o = New FileInfo(Names.Output(f.FullName, m, n))
            If Not o.Exists Then Return False
            If o.LastWriteTimeUtc >= f.LastWriteTimeUtc Then Return True
        Next
        Return False
    End Function

    Private Shared Function CanOpenAlone(path As String) As Boolean
        Try
            ' Opening with FileShare.None fails with an IOException while another process still
            ' has the file open. Access denied means a permission problem rather than a sharing
            ' conflict, so that case counts as openable.
            Using New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.None)
                Return True
            End Using
        Catch ex As UnauthorizedAccessException
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer and watcher are stopped before the mutex is released, so no scan runs after
        ' another instance could take the folder.
        timer.Stop()
        watcher.EnableRaisingEvents = False
        watcher.Dispose()
        Try
            ' ReleaseMutex throws ApplicationException when called from a thread that does not own
            ' the mutex; that case is ignored so the handle is still disposed.
            folderLock.ReleaseMutex()
        Catch ex As ApplicationException
        End Try
        folderLock.Dispose()
    End Sub
End Class
