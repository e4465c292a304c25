Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Threading
Imports VALSALOR.PlmJobManager.JobClient
Imports VALSALOR.PlmJobManager.JobClient.Core
Imports VALSALOR.PlmJobManager.JobClient.Core.JobExecuting
Imports VALSALOR.PlmJobManager.JobClient.DomainModel
Imports VALSALOR.PlmJobManager.JobClient.UI
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The one argument set of this test process (SettingsManager_cls keeps it for the process): the
''' settings of the JobServer stand-in that the tests start on 127.0.0.1.
''' </summary>
Public Module TestEnvironment
    Public Const StandInPort = 36199
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath, "jc-tests")
    Public ReadOnly ServerFolder As String = Path.Combine(Root, "server")
    ''' <summary>
    ''' Built once when the module is first used. WriteSettings writes the file as it runs and
    ''' returns its path as the argument value.
    ''' </summary>
    Public ReadOnly Args As ReadOnlyCollection(Of String) = Array.AsReadOnly({"/ServerSettingsXML_DPNE", WriteSettings(Path.Combine(Root, "JobServerSettings.xml"), StandInPort)})
    Public ReadOnly StandInOutput As New ConcurrentQueue(Of String)
    Private StandIn As Process
    Private StandInWait As Integer

    Public Function WriteSettings(file As String, port As Integer, Optional extra As String = "") As String
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        ' The wait time of 1 keeps the client reconnecting every second. Any extra XML is inserted
        ' just before the closing root tag.
        IO.File.WriteAllText(file, $"<ServerSettings_cls><JobServer_TcpPeerAddr>127.0.0.1</JobServer_TcpPeerAddr><JobServer_TcpPeerPort>{port}</JobServer_TcpPeerPort>" &
                             $"<JobClient_WaitTimeForNextServerConnection>1</JobClient_WaitTimeForNextServerConnection>{extra}</ServerSettings_cls>")
        Return file
    End Function

    Public Function BinPath(name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)
    End Function

    Public Function StartProgram(exe As String, arguments As String) As Process
        ' Runs the exe under mono from the test binaries folder. UseShellExecute is False because
        ' the streams are redirected.
        Dim program = Process.Start(New ProcessStartInfo("mono", $"""{BinPath(exe)}"" {arguments}") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .RedirectStandardInput = True})
        ' Kills the program when the test process exits, so that it does not outlive the run.
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If Not program.HasExited Then program.Kill()
        Return program
    End Function

    ''' <summary>
    ''' Starts the stand-in once, again where another wait is asked for; its output lines are kept in
    ''' StandInOutput.
    ''' </summary>
    Public Sub StartStandIn(Optional wait As Integer = 1)
        If StandIn IsNot Nothing AndAlso StandInWait = wait Then Return
        ' Waits for the old one to exit so that the port is free for the new one.
        If StandIn IsNot Nothing Then StandIn.Kill() : StandIn.WaitForExit()
        Dim started = StandInOutput.Where(Function(l) l.Contains("JobServer stand-in on")).Count
        StandInWait = wait
        StandIn = StartProgram("JobServer.exe", $"/Port {StandInPort} /Folder ""{ServerFolder}"" /Wait {wait}")
        ' The handler is attached before BeginOutputReadLine so that no line is lost. The Nothing
        ' that marks end of output is skipped.
        AddHandler StandIn.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then StandInOutput.Enqueue(e.Data)
        StandIn.BeginOutputReadLine()
        Assert.True(WaitFor(Function() StandInOutput.Where(Function(l) l.Contains("JobServer stand-in on")).Count > started))
    End Sub

    Public Sub AddJob(name As String, script As String, Optional program As String = "sh")
        Dim folder = Path.Combine(ServerFolder, "jobs", name)
        Directory.CreateDirectory(folder)
        ' Program and argument sit on two lines, so the default writes "sh" then "run.sh".
        IO.File.WriteAllText(Path.Combine(folder, "_command.txt"), program & vbLf & "run.sh")
        IO.File.WriteAllText(Path.Combine(folder, "run.sh"), script)
    End Sub

    Public Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim endTime = Date.Now.AddSeconds(seconds)
        ' The condition is checked before the deadline, so a condition that turns true on the last
        ' check still counts. Polling every 50 ms makes the default 20 seconds about 400 checks.
        Do Until condition()
            If Date.Now > endTime Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Computed once from Root, so tests and clients share the same data and Appl_BackToServer_DP
    ''' folders.
    ''' </summary>
    Public ReadOnly Property Paths As Settings_cls.Paths_cls = New Settings_cls(Root).Paths

    ''' <summary>
    ''' No job folder or result of an earlier test is left in the data folder.
    ''' </summary>
    Public Function Build(ui As TestConsoleUI, Optional cleanDataFolder As Boolean = True) As IDisposable
        If cleanDataFolder Then TestEnvironment.CleanDataFolder()
        Dim builder As New ApplicationBuilder
        ' Runs the client with the shared Args and the given UI. The returned object ends it
        ' again.
        builder.BuildAndRun(Args, ui)
        Return New BuiltClient With {.Builder = builder, .UI = ui}
    End Function

    ''' <summary>
    ''' Ends the client as Ctrl-Q does, then disposes the builder as the program does.
    ''' </summary>
    Private Class BuiltClient
        Implements IDisposable
        Public Builder As ApplicationBuilder
        Public UI As TestConsoleUI

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Skipped when a test already closed the client, for example through Ctrl-Q or Ctrl-F.
            If Not UI.Closed Then UI.PressCtrlQ()
            Builder.Dispose()
        End Sub
    End Class

    Public Sub CleanDataFolder()
        ' Folders whose names start with "_" are kept; every other job folder is deleted with its
        ' contents.
        For Each jobFolder In Paths.Appl_Data_DP.GetDirectories.Where(Function(d) Not d.Name.StartsWith("_"))
            jobFolder.Delete(True)
        Next
        ' Every file still owed to the server is removed.
        For Each result In Paths.Appl_BackToServer_DP.GetFiles
            result.Delete()
        Next
    End Sub

    Public Function ZipEntryText(zipFile As String, entryName As String) As String
        Using zip = IO.Compression.ZipFile.OpenRead(zipFile)
            ' Callers make sure the entry exists, as Execute checks JobLog.txt first.
            Using reader As New StreamReader(zip.GetEntry(entryName).Open)
                Return reader.ReadToEnd
            End Using
        End Using
    End Function
End Module

''' <summary>
''' The console UI with its protected members open to the tests; it records what it is shown.
''' </summary>
Public Class TestConsoleUI
    Inherits ConsoleUI_cls

    ''' <summary>
    ''' Concurrent queues, because the client adds to them from its own threads while tests poll
    ''' them.
    ''' </summary>
    Public ReadOnly Messages As New ConcurrentQueue(Of String)
    Public ReadOnly Reports As New ConcurrentQueue(Of ExecutingJobInformation_cls)

    Public Sub New()
        MyBase.New(TestEnvironment.Args)
    End Sub

    Public Overrides Sub IN_Message(message As UIMessage_cls)
        ' Recorded first, then passed on, so the console still shows everything.
        Messages.Enqueue(message.message)
        MyBase.IN_Message(message)
    End Sub

    Public Overrides Sub IN_ExecutingJobInformationReport(ExecutingJobInformation As ExecutingJobInformation_cls)
        Reports.Enqueue(ExecutingJobInformation)
        MyBase.IN_ExecutingJobInformationReport(ExecutingJobInformation)
    End Sub

    Public ReadOnly Property Mode As HostInfo_cls.ClientMode
        Get
            Return CurrentJobClientMode
        End Get
    End Property

    Public ReadOnly Property WindowMode As JobToExecute_cls.WindowMode
        Get
            Return CurrentJobClientWindowMode
        End Get
    End Property

    Public ReadOnly Property Closed As Boolean
        Get
            Return CloseUiRequested
        End Get
    End Property

    Public Function Jobs() As (Result As Boolean, CurrentExecutingJobs As ExecutingJobInfo_cls(), CurrentWaitingJobs As ExecutingJobInfo_cls())
        ' Returns the base's tuple unchanged: the success flag, the running jobs and the waiting
        ' jobs.
        Return TryGetCurrentExecutingJobs()
    End Function

    ''' <summary>
    ''' Each Press method raises the same request event its key raises.
    ''' </summary>
    Public Sub PressCtrlQ()
        RaiseEvent_OUT_ApplicationEndRequest()
    End Sub

    Public Sub PressWindowModeKey(mode As JobToExecute_cls.WindowMode)
        RaiseEvent_OUT_RequestDefaultWindowModeChange(mode)
    End Sub

    Public Sub PressE(jobName As String)
        RaiseEvent_OUT_RequestOpenExplorerWithDataFolder(jobName)
    End Sub

    Public Sub PressC()
        RaiseEvent_OUT_CancelSystemRebootRequest()
    End Sub

    ''' <summary>
    ''' What Ctrl-D runs on its own thread: the Debugger window, until it is closed.
    ''' </summary>
    Public Sub PressCtrlD()
        ' RunDebuggerThreaded is private, so it is called by reflection. It blocks until the
        ' window closes, so callers run it through UiThread.Run.
        GetType(ConsoleUI_cls).GetMethod("RunDebuggerThreaded", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Me, Nothing)
    End Sub
End Class

Public Module Services
    ''' <summary>
    ''' The registrations BuildAndRun makes, for tests of single classes.
    ''' </summary>
    Public Sub RegisterServices()
        ' Puts the settings, resources and compression into the shared container, just as a real
        ' start would.
        With VALSALOR.Tools.JF_Unity.GetUnityContainer
            .RegisterInstance(Of ISettingsManager_cls)(New SettingsManager_cls(TestEnvironment.Args))
            .RegisterType(Of IServerProvidedResources, ServerProvidedResources)()
            .RegisterInstance(Of VALSALOR.PlmJobManager.JobServer.ClientCommunication.Compression.ICompression)(New VALSALOR.PlmJobManager.JobServer.ClientCommunication.Compression.ZipCompression_cls("Optimal"))
        End With
    End Sub
End Module

''' <summary>
''' One STA thread runs the windows of all tests in turn: Mono's Windows Forms serve a single UI
''' thread reliably, not one thread after another.
''' </summary>
Public Module UiThread
    Private ReadOnly Work As New BlockingCollection(Of Action)
    Private Worker As Thread

    ''' <summary>
    ''' Runs the action on the UI thread; the task ends with it.
    ''' </summary>
    Public Function Run(action As Action) As Tasks.Task
        ' Started lazily without a lock; test parallelisation is disabled for the assembly.
        If Worker Is Nothing Then
            Worker = New Thread(Sub()
                                    ' Blocks waiting for the next action and never ends by itself.
                                    ' IsBackground lets the test process exit anyway.
                                    For Each item In Work.GetConsumingEnumerable
                                        item()
                                    Next
                                End Sub) With {.IsBackground = True}
            ' The apartment state must be set before Start, and Windows Forms need STA.
            Worker.SetApartmentState(ApartmentState.STA)
            Worker.Start()
        End If
        Dim done As New Tasks.TaskCompletionSource(Of Boolean)
        Work.Add(Sub()
                     Try
                         action()
                         done.SetResult(True)
                     Catch ex As Exception
                         ' A failing action fails only its own task; the thread goes on with the
                         ' next action.
                         done.SetException(ex)
                     End Try
                 End Sub)
        Return done.Task
    End Function
End Module
