' Runs the service as the host does, OnStart and OnStop, on a registry of the tests' own.
Public Class TestService
    Inherits BExPrecServiceMulti

    ''' <summary>
    ''' OnStart and OnStop are protected, so these wrappers let the tests drive the service as a
    ''' service host would.
    ''' </summary>
    Public Sub Begin()
        OnStart(Nothing)
    End Sub

    Public Sub Finish()
        OnStop()
    End Sub
End Class

Public Class ServiceFixture
    Implements IDisposable

    ''' <summary>
    ''' This is stored as IpcPort below, so both the worker stub and
    ''' ClientWritesIntoTheTraceThroughIpc reach the service's trace through the same port.
    ''' </summary>
    Public Const Port As String = "19090"
    ''' <summary>
    ''' This is the file that BExTrace.Init adds as a trace listener, beside the service assembly.
    ''' </summary>
    Public Shared ReadOnly LogPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(BExPrecServiceMulti).Assembly.Location), "BExPrecServiceMulti.log")
    ''' <summary>
    ''' The Guid gives each fixture its own registry directory, which Dispose deletes.
    ''' </summary>
    Private ReadOnly pRegistry As String = IO.Path.Combine(IO.Path.GetTempPath(), "precalc-registry-" & Guid.NewGuid().ToString())
    Private ReadOnly pService As TestService

    Public Sub New()
        ' Clearing the log first means log offsets and Contains checks only see lines from this
        ' run.
        IO.File.Delete(LogPath)
        ' This is set before any key is created, so the keys below go into the tests' own registry
        ' directory.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", pRegistry)
        Using lBase As RegistryKey = Registry.ClassesRoot.CreateSubKey("SAP.BusinessExplorer.Analyzer\BW_PRECALC")
            lBase.SetValue("IpcPort", Port)
            Using lServer As RegistryKey = lBase.CreateSubKey("Servers\server1")
                lServer.SetValue("PROGID", "PRECALC01")
                lServer.SetValue("GWHOST", "host1")
                lServer.SetValue("GWSERVICE", "gw00")
            End Using
            ' server2 has no GWHOST, so its worker is expected to get an empty "-g" in cServer2.
            Using lServer As RegistryKey = lBase.CreateSubKey("Servers\server2")
                lServer.SetValue("PROGID", "PRECALC02")
                lServer.SetValue("GWSERVICE", "gw01")
            End Using
        End Using
        pService = New TestService()
        ' The fixture's service starts once and its workers are shared by every test in the class.
        pService.Begin()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        pService.Finish()
        IO.Directory.Delete(pRegistry, True)
    End Sub
End Class

Public Class BExPrecServiceMultiTests
    Implements IClassFixture(Of ServiceFixture)

    ''' <summary>
    ''' Each expected line is built from "-a" plus PROGID, "-g" plus GWHOST, "-x" plus GWSERVICE,
    ''' then the server's key name.
    ''' </summary>
    Const cServer1 As String = "-aPRECALC01 -ghost1 -xgw00 server1"
    Const cServer2 As String = "-aPRECALC02 -g -xgw01 server2"

    Private Shared Function ReadLog() As String
        ' FileShare.ReadWrite lets the log be read while the trace listener still holds it open
        ' for writing.
        Using lReader As New IO.StreamReader(New IO.FileStream(ServiceFixture.LogPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
            Return lReader.ReadToEnd()
        End Using
    End Function

    ' Arguments -> process id of the workers that said they started after position iFrom of the log,
    ' the latest start of each, once there are at least iCount of them.
    Private Shared Function WaitForWorkers(ByVal iFrom As Integer, ByVal iCount As Integer) As Dictionary(Of String, Integer)
        Dim lWorkers As New Dictionary(Of String, Integer)
        ' There are up to 100 passes 100 ms apart, about ten seconds, and whatever was found is
        ' returned even if it is fewer than iCount.
        For lTry As Integer = 1 To 100
            For Each lMatch As Match In Regex.Matches(ReadLog().Substring(iFrom), "BExPrecalcWorker started, pid (\d+): (.*?)\r?\n")
                ' A later start for the same arguments overwrites the earlier pid, so the entry
                ' for a restarted worker holds its newest process.
                lWorkers(lMatch.Groups(2).Value) = CInt(lMatch.Groups(1).Value)
            Next
            If lWorkers.Count >= iCount Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return lWorkers
    End Function

    Private Shared Function IsRunning(ByVal iPid As Integer) As Boolean
        Try
            ' GetProcessById throws ArgumentException when no process has that id, so a worker
            ' that is gone counts as not running.
            Return Not Process.GetProcessById(iPid).HasExited
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    <Fact>
    Public Sub StartRunsOneWorkerPerServerWithItsArgumentsAndTracesIt()
        Dim lWorkers As Dictionary(Of String, Integer) = WaitForWorkers(0, 2)
        Dim lLog As String = ReadLog()
        Assert.Contains("Remote Trace enabled", lLog)
        Assert.Contains("I,611,Starting Precalcservice server1,server1", lLog)
        Assert.Contains("I,611,Starting Precalcservice server2,server2", lLog)
        Assert.Contains("I,613,All Instances initialized. Host started", lLog)
        ' Sorting the keys makes the comparison independent of the order in which the workers
        ' logged their starts.
        Assert.Equal({cServer1, cServer2}, lWorkers.Keys.OrderBy(Function(lArgs) lArgs))
        Assert.All(lWorkers.Values, Sub(lPid) Assert.True(IsRunning(lPid)))
    End Sub

    <Fact>
    Public Sub KilledWorkerIsStartedAgainWithTheSameArguments()
        Dim lPid As Integer = WaitForWorkers(0, 2)(cServer1)
        ' The mark is taken before the kill, so only starts logged after it are counted.
        Dim lMark As Integer = ReadLog().Length
        Process.GetProcessById(lPid).Kill()
        Dim lRestarted As Dictionary(Of String, Integer) = WaitForWorkers(lMark, 1)
        Assert.Equal({cServer1}, lRestarted.Keys)
        Assert.True(IsRunning(lRestarted(cServer1)))
    End Sub

    <Fact>
    Public Sub StopKillsEveryWorkerAndNoneComesBack()
        ' A second service is used so that stopping it leaves the fixture's workers running for
        ' the other tests.
        Dim lService As New TestService()
        Dim lMark As Integer = ReadLog().Length
        lService.Begin()
        Dim lWorkers As Dictionary(Of String, Integer) = WaitForWorkers(lMark, 2)
        Assert.Equal(2, lWorkers.Count)
        lMark = ReadLog().Length
        lService.Finish()
        Threading.Thread.Sleep(3000)
        Assert.All(lWorkers.Values, Sub(lPid) Assert.False(IsRunning(lPid)))
        ' With iCount 0 the first pass returns at once, so this checks that no start was logged
        ' after Finish.
        Assert.Empty(WaitForWorkers(lMark, 0))
    End Sub

    <Fact>
    Public Sub ClientWritesIntoTheTraceThroughIpc()
        Dim lLine As String = "remote line " & Guid.NewGuid().ToString()
        ' The proxy's WriteLine runs in the service process, and the Guid makes the line unique to
        ' this test.
        Dim lTrace As RemoteTraceIPC = Activator.GetObject(GetType(RemoteTraceIPC), "ipc://localhost:" & ServiceFixture.Port & "/RemoteTraceIPC.rem")
        lTrace.WriteLine(lLine)
        Assert.Contains(lLine, ReadLog())
    End Sub
End Class
