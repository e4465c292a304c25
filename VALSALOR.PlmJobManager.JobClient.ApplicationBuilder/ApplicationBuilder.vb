' Builds the job client at start-up and tears it down again. BuildAndRun reads the settings,
' registers shared services in the Unity container, optionally runs a start-up program, and starts
' a background performance-counter thread. It then creates the application, the job server
' connector and the job executer, and joins their OUT_ events to IN_ handlers in one of three
' ways: directly, through context switchers that marshal calls to the synchronization context
' captured when each switcher is built, or through asynchronizers that run the handler on the
' thread pool. Dispose stops the connection, job monitoring and threads in a fixed order. A second
' class keeps a single-instance lock, keyed by the resolved root folder, in a named pipe or, under
' Mono, a locked temp file.
Imports NLog
Imports System.Threading
Imports JobManagerContract.ClientCommunication
Imports JobServerConnector
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication.JobToExecute_cls
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication
Imports VALSALOR.PlmJobManager.JobClient.DomainModel
Imports VALSALOR.PlmJobManager.JobClient.UI
Imports VALSALOR.PlmJobManager.JobClient.Core
Imports VALSALOR.PlmJobManager.JobClient.Communication
Imports VALSALOR.PlmJobManager.JobClient.Settings
Imports VALSALOR.PlmJobManager.JobClient.Core.JobExecuting
Imports Jf.Library.Tools.Filesystem
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication.Compression


