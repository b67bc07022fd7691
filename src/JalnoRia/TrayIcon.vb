' Puts the application's icon in the notification area, turns left and right clicks into
' OpenRequested and MenuRequested, and shows balloon notes. The icon is loaded at the system's
' small-icon size for the current DPI, so the closest frame in the icon data is used rather than a
' scaled one. Dispose hides the icon before disposing it so it does not linger in the tray.
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Friend NotInheritable Class TrayIcon
    Implements IDisposable

    Public Event OpenRequested()
    Public Event MenuRequested()

    Private ReadOnly notify As NotifyIcon

    Public Sub New(iconData As Byte())
        Dim iconSize = SmallIconSize()
        notify = New NotifyIcon()
        Using s = New MemoryStream(iconData)
            ' The Icon constructor picks the frame in the icon data that best fits the requested
            ' size.
            notify.Icon = New Icon(s, New Size(iconSize, iconSize))
        End Using
        notify.Text = "NORRETRA 3MF CLEANER"
        AddHandler notify.MouseUp, AddressOf OnMouseUp
        notify.Visible = True
    End Sub

    Private Shared Function SmallIconSize() As Integer
        Try
            ' If user32 lacks either DPI-aware entry point, the call throws
            ' EntryPointNotFoundException and the older system-wide metric is used instead.
            Return GetSystemMetricsForDpi(49, GetDpiForSystem()) 'SM_CXSMICON
        Catch ex As EntryPointNotFoundException
            Return GetSystemMetrics(49)
        End Try
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetSystemMetrics(index As Integer) As Integer
    End Function
    <DllImport("user32.dll")>
    Private Shared Function GetSystemMetricsForDpi(index As Integer, dpi As UInteger) As Integer
    End Function
    <DllImport("user32.dll")>
    Private Shared Function GetDpiForSystem() As UInteger
    End Function

    Private Sub OnMouseUp(sender As Object, e As MouseEventArgs)
        ' Only left and right buttons raise events; other buttons are ignored.
        If e.Button = Windows.Forms.MouseButtons.Left Then RaiseEvent OpenRequested()
        If e.Button = Windows.Forms.MouseButtons.Right Then RaiseEvent MenuRequested()
    End Sub

    Public Sub ShowNote(title As String, text As String)
        notify.ShowBalloonTip(5000, title, text, ToolTipIcon.None)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        notify.Visible = False
        notify.Dispose()
    End Sub
End Class
