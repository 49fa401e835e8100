' Drives the tray notification window, the folder picker and the folder helper on the test's own
' thread. Input that would need a user is produced in code: a menu item is clicked with
' PerformClick, the window's events are raised through reflection, and a timer armed before a
' blocking call answers each modal dialog. The notification window is shared static state, so the
' test disposes and clears it before and after use.
Imports System.IO
Imports System.Windows.Forms
Imports CommonAPI.Forms
Imports WelroVo.Core
Imports Xunit

Public Class DesktopTests
    Private Shared Sub Raise(window As NotificationWindow, eventName As String)
        ' Visual Basic keeps an event's handlers in a private field named after the event plus
        ' Event. The delegate is invoked directly, so a handler must already be attached, or the
        ' field is Nothing and the call fails.
        CType(GetType(NotificationWindow).GetField(eventName & "Event", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(window), [Delegate]).DynamicInvoke()
    End Sub

    <Fact>
    Public Sub NotifyShowsTheTrayWindow()
        ' A window left by another test is disposed and dropped, so the first Notify below starts
        ' with none.
        NotificationsController.Dispose()
        NotificationsController.NotifyWindow = Nothing
        ' This first notification, given the Warning icon, creates no window; the next one, with
        ' the default icon, does.
        NotificationsController.Notify("nothing yet", "Info", NotificationsController.NotificationIcon.Warning)
        Assert.Null(NotificationsController.NotifyWindow)
        NotificationsController.Notify("The card was inserted", "SDC")
        Dim window = NotificationsController.NotifyWindow
        Assert.True(window.Visible)
        Assert.Equal("WelroVo SDC Control", window.Text)
        Dim items = window.ContextMenuStrip.Items
        Assert.Equal({"Services", "", "Exit"}, items.Cast(Of ToolStripItem).Select(Function(i) i.Text))
        Assert.Equal({"Start SDC", "Stop SDC", "", "Visit website", "Register"}, CType(items(0), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text))
        Assert.Contains("The card was inserted", window.Controls(0).Text)
        NotificationsController.Notify("Audit sent", "SDC", NotificationsController.NotificationIcon.Error)
        ' Later notifications reuse the same window and show their text in it.
        Assert.Same(window, NotificationsController.NotifyWindow)
        Assert.Contains("Audit sent", window.Controls(0).Text)
        Dim raised As New List(Of String)
        AddHandler NotificationsController.OnExitClicked, Sub() raised.Add("exit")
        AddHandler NotificationsController.IconDoubleClicked, Sub() raised.Add("icon")
        AddHandler NotificationsController.BaloonClicked, Sub() raised.Add("balloon")
        ' Item 2 is Exit, and clicking it raises OnExitClicked.
        items(2).PerformClick()
        Raise(window, "IconDoubleClicked")
        Raise(window, "BaloonClicked")
        Assert.Equal({"exit", "icon", "balloon"}, raised)
        Application.DoEvents()
        NotificationsController.Dispose()
        Assert.True(window.IsDisposed)
        NotificationsController.NotifyWindow = Nothing
        Dim owner As New Form
        ' The form behind the handle becomes the window's owner; the IntPtr.Zero call after it
        ' reuses the existing window.
        NotificationsController.NotifyWithOwner(owner.Handle, "Owned", "SDC")
        Assert.Same(owner, NotificationsController.NotifyWindow.Owner)
        NotificationsController.NotifyWithOwner(IntPtr.Zero, "Reused", "SDC")
        Assert.Contains("Reused", NotificationsController.NotifyWindow.Controls(0).Text)
        NotificationsController.Dispose()
        NotificationsController.NotifyWindow = Nothing
    End Sub

    ''' <summary>
    ''' Answers the dialog that opens next: OK, or Cancel.
    ''' </summary>
    Private Shared Sub Answer(ok As Boolean)
        ' A Windows Forms timer ticks through this thread's message loop, which a modal dialog
        ' keeps running, so it can click a button while the call that opened the dialog still
        ' blocks.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   ' Ticks before the dialog opens find no modal form and return;
                                   ' the timer stops at the first dialog it finds, so each Answer
                                   ' handles exactly one dialog.
                                   Dim dialog = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal)
                                   If dialog Is Nothing Then Return
                                   timer.Stop()
                                   Dim button = dialog.Controls.OfType(Of Button).First(Function(b) b.Text = If(ok, "OK", "Cancel"))
                                   button.PerformClick()
                               End Sub
        timer.Start()
    End Sub

    <Fact>
    Public Sub GetFolderReturnsTheChosenFolderOrNothing()
        Dim folder = NewFolder()
        Answer(True)
        Assert.Equal(folder, FileSystemHelper.GetFolder(folder))
        Answer(False)
        ' Cancel yields an empty string, not Nothing.
        Assert.Equal("", FileSystemHelper.GetFolder(folder))
        Answer(True)
        Assert.Equal(folder, FileSystemHelper.GetFolder(IntPtr.Zero, folder))
        Answer(False)
        Assert.Equal("", FileSystemHelper.GetFolder(IntPtr.Zero, folder))
    End Sub

    <Fact>
    Public Sub ElevationAndFolders()
        ' root is an administrator: nothing is relaunched.
        ServiceHelper.RelaunchIfNotAdmin()
        Dim name = "welrovo-" & Guid.NewGuid().ToString("N")
        ' CreateLocalFolders throws here, yet the folder already exists under the base directory,
        ' which the next line checks before the folder is removed.
        Assert.ThrowsAny(Of Exception)(Sub() FileSystemHelper.CreateLocalFolders(New List(Of String) From {name}))
        Assert.True(Directory.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)))
        Directory.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name))
    End Sub
End Class
