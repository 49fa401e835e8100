' Stand-in for the maker's CommonAPI.Forms.NotificationWindow: a small window that owns a tray
' icon; the items it is built with are the menu of the icon and of the window, and a
' notification shows as the icon's balloon and as the window's text.
Imports System.Drawing
Imports System.Windows.Forms

Namespace CommonAPI.Forms

    Public Class NotificationWindow
        Inherits Form

        Private ReadOnly trayIcon As New NotifyIcon With {.Icon = SystemIcons.Information, .Visible = True}
        Private ReadOnly message As New Label With {.Dock = DockStyle.Fill, .Font = New Font(FontFamily.GenericSansSerif, 12)}

        Public Event IconDoubleClicked()
        Public Event BaloonClicked()

        Public Sub New(items As ToolStripItemCollection)
            Size = New Size(360, 140)
            ContextMenuStrip = New ContextMenuStrip()
            ContextMenuStrip.Items.AddRange(items)
            trayIcon.ContextMenuStrip = ContextMenuStrip
            Controls.Add(message)
            AddHandler trayIcon.DoubleClick, Sub() RaiseEvent IconDoubleClicked()
            AddHandler trayIcon.BalloonTipClicked, Sub() RaiseEvent BaloonClicked()
        End Sub

        Public Sub Notify(msg As String, title As String, Optional icon As ToolTipIcon = ToolTipIcon.None)
            message.Text = title & vbNewLine & msg
            trayIcon.ShowBalloonTip(5000, title, msg, icon)
        End Sub

        Public Sub SetNotifyIcon(icon As Icon)
            trayIcon.Icon = icon
        End Sub

        Public Sub SetNotifyIconTitle(title As String)
            trayIcon.Text = title
            Text = title
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then trayIcon.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
