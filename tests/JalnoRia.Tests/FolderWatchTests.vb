Imports JalnoRia

''' <summary>FolderWatch driven by its own dispatcher timer on a temporary folder.</summary>
Public Class FolderWatchTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own empty folder.
    ''' </summary>
    Private ReadOnly dir As String = NewFolder()
    ''' <summary>
    ''' File names, without folders, in the order Ready was raised.
    ''' </summary>
    Private ReadOnly ready As New List(Of String)()
    Private watch As FolderWatch

    Public Sub Dispose() Implements IDisposable.Dispose
        If watch IsNot Nothing Then watch.Dispose()
        ' RemovedFolderIsLost deletes the folder itself, hence the existence check.
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
    End Sub

    Private Function StartWatch() As FolderWatch
        ' problem is an Object, so the tests read problem.Key by late binding.
        Dim problem = Nothing
        watch = FolderWatch.Start(dir, Function() SaveMode.Prefix, problem)
        Assert.NotNull(watch)
        AddHandler watch.Ready, Sub(p) ready.Add(Path.GetFileName(p))
        Return watch
    End Function

    Private Function Put(name As String) As String
        Dim p = Path.Combine(dir, name)
        ' The file's content is just its own name; only the name, the write time and the watch's
        ' state decide readiness here.
        File.WriteAllText(p, name)
        Return p
    End Function

    <Fact>
    Public Sub OnlyNewCompleteInputIsReadyOnce()
        Put("before.3mf")
        StartWatch()
        Put("new.3mf")
        Put("notes.txt")
        Put("Clean_done.3mf")
        Dim fresh = Put("fresh.3mf")
        ' Back-dates the last write by one minute; the test expects such a file never to come up,
        ' not even after RescanAll.
        File.SetLastWriteTimeUtc(fresh, DateTime.UtcNow.AddMinutes(-1))
        Put("Clean_fresh.3mf")
        ' Settled right after its last write, as the root does once it has cleaned a file.
        watch.Settle(Put("cleaned.3mf"))

        Pump(4000)
        ' The test expects only new.3mf. It leaves out the file present before Start, the .txt
        ' file, the Clean_ names, the back-dated file and the settled file.
        Assert.Equal({"new.3mf"}, ready)

        ' A further pump with no new writes must not raise Ready for new.3mf a second time.
        Pump(1500)
        Assert.Equal({"new.3mf"}, ready)

        ' RescanAll forgets what was settled, so the files already there come up too.
        watch.RescanAll()
        Pump(4000)
        ' Skip(1) drops the first pass's new.3mf. Sorting makes the check independent of the order
        ' in which the rescan reports files.
        Assert.Equal({"before.3mf", "cleaned.3mf", "new.3mf"}, ready.Skip(1).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub StartRefusesMissingAndTakenFolders()
        Dim problem As Object = Nothing
        Assert.Null(FolderWatch.Start(Path.Combine(dir, "gone"), Function() SaveMode.Prefix, problem))
        Assert.Equal("watch_missing", problem.Key)

        StartWatch()
        problem = Nothing
        ' The same folder with a trailing separator must still count as watched, so the test
        ' expects paths to be compared in a normalised form.
        Assert.Null(FolderWatch.Start(dir & Path.DirectorySeparatorChar, Function() SaveMode.Prefix, problem))
        Assert.Equal("watch_taken", problem.Key)
    End Sub

    <Fact>
    Public Sub RemovedFolderIsLost()
        StartWatch()
        Dim lost As Object = Nothing
        AddHandler watch.Lost, Sub(m) lost = m
        Directory.Delete(dir, True)
        Pump(2500)
        Assert.NotNull(lost)
        Assert.Equal("watch_lost", lost.Key)
        ' The message carries the watched folder path as its first argument.
        Assert.Equal(dir, lost.Args(0))
    End Sub
End Class
