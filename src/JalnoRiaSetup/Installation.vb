Imports Microsoft.Win32

''' <summary>Pure facts and actions about this machine: where the app lives, what is
'''   installed, and installing or removing it. The program itself is embedded in the
'''   setup.exe, so installing is "writing files", not extracting from a ZIP.</summary>
Friend Module Installation
  Private Const UninstallerName As String = "uninstall.exe"
  Private Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"
  ''' <summary>
  ''' Kept under HKCU like the install folder, so no elevation is needed.
  ''' </summary>
  Private Const UninstallKey As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\NORRETRA 3MF CLEANER"

  ''' <summary>Per-user install root, versionless so every update reuses the same folder.</summary>
  Public ReadOnly Property Folder As String
    Get
      Dim local = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
      Return System.IO.Path.Combine(local, "Programs", "NORRETRA 3MF CLEANER")
    End Get
  End Property
  Public ReadOnly Property AppPath As String
    Get
      Return System.IO.Path.Combine(Folder, Product.ExeName)
    End Get
  End Property
  Private ReadOnly Property UninstallerPath As String
    Get
      Return System.IO.Path.Combine(Folder, UninstallerName)
    End Get
  End Property
  Private ReadOnly Property StartMenuLink As String
    Get
      Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Programs), Product.Name & ".lnk")
    End Get
  End Property
  Private ReadOnly Property DesktopLink As String
    Get
      Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), Product.Name & ".lnk")
    End Get
  End Property

  ''' <summary>Full path of the running setup.exe, copied as uninstall.exe on install.</summary>
  Public ReadOnly Property SelfPath As String
    Get
      Return Reflection.Assembly.GetExecutingAssembly().Location
    End Get
  End Property

  ''' <summary>Installed version, read from the uninstall registry entry;
  '''   <c>Nothing</c> when the program is not installed.</summary>
  Public Function InstalledVersion() As String
    ' A missing exe counts as not installed, even if the registry entry survives.
    If Not IO.File.Exists(AppPath) Then Return Nothing
    Using key = Registry.CurrentUser.OpenSubKey(UninstallKey)
      ' Installed but with no readable DisplayVersion string, the version shows as "?".
      Return If(TryCast(If(key Is Nothing, Nothing, key.GetValue("DisplayVersion")), String), "?")
    End Using
  End Function
  Public Function HasDesktopLink() As Boolean
    Return IO.File.Exists(DesktopLink)
  End Function
  Public Function HasAutostart() As Boolean
    Using key = Registry.CurrentUser.OpenSubKey(RunKey)
      Return key IsNot Nothing AndAlso key.GetValue(Product.Name) IsNot Nothing
    End Using
  End Function

  ''' <summary>Overwriting a running binary fails, so no install or uninstall runs
  '''   while the app is up.</summary>
  Private Sub EnsureNotRunning()
    ' The name only finds candidates; the path check below spares same-named programs elsewhere.
    For Each p In Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(Product.ExeName))
      Try
        If String.Equals(p.MainModule.FileName, AppPath, StringComparison.OrdinalIgnoreCase) Then
          Throw New SetupError("setup_running", Product.Name)
        End If
      Catch ex As SetupError
        Throw
      Catch
        'inaccessible process (elevated, exited), cannot count
      End Try
    Next
  End Sub

  ''' <summary>Installs or updates: writes the app, the uninstaller, both shortcuts and
  '''   the Explorer uninstall entry. Repeated calls update in place.</summary>
  Public Sub Install(desktop As Boolean, autostart As Boolean)
    EnsureNotRunning()
    IO.Directory.CreateDirectory(Folder)

    ' The app is written before the uninstaller, so the size sum below finds both files.
    WriteFile(AppPath, Embedded.ReadAll("app.exe"))
    ' When run as the installed uninstall.exe, copying would target the running file itself.
    If Not String.Equals(SelfPath, UninstallerPath, StringComparison.OrdinalIgnoreCase) Then
      WriteFile(UninstallerPath, IO.File.ReadAllBytes(SelfPath))
    End If

    Shortcut.Create(StartMenuLink, AppPath, "")
    If desktop Then
      Shortcut.Create(DesktopLink, AppPath, "")
    Else
      DeleteFile(DesktopLink)
    End If

    ' CreateSubKey opens or creates, so key is never Nothing here.
    Using key = Registry.CurrentUser.CreateSubKey(RunKey)
      If autostart Then
        ' Quoted because the path contains spaces.
        key.SetValue(Product.Name, """" & AppPath & """ " & Product.TrayArg)
      Else
        ' False means no exception when the value is absent.
        key.DeleteValue(Product.Name, False)
      End If
    End Using

    Using key = Registry.CurrentUser.CreateSubKey(UninstallKey)
      key.SetValue("DisplayName", Product.Name)
      key.SetValue("DisplayVersion", Product.Version)
      key.SetValue("Publisher", Product.Publisher)
      key.SetValue("DisplayIcon", AppPath)
      key.SetValue("InstallLocation", Folder)
      key.SetValue("UninstallString", """" & UninstallerPath & """ " & Product.UninstallArg)
      ' Hides the Modify and Repair actions in the Apps list.
      key.SetValue("NoModify", 1, RegistryValueKind.DWord)
      key.SetValue("NoRepair", 1, RegistryValueKind.DWord)
      ' The size is in KB. Example: 3,000,000 + 500,000 bytes gives 3,500,000 \ 1024 = 3417.
      Dim total As Long = New IO.FileInfo(AppPath).Length + New IO.FileInfo(UninstallerPath).Length
      key.SetValue("EstimatedSize", CInt(total \ 1024), RegistryValueKind.DWord)
    End Using
  End Sub

  ''' <summary>Removes everything the installation wrote, including the uninstaller
  '''   itself; the caller must have moved itself out of the folder first.</summary>
  Public Sub Uninstall()
    EnsureNotRunning()
    ' Opened writable; Nothing when the Run key never existed.
    Using key = Registry.CurrentUser.OpenSubKey(RunKey, True)
      If key IsNot Nothing Then key.DeleteValue(Product.Name, False)
    End Using
    DeleteFile(StartMenuLink)
    DeleteFile(DesktopLink)
    DeleteFile(AppPath)
    ' This fails while the file is the running process, hence the relaunch from temp.
    DeleteFile(UninstallerPath)
    Try
      ' Only an empty folder is removed, so files placed there by others stay.
      If IO.Directory.Exists(Folder) AndAlso Not IO.Directory.EnumerateFileSystemEntries(Folder).Any() Then
        IO.Directory.Delete(Folder)
      End If
    Catch ex As IO.IOException
    End Try
    ' Removed last, so an earlier failure leaves the Apps entry for another try. False: a missing
    ' key is no error.
    Registry.CurrentUser.DeleteSubKeyTree(UninstallKey, False)
  End Sub

  ''' <summary>The new bytes go in beside the target first and only then replace it.</summary>
  Private Sub WriteFile(target As String, data As Byte())
    Dim incoming = target & ".new"
    ' If this write fails, the existing target stays intact; a leftover .new is simply
    ' overwritten.
    IO.File.WriteAllBytes(incoming, data)
    ' File.Move throws when the destination exists.
    If IO.File.Exists(target) Then IO.File.Delete(target)
    IO.File.Move(incoming, target)
  End Sub
  Private Sub DeleteFile(target As String)
    If IO.File.Exists(target) Then IO.File.Delete(target)
  End Sub

  Public Function RunningFromInstallFolder() As Boolean
    ' Directory compare: neither side ends with a separator.
    Return String.Equals(IO.Path.GetDirectoryName(SelfPath), Folder, StringComparison.OrdinalIgnoreCase)
  End Function

  ''' <summary>Re-runs this setup.exe out of the install folder so it can remove the
  '''   folder it lives in.</summary>
  Public Sub RelaunchFromTemp()
    ' Eight random hex characters avoid clashing with an earlier copy; File.Copy throws on an
    ' existing name.
    Dim tmp As String = IO.Path.Combine(IO.Path.GetTempPath(), Product.Name & " uninstall " & Guid.NewGuid().ToString("N").Substring(0, 8) & ".exe")
    IO.File.Copy(SelfPath, tmp)
    ' This process id is passed as the second argument after the mode switch.
    Dim psi As New Diagnostics.ProcessStartInfo(tmp, Product.UninstallArg & " " & Diagnostics.Process.GetCurrentProcess().Id.ToString()) With {.UseShellExecute = False}
    Diagnostics.Process.Start(psi)
  End Sub

  ''' <summary>Deletes this copy a few seconds after it exits: a ping as the delay,
  '''   then del. Only runs from the user's temp folder, matching what the relaunch
  '''   above guarantees, so that del /f /q never runs on another path.</summary>
  Public Sub DeleteSelfLater()
    ' GetTempPath ends with a backslash and GetDirectoryName does not, so both are trimmed.
    Dim dir As String = IO.Path.GetDirectoryName(SelfPath).TrimEnd("\"c)
    If Not String.Equals(dir, IO.Path.GetTempPath().TrimEnd("\"c), StringComparison.OrdinalIgnoreCase) Then Return
    Dim cmd As String = IO.Path.Combine(Environment.SystemDirectory, "cmd.exe")
    ' Three pings are about a second apart, roughly two seconds for this process to exit and
    ' release its file. /d skips AutoRun commands.
    Dim psi As New Diagnostics.ProcessStartInfo(cmd, "/d /c ping 127.0.0.1 -n 3 >nul & del /f /q """ & SelfPath & """") With {.UseShellExecute = False, .CreateNoWindow = True, .WindowStyle = Diagnostics.ProcessWindowStyle.Hidden}
    Diagnostics.Process.Start(psi)
  End Sub
End Module
