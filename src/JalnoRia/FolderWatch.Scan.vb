Imports System.IO

Partial Friend NotInheritable Class FolderWatch
    ''' <summary>
    ''' How long a candidate's size and write time must stay the same before it counts as complete.
    ''' </summary>
    Private Const SettleMs As Integer = 1500
    ''' <summary>
    ''' How long a complete-looking candidate may stay locked by another program before it is given up.
    ''' </summary>
    Private Const GiveUpMs As Integer = 60000
    ''' <summary>
    ''' Watcher events can be lost, so the folder is listed at least this often anyway.
    ''' </summary>
    Private Const RescanMs As Integer = 10000

    Private Sub Scan(sender As Object, e As EventArgs)
        Dim now = DateTime.UtcNow
        ' The flag is cleared before listing, so an event raised during the listing marks the
        ' next tick dirty again.
        Dim wasDirty = Threading.Interlocked.Exchange(dirty, 0) = 1
        If Not wasDirty AndAlso waiting.Count = 0 AndAlso (now - lastScan).TotalMilliseconds < RescanMs Then Return
        lastScan = now

        Dim files As List(Of FileInfo)
        Try
            files = ListFiles()
        Catch ex As Exception
            ' The folder itself is gone or unreadable: watching ends here.
            timer.Stop()
            RaiseEvent Lost(New Msg("watch_lost", Folder))
            Return
        End Try

        Dim present As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each f In files
            present.Add(f.FullName)
            Try
                Dim key = KeyOf(f)
                Dim known As String = Nothing
                If settled.TryGetValue(f.FullName, known) AndAlso known = key Then Continue For

                ' A new or changed key (re)starts the wait.
                Dim c As Candidate = Nothing
                If Not waiting.TryGetValue(f.FullName, c) OrElse c.Key <> key Then
                    waiting(f.FullName) = New Candidate With {.Key = key, .FirstSeen = now}
                    Continue For
                End If
                If (now - c.FirstSeen).TotalMilliseconds < SettleMs Then Continue For

                If CanOpenAlone(f.FullName) Then
                    waiting.Remove(f.FullName)
                    settled(f.FullName) = key
                    If Not HasFreshOutput(f) Then RaiseEvent Ready(f.FullName)
                ElseIf (now - c.FirstSeen).TotalMilliseconds >= GiveUpMs Then
                    ' Settled with its key, so it comes back only once it changes again.
                    waiting.Remove(f.FullName)
                    settled(f.FullName) = key
                    RaiseEvent GaveUp(f.FullName)
                End If
            Catch ex As Exception
                ' The file vanished or could not be read this time; the next scan looks again.
            End Try
        Next

        ' Files that are gone leave both dictionaries, so a file of the same name later is new.
        For Each gone In settled.Keys.Where(Function(k) Not present.Contains(k)).ToList()
            settled.Remove(gone)
        Next
        For Each gone In waiting.Keys.Where(Function(k) Not present.Contains(k)).ToList()
            waiting.Remove(gone)
        Next
    End Sub
End Class
