Imports System
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' The only part of the interface that changes with the selected
''' language. Raising INotifyPropertyChanged on the indexer makes every
''' binding that reads a text item refresh itself, so changing the
''' language rewrites the whole window and nothing else is rebuilt.
''' </summary>
Public NotInheritable Class Texts
    Implements INotifyPropertyChanged

    ''' <summary>A piece of text by its key.</summary>
    Default Public ReadOnly Property Item(key As String) As String
        Get
            ' Looked up on every read with nothing cached, so a binding shows the language that is
            ' current when it refreshes.
            Return Lang.T(key)
        End Get
    End Property

    ''' <summary>Every text changes.</summary>
    Friend Sub Refresh()
        ' "Item[]" is the name WPF listens for on indexer bindings, so one event refreshes every
        ' binding that reads a key, whatever its key.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Item[]"))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged
End Class

''' <summary>
''' Settings that are kept between uses: the watched folder, the cleanup
''' level, how the saved files are named, and the language. A plain record,
''' reachable from everywhere through Root.
''' </summary>
Friend NotInheritable Class AppSettings
    Public Folder As String

    Public Watch As Boolean = True

    Public Keep As New KeepOptions

    ''' <summary>How the files saved by the watcher are named.</summary>
    Public Mode As SaveMode = SaveMode.Subfolder

    ''' <summary>Language code, or Nothing to follow the system.</summary>
    Public Language As String
End Class

''' <summary>
''' Folders the system names itself. Resolved through the system, with a
''' fallback under the user profile. Nothing here writes to the disk, so
''' reading it can run on any thread and has no way to lock a file.
''' </summary>
Friend Module KnownFolders
    Private ReadOnly DownloadsId As New Guid("374DE290-123F-4565-9164-39C4925E467B")

    <Runtime.InteropServices.DllImport("shell32.dll",
        CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Private Function SHGetKnownFolderPath(
        ByRef id As Guid, flags As UInteger,
        token As IntPtr, ByRef path As IntPtr) As Integer
    End Function

    ''' <summary>The Downloads folder.</summary>
    Public Function Downloads() As String
        Dim ptr As IntPtr = IntPtr.Zero
        Try
            ' A result of 0 means success. A zero pointer or empty text counts as failure and
            ' falls through to the profile path.
            If SHGetKnownFolderPath(DownloadsId, 0UI, IntPtr.Zero, ptr) = 0 _
               AndAlso ptr <> IntPtr.Zero Then
                Dim p As String =
                    Runtime.InteropServices.Marshal.PtrToStringUni(ptr)
                If Not String.IsNullOrEmpty(p) Then Return p
            End If
        Finally
            ' Freeing in Finally also covers the early Return above. PtrToStringUni has already
            ' copied the text, so the buffer is no longer read.
            If ptr <> IntPtr.Zero Then _
                Runtime.InteropServices.Marshal.FreeCoTaskMem(ptr)
        End Try
        ' Nothing checks that this folder exists.
        Return Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.UserProfile),
            "Downloads")
    End Function

    ''' <summary>The Desktop folder.</summary>
    Public Function Desktop() As String
        Return Environment.GetFolderPath(
            Environment.SpecialFolder.DesktopDirectory)
    End Function
End Module

''' <summary>
''' The settings file. Small text in a fixed place, written whole each
''' time it changes. Nothing here throws: a bad file, full disk, or no
''' permission changes to the defaults and never stops the program.
''' </summary>
Friend Module Prefs
    ''' <summary>
    ''' A larger file is not read at all and the defaults are used, so an oversized file never lands
    ''' in memory.
    ''' </summary>
    Private Const MaxBytes As Long = 64 * 1024

    ''' <summary>The settings file.</summary>
    Private ReadOnly Property FilePath As String
        Get
            Return Path.Combine(
                Environment.GetFolderPath(
                    Environment.SpecialFolder.LocalApplicationData),
                "NORRETRA 3MF CLEANER", "settings.txt")
        End Get
    End Property

    ''' <summary>The folder shown the first time. The system Downloads.</summary>
    Public Function DefaultFolder() As String
        Return KnownFolders.Downloads()
    End Function

    ''' <summary>Read the settings. Always returns something usable.</summary>
    Public Function Load() As AppSettings
        ' Folder is preset so a missing or rejected "folder" line still leaves a folder.
        Dim s As New AppSettings With {.Folder = DefaultFolder()}
        ' On any error the settings come back with whatever was applied before it, and the program
        ' goes on.
        Try
            Dim info As New FileInfo(FilePath)
            If Not info.Exists OrElse info.Length > MaxBytes Then _
                Return s
            For Each line In File.ReadAllLines(
                info.FullName, Text.Encoding.UTF8)
                ' The key is split at the first '=', so "folder=C:\a=b" gives the value "C:\a=b".
                ' Lines with no '=' or an empty key are skipped.
                Dim equals = line.IndexOf("="c)
                If equals <= 0 Then Continue For
                Dim key = line.Substring(0, equals).Trim()
                Dim value = line.Substring(equals + 1).Trim()
                ' Only exactly "1" is on. "true", "yes" or "01" all read as off. Keys that are
                ' absent keep the AppSettings defaults. A repeated key is read again, so the last
                ' one wins.
                Dim isOn = (value = "1")
                Select Case key
                    Case "folder"
                        If IsUsableFolder(value) Then s.Folder = value
                    Case "watch"
                        s.Watch = isOn
                    Case "keep_placement"
                        s.Keep.Placement = isOn
                    Case "keep_plates"
                        s.Keep.Plates = isOn
                    Case "keep_filaments"
                        s.Keep.Filaments = isOn
                    Case "keep_colors"
                        s.Keep.Colors = isOn
                    Case "keep_object_settings"
                        s.Keep.ObjectSettings = isOn
                    Case "save_mode"
                        Dim m As Integer
                        ' NumberStyles.None accepts digits only, with no sign. IsDefined rejects
                        ' numbers outside SaveMode, so a hand-edited file cannot give an unnamed
                        ' mode.
                        If Integer.TryParse(
                            value, NumberStyles.None,
                            CultureInfo.InvariantCulture, m) _
                           AndAlso [Enum].IsDefined(GetType(SaveMode), m) Then _
                           s.Mode = DirectCast(m, SaveMode)
                    Case "lang"
                        If Lang.IsKnown(value) Then s.Language = value
                End Select
            Next
        Catch ex As Exception
        End Try
        Return s
    End Function

    ''' <summary>Write the settings. One write, through one replace.</summary>
    Public Sub Save(s As AppSettings)
        Dim body As New Text.StringBuilder
        body.Append("folder=").AppendLine(s.Folder)
        body.Append("watch=").AppendLine(Flag(s.Watch))
        body.Append("keep_placement=").AppendLine(Flag(s.Keep.Placement))
        body.Append("keep_plates=").AppendLine(Flag(s.Keep.Plates))
        body.Append("keep_filaments=").AppendLine(Flag(s.Keep.Filaments))
        body.Append("keep_colors=").AppendLine(Flag(s.Keep.Colors))
        body.Append("keep_object_settings=").
            AppendLine(Flag(s.Keep.ObjectSettings))
        body.Append("save_mode=").AppendLine(
            CInt(s.Mode).ToString(CultureInfo.InvariantCulture))
        ' Language Nothing writes no line, so Load leaves it Nothing and the system language is
        ' used again.
        If s.Language IsNot Nothing Then _
            body.Append("lang=").AppendLine(s.Language)

        Try
            Dim target As String = FilePath
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            ' The text goes to a sibling .tmp file first, so a failed write leaves the previous
            ' settings file as it was.
            Dim tmp As String = target & ".tmp"
            ' No byte-order mark is written.
            File.WriteAllText(tmp, body.ToString(),
                New Text.UTF8Encoding(False))
            If File.Exists(target) Then
                ' File.Replace needs an existing target, hence the branch. Nothing means no backup
                ' copy is kept.
                File.Replace(tmp, target, Nothing)
            Else
                File.Move(tmp, target)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A folder must be non-empty, rooted and free of invalid path characters. Whether it exists is
    ''' not checked.
    ''' </summary>
    Public Function IsUsableFolder(value As String) As Boolean
        Return Not (String.IsNullOrEmpty(value) OrElse
            value.IndexOfAny(Path.GetInvalidPathChars()) >= 0 OrElse
            Not Path.IsPathRooted(value))
    End Function

    Private Function Flag(b As Boolean) As String
        Return If(b, "1", "0")
    End Function
End Module

''' <summary>
''' One row of the cleaning history.
''' 
''' While a file waits, is being cleaned, or has just gone wrong, the row
''' holds the file name and the reason; after a success it changes to the
''' removed-changed items. Text is kept as (key, values) and is written
''' out only when it is shown, so switching the language rewrites every
''' row without touching a single one.
''' </summary>
Public NotInheritable Class HistoryEntry
    Implements INotifyPropertyChanged

    ''' <summary>The full path of the file.</summary>
    Friend ReadOnly FullPath As String

    ''' <summary>Handed over by the watcher or by a drop?</summary>
    Friend ReadOnly FromWatch As Boolean

    Private ReadOnly stamp As DateTime
    Private stateValue As EntryState
    Private main As Msg
    Private extra As Msg()
    Private outputPath As String

    Friend Sub New(filePath As String, watched As Boolean,
                   entryState As EntryState, main As Msg)
        stamp = DateTime.Now
        Me.FullPath = filePath
        Me.FromWatch = watched
        Me.stateValue = entryState
        Me.main = main
        ' An empty array rather than Nothing, so Detail can always read Length.
        extra = New Msg(-1) {}
    End Sub

    ''' <summary>New text for the row and a new state. Rows never appear or disappear here, only change.</summary>
    Friend Sub Update(entryState As EntryState, main As Msg,
                      Optional extra As Msg() = Nothing,
                      Optional output As String = Nothing)
        stateValue = entryState
        Me.main = main
        ' Leaving extras out clears the ones from the earlier state.
        Me.extra = If(extra, New Msg(-1) {})
        outputPath = output
        ' SourceText is not raised because FromWatch never changes after construction.
        Raise("State", "Detail", "ToolTipText")
    End Sub

    ''' <summary>The same text written out again at the current language.</summary>
    Friend Sub Rerender()
        ' TimeText is not raised: it uses a fixed invariant format that no language affects.
        Raise("Detail", "SourceText", "ToolTipText")
    End Sub

    Public ReadOnly Property State As EntryState
        Get
            Return stateValue
        End Get
    End Property

    ''' <summary>Still working on this file? Nothing more may be added while so.</summary>
    Friend ReadOnly Property IsActive As Boolean
        Get
            Return stateValue = EntryState.Waiting OrElse
                stateValue = EntryState.Working
        End Get
    End Property

    ''' <summary>The file name alone.</summary>
    Public ReadOnly Property FileName As String
        Get
            Dim name = Path.GetFileName(FullPath)
            ' GetFileName gives an empty name for a path ending in a separator, so the whole path
            ' is shown then.
            Return If(String.IsNullOrEmpty(name), FullPath, name)
        End Get
    End Property

    Public ReadOnly Property Detail As String
        Get
            Dim text = Lang.Render(main)
            If extra.Length = 0 Then Return text
            ' Three spaces separate the main text from the extras. The extras are joined with no
            ' separator between them.
            Return text & "   " &
                String.Concat(extra.Select(Function(m) Lang.Render(m)))
        End Get
    End Property

    ''' <summary>When the row was made.</summary>
    Public ReadOnly Property TimeText As String
        Get
            Return stamp.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
        End Get
    End Property

    ''' <summary>Where the file was handed over: the watcher or by hand.</summary>
    Public ReadOnly Property SourceText As String
        Get
            Return Lang.T(If(FromWatch, "src_watch", "src_manual"))
        End Get
    End Property

    ''' <summary>Full path for the one who wants to look again.</summary>
    Public ReadOnly Property ToolTipText As String
        Get
            Dim tip As New Text.StringBuilder(FullPath)
            ' The arrow line is shown only when the output differs from the source, ignoring case,
            ' so a file saved over itself shows one path.
            If outputPath IsNot Nothing AndAlso
               Not String.Equals(outputPath, FullPath,
                                 StringComparison.OrdinalIgnoreCase) Then _
                tip.AppendLine().Append("→ ").Append(outputPath)
            tip.AppendLine().Append(Detail)
            Return tip.ToString()
        End Get
    End Property

    Private Sub Raise(ParamArray names As String())
        For Each n In names
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(n))
        Next
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged
End Class

''' <summary>
''' What the main window shows. The window does nothing but draw these; every
''' decision is made by the root. Changes are published as events, one each
''' way, so the root keeps no connection to the window.
''' </summary>
Public NotInheritable Class MainState
    Implements INotifyPropertyChanged

    ''' <summary>Everything the user may keep between uses.</summary>
    Friend ReadOnly Current As AppSettings

    Private ReadOnly textsValue As New Texts()

    Private ReadOnly historyValue As New ObservableCollection(Of HistoryEntry)()

    Private watching As Boolean
    Private notice As Msg
    Private busy As Integer
    Private doneValue As Integer
    Private failedValue As Integer
    Private dragging As Boolean

    ''' <summary>The switch was moved.</summary>
    Friend Event WatchRequested(wanted As Boolean)

    ''' <summary>Something kept changed.</summary>
    Friend Event SettingsChanged()

    Friend Sub New(settings As AppSettings)
        Me.Current = settings
        ' Any change to the collection, including a clear, raises both flags so they stay
        ' opposite.
        AddHandler historyValue.CollectionChanged,
            Sub(s, e) Raise("HasHistory", "NoHistory")
    End Sub

    Public ReadOnly Property T As Texts
        Get
            Return textsValue
        End Get
    End Property

    Public ReadOnly Property History As _
        ObservableCollection(Of HistoryEntry)
        Get
            Return historyValue
        End Get
    End Property

    Public Property IsWatching As Boolean
        Get
            Return watching
        End Get
        Set(value As Boolean)
            ' The setter never stores the value; it only asks through WatchRequested, and the
            ' field changes only in SetWatching. IsWatching is raised anyway, so a switch that was
            ' moved but refused goes back to the real state.
            If value <> watching Then RaiseEvent WatchRequested(value)
            Raise("IsWatching")
        End Set
    End Property

    ''' <summary>The state as the manager says it.</summary>
    Friend Sub SetWatching(value As Boolean)
        watching = value
        Raise("IsWatching", "StatusTitle", "StatusDetail")
    End Sub

    ''' <summary>A note shown in place of the usual status detail. Nothing for none.</summary>
    Friend Sub SetNotice(m As Msg)
        notice = m
        Raise("StatusDetail", "HasNotice")
    End Sub

    Public ReadOnly Property StatusTitle As String
        Get
            Return Lang.T(If(watching, "status_on", "status_off"))
        End Get
    End Property

    Public ReadOnly Property StatusDetail As String
        Get
            If notice IsNot Nothing Then Return Lang.Render(notice)
            Return Lang.T(If(watching, "detail_on", "detail_off"))
        End Get
    End Property

    Public ReadOnly Property HasNotice As Boolean
        Get
            Return notice IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property Folder As String
        Get
            Return Current.Folder
        End Get
    End Property

    ''' <summary>A new folder. Leaves the choice for the next start.</summary>
    Friend Sub SetFolder(path As String)
        Current.Folder = path
        Raise("Folder")
        RaiseEvent SettingsChanged()
    End Sub

    ''' <summary>Files being cleaned, added or taken away.</summary>
    Friend Sub AddBusy(delta As Integer)
        ' Clamped so an extra removal cannot leave a negative count. For example, 0 plus -1 stays
        ' 0.
        busy = Math.Max(0, busy + delta)
        Raise("IsBusy", "BusyLine")
    End Sub

    Public ReadOnly Property IsBusy As Boolean
        Get
            Return busy > 0
        End Get
    End Property

    Public ReadOnly Property BusyLine As String
        Get
            ' Empty when idle. The leading spaces separate the line from the text before it.
            If busy <= 0 Then Return ""
            Return "   " & Lang.T("busy", busy)
        End Get
    End Property

    ''' <summary>A cleanup is over. Only the outcome counts.</summary>
    Friend Sub Count(state As EntryState)
        ' Only Done and Failed add to the counts, but the texts are raised either way.
        If state = EntryState.Done Then doneValue += 1
        If state = EntryState.Failed Then failedValue += 1
        Raise("DoneText", "FailedText")
    End Sub

    ''' <summary>Clears the tally.</summary>
    Friend Sub ResetCounts()
        doneValue = 0
        failedValue = 0
        Raise("DoneText", "FailedText")
    End Sub

    Public ReadOnly Property DoneText As String
        Get
            Return Lang.T("count_done", doneValue)
        End Get
    End Property

    Public ReadOnly Property FailedText As String
        Get
            Return Lang.T("count_failed", failedValue)
        End Get
    End Property

    Public ReadOnly Property HasHistory As Boolean
        Get
            Return historyValue.Count > 0
        End Get
    End Property

    Public ReadOnly Property NoHistory As Boolean
        Get
            Return historyValue.Count = 0
        End Get
    End Property

    ''' <summary>Sample rows with a wide file name, so the window is as wide when the history is empty as it will ever ask for.</summary>
    Public ReadOnly Property HistoryRuler As HistoryEntry()
        Get
            ' New rows on each read, never added to History. They only give the layout a width.
            Return Enumerable.Range(0, 3).Select(
                Function(i As Integer) New HistoryEntry(
                    "Mあ中한.3mf", True, EntryState.Done,
                    New Msg("done_filaments", "Mあ中한.3mf"))).ToArray()
        End Get
    End Property

    Public Property IsDragging As Boolean
        Get
            Return dragging
        End Get
        Set(value As Boolean)
            ' Repeated drag-over sets with the same value raise nothing.
            If value = dragging Then Return
            dragging = value
            Raise("IsDragging")
        End Set
    End Property

    Public Property KeepPlacement As Boolean
        Get
            Return Current.Keep.Placement
        End Get
        Set(value As Boolean)
            Current.Keep.Placement = value
            Changed("KeepPlacement")
        End Set
    End Property

    Public Property KeepPlates As Boolean
        Get
            Return Current.Keep.Plates
        End Get
        Set(value As Boolean)
            Current.Keep.Plates = value
            Changed("KeepPlates")
        End Set
    End Property

    Public Property KeepFilaments As Boolean
        Get
            Return Current.Keep.Filaments
        End Get
        Set(value As Boolean)
            Current.Keep.Filaments = value
            Changed("KeepFilaments")
        End Set
    End Property

    Public Property KeepColors As Boolean
        Get
            Return Current.Keep.Colors
        End Get
        Set(value As Boolean)
            Current.Keep.Colors = value
            Changed("KeepColors")
        End Set
    End Property

    Public Property KeepObjectSettings As Boolean
        Get
            Return Current.Keep.ObjectSettings
        End Get
        Set(value As Boolean)
            Current.Keep.ObjectSettings = value
            Changed("KeepObjectSettings")
        End Set
    End Property

    Public Property SavePrefix As Boolean
        Get
            Return Current.Mode = SaveMode.Prefix
        End Get
        Set(value As Boolean)
            ' A false set is ignored, so only the option being turned on changes Mode. SetMode
            ' raises all three so the others turn off.
            If value Then SetMode(SaveMode.Prefix)
        End Set
    End Property

    Public Property SaveFolder As Boolean
        Get
            Return Current.Mode = SaveMode.Subfolder
        End Get
        Set(value As Boolean)
            If value Then SetMode(SaveMode.Subfolder)
        End Set
    End Property

    Public Property SaveReplace As Boolean
        Get
            Return Current.Mode = SaveMode.Replace
        End Get
        Set(value As Boolean)
            If value Then SetMode(SaveMode.Replace)
        End Set
    End Property

    Public ReadOnly Property SaveHint As String
        Get
            Select Case Current.Mode
                Case SaveMode.Subfolder
                    Return Lang.T("save_folder_hint")
                Case SaveMode.Replace
                    Return Lang.T("save_replace_hint")
            End Select
            ' Prefix, and any mode not listed, falls through to the prefix hint.
            Return Lang.T("save_prefix_hint")
        End Get
    End Property

    Private Sub SetMode(m As SaveMode)
        ' An unchanged mode raises nothing and does not cause a settings save.
        If Current.Mode = m Then Return
        Current.Mode = m
        Changed("SavePrefix", "SaveFolder", "SaveReplace", "SaveHint")
    End Sub

    Public ReadOnly Property LanguageName As String
        Get
            Return Lang.NativeName
        End Get
    End Property

    Public ReadOnly Property UiFont As Windows.Media.FontFamily
        Get
            Return Lang.FontFor(Lang.Code)
        End Get
    End Property

    ''' <summary>After a new language has been chosen: everything seen changes.</summary>
    Friend Sub RefreshLanguage()
        textsValue.Refresh()
        ' These properties call Lang directly, not through T, so the indexer refresh does not
        ' reach them.
        Raise("StatusTitle", "StatusDetail", "BusyLine",
            "DoneText", "FailedText", "SaveHint",
            "LanguageName", "UiFont")
        ' Rows are not bound through Texts, so each one must rewrite its own text.
        For Each e In historyValue
            e.Rerender()
        Next
    End Sub

    ''' <summary>
    ''' Changed is for values that are kept between runs. Plain Raise is for what is only shown.
    ''' </summary>
    Private Sub Changed(ParamArray names As String())
        Raise(names)
        RaiseEvent SettingsChanged()
    End Sub

    Private Sub Raise(ParamArray names As String())
        For Each n In names
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(n))
        Next
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged
End Class

