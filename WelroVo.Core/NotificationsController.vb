' Shows tray balloon notifications through one shared NotificationWindow. The Notify and
' NotifyWithOwner paths create that window on first use from the shared ToolTip and Icon
' properties. InitWindow builds the tray menu and re-raises the window's double-click and
' balloon-click events, plus the Exit item's click, as shared events for callers to handle.
' GetIcon translates NotificationIcon into the WinForms ToolTipIcon, and Dispose closes the
' window.
Imports CommonApi.Forms
Imports System.Drawing
Imports System.Windows.Forms

Public Class NotificationsController
    Public Shared Property NotifyWindow As NotificationWindow

    ''' <summary>
    ''' Unlike the two-argument overload, this one does nothing when no window exists yet.
    ''' </summary>
    Public Shared Sub Notify(msg As String, title As String, IconId As NotificationIcon)
        If NotifyWindow IsNot Nothing Then
            NotifyWindow.Notify(msg, title, GetIcon(IconId))
        End If
    End Sub
    Public Enum NotificationIcon
        Info = 0
        Warning = 1
        [Error] = 2
    End Enum

    Public Shared Event OnExitClicked()
    Public Shared Event IconDoubleClicked()
    Public Shared Event BaloonClicked()

    Public Shared Property DefaultIcon As NotificationIcon = NotificationIcon.Info

    Public Shared Sub Notify(msg As String, title As String)
        If NotifyWindow IsNot Nothing Then
            NotifyWindow.Notify(msg, title, GetIcon(DefaultIcon))
        Else
            ' Set ToolTip and Icon before the first call, because they are only read when the
            ' window is created here.
            InitWindow(ToolTip, Icon)
            NotifyWindow.Show()
            NotifyWindow.Notify(msg, title, GetIcon(DefaultIcon))
        End If
    End Sub

    ''' <summary>
    ''' Does nothing if no window was ever created.
    ''' </summary>
    Public Shared Sub Dispose()
        If NotifyWindow IsNot Nothing Then
            NotifyWindow.Close()
            NotifyWindow.Dispose()
        End If
    End Sub
    Public Shared Sub InitWindow(Optional ToolTip As String = "", Optional icon As Icon = Nothing)

        Dim toolstripheader As New ToolStrip
        ' The item collection is owned by the throwaway ToolStrip header and becomes the tray menu
        ' passed to NotificationWindow.
        Dim tols As New ToolStripItemCollection(toolstripheader, New ToolStripItem() {})
        Dim services As New ToolStripMenuItem("Services")
        Dim sep As New ToolStripSeparator
        services.DropDownItems.Add(New ToolStripMenuItem("Start SDC"))
        services.DropDownItems.Add(New ToolStripMenuItem("Stop SDC"))

        services.DropDownItems.Add(New ToolStripSeparator)
        services.DropDownItems.Add(New ToolStripMenuItem("Visit website"))
        services.DropDownItems.Add(New ToolStripMenuItem("Register"))


        tols.Add(services)
        tols.Add(sep)
        Dim btnExit As New ToolStripMenuItem("Exit")

        ' Only the Exit item is wired here, and its click is surfaced as the shared OnExitClicked
        ' event.
        AddHandler btnExit.Click, Sub() RaiseEvent OnExitClicked()
        tols.Add(btnExit)

        NotifyWindow = New NotificationWindow(tols)


        ' The tooltip title is set in both branches, but a custom tray icon is set only when one
        ' is supplied.
        If icon IsNot Nothing Then
            NotifyWindow.SetNotifyIcon(icon)
            NotifyWindow.SetNotifyIconTitle(ToolTip)
        Else
            NotifyWindow.SetNotifyIconTitle(ToolTip)
        End If


        ' Forwards the window's events so subscribers never need to reach NotificationWindow
        ' directly.
        AddHandler NotifyWindow.IconDoubleClicked, Sub() RaiseEvent IconDoubleClicked()
        AddHandler NotifyWindow.BaloonClicked, Sub() RaiseEvent BaloonClicked()
    End Sub


    Public Shared Property Icon As Icon = Nothing
    Public Shared Property ToolTip As String = "WelroVo" + " SDC Control"

    ''' <summary>
    ''' The owner handle is used only when this call creates the window; an existing window ignores
    ''' it.
    ''' </summary>
    Public Shared Sub NotifyWithOwner(owner As IntPtr, msg As String, title As String)
        If NotifyWindow IsNot Nothing Then
            NotifyWindow.Notify(msg, title)
        Else
            Dim newOwner As IWin32Window = New WindowWrapper(owner)
            InitWindow(ToolTip, Icon)
            NotifyWindow.Show(newOwner)
            NotifyWindow.Notify(msg, title, GetIcon(DefaultIcon))
        End If
    End Sub

    ''' <summary>
    ''' Values outside the enum map to ToolTipIcon.None; for example, CType(7, NotificationIcon)
    ''' shows no icon.
    ''' </summary>
    Private Shared Function GetIcon(IconId As NotificationIcon) As ToolTipIcon
        Select Case IconId
            Case NotificationIcon.Info : Return ToolTipIcon.Info
            Case NotificationIcon.Warning : Return ToolTipIcon.Warning
            Case NotificationIcon.Error : Return ToolTipIcon.Error
            Case Else : Return ToolTipIcon.None
        End Select
    End Function

    ''' <summary>
    ''' Adapts a raw window handle to IWin32Window so it can be passed to Show as the owner.
    ''' </summary>
    Public Class WindowWrapper
        Implements IWin32Window
        Private _hwnd As IntPtr

        Public Sub New(handle As IntPtr)
            _hwnd = handle
        End Sub

        Private ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
            Get
                Return _hwnd
            End Get
        End Property
    End Class
End Class
