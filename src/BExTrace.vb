Public Class BExTrace
    ' Sends the service's trace to BExPrecServiceMulti.log beside the service assembly.
    Public Shared Sub Init()
        Trace.Listeners.Add(New TextWriterTraceListener(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location) & "\BExPrecServiceMulti.log"))
    End Sub
End Class
