Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc
Imports System.Collections
Imports System.Threading
Imports System.Configuration.Install
Imports System.Drawing
Imports Microsoft.Win32


Public Class BExMessageDisplay
    Public Shared Function Show(ByVal iTitle As String, ByVal iMessage As String, ByVal iButtons As MessageBoxButtons, ByVal iIcons As MessageBoxIcon) As DialogResult
        Dim lDummyForm As New Form()
        With lDummyForm
            ' must set Size, otherwise anchoring of the error
            ' form will be scaled down because it is proportional
            ' to the parent
            .Size = New System.Drawing.Size(1, 1)
            .StartPosition = FormStartPosition.Manual
            Dim lcurr As System.Drawing.Rectangle = SystemInformation.VirtualScreen
            .Location = New Point(lcurr.Bottom + 10, lcurr.Right + 10)
            .Show()
            .Focus()
            .BringToFront()
            .TopMost = True
        End With
        ' Giving the message box this form as owner, set TopMost, is meant to bring it in front of
        ' other windows.
        Show = MessageBox.Show(lDummyForm, iMessage, iTitle, iButtons, iIcons)
        ' MessageBox.Show is modal, so the form is disposed only after the user closes the box.
        lDummyForm.Dispose()
    End Function
End Class
    
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class BExPrecServiceMulti
    Inherits System.ServiceProcess.ServiceBase

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer

    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        CanHandlePowerEvent = True
        CanHandleSessionChangeEvent = True
        CanPauseAndContinue = True
        CanShutdown = True
        ServiceName = "SAP BW Precalculation Service Multi Instance"
    End Sub

    'The name on to the Registry where the precalc servers are defined
    Const cRegKeyBase = "SAP.BusinessExplorer.Analyzer\BW_PRECALC"
    Private pQuit As Boolean = False
    ' Hashtable: Key: Instance Name (String)
    '            Value: Process 
    Private pProcList As Hashtable = New Hashtable()


    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub


    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New BExPrecServiceMulti()}

        ' Run blocks until the service stops.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' start the tracing
    Shared Sub New()
        ' This runs before Main, so tracing is ready before the service object exists.
        BExTrace.Init()
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        'make sure no other services with the same name exist
        Com.Sap.Bi.Et.Precalculation.BExPrecServiceChecker.CheckAndStopServices()

        ' Without a Servers key OpenSubKey returns Nothing, and the service starts no worker.
        Dim lRegKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(cRegKeyBase & "\Servers")


        'Initialize remoting for access to this service
        Initialize_Remoting()

        ' turn on trace flush
        System.Diagnostics.Trace.AutoFlush = True


        'Find precalc servers in registry and start child processes accordingly
        Dim lArguments(2) As String

        Dim lServerName As String
        Dim lBIHost As String
        Dim lBIService As String

        For Each lServer As String In If(lRegKey Is Nothing, New String() {}, lRegKey.GetSubKeyNames())
            System.Diagnostics.Trace.WriteLine("I,611,Starting Precalcservice " & lServer & "," & lServer)

            Dim lServerKey As RegistryKey = lRegKey.OpenSubKey(lServer)
            ' A missing value becomes an empty string, so the worker then gets a bare "-a", "-g"
            ' or "-x".
            lServerName = CStr(lServerKey.GetValue("PROGID", ""))
            lBIHost = CStr(lServerKey.GetValue("GWHOST", ""))
            lBIService = CStr(lServerKey.GetValue("GWSERVICE", ""))
            lServerKey.Close()

            lArguments(0) = "-a" & lServerName
            lArguments(1) = "-g" & lBIHost
            lArguments(2) = "-x" & lBIService
            'Start Process
            Dim lProcStartInfo As New System.Diagnostics.ProcessStartInfo
            ' The registry subkey name is passed unprefixed as the fourth argument, e.g.
            ' "-aPRECALC01 -ghost1 -xgw00 SERVER1". Values are not quoted, so a space inside one
            ' splits it.
            lProcStartInfo.Arguments = lArguments(0) & " " & lArguments(1) & " " & lArguments(2) & " " & lServer
            ' BExPrecalcWorker.exe must be in the same folder as the service assembly.
            lProcStartInfo.FileName = System.IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location) & "\BExPrecalcWorker.exe"
            lProcStartInfo.CreateNoWindow = True
            Dim lProc As System.Diagnostics.Process = System.Diagnostics.Process.Start(lProcStartInfo)
            ' Exited is raised only when this is True, and the restart logic depends on it.
            lProc.EnableRaisingEvents = True
            AddHandler lProc.Exited, AddressOf Me.ProcExited
            ' The key is the registry subkey name, unique per server, so servers may share a PROGID.
            pProcList.Add(lServer, lProc)

        Next lServer
        lRegKey?.Close()
        System.Diagnostics.Trace.WriteLine("I,613,All Instances initialized. Host started")
    End Sub

    Protected Overrides Sub OnStop()
        ' pQuit must be set before the Kill calls, because killing raises Exited and ProcExited
        ' would otherwise start the workers again. The lock lets a restart under way finish first,
        ' so that worker is killed too, and ProcExited checks pQuit again under it.
        SyncLock pProcList
            pQuit = True
            For Each lProc As System.Diagnostics.Process In pProcList.Values
                Try
                    ' Kill throws if the process has already exited, and the exception is swallowed so
                    ' the remaining workers are still killed.
                    lProc.Kill()
                Catch ex As Exception

                End Try
            Next
        End SyncLock
    End Sub

    Private Sub Initialize_Remoting()
        Try
            'Get port from registry
            Dim lServiceRegKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(cRegKeyBase)
            ' Without an IpcPort value the IPC port name becomes "localhost:9090".
            Dim lPort As String = CStr(lServiceRegKey.GetValue("IpcPort", "9090"))
            lServiceRegKey.Close()

            Dim lProperties As New Hashtable()
            lProperties("portName") = "localhost:" + lPort
            ' Only the service's own account, under which its workers run, may connect.
            lProperties("authorizedGroup") = System.Security.Principal.WindowsIdentity.GetCurrent().Name
            Dim lChannel As IpcChannel = New IpcChannel(lProperties, Nothing, Nothing)
            ChannelServices.RegisterChannel(lChannel, False)

            ' In Singleton mode one RemoteTraceIPC instance serves all clients.
            RemotingConfiguration.RegisterWellKnownServiceType(GetType(RemoteTraceIPC), "RemoteTraceIPC.rem", WellKnownObjectMode.Singleton)

            Trace.WriteLine("Remote Trace enabled")
        Catch ex As Exception
            ' Remoting failures are only traced, and the service keeps running without remote
            ' tracing.
            Trace.WriteLine("Error in creating Remoting instance")
            Trace.WriteLine(ex.Message)
            'ignore this error
        End Try
    End Sub

    Private Sub ProcExited(ByVal eObject As Object, ByVal e As System.EventArgs)
        If Not pQuit Then
            'Process neu starten
            Try
                SyncLock pProcList
                    ' The same Process object is started again, so the worker reuses the StartInfo
                    ' and arguments from OnStart, and the entry in pProcList still points at the
                    ' instance OnStop will kill.
                    If Not pQuit Then DirectCast(eObject, System.Diagnostics.Process).Start()
                    ' The two-second sleep is inside the lock, so when several workers exit
                    ' together their restarts run one after another, two seconds apart.
                    System.Threading.Thread.Sleep(2000)
                End SyncLock
            Catch ex As Exception
                'Fehler in eventlog schreiben
                Trace.WriteLine("Exception during Restart of Worker")
                Trace.WriteLine(ex.Message)
                Trace.WriteLine(ex.StackTrace)
            End Try
        End If
    End Sub

