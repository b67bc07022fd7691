Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

''' <summary>
''' Entry point: loads languages and settings, then runs the main window, or only the tray icon when
''' started with --tray.
''' </summary>
Friend Module Program
    <STAThread>
    Public Sub Main(args As String())
        Start(args)
    End Sub

    ''' <summary>
    ''' A separate method, so the WPF assemblies are resolved when it is JIT-compiled rather than
    ''' together with Main.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Sub Start(args As String())
        ' Languages load before any window shows text; a saved language wins over the system's.
        Lang.Load()
        Dim settings = Prefs.Load()
        Lang.Use(If(settings.Language, Lang.Detect()))

        ' The window only hides on close, so the program ends by an explicit Shutdown from Quit.
        Dim app As New Application() With {.ShutdownMode = ShutdownMode.OnExplicitShutdown}
        Theme.Apply(app)
        Dim win = DirectCast(Embedded.LoadXaml("MainWindow.xaml"), Window)
        Dim root As New Root(settings, win.Dispatcher)
        Dim shell As New MainShell(win, root)
        app.MainWindow = win
        If Not args.Any(Function(a) String.Equals(a, Product.TrayArg, StringComparison.OrdinalIgnoreCase)) Then win.Show()
        ' Watching starts once the window exists, so a problem shows in its status line.
        If settings.Watch Then root.SetWatch(True)
        app.Run()
        GC.KeepAlive(shell)
    End Sub
End Module

''' <summary>
''' Every decision of the program: what is queued, what the watch does, what is kept. It speaks to
''' the window only through MainState.
''' </summary>
Friend NotInheritable Class Root
    Public ReadOnly State As MainState
    Private ReadOnly settings As AppSettings
    Private ReadOnly queue As ConvertQueue
    Private watch As FolderWatch

    ''' <summary>A watched file is finished; the shell shows it when the window is hidden.</summary>
    Public Event Noted(title As String, text As String)

    Public Sub New(settings As AppSettings, ui As Threading.Dispatcher)
        Me.settings = settings
        State = New MainState(settings)
        queue = New ConvertQueue(ui)
        AddHandler queue.Started, AddressOf OnStarted
        AddHandler queue.Finished, AddressOf OnFinished
        AddHandler State.WatchRequested, AddressOf OnWatchRequested
        AddHandler State.SettingsChanged, Sub() Prefs.Save(settings)
    End Sub

    ''' <summary>Files dropped on the window. Only project files are queued.</summary>
    Public Sub Drop(paths As IEnumerable(Of String))
        For Each p In paths
            If Names.Is3mf(p) Then
                Enqueue(p, False)
            Else
                State.History.Insert(0, New HistoryEntry(p, False, EntryState.Skipped, New Msg("skip_not_3mf")))
            End If
        Next
    End Sub

    Private Sub Enqueue(path As String, fromWatch As Boolean)
        ' A file still waiting or being cleaned is not queued again.
        If State.History.Any(Function(h) h.IsActive AndAlso String.Equals(h.FullPath, path, StringComparison.OrdinalIgnoreCase)) Then Return
        Dim entry As New HistoryEntry(path, fromWatch, EntryState.Waiting, New Msg("msg_waiting"))
        State.History.Insert(0, entry)
        State.AddBusy(1)
        queue.Add(New Job With {
            .Source = path, .Keep = settings.Keep.Copy(), .Mode = settings.Mode,
            .FromWatch = fromWatch, .Entry = entry})
    End Sub

    Private Sub OnStarted(j As Job)
        j.Entry.Update(EntryState.Working, New Msg("msg_working"))
    End Sub

    Private Sub OnFinished(j As Job)
        State.AddBusy(-1)
        ' The watch records the file as it is now, so its own result is not picked up again.
        If j.FromWatch AndAlso watch IsNot Nothing Then watch.Settle(j.Source)
        If j.Quiet Then
            State.History.Remove(j.Entry)
            Return
        End If
        Dim r = j.Result
        Dim outcome = If(r.Success, EntryState.Done, If(r.Skipped, EntryState.Skipped, If(r.Canceled, EntryState.Canceled, EntryState.Failed)))
        If r.Success Then
            Dim extras As New List(Of Msg)()
            Dim s = r.Summary
            If s.Removed > 0 Then extras.Add(New Msg("sum_removed", s.Removed))
            If s.SettingParts > 0 Then extras.Add(New Msg("sum_setting_parts", s.SettingParts))
            If s.Unsafe > 0 Then extras.Add(New Msg("sum_unsafe", s.Unsafe))
            If s.Objects > 0 Then extras.Add(New Msg("sum_objects", s.Objects))
            If s.Parts > 0 Then extras.Add(New Msg("sum_parts", s.Parts))
            If r.BackupPath IsNot Nothing Then extras.Add(New Msg("backup_saved", Path.GetFileName(r.BackupPath)))
            j.Entry.Update(outcome, New Msg(If(j.Keep.Filaments, "done_filaments", "done"), Path.GetFileName(r.OutputPath)), extras.ToArray(), r.OutputPath)
        Else
            j.Entry.Update(outcome, r.Message)
        End If
        State.Count(outcome)
        If j.FromWatch Then RaiseEvent Noted(j.Entry.FileName, j.Entry.Detail)
    End Sub

    Private Sub OnWatchRequested(wanted As Boolean)
        settings.Watch = wanted
        SetWatch(wanted)
        Prefs.Save(settings)
    End Sub

    ''' <summary>Starts watching the folder of the settings, or stops.</summary>
    Public Sub SetWatch(wanted As Boolean)
        If watch IsNot Nothing Then
            watch.Dispose()
            watch = Nothing
        End If
        Dim problem As Msg = Nothing
        If wanted Then
            watch = FolderWatch.Start(settings.Folder, Function() settings.Mode, problem)
            If watch IsNot Nothing Then
                AddHandler watch.Ready, Sub(p) Enqueue(p, True)
                AddHandler watch.GaveUp, AddressOf OnGaveUp
                AddHandler watch.Lost, AddressOf OnLost
            End If
        End If
        State.SetWatching(watch IsNot Nothing)
        State.SetNotice(problem)
    End Sub

    Private Sub OnGaveUp(path As String)
        State.History.Insert(0, New HistoryEntry(path, True, EntryState.Failed, New Msg("watch_gave_up")))
        State.Count(EntryState.Failed)
    End Sub

    Private Sub OnLost(reason As Msg)
        SetWatch(False)
        State.SetNotice(reason)
    End Sub

    ''' <summary>A new watched folder; a running watch moves along.</summary>
    Public Sub ChangeFolder(folder As String)
        State.SetFolder(folder)
        If watch IsNot Nothing Then SetWatch(True)
    End Sub

    ''' <summary>Cleans the files already in the watched folder.</summary>
    Public Sub RescanAll()
        If watch IsNot Nothing Then watch.RescanAll()
    End Sub

    ''' <summary>Removes the finished rows and starts the tally again.</summary>
    Public Sub ClearHistory()
        For Each e In State.History.Where(Function(h) Not h.IsActive).ToList()
            State.History.Remove(e)
        Next
        State.ResetCounts()
    End Sub

    Public Sub CancelAll()
        queue.CancelAll()
    End Sub

    Public Sub UseLanguage(code As String)
        Lang.Use(code)
        settings.Language = code
        State.RefreshLanguage()
        Prefs.Save(settings)
    End Sub

    Public Sub Quit()
        queue.Shutdown()
        SetWatch(False)
    End Sub
End Class

''' <summary>
''' The main window and the tray icon: finds the named elements of the loaded view and hands what
''' the user does to the root.
''' </summary>
Friend NotInheritable Class MainShell
    Private ReadOnly win As Window
    Private ReadOnly root As Root
    Private ReadOnly tray As TrayIcon
    ''' <summary>Set by Quit, so closing the window then really closes it.</summary>
    Private quitting As Boolean

    Public Sub New(win As Window, root As Root)
        Me.win = win
        Me.root = root
        win.DataContext = root.State
        win.Language = Lang.TagFor(Lang.Code)
        Theme.Dress(win)

        AddHandler Find(Of Button)("FolderButton").Click, AddressOf OnPickFolder
        AddHandler Find(Of Button)("RescanButton").Click, Sub(s, e) root.RescanAll()
        AddHandler Find(Of Button)("ClearButton").Click, Sub(s, e) root.ClearHistory()
        AddHandler Find(Of Button)("CancelButton").Click, Sub(s, e) root.CancelAll()
        AddHandler Find(Of Button)("LanguageButton").Click, AddressOf OnLanguageMenu

        AddHandler win.DragEnter, AddressOf OnDragOver
        AddHandler win.DragOver, AddressOf OnDragOver
        AddHandler win.DragLeave, Sub(s, e) root.State.IsDragging = False
        AddHandler win.Drop, AddressOf OnDrop
        ' Closing only hides the window; the program goes on in the tray until Quit.
        AddHandler win.Closing, Sub(s, e)
                                    If quitting Then Return
                                    e.Cancel = True
                                    win.Hide()
                                End Sub

        tray = New TrayIcon(Embedded.ReadAll("icon.ico"))
        AddHandler tray.OpenRequested, AddressOf ShowWindow
        AddHandler tray.MenuRequested, AddressOf OnTrayMenu
        AddHandler root.Noted, Sub(title, text)
                                   If Not win.IsVisible Then tray.ShowNote(title, text)
                               End Sub
    End Sub

    Private Function Find(Of T As Class)(name As String) As T
        Return DirectCast(win.FindName(name), T)
    End Function

    Private Sub OnDragOver(sender As Object, e As DragEventArgs)
        Dim files = e.Data.GetDataPresent(DataFormats.FileDrop)
        e.Effects = If(files, DragDropEffects.Copy, DragDropEffects.None)
        root.State.IsDragging = files
        e.Handled = True
    End Sub

    Private Sub OnDrop(sender As Object, e As DragEventArgs)
        root.State.IsDragging = False
        Dim paths = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If paths IsNot Nothing Then root.Drop(paths)
    End Sub

    Private Sub OnPickFolder(sender As Object, e As RoutedEventArgs)
        Dim picked = FolderPicker.Pick(win, Lang.T("pick_title"), Lang.T("pick_ok"), root.State.Folder)
        If picked IsNot Nothing Then root.ChangeFolder(picked)
    End Sub

    Private Sub OnLanguageMenu(sender As Object, e As RoutedEventArgs)
        Dim menu As New ContextMenu() With {.PlacementTarget = DirectCast(sender, UIElement), .Placement = PlacementMode.Bottom}
        For i = 0 To Lang.Codes.Length - 1
            Dim code = Lang.Codes(i)
            Dim item As New MenuItem() With {.Header = Lang.NativeNames(i), .IsChecked = code = Lang.Code, .FontFamily = Lang.FontFor(code)}
            AddHandler item.Click, Sub(s, a)
                                       root.UseLanguage(code)
                                       win.Language = Lang.TagFor(code)
                                   End Sub
            menu.Items.Add(item)
        Next
        menu.IsOpen = True
    End Sub

    Private Sub ShowWindow()
        win.Show()
        If win.WindowState = WindowState.Minimized Then win.WindowState = WindowState.Normal
        win.Activate()
    End Sub

    Private Sub OnTrayMenu()
        Dim menu As New ContextMenu() With {.Placement = PlacementMode.MousePoint}
        Dim open As New MenuItem() With {.Header = Lang.T("tray_open")}
        AddHandler open.Click, Sub(s, e) ShowWindow()
        Dim quit As New MenuItem() With {.Header = Lang.T("tray_quit")}
        AddHandler quit.Click, Sub(s, e) Me.Quit()
        menu.Items.Add(open)
        menu.Items.Add(quit)
        menu.IsOpen = True
    End Sub

    Private Sub Quit()
        quitting = True
        root.Quit()
        tray.Dispose()
        win.Close()
        Application.Current.Shutdown()
    End Sub
End Class
