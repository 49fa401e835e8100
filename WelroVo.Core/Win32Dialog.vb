' Locates a FolderBrowserDialog's native window and its tree view with user32 calls so the
' selected folder can be brought into view.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Module Win32Dialog
    Public Declare Function SendMessageW Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal msg As UInteger, ByVal wParam As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal lParam As String) As IntPtr
    Public Declare Function FindWindowExW Lib "user32.dll" (ByVal hWndParent As IntPtr, ByVal hWndChildAfter As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpszClass As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpszWindow As String) As IntPtr
    Public Declare Function GetWindow Lib "user32" (ByVal hwnd As IntPtr, ByVal wCmd As Integer) As IntPtr
    Public Declare Function GetDesktopWindow Lib "user32" () As IntPtr
    Public Declare Function GetClassName Lib "user32" Alias "GetClassNameA" (ByVal hwnd As IntPtr, ByVal lpClassName As Text.StringBuilder, ByVal nMaxCount As Integer) As Integer

    Private My_save_dir = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\My-Saves"
    ''' <summary>
    ''' Call this while the dialog is opening for the given owner handle. It returns silently if the
    ''' dialog or its tree view cannot be found.
    ''' </summary>
    Sub FolderBrowserDialog_EnsureVisible(FB As FolderBrowserDialog, _Owner As IntPtr)
        Dim DialogHwnd As IntPtr

        Dim ClassBuf As New Text.StringBuilder(256)

        ' Gives the dialog a short head start before the top-level windows are scanned.
        Threading.Thread.Sleep(50)

        DialogHwnd = GetDesktopWindow

        DialogHwnd = GetWindow(DialogHwnd, GW.CHILD)

        ' Walks top-level windows from the desktop's first child and stops at the first one owned
        ' by _Owner whose class is the standard dialog class "#32770".
        While Not DialogHwnd = IntPtr.Zero
            If GetWindow(DialogHwnd, GW.OWNER) = _Owner Then
                ' Reads at most 255 characters into the 256-capacity buffer.
                GetClassName(DialogHwnd, ClassBuf, 255)

                If ClassBuf.ToString = "#32770" Then
                    Exit While
                End If
            End If

            DialogHwnd = GetWindow(DialogHwnd, GW.HWNDNEXT)
        End While

        If DialogHwnd = IntPtr.Zero Then
            Return
        End If

        Dim File_BrowserControl As IntPtr = IntPtr.Zero
        Dim Address_TreeView As IntPtr = IntPtr.Zero

        Dim counter = 0

        ' Each pass moves to the next child of the dialog and looks for a SysTreeView32 inside it.
        ' The loop gives up after 1000 passes, which means at least about 5 seconds of 5 ms
        ' sleeps.
        Do
            counter += 1

            If counter > 1000 Then
                Return
            Else
                File_BrowserControl = FindWindowExW(DialogHwnd, File_BrowserControl, Nothing, Nothing)
                Address_TreeView = FindWindowExW(File_BrowserControl, IntPtr.Zero, "SysTreeView32", Nothing)

                Threading.Thread.Sleep(5)
            End If
        Loop Until Address_TreeView <> IntPtr.Zero

        ' Sends the selected path to the dialog, and messages the tree view only when that call
        ' returns zero.
        If SendMessageW(DialogHwnd, 1130, 1, FB.SelectedPath) = IntPtr.Zero Then
            SendMessageW(Address_TreeView, 7, 0, Nothing)
        End If
    End Sub

    Public Enum GW As Integer
        HWNDFIRST = 0
        HWNDLAST = 1
        HWNDNEXT = 2
        HWNDPREV = 3
        OWNER = 4
        CHILD = 5
        ENABLEDPOPUP = 6
    End Enum
End Module