End Class
<RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    Public Sub New()
        MyBase.New()

        'This call is required by the Designer.
        InitializeComponent()

        'Add initialization code after the call to InitializeComponent

    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer

    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstallerMulti As System.ServiceProcess.ServiceInstaller
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstallerMulti = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstallerMulti
        '
        Me.ServiceInstallerMulti.ServiceName = "SAP BW Precalculation Service Multi Instance"
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstallerMulti})

    End Sub

    Private Sub ServiceInstallerMulti_AfterInstall(ByVal sender As System.Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles ServiceInstallerMulti.AfterInstall
        Dim lCreate As Boolean = False
        Dim lDefaultDesktopFolderWOW64 As String = "C:\Windows\SysWOW64\config\systemprofile\Desktop"
        Dim lDefaultDesktopFolder As String = "C:\Windows\System32\config\systemprofile\Desktop"
        Dim lTargetDesktopFolder As String
        Dim lSystemProfileFolder As String = "C:\Windows\SysWOW64\config\systemprofile"
        Dim lWOW64Folder As String = "C:\Windows\SysWOW64"

        Dim lMessage As String = "One of the following folder could not be created" & vbCrLf & "64 Bit : C:\Windows\SysWOW64\config\systemprofile\Desktop" & vbCrLf & "32 Bit : C:\Windows\System32\config\systemprofile\Desktop " & vbCrLf & "Please create this folder manually(OSS Note 1453559)"
        Try
            'Set the path for Target Desktop folder.
            If System.IO.Directory.Exists(lWOW64Folder) Then
                lTargetDesktopFolder = lDefaultDesktopFolderWOW64
            Else
                lTargetDesktopFolder = lDefaultDesktopFolder
                lSystemProfileFolder = "C:\Windows\System32\config\systemprofile"
            End If

            ' An existing folder ends the check without any message.
            If System.IO.Directory.Exists(lTargetDesktopFolder) Then
                Return
            Else
                ' Determine whether the user has write permissions on the systemprofile  
                ' folder and if so create the Desktop folder
                Dim lDirectoryInfo As New DirectoryInfo(lSystemProfileFolder)
                Dim lDirectorySecurity As System.Security.AccessControl.DirectorySecurity = lDirectoryInfo.GetAccessControl()
                'User might have access rules in its group too. So IncludeInherited Flag is made true and the rules are checked against the current user and its groups.
                Dim lAccessRules As System.Security.AccessControl.AuthorizationRuleCollection = lDirectorySecurity.GetAccessRules(True, True, Type.GetType("System.Security.Principal.SecurityIdentifier"))
                Dim lCurrentIdentity As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
                For Each lFileSystemAccessRule As System.Security.AccessControl.FileSystemAccessRule In lAccessRules
                    ' Creation happens only for a rule naming the current account or one of its groups
                    ' and holding all Write bits. Without one, lCreate stays False and the warning is
                    ' shown.
                    If ((lFileSystemAccessRule.IdentityReference.Equals(lCurrentIdentity.User) OrElse lCurrentIdentity.Groups.Contains(lFileSystemAccessRule.IdentityReference)) AndAlso ((lFileSystemAccessRule.FileSystemRights And System.Security.AccessControl.FileSystemRights.Write) = System.Security.AccessControl.FileSystemRights.Write)) Then
                        ' Create the subdirectory.
                        Directory.CreateDirectory(lTargetDesktopFolder)
                        lCreate = True
                        Exit For
                    End If
                Next
            End If


        Catch UnAuthExp As System.UnauthorizedAccessException
            lCreate = False

        Catch exp As Exception
            lCreate = False
        End Try

        If lCreate = False Then
            BExMessageDisplay.Show("Creation Of Prerequisite Folders", lMessage, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

    End Sub

    
End Class
