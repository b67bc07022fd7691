Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Applies the app's look: theme resources from embedded XAML, the window icon from the first frame
''' of an embedded icon, and title-bar attributes through DWM. Dress must be called before the
''' window's handle exists, because the title-bar work waits for SourceInitialized.
''' </summary>
Friend Module Theme

    Public Sub Apply(app As Application)
        app.Resources = DirectCast(Embedded.LoadXaml("Theme.xaml"), ResourceDictionary)
    End Sub

    Public Sub Dress(win As Window)
        Dim icon As New IconBitmapDecoder(New MemoryStream(Embedded.ReadAll("icon.ico")),
                                          BitmapCreateOptions.None, BitmapCacheOption.OnLoad)
        win.Icon = icon.Frames(0)
        AddHandler win.SourceInitialized, Sub(s As Object, e As EventArgs) DarkTitleBar(win)
    End Sub

    Private Sub DarkTitleBar(win As Window)
        Dim hwnd As IntPtr = New WindowInteropHelper(win).Handle
        Dim enabled As Integer = 1
        ' If attribute 20 is rejected (nonzero result), attribute 19 is tried with the same value.
        If DwmSetWindowAttribute(hwnd, 20, enabled, 4) <> 0 Then
            DwmSetWindowAttribute(hwnd, 19, enabled, 4)
        End If
        Dim back As Color = DirectCast(win.FindResource("Back"), SolidColorBrush).Color
        ' Packs the color as 0x00BBGGRR, so R=0x20, G=0x30, B=0x40 gives 0x403020.
        Dim colorRef As Integer = CInt(back.R) Or CInt(back.G) << 8 Or CInt(back.B) << 16
        DwmSetWindowAttribute(hwnd, 35, colorRef, 4)
    End Sub

    <DllImport("dwmapi.dll")>
    Private Function DwmSetWindowAttribute(hwnd As IntPtr, attribute As Integer, ByRef value As Integer, size As Integer) As Integer
    End Function

End Module
