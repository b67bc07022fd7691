Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>The palette lives in Theme.xaml as a resource dictionary; the one thing
'''   not expressible as a control style -- the dark title bar via DWM -- is done in
'''   code, together with the icon read from the embedded ICO.</summary>
Friend Module Theme
  ''' <summary>Loads the palette dictionary as the application resources.</summary>
  Public Sub Apply(app As Application)
    ' Replaces the application resources as a whole.
    app.Resources = DirectCast(Embedded.LoadXaml("Theme.xaml"), ResourceDictionary)
  End Sub

  ''' <summary>Icon and dark title bar.</summary>
  Public Sub Dress(win As Window)
    ' OnLoad decodes at once, so the memory stream is not needed afterwards.
    Dim icon = New IconBitmapDecoder(New IO.MemoryStream(Embedded.ReadAll("icon.ico")), BitmapCreateOptions.None, BitmapCacheOption.OnLoad)
    win.Icon = icon.Frames(0)
    ' The window handle exists only from SourceInitialized on.
    AddHandler win.SourceInitialized, Sub(s, e) DarkTitleBar(win)
  End Sub

  <DllImport("dwmapi.dll")>
  Private Function DwmSetWindowAttribute(hwnd As IntPtr, attribute As Integer, ByRef value As Integer, size As Integer) As Integer
  End Function

  Private Sub DarkTitleBar(win As Window)
    Dim hwnd = New WindowInteropHelper(win).Handle
    Dim dark = 1
    ' 20 = DWMWA_USE_IMMERSIVE_DARK_MODE, 19 the equivalent attribute of older Windows 10 builds
    If DwmSetWindowAttribute(hwnd, 20, dark, 4) <> 0 Then DwmSetWindowAttribute(hwnd, 19, dark, 4)
    ' 35 = DWMWA_CAPTION_COLOR (Windows 11, 0x00BBGGRR)
    Dim c = DirectCast(win.FindResource("Back"), SolidColorBrush).Color
    ' Example: R 0x20, G 0x30, B 0x40 gives 0x00403020.
    Dim bgr = CInt(c.R) Or (CInt(c.G) << 8) Or (CInt(c.B) << 16)
    ' The result is unchecked; where attribute 35 is unsupported the call fails and the caption
    ' keeps its color.
    DwmSetWindowAttribute(hwnd, 35, bgr, 4)
  End Sub
End Module