''' <summary>
''' Owns the components and threads created by BuildAndRun, which must be called once, on the UI
''' thread, before Dispose; Dispose uses the fields it sets.
''' </summary>
Public Class ApplicationBuilder
    Implements IDisposable


    Private Debug_NLog As Logger = LogManager.GetCurrentClassLogger()

    Private PerformanceCounterCollector_obj As IPerformanceCouterCollector_cls
    Private PerformanceCounterCollectorThread_obj As Thread

    Private Application_obj As IApplication_cls
    Private ApplicationThread_obj As Thread

    Private JobServerConnector_obj As IJobServerConnector_cls
    Private JobExecuter_obj As IJobExecuter_cls

    ''' <summary>
    ''' ProcessAsync queues the message to the thread pool, so the raising component's OUT_ event
    ''' returns at once and connecting, executing and monitoring run on pool threads.
    ''' </summary>
    Private RequestJobServerConnectAsynchronizer As EBCAsynchronizer(Of Object)

    Private RequestJobExecutionAsynchronizer As EBCAsynchronizer(Of JobToExecute_cls)
    Private RequestJobMonitoringAsynchronizer As EBCAsynchronizer(Of ExecutingJobInformation_cls)

    ''' <summary>
    ''' Shared so the static LogTarget_ApplDefOutxx can reach it; a later BuildAndRun call replaces
    ''' the instance that the log target uses.
    ''' </summary>
    Private Shared MessageContextSwitcher As EBCSyncContextSwitcher(Of UIMessage_cls)

    Private TransferStartedContextSwitcher As EBCSyncContextSwitcher(Of TransferInfo_cls)
    Private TransferProgressContextSwitcher As EBCSyncContextSwitcher(Of TransferInfo_cls)
    Private TransferFinishedContextSwitcher As EBCSyncContextSwitcher(Of TransferInfo_cls)

    Private ExecutingJobInformationContextSwitcher As EBCSyncContextSwitcher(Of ExecutingJobInformation_cls)

    Private ReportJobClientModeToUIContextSwitcher As EBCSyncContextSwitcher(Of HostInfo_cls.ClientMode)

    Private ReportJobWindowModeToUIContextSwitcher As EBCSyncContextSwitcher(Of WindowMode)

    ''' <summary>
    ''' Creates the real classes, joins every OUT_ event to its IN_ partner and starts the
    ''' application thread. The UI's Run is left to the caller.
    ''' </summary>
    Public Sub BuildAndRun(ByVal args As ObjectModel.ReadOnlyCollection(Of String), ByVal ui As IUserInterface)
        ' First, so that LogTarget_ApplDefOutxx can hand log lines to the UI.
        MessageContextSwitcher = New EBCSyncContextSwitcher(Of UIMessage_cls)
        ' The switcher captures SynchronizationContext.Current when constructed, so ui.IN_Message
        ' runs on the thread that called BuildAndRun whenever a UI context exists there.
        AddHandler MessageContextSwitcher.OnMessage, AddressOf ui.IN_Message

        Dim settingsManager As ISettingsManager_cls = New SettingsManager_cls(args)
        Dim settings = settingsManager.GetSettings
        Dim compression As ICompression = New ZipCompression_cls(settings.CompressionSettings.CompressionLevelName)
        ' RegisterInstance hands the same settings manager and compression object to every
        ' resolver, while the RegisterType entries create a new object on each resolve.
        With VALSALOR.Tools.JF_Unity.GetUnityContainer
            .RegisterInstance(Of ISettingsManager_cls)(settingsManager)
            .RegisterType(Of IServerProvidedResources, ServerProvidedResources)()
            .RegisterInstance(Of ICompression)(compression)
            .RegisterType(Of IDebugger, UI.Debugger)()
        End With

        ' Runs before any worker thread starts and can block start-up for up to 60 seconds;
        ' failures are only logged and start-up continues.
        TryExecuteOnStart(settings.ExecuteOnStart, settings.ExecuteOnStartArguments)

        Dim hostInfoTools = HostInfoToolsFactory.GetInstance
        PerformanceCounterCollector_obj = New PerformanceCouterCollector_cls(1000, hostInfoTools)
        ' A background thread does not keep the process alive once the foreground threads end.
        PerformanceCounterCollectorThread_obj = New Thread(AddressOf PerformanceCounterCollector_obj.Run) With {.Name = "PerformanceCounterCollector", .IsBackground = True}
        PerformanceCounterCollectorThread_obj.Start()
        ' Host information is built from the sampled performance counters plus the host tools, and
        ' the collector also queries the application through the handlers wired below.
        Dim collector As IHostInfoCollector_cls = New HostInfoCollector_cls(PerformanceCounterCollector_obj, hostInfoTools)

        JobExecuter_obj = New JobExecuter_cls(settings, compression)
        ' The connector gets its own new ServerProvidedResources rather than one resolved from the
        ' container.
        JobServerConnector_obj = New JobServerConnector.JobServerConnector(settings, collector, New ServerProvidedResources)
        Application_obj = New Application_cls(settings)

        ' UI requests
        AddHandler ui.OUT_ChangeJobClientMode, AddressOf Application_obj.IN_SetJobClientMode
        AddHandler ui.OUT_QueryJobClientMode, AddressOf Application_obj.IN_QueryJobClientMode
        ' Both the UI and the collector ask for the mode; the answer, OUT_ReportJobClientMode,
        ' goes to both of them further down.
        AddHandler collector.OUT_QueryJobClientMode, AddressOf Application_obj.IN_QueryJobClientMode
        AddHandler ui.OUT_ReconnectNowToJobServer, AddressOf Application_obj.IN_ReconnectNowToJobServer
        AddHandler ui.OUT_RequestOpenExplorerWithDataFolder, AddressOf Application_obj.IN_OpenExplorerWithDataFolder
        AddHandler ui.OUT_CancelSystemRebootRequest, AddressOf Application_obj.IN_CancelSystemRebootRequest
        AddHandler ui.OUT_ApplicationEndRequest, AddressOf Application_obj.IN_ApplicationEndRequest
        ' The UI aborts the connection directly on the connector, without passing through the
        ' application.
        AddHandler ui.OUT_AbortJobServerConnection, AddressOf JobServerConnector_obj.IN_AbortConnection
        AddHandler ui.OUT_RequestDefaultWindowModeChange, AddressOf Application_obj.IN_JobWindowModeSet
        AddHandler ui.OUT_CurrentExecutingJobsRequest, AddressOf Application_obj.IN_CurrentExecutingJobsRequest
        AddHandler collector.OUT_CurrentExecutingJobsRequest, AddressOf Application_obj.IN_CurrentExecutingJobsRequest
        AddHandler collector.OUT_CurrentJobControlActivStatusList, AddressOf Application_obj.IN_CurrentJobControlActivStatusList
        AddHandler ui.OUT_HostInfosRequest, AddressOf JobServerConnector_obj.IN_HostInfosRequest
        AddHandler ui.OUT_HostDriveSettingsRequest, AddressOf JobServerConnector_obj.IN_HostDriveSettingsRequest
        AddHandler ui.OUT_HostCPUUtilizationSettingsRequest, AddressOf JobServerConnector_obj.IN_HostCPUUtilizationSettingsRequest
        AddHandler ui.OUT_HostMemoryUsageSettingsRequest, AddressOf JobServerConnector_obj.IN_HostMemoryUsageSettingsRequest
        AddHandler ui.OUT_PreviousJobClientModeReport, AddressOf Application_obj.IN_PreviousJobClientModeSet

        ' Application
        AddHandler Application_obj.OUT_Message, AddressOf MessageContextSwitcher.Process
        ' Created here, on the calling thread, so that mode reports reach the UI on its own
        ' context.
        ReportJobClientModeToUIContextSwitcher = New EBCSyncContextSwitcher(Of HostInfo_cls.ClientMode)
        AddHandler ReportJobClientModeToUIContextSwitcher.OnMessage, AddressOf ui.IN_JobClientModeResponse
        AddHandler Application_obj.OUT_ReportJobClientMode, AddressOf ReportJobClientModeToUIContextSwitcher.Process
        AddHandler Application_obj.OUT_ReportJobClientMode, AddressOf collector.IN_JobClientModeResponse
        ReportJobWindowModeToUIContextSwitcher = New EBCSyncContextSwitcher(Of WindowMode)
        AddHandler ReportJobWindowModeToUIContextSwitcher.OnMessage, AddressOf ui.IN_DefaultWindowModeChanged
        ' One switcher feeds two UI handlers, which are raised in the order they were added.
        AddHandler ReportJobWindowModeToUIContextSwitcher.OnMessage, AddressOf ui.IN_JobClientWindowModeResponse
        AddHandler Application_obj.OUT_JobWindowModeChanged, AddressOf ReportJobWindowModeToUIContextSwitcher.Process
        ' Not marshalled: the UI handler runs on whatever thread raises
        ' OUT_CurrentExecutingJobsReport.
        AddHandler Application_obj.OUT_CurrentExecutingJobsReport, AddressOf ui.IN_CurrentExecutingJobsReport
        AddHandler Application_obj.OUT_CurrentExecutingJobsReport, AddressOf collector.IN_CurrentExecutingJobsReport
        AddHandler Application_obj.Out_CurrentJobControlActivStatusListReport, AddressOf collector.IN_CurrentJobControlActivStatusListReport
        AddHandler Application_obj.OUT_ApplicationEnd, AddressOf ui.IN_ApplicationEnd
        AddHandler Application_obj.OUT_PreviousJobClientModeRequest, AddressOf ui.IN_PreviousJobClientModeReport
        RequestJobServerConnectAsynchronizer = New EBCAsynchronizer(Of Object)
        ' Connect runs on a pool thread so a long connect attempt does not block the application's
        ' Run loop.
        AddHandler RequestJobServerConnectAsynchronizer.OnAsyncProcessing, AddressOf JobServerConnector_obj.IN_Connect
        AddHandler Application_obj.OUT_ConnectToJobServer, AddressOf RequestJobServerConnectAsynchronizer.ProcessAsync
        AddHandler Application_obj.OUT_AbortJobServerConnection, AddressOf JobServerConnector_obj.IN_AbortConnection
        RequestJobExecutionAsynchronizer = New EBCAsynchronizer(Of JobToExecute_cls)
        AddHandler RequestJobExecutionAsynchronizer.OnAsyncProcessing, AddressOf JobExecuter_obj.IN_ExecuteJob
        AddHandler Application_obj.OUT_ExecuteJob, AddressOf RequestJobExecutionAsynchronizer.ProcessAsync
        RequestJobMonitoringAsynchronizer = New EBCAsynchronizer(Of ExecutingJobInformation_cls)
        AddHandler RequestJobMonitoringAsynchronizer.OnAsyncProcessing, AddressOf JobExecuter_obj.IN_MonitorExistingJob
        AddHandler Application_obj.OUT_MonitorExistingJob, AddressOf RequestJobMonitoringAsynchronizer.ProcessAsync
        AddHandler Application_obj.OUT_CancelJobMonitoringEndExit, AddressOf JobExecuter_obj.IN_CancelJobMonitoringEndExit

        ' JobServer connector
        AddHandler JobServerConnector_obj.OUT_JobExecuteRequest, AddressOf Application_obj.IN_JobExecuteRequest
        ' The job server can change the client mode too, through the same handler the UI uses.
        AddHandler JobServerConnector_obj.OUT_ChangeJobClientMode, AddressOf Application_obj.IN_SetJobClientMode
        AddHandler JobServerConnector_obj.OUT_ConnectionClosed, AddressOf Application_obj.IN_ConnectionClosed
        ' Server messages share the UI message path with forwarded log lines.
        AddHandler JobServerConnector_obj.OUT_MessageReceived, AddressOf MessageContextSwitcher.Process
        TransferStartedContextSwitcher = New EBCSyncContextSwitcher(Of TransferInfo_cls)
        AddHandler TransferStartedContextSwitcher.OnMessage, AddressOf ui.IN_TransferStarted
        AddHandler JobServerConnector_obj.OUT_TransferStarted, AddressOf TransferStartedContextSwitcher.Process
        TransferProgressContextSwitcher = New EBCSyncContextSwitcher(Of TransferInfo_cls)
        AddHandler TransferProgressContextSwitcher.OnMessage, AddressOf ui.IN_TransferProgress
        AddHandler JobServerConnector_obj.OUT_TransferProgress, AddressOf TransferProgressContextSwitcher.Process
        TransferFinishedContextSwitcher = New EBCSyncContextSwitcher(Of TransferInfo_cls)
        AddHandler TransferFinishedContextSwitcher.OnMessage, AddressOf ui.IN_TransferFinished
        AddHandler JobServerConnector_obj.OUT_TransferFinished, AddressOf TransferFinishedContextSwitcher.Process
        ' The host information replies are joined without a switcher, so the UI handlers run on
        ' the connector's thread.
        AddHandler JobServerConnector_obj.OUT_HostInfos, AddressOf ui.IN_HostInfos
        AddHandler JobServerConnector_obj.OUT_HostDriveSettings, AddressOf ui.IN_HostDriveSettings
        AddHandler JobServerConnector_obj.OUT_HostCPUUtilizationSettings, AddressOf ui.IN_HostCPUUtilizationSettings
        AddHandler JobServerConnector_obj.OUT_HostMemoryUsageSettings, AddressOf ui.IN_HostMemoryUsageSettings

        ' Job executer
        ExecutingJobInformationContextSwitcher = New EBCSyncContextSwitcher(Of ExecutingJobInformation_cls)
        AddHandler ExecutingJobInformationContextSwitcher.OnMessage, AddressOf ui.IN_ExecutingJobInformationReport
        ' The application handler is added first, so it sees each report before the UI; the UI
        ' copy goes through Send, which blocks the executer until the UI has handled it.
        AddHandler JobExecuter_obj.OUT_ExecutingJobInformationReport, AddressOf Application_obj.IN_ExecutingJobInformationReport
        AddHandler JobExecuter_obj.OUT_ExecutingJobInformationReport, AddressOf ExecutingJobInformationContextSwitcher.Process
        AddHandler JobExecuter_obj.OUT_JobExecutionFinished, AddressOf Application_obj.IN_JobExecutionCompleted

        ' Started only after all wiring, so no event is raised before its handlers are attached.
        ApplicationThread_obj = New Thread(AddressOf Application_obj.Run) With {.Name = "Application", .IsBackground = True}
        ApplicationThread_obj.Start()
    End Sub

    ''' <summary>
    ''' Swallows every exception from ExecuteOnStart, including the timeout, and logs it as a
    ''' warning.
    ''' </summary>
    Private Sub TryExecuteOnStart(ByVal executeOnStart As String, ByVal executeOnStartArguments As String)
        Try
            Me.ExecuteOnStart(executeOnStart, executeOnStartArguments)
        Catch ex As Exception
            Debug_NLog.Warn(String.Format("Failed to ExecuteOnStart: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' A null or empty path means nothing is run; a missing file throws, and that is caught by
    ''' TryExecuteOnStart.
    ''' </summary>
    Private Sub ExecuteOnStart(ByVal executeOnStart As String, ByVal executeOnStartArguments As String)

        If Not String.IsNullOrEmpty(executeOnStart) Then

            If Not IO.File.Exists(executeOnStart) Then
                Throw New Exception(String.Format("ExecuteOnStart file not found: {0}", executeOnStart))
            End If

            Dim psi = New ProcessStartInfo(executeOnStart)
            psi.Arguments = executeOnStartArguments
            ' Starts the file directly as an executable rather than through the shell.
            psi.UseShellExecute = False
            psi.WindowStyle = ProcessWindowStyle.Hidden


            Debug_NLog.Debug(String.Format("ExecuteOnStart: {0} {1}", executeOnStart, executeOnStartArguments))
            Using ProcessExecuteOnStart = Process.Start(psi)
                If ProcessExecuteOnStart Is Nothing Then
                    Throw New Exception("Process failed to start.")
                End If

                Debug_NLog.Debug(String.Format("Waiting for process id {0} exit (max. 60 seconds)... ", ProcessExecuteOnStart.Id))

                ' WaitForExit returns False after 60000 ms, then the process is killed and the
                ' timeout is reported as an exception.
                If (Not ProcessExecuteOnStart.WaitForExit(60 * 1000)) Then
                    ProcessExecuteOnStart.Kill()
                    Throw New Exception("Timeout. Killed process.")
                End If

                ' The exit code is only logged; a nonzero code does not count as a failure.
                Debug_NLog.Debug(String.Format("Process exited with exit code {0}.", ProcessExecuteOnStart.ExitCode))
            End Using

        End If


    End Sub

    ''' <summary>
    ''' Aborts the server connection first, then cancels job monitoring, then stops the collector
    ''' and joins each thread for at most 1000 ms. Join results are not checked, so a thread may
    ''' still be running afterwards; both are background threads and do not hold the process open.
    ''' </summary>
    Private Sub Shutdown()
        Debug_NLog.Debug("stopping JobServer connection if active")
        JobServerConnector_obj.IN_AbortConnection()

        JobExecuter_obj.IN_CancelJobMonitoringEndExit()

        Debug_NLog.Debug("stopping PerformanceCounterCollector")
        PerformanceCounterCollector_obj.RequestStop()
        PerformanceCounterCollectorThread_obj.Join(1000)

        Debug_NLog.Trace("Joining APP-Thread for 1000ms")
        ApplicationThread_obj.Join(1000)

        Debug_NLog.Debug("wait for 1 [sec] for ending all Threads to finish work")
        System.Threading.Thread.Sleep(1000)

    End Sub

    ''' <summary>
    ''' Forwards only Info, Warn, Error and Fatal lines to the UI, comparing level names as strings;
    ''' Debug and Trace are dropped. MessageContextSwitcher stays Nothing until BuildAndRun sets it.
    ''' </summary>
    Public Shared Sub LogTarget_ApplDefOutxx(ByVal level As String, ByVal thread As String, ByVal message As String, ByVal exception As String)
        If level = LogLevel.Info.ToString() Or level = LogLevel.Warn.ToString() Or level = LogLevel.Error.ToString() Or level = LogLevel.Fatal.ToString() Then
            MessageContextSwitcher.Process(New UIMessage_cls(level, message, exception))
        End If
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Shutdown runs at most once, and only from Dispose(True); Dispose(False) just marks the
        ' object as disposed.
        If Not Me.disposedValue Then
            If disposing Then
                Shutdown()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

''' <summary>
''' Holds an OS-wide object whose name derives from the root folder, so a second process using the
''' same root cannot create it while the first holds it.
''' </summary>
Public Class SingleInstanceLock
    Implements IDisposable

    ''' <summary>
    ''' Any exception, such as the pipe or file already being held, yields False and leaves
    ''' acquiredLock unset. For example, a root that resolves to "C:\Jobs\" becomes the suffix
    ''' "c:\jobs", giving the pipe "Global\PLMJobClient_SingleInstanceLock__c:\jobs".
    ''' </summary>
    Public Shared Function TryAcquire(args As String(), ByRef acquiredLock As SingleInstanceLock) As Boolean

        Try
            Dim rootL_DP As String
            ' Lower-casing and trimming the trailing backslash let different spellings of the same
            ' folder map to the same lock name.
            If PathOperations.TryResolveFinalPath(GetJobClientRootL_DP(args), rootL_DP) Then
                rootL_DP = rootL_DP.ToLowerInvariant()
                rootL_DP = rootL_DP.TrimEnd("\"c)
            Else
                ' With an empty suffix the constructor uses the bare prefix, so every unresolved
                ' root shares one lock.
                rootL_DP = ""
            End If


            acquiredLock = New SingleInstanceLock(lockNameSuffix:=rootL_DP)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public ReadOnly Property LockPipeName As String
        Get
            Return _LockPipeName
        End Get
    End Property
    Private _LockPipeName As String
    ''' <summary>
    ''' The "Global\" prefix names the object across sessions on Windows.
    ''' </summary>
    Private Const LockPipeNamePrefix = "Global\PLMJobClient_SingleInstanceLock"

    ''' <summary>
    ''' The pipe stays open for the object's lifetime; disposing it releases the name for the next
    ''' instance.
    ''' </summary>
    Private ReadOnly lockStream As System.IO.Pipes.NamedPipeServerStream = Nothing
    Private lockFile As IO.FileStream = Nothing

    Private Sub New(lockNameSuffix As String)
        Dim lockNameSuffixFinal As String
        ' Resolves the suffix again and falls back to the raw text if that fails.
        If Not PathOperations.TryResolveFinalPath(lockNameSuffix, lockNameSuffixFinal) Then
            lockNameSuffixFinal = lockNameSuffix
        End If

        _LockPipeName = LockPipeNamePrefix
        ' The test uses the raw suffix, while the appended text is the resolved one.
        If Not String.IsNullOrEmpty(lockNameSuffix) Then
            _LockPipeName = LockPipeName & $"__{lockNameSuffixFinal}"
        End If

        If VALSALOR.Tools.JF_Tools.IsRunningInMono Then
            ' Mono rejects the "Global\" pipe name and holds no pipe across processes, but it
            ' holds a file lock: a second lock on the same file throws here.
            lockFile = New IO.FileStream(IO.Path.Combine(IO.Path.GetTempPath(), String.Join("_", LockPipeName.Split(IO.Path.GetInvalidFileNameChars))), IO.FileMode.OpenOrCreate)
            ' Locks only the first byte; the lock lasts until lockFile is disposed.
            lockFile.Lock(0, 1)
            Return
        End If
        ' With maxNumberOfServerInstances set to 1, creating a second server with the same name
        ' throws, which TryAcquire turns into False.
        lockStream = New IO.Pipes.NamedPipeServerStream(LockPipeName, IO.Pipes.PipeDirection.InOut, maxNumberOfServerInstances:=1, transmissionMode:=IO.Pipes.PipeTransmissionMode.Byte, options:=IO.Pipes.PipeOptions.Asynchronous)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        lockStream?.Dispose()
        ' Interlocked.Exchange takes the file out of the field, so it is disposed at most once
        ' even if Dispose is called twice.
        Threading.Interlocked.Exchange(lockFile, Nothing)?.Dispose()
    End Sub


    ''' <summary>
    ''' Lookup order: command-line arguments, then environment variables in the order of argNames,
    ''' then the "temp" environment variable.
    ''' </summary>
    Private Shared Function GetJobClientRootL_DP(args As String()) As String
        Dim rootL_DP As String
        Dim argNames = {"JobClient_RootL_DP", "JobMgr_RootL_DP", "PLMPerf_RootL_DP"}
        rootL_DP = GetFirstMatchingArgumentValue(args, argNames)
        If rootL_DP IsNot Nothing Then Return rootL_DP

        For Each argName In argNames
            rootL_DP = Environment.GetEnvironmentVariable(argName)
            If rootL_DP IsNot Nothing Then Return rootL_DP
        Next

        Return Environment.GetEnvironmentVariable("temp")

    End Function

    ''' <summary>
    ''' Takes the argument names in order and matches "/Name" without regard to case, returning the
    ''' argument that follows it. For example, {"/JobMgr_RootL_DP", "D:\x"} returns "D:\x". A flag
    ''' given as the last argument has no value, so the next name is tried.
    ''' </summary>
    Private Shared Function GetFirstMatchingArgumentValue(ByVal args As String(), argumentNames As IEnumerable(Of String)) As String
        For Each argumentName In argumentNames
            Dim argIdx = Array.FindIndex(args, Function(x) String.Equals(x, $"/{argumentName}", StringComparison.InvariantCultureIgnoreCase))
            Dim argValueIdx = argIdx + 1
            If argIdx >= 0 AndAlso argValueIdx < args.Length Then Return args(argValueIdx)
        Next
        Return Nothing
    End Function

End Class
