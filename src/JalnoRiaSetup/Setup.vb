' Drives the setup window loaded from embedded XAML, and holds the program entry point.
' SetupShell's constructor finds the named elements, fills in their text and picks install or
' update mode from the installed version. Installing and uninstalling run through Attempt; on
' success ShowResult sets finished, which turns the install button into Close and lets OnClosed
' start the app. Main sets the DPI switch and then calls Start, which loads the language and
' creates the Application with its theme. Start then either takes the /uninstall path or shows the
' window.
Imports System.Windows

''' <summary>The installer and uninstaller window logic: installs or updates the
'''   program, or removes an existing installation.</summary>
Partial Friend NotInheritable Class SetupShell
  Private ReadOnly win As Window
  Private ReadOnly choosePanel As FrameworkElement
  Private ReadOnly desktopCheck As Controls.CheckBox
  Private ReadOnly autostartCheck As Controls.CheckBox
  Private ReadOnly launchCheck As Controls.CheckBox
  Private ReadOnly resultText As Controls.TextBlock
  Private ReadOnly problemText As Controls.TextBlock
  Private ReadOnly uninstallButton As Controls.Button
  Private ReadOnly cancelButton As Controls.Button
  Private ReadOnly installButton As Controls.Button
  ''' <summary>
  ''' Set only by ShowResult; it turns the install button into Close and allows the launch in
  ''' OnClosed.
  ''' </summary>
  Private finished As Boolean

  Public Sub New(win As Window)
    Me.win = win
    ' With the current constants this gives "NORRETRA 3MF CLEANER 1.2 " followed by the localized
    ' title.
    win.Title = Product.Name & " " & Product.Version & " " & Lang.T("setup_title")
    win.FontFamily = Lang.FontFor(Lang.Code)
    win.Language = Lang.TagFor(Lang.Code)
    ' Dress hooks SourceInitialized, where DarkTitleBar looks up the "Back" brush, so Theme.Apply
    ' in Start must run before the window is built.
    Theme.Dress(win)

    ' Find uses DirectCast, so a name absent from the XAML yields Nothing and the first use of
    ' that field throws.
    choosePanel = Find(Of FrameworkElement)("ChoosePanel")
    desktopCheck = Find(Of Controls.CheckBox)("DesktopCheck")
    autostartCheck = Find(Of Controls.CheckBox)("AutostartCheck")
    launchCheck = Find(Of Controls.CheckBox)("LaunchCheck")
    resultText = Find(Of Controls.TextBlock)("ResultText")
    problemText = Find(Of Controls.TextBlock)("ProblemText")
    uninstallButton = Find(Of Controls.Button)("UninstallButton")
    cancelButton = Find(Of Controls.Button)("CancelButton")
    installButton = Find(Of Controls.Button)("InstallButton")

    Find(Of Controls.TextBlock)("LeadText").Text = Lang.T("setup_lead")
    Find(Of Controls.TextBlock)("WhereLabel").Text = Lang.T("setup_where")
    Find(Of Controls.TextBlock)("WhereText").Text = Installation.Folder
    Find(Of Controls.TextBlock)("OptionsLabel").Text = Lang.T("setup_options")
    Find(Of Controls.TextBlock)("NoteText").Text = Lang.T("setup_note")
    desktopCheck.Content = Lang.T("setup_desktop")
    autostartCheck.Content = Lang.T("setup_autostart")
    launchCheck.Content = Lang.T("setup_launch")
    uninstallButton.Content = Lang.T("setup_uninstall")
    cancelButton.Content = Lang.T("setup_cancel")

    ' Nothing means the app exe is missing; if the exe exists but the registry value is missing,
    ' "?" comes back and the install is still treated as existing.
    Dim installed = Installation.InstalledVersion()
    Dim installedText = Find(Of Controls.TextBlock)("InstalledText")
    If installed Is Nothing Then
      installedText.Visibility = Visibility.Collapsed
      uninstallButton.Visibility = Visibility.Collapsed
      installButton.Content = Lang.T("setup_install")
    Else
      installedText.Text = Lang.T("setup_installed", installed)
      ' On update, the checkboxes mirror the current shortcut and Run entry, so a plain Update
      ' keeps them; on a fresh install they keep their XAML defaults.
      desktopCheck.IsChecked = Installation.HasDesktopLink()
      autostartCheck.IsChecked = Installation.HasAutostart()
      installButton.Content = Lang.T("setup_update")
    End If

    AddHandler installButton.Click, AddressOf OnInstall
    AddHandler uninstallButton.Click, AddressOf OnUninstall
    ' Closing here leaves finished False, so OnClosed launches nothing.
    AddHandler cancelButton.Click, Sub(s, e) win.Close()
    AddHandler win.Closed, AddressOf OnClosed
  End Sub

  Private Function Find(Of T As Class)(name As String) As T
    Return DirectCast(win.FindName(name), T)
  End Function

  Private Sub OnInstall(sender As Object, e As RoutedEventArgs)
    ' After a successful run this same button is labelled Close.
    If finished Then
      win.Close()
      Return
    End If
    ' IsChecked is nullable, and GetValueOrDefault treats an indeterminate state as False.
    If Attempt(Sub() Installation.Install(desktopCheck.IsChecked.GetValueOrDefault(), autostartCheck.IsChecked.GetValueOrDefault())) Then
      ShowResult(Lang.T("setup_done"), offerLaunch:=True)
    End If
  End Sub

  Private Sub OnUninstall(sender As Object, e As RoutedEventArgs)
    If Not SetupProgram.ConfirmUninstall(win) Then Return
    ' When this process is the installed uninstall.exe, Uninstall would have to delete its own
    ' running file. A temp copy is started with /uninstall and this PID instead, and Start routes
    ' that copy to UninstallFromApps.
    If Installation.RunningFromInstallFolder() Then
      Installation.RelaunchFromTemp()
      win.Close()
      Return
    End If
    If Attempt(AddressOf Installation.Uninstall) Then ShowResult(Lang.T("setup_uninstalled"), offerLaunch:=False)
  End Sub

  Private Sub ShowProblem(text As String)
    problemText.Text = text
    problemText.Visibility = Visibility.Visible
  End Sub

  ''' <summary>Replaces the choosing view with the outcome and reduces the buttons
  '''   to a single Close.</summary>
  Private Sub ShowResult(text As String, offerLaunch As Boolean)
    finished = True
    choosePanel.Visibility = Visibility.Collapsed
    resultText.Text = text
    resultText.Visibility = Visibility.Visible
    launchCheck.Visibility = If(offerLaunch, Visibility.Visible, Visibility.Collapsed)
    ' After an install the launch box is shown and checked. After an uninstall it is hidden and
    ' unchecked, so OnClosed never starts a removed app.
    launchCheck.IsChecked = offerLaunch
    uninstallButton.Visibility = Visibility.Collapsed
    cancelButton.Visibility = Visibility.Collapsed
    installButton.Content = Lang.T("setup_close")
  End Sub

  ''' <summary>The app is launched only once the setup window has closed.</summary>
  Private Sub OnClosed(sender As Object, e As EventArgs)
    ' The exe check guards against the file having vanished.
    If finished AndAlso launchCheck.IsChecked.GetValueOrDefault() AndAlso IO.File.Exists(Installation.AppPath) Then
      Dim psi As New System.Diagnostics.ProcessStartInfo(Installation.AppPath) With {.UseShellExecute = True, .WorkingDirectory = Installation.Folder}
      System.Diagnostics.Process.Start(psi)
    End If
  End Sub
End Class

''' <summary>Entry point: dispatches the uninstaller mode (/uninstall) and the setup
'''   window.</summary>
Partial Friend Module SetupProgram
  ''' <summary>
  ''' WPF requires its UI thread to be STA.
  ''' </summary>
  <STAThread>
  Public Sub Main(args As String())
    ' Per-monitor DPI is handled by the manifest; without this switch the window
    ' would be bitmap-scaled when moved to a monitor with other display scaling.
    AppContext.SetSwitch("Switch.System.Windows.DoNotScaleForDpiChanges", False)
    Start(args)
  End Sub

  ''' <summary>A separate method, so the WPF assemblies are resolved when it is
  '''   JIT-compiled rather than together with Main.</summary>
  <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
  Private Sub Start(args As String())
    Lang.Load()
    Lang.Use(Lang.Detect())

    ' app.Run(win) makes win the main window, so closing it ends the application.
    Dim app As New Application() With {.ShutdownMode = ShutdownMode.OnMainWindowClose}
    Theme.Apply(app)
    ' Only the first argument is compared, ignoring case; the full array goes on, so extras such
    ' as the PID from RelaunchFromTemp reach UninstallFromApps.
    If args.Length > 0 AndAlso String.Equals(args(0), Product.UninstallArg, StringComparison.OrdinalIgnoreCase) Then
      SetupProgram.UninstallFromApps(args)
      Return
    End If
    Dim win As Window = DirectCast(Embedded.LoadXaml("SetupWindow.xaml"), Window)
    Dim shell As New SetupShell(win)
    app.Run(win)
    ' Keeps shell reachable until the message loop returns.
    GC.KeepAlive(shell)
  End Sub

  ''' <summary>The safety prompt shared by both uninstall entry points.</summary>
  Public Function ConfirmUninstall(owner As Window) As Boolean
    Dim question = Lang.T("setup_uninstall_ask", Product.Name)
    ' Both variants default to No, so pressing Enter does not uninstall.
    Dim answer = If(owner Is Nothing,
      MessageBox.Show(question, Product.Name, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No),
      MessageBox.Show(owner, question, Product.Name, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No))
    Return answer = MessageBoxResult.Yes
  End Function
End Module