''' <summary>
''' Stacks two children. The second keeps its desired height; the first
''' gets its desired height but no more than what leaves room for the
''' second, and the second fills what remains, so the history can take
''' the rest of the window. Further children are ignored.
''' </summary>
Public NotInheritable Class TopFillPanel
    Inherits Panel

    ''' <summary>The height the second child asks for.</summary>
    Private lowerNeed As Double

    ''' <summary>Measures the second child first, so the first only gets the height that leaves room for it.</summary>
    Protected Overrides Function MeasureOverride(
            available As Size) As Size
        ' With fewer than two children nothing is measured and the panel asks for no space.
        If Children.Count < 2 Then Return New Size()
        Dim upper As UIElement = Children(0), lower As UIElement = Children(1)
        ' The second child is measured without a height limit first, to learn all it wants before
        ' the first child is given a height.
        lower.Measure(New Size(available.Width, Double.PositiveInfinity))
        lowerNeed = lower.DesiredSize.Height
        upper.Measure(New Size(available.Width,
                               Math.Max(0, available.Height - lowerNeed)))
        ' With a finite height the second child is measured again at what the first child left, so
        ' it is laid out to fill the rest rather than at its full wish.
        If Not Double.IsInfinity(available.Height) Then _
            lower.Measure(New Size(available.Width,
                                   Math.Max(0, available.Height - upper.DesiredSize.Height)))
        ' An infinite height gives the plain sum. Example: 600 available, second needs 200, first
        ' wants 500: the first is measured at 400 and the result is capped at 600.
        Return New Size(Math.Max(upper.DesiredSize.Width,
                                 lower.DesiredSize.Width),
                        Math.Min(available.Height, upper.DesiredSize.Height + lowerNeed))
    End Function

    Protected Overrides Function ArrangeOverride(
            finalSize As Size) As Size
        If Children.Count < 2 Then Return finalSize
        ' Example: final height 600, lowerNeed 200, first desires 350: the first gets 350 and the
        ' second gets 250 starting at y 350.
        Dim upperHeight = Math.Min(Children(0).DesiredSize.Height,
                                   Math.Max(0, finalSize.Height - lowerNeed))
        Children(0).Arrange(New Rect(0, 0, finalSize.Width, upperHeight))
        Children(1).Arrange(New Rect(0, upperHeight, finalSize.Width,
                                     Math.Max(0, finalSize.Height - upperHeight)))
        Return finalSize
    End Function

End Class
