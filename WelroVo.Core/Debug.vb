''' <summary>
''' Implements ILogger by writing each message to the debugger output. Only the shared WriteLine
''' also appends a timestamped "time &gt;&gt; message" line to the process-wide LogHistory buffer.
''' </summary>
Public Class Debug
    Implements ILogger

    Public Shared Property LogHistory As New Text.StringBuilder

    Public Sub Log(e As String) Implements ILogger.Log
        System.Diagnostics.Debug.WriteLine(e)
    End Sub

    Public Sub LogError(e As String) Implements ILogger.LogError
        System.Diagnostics.Debug.WriteLine(e)
    End Sub

    Public Shared Sub WriteLine(e As String)
        LogHistory.AppendLine(Now.ToString() + " >> " + e)
        System.Diagnostics.Debug.WriteLine(e)
    End Sub
End Class
