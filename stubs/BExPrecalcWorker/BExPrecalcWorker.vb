' Stand-in for the precalculation worker that the service starts once per server. The real worker
' registers at a remote gateway and does the precalculation; this one only says through the
' service's remote trace that it started, with its arguments and process id, and runs until killed.
Module BExPrecalcWorker
    Sub Main()
        Dim lPort As String = CStr(Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("SAP.BusinessExplorer.Analyzer\BW_PRECALC").GetValue("IpcPort", "9090"))
        Dim lTrace As RemoteTraceIPC = Activator.GetObject(GetType(RemoteTraceIPC), "ipc://localhost:" & lPort & "/RemoteTraceIPC.rem")
        lTrace.WriteLine("BExPrecalcWorker started, pid " & Process.GetCurrentProcess().Id & ": " & Command())
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
