Imports Microsoft.Win32
Imports JalnoRia

''' <summary>The setup's facts and removal on an installed layout that the test lays out.</summary>
<Collection("registry")>
Public Class InstallationTests
    Implements IDisposable

    ''' <summary>
    ''' These tests use real keys under HKCU and the real Installation.Folder. Their xUnit
    ''' "registry" collection keeps them from running in parallel with other tests in that
    ''' collection.
    ''' </summary>
    Private Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const UninstallKey As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\NORRETRA 3MF CLEANER"
    Private ReadOnly uninstaller As String = Path.Combine(Installation.Folder, "uninstall.exe")

    ''' <summary>
    ''' DeleteSubKeyTree with False does not throw when the key is already gone, as it is after a
    ''' test that ran Uninstall.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Installation.Folder) Then Directory.Delete(Installation.Folder, True)
        Registry.CurrentUser.DeleteSubKeyTree(UninstallKey, False)
    End Sub

    ''' <summary>
    ''' Writes the app and uninstaller files, the autostart Run value (quoted app path plus --tray)
    ''' and the uninstall key. With version Nothing, the key is created without DisplayVersion.
    ''' </summary>
    Private Sub LayOut(version As String)
        Directory.CreateDirectory(Installation.Folder)
        File.WriteAllText(Installation.AppPath, "app")
        File.WriteAllText(uninstaller, "setup")
        ' CreateSubKey opens the key if it exists, so laying out twice does not fail.
        Using key = Registry.CurrentUser.CreateSubKey(RunKey)
            key.SetValue("NORRETRA 3MF CLEANER", """" & Installation.AppPath & """ --tray")
        End Using
        Using key = Registry.CurrentUser.CreateSubKey(UninstallKey)
            If version IsNot Nothing Then key.SetValue("DisplayVersion", version)
        End Using
    End Sub

    <Fact>
    Public Sub UninstallRemovesWhatInstallWrote()
        LayOut("1.2")
        Assert.True(Installation.HasAutostart())

        Installation.Uninstall()

        Assert.False(Directory.Exists(Installation.Folder))
        Assert.False(Installation.HasAutostart())
        ' OpenSubKey returns Nothing when the key no longer exists.
        Assert.Null(Registry.CurrentUser.OpenSubKey(UninstallKey))
        Assert.Null(Installation.InstalledVersion())
    End Sub

    <Fact>
    Public Sub UninstallKeepsAFolderThatHoldsOtherFiles()
        LayOut("1.2")
        Dim other = Path.Combine(Installation.Folder, "notes.txt")
        File.WriteAllText(other, "mine")

        Installation.Uninstall()

        ' Uninstall is expected to delete only the files it installed and to leave the folder when
        ' anything else remains in it.
        Assert.True(File.Exists(other))
        Assert.False(File.Exists(Installation.AppPath))
        Assert.False(File.Exists(uninstaller))
    End Sub

    <Fact>
    Public Sub InstalledVersionFollowsTheExeAndTheRegistry()
        ' Nothing is laid out yet, so no version is expected. This relies on Dispose having
        ' cleaned up after earlier tests.
        Assert.Null(Installation.InstalledVersion())
        LayOut("1.1")
        Assert.Equal("1.1", Installation.InstalledVersion())
        Registry.CurrentUser.DeleteSubKeyTree(UninstallKey)
        ' With the app file still present but the uninstall key gone, the version is expected to
        ' be "?" rather than Nothing.
        Assert.Equal("?", Installation.InstalledVersion())
    End Sub
End Class
