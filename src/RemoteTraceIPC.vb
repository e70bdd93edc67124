Public Class RemoteTraceIPC
    Inherits MarshalByRefObject

    ' Called through ipc://localhost:<IpcPort>/RemoteTraceIPC.rem to write into the service's trace.
    Public Sub WriteLine(ByVal iMessage As String)
        Trace.WriteLine(iMessage)
    End Sub
End Class
