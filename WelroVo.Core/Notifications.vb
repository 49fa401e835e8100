' Module-level notification window reference and application ID; Initialize does nothing.
Imports CommonApi.Forms

Public Module Notifications
    Public NotifyWindow As NotificationWindow
    Public ApplicationID = "UpdateMe"

    Sub Initialize()

    End Sub
End Module
