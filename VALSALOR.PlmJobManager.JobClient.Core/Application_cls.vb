Imports System.IO
Imports System.Threading
Imports NLog
Imports VALSALOR.PlmJobManager.JobClient.Communication
Imports VALSALOR.PlmJobManager.JobClient.Core.JobExecuting
Imports VALSALOR.PlmJobManager.JobClient.DomainModel
Imports VALSALOR.PlmJobManager.JobServer
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication

''' <summary>
''' Central hub of the client: keeps the client mode, the default job window mode and the running
''' jobs, and decides when to connect to the JobServer and when the client ends.
''' </summary>
Public Class Application_cls
    Implements IApplication_cls

    Private Log As Logger = LogManager.GetCurrentClassLogger()

    Private ReadOnly Settings As Settings_cls
    ''' <summary>
    ''' The mode starts from the settings, changes only through SetMode, and is read on every pass
    ''' of the Run loop.
    ''' </summary>
    Private Mode As HostInfo_cls.ClientMode
    Private DefaultWindowMode As JobToExecute_cls.WindowMode

    ''' <summary>
    ''' Jobs by JobPaketName; Started is Nothing while a job waits for its execution.
    ''' </summary>
    Private ReadOnly Jobs As New Dictionary(Of String, (Info As ExecutingJobInfo_cls, Started As Date?))

    ''' <summary>
    ''' Date.MaxValue while a connection runs; Date.MinValue when the next connection is due at once.
    ''' </summary>
    Private NextConnection As Date = Date.MinValue
    ''' <summary>
    ''' Run sets this before raising OUT_ConnectToJobServer, and only IN_ConnectionClosed clears it.
    ''' While it is set, no new connection starts and the finishing modes wait.
    ''' </summary>
    Private Connecting As Boolean
    ''' <summary>
    ''' This keeps shutdown.exe /r from being started again on every 100 ms pass while the mode
    ''' stays SetToReboot. IN_CancelSystemRebootRequest clears it.
    ''' </summary>
    Private RebootStarted As Boolean
    ''' <summary>
    ''' Once set, this ends the Run loop after its current pass. Nothing resets it.
    ''' </summary>
    Private EndRequested As Boolean

    Public Event OUT_ExecuteJob(JobToExecute As JobToExecute_cls) Implements IApplication_cls.OUT_ExecuteJob
    Public Event OUT_MonitorExistingJob(ExecutingJobInformation As ExecutingJobInformation_cls) Implements IApplication_cls.OUT_MonitorExistingJob
    Public Event OUT_CurrentExecutingJobsReport(CurrentExecutingJobs() As ExecutingJobInfo_cls, CurrentWaitingForExecutionJobs() As ExecutingJobInfo_cls) Implements IApplication_cls.OUT_CurrentExecutingJobsReport
    Public Event Out_CurrentJobControlActivStatusListReport(CurrentJobControlActivStatusList As List(Of JobMgrActivStatusRule_cls)) Implements IApplication_cls.Out_CurrentJobControlActivStatusListReport
    Public Event OUT_CancelJobMonitoringEndExit() Implements IApplication_cls.OUT_CancelJobMonitoringEndExit
    Public Event OUT_ConnectToJobServer(dummy As Object) Implements IApplication_cls.OUT_ConnectToJobServer
    Public Event OUT_AbortJobServerConnection() Implements IApplication_cls.OUT_AbortJobServerConnection
    Public Event OUT_Message(msg As UIMessage_cls) Implements IApplication_cls.OUT_Message
    Public Event OUT_ReportJobClientMode(JobClientMode As HostInfo_cls.ClientMode) Implements IApplication_cls.OUT_ReportJobClientMode
    Public Event OUT_ApplicationEnd() Implements IApplication_cls.OUT_ApplicationEnd
    Public Event OUT_JobWindowModeChanged(NewWindowMode As JobToExecute_cls.WindowMode) Implements IApplication_cls.OUT_JobWindowModeChanged
    Public Event OUT_PreviousJobClientModeRequest() Implements IApplication_cls.OUT_PreviousJobClientModeRequest

    Public Sub New(settings As Settings_cls)
        Me.Settings = settings
        Mode = settings.JobClientStartMode
        DefaultWindowMode = settings.JobWindowMode
    End Sub

    Public ReadOnly Property JobClientMode As HostInfo_cls.ClientMode Implements IApplication_cls.JobClientMode
        Get
            Return Mode
        End Get
    End Property

    ''' <summary>
    ''' Reports the modes, hands still running jobs to the monitoring and then connects whenever a
    ''' connection is due, until the application end.
    ''' </summary>
    Public Sub Run() Implements IApplication_cls.Run
        ' Connections are started only by raising the event; their end comes back through
        ' IN_ConnectionClosed. An exception in one pass is logged and the loop keeps polling every
        ' 100 ms.
        RaiseEvent OUT_ReportJobClientMode(Mode)
        RaiseEvent OUT_JobWindowModeChanged(DefaultWindowMode)
        FindStillRunningJobs()
        Do Until EndRequested
            Try
                CheckFinishPauseReboot()
                ' Setting NextConnection to MaxValue lets IN_ConnectionClosed detect whether a
                ' finished job or a reconnect request reset it to MinValue while the connection
                ' ran.
                If Not EndRequested AndAlso IsConnectingMode(Mode) AndAlso Not Connecting AndAlso Date.Now >= NextConnection Then
                    Connecting = True
                    NextConnection = Date.MaxValue
                    RaiseEvent OUT_ConnectToJobServer(Nothing)
                End If
            Catch ex As Exception
                Log.Error(ex, "Application loop: {0}", ex.Message)
            End Try
            Thread.Sleep(100)
        Loop
        Log.Debug("Application loop ended")
    End Sub

    ''' <summary>
    ''' Stand and ChooseJobForExplorer make no connection; every other mode connects, the finishing
    ''' modes only to send results back.
    ''' </summary>
    Private Shared Function IsConnectingMode(mode As HostInfo_cls.ClientMode) As Boolean
        ' For example, Automatic and SetToFinish give True, while Stand gives False.
        Return mode <> HostInfo_cls.ClientMode.Stand AndAlso mode <> HostInfo_cls.ClientMode.ChooseJobForExplorer
    End Function

    Private Sub FindStillRunningJobs()
        ' Folders whose names start with "_" are skipped, as are folders without stored process
        ' info.
        For Each jobFolder In Settings.Paths.Appl_Data_DP.GetDirectories().Where(Function(d) Not d.Name.StartsWith("_"))
            Dim processInfo = JobProcessInfo.LoadFromFile(jobFolder)
            If processInfo Is Nothing Then Continue For
            Try
                Dim jobProcess = Process.GetProcessById(processInfo.ProcessID)
                ' A matching process ID alone is not enough, because IDs are reused. For example,
                ' a stored start of 10:00:00 against an actual start of 10:00:05 differs by 5
                ' seconds, which is more than 2, so the folder is skipped.
                If jobProcess.HasExited OrElse Math.Abs((jobProcess.StartTime - processInfo.ProcessStartTime).TotalSeconds) > 2 Then Continue For
                Log.Info("Still running job found: {0} ({1})", jobFolder.Name, processInfo)
                RaiseEvent OUT_MonitorExistingJob(New ExecutingJobInformation_cls(JobInformationType.ExecutionJoined, New JobToExecute_cls With {.JobPaketName = jobFolder.Name}, jobFolder, jobProcess))
            Catch ex As ArgumentException
                Log.Debug("Job process of {0} is gone: {1}", jobFolder.Name, processInfo)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The finishing modes take effect once no job runs and no result waits to be sent back.
    ''' </summary>
    Private Sub CheckFinishPauseReboot()
        ' While a connection runs, results may still be going back, so no finishing step is taken.
        If Connecting Then Return
        Select Case Mode
            Case HostInfo_cls.ClientMode.SetToPause, HostInfo_cls.ClientMode.SetToFinish, HostInfo_cls.ClientMode.SetToReboot
            Case Else
                Return
        End Select
        SyncLock Jobs
            ' Jobs holds both waiting and running jobs, so either kind delays the finishing modes.
            If Jobs.Count > 0 Then Return
        End SyncLock
        ' Any file in the back-to-server folder, not only zips, keeps the finishing modes waiting
        ' until a connection has sent it.
        If Settings.Paths.Appl_BackToServer_DP.GetFiles().Length > 0 Then Return

        Select Case Mode
            Case HostInfo_cls.ClientMode.SetToPause
                ' Stand is not a connecting mode, so the client pauses without further connections
                ' until the mode changes.
                SetMode(HostInfo_cls.ClientMode.Stand)
            Case HostInfo_cls.ClientMode.SetToFinish
                Log.Info("All jobs finished and sent back: JobClient ends")
                EndApplication()
            Case HostInfo_cls.ClientMode.SetToReboot
                If Not RebootStarted Then
                    RebootStarted = True
                    Log.Warn("All jobs finished and sent back: system reboot")
                    ' The mode stays SetToReboot, and RebootStarted prevents a second start. "/a"
                    ' in IN_CancelSystemRebootRequest can abort the pending shutdown.
                    StartProgram("shutdown.exe", "/r")
                End If
        End Select
    End Sub

    Private Sub SetMode(newMode As HostInfo_cls.ClientMode)
        ' SetMode does not compare with the old mode, so it always sends the message and the
        ' report, even when the mode is unchanged.
        Mode = newMode
        RaiseEvent OUT_Message(New UIMessage_cls(LogLevel.Info.ToString, $"JobClient Mode is {newMode}"))
        RaiseEvent OUT_ReportJobClientMode(newMode)
    End Sub

    Private Sub EndApplication()
        ' The flag is set first so the Run loop stops. Monitoring is then cancelled, so the
        ' waiting job threads return without packing and the job processes keep running.
        EndRequested = True
        RaiseEvent OUT_AbortJobServerConnection()
        RaiseEvent OUT_CancelJobMonitoringEndExit()
        RaiseEvent OUT_ApplicationEnd()
    End Sub

    Private Sub StartProgram(fileName As String, arguments As String)
        Try
            Log.Debug("Starting {0} {1}", fileName, arguments)
            ' With UseShellExecute False, the program is started directly. A failure is only
            ' logged; after a failed reboot start, RebootStarted stays True, so it is not retried.
            Process.Start(New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False})
        Catch ex As Exception
            Log.Warn("Failed to start {0} {1}: {2}", fileName, arguments, ex.Message)
        End Try
    End Sub

    Public Sub IN_ReconnectNowToJobServer() Implements IApplication_cls.IN_ReconnectNowToJobServer
        ' If a connection is running, IN_ConnectionClosed keeps this MinValue, so the Run loop
        ' connects again on its next pass.
        NextConnection = Date.MinValue
    End Sub

    ''' <summary>
    ''' A job without a window mode of its own gets the default window mode.
    ''' </summary>
    Public Sub IN_JobExecuteRequest(JobToExecute As JobToExecute_cls) Implements IApplication_cls.IN_JobExecuteRequest
        ' This changes the passed job object itself.
        If JobToExecute.JobWindowMode = JobToExecute_cls.WindowMode.Undefined Then JobToExecute.JobWindowMode = DefaultWindowMode
        ' A Started value of Nothing marks the job as waiting. The entry is added before
        ' OUT_ExecuteJob, so the ExecutionStarted report that follows finds it.
        AddJob(JobToExecute.JobPaketName, Nothing)
        RaiseEvent OUT_ExecuteJob(JobToExecute)
    End Sub

    Private Sub AddJob(name As String, started As Date?)
        SyncLock Jobs
            ' The indexer overwrites an entry of the same name instead of throwing.
            Jobs(name) = (New ExecutingJobInfo_cls With {.Name = name}, started)
        End SyncLock
    End Sub

    Public Sub IN_ExecutingJobInformationReport(ExecutingJobInformation As ExecutingJobInformation_cls) Implements IApplication_cls.IN_ExecutingJobInformationReport
        Dim name = ExecutingJobInformation.ExecutingJob.JobPaketName
        Select Case ExecutingJobInformation.JobInformationTyp
            Case JobInformationType.ExecutionStarted
                SyncLock Jobs
                    ' Reports for unknown names are ignored. The tuple is stored by value, so the
                    ' entry is replaced as a whole to set Started.
                    If Jobs.ContainsKey(name) Then Jobs(name) = (Jobs(name).Info, Date.Now)
                End SyncLock
            Case JobInformationType.ExecutionJoined
                ' Joined jobs count as running from their process start time, so their RunTime
                ' includes the time before this client started.
                AddJob(name, ExecutingJobInformation.Process.StartTime)
        End Select
    End Sub

    ''' <summary>
    ''' A finished job makes the next connection due at once, so its results go back.
    ''' </summary>
    Public Sub IN_JobExecutionCompleted(JobExecuted As JobToExecute_cls) Implements IApplication_cls.IN_JobExecutionCompleted
        SyncLock Jobs
            ' Removing an unknown name does nothing, but the next connection is still made due.
            Jobs.Remove(JobExecuted.JobPaketName)
        End SyncLock
        NextConnection = Date.MinValue
    End Sub

    Public Sub IN_CurrentExecutingJobsRequest() Implements IApplication_cls.IN_CurrentExecutingJobsRequest
        Dim running, waiting As ExecutingJobInfo_cls()
        SyncLock Jobs
            Dim number = 0
            ' Running jobs are numbered 1, 2, … in dictionary order. For example, a job started at
            ' 10:00 and reported at 10:05 gets a RunTime of 5 minutes. The values are written on
            ' the Info objects the report carries.
            For Each job In Jobs.Values.Where(Function(j) j.Started.HasValue)
                number += 1
                job.Info.JobNumber = number
                job.Info.RunTime = Date.Now - job.Started.Value
            Next
            running = Jobs.Values.Where(Function(j) j.Started.HasValue).Select(Function(j) j.Info).ToArray
            waiting = Jobs.Values.Where(Function(j) Not j.Started.HasValue).Select(Function(j) j.Info).ToArray
        End SyncLock
        RaiseEvent OUT_CurrentExecutingJobsReport(running, waiting)
    End Sub

    Public Sub IN_CurrentJobControlActivStatusList() Implements IApplication_cls.IN_CurrentJobControlActivStatusList
        ' The report is always an empty list.
        RaiseEvent Out_CurrentJobControlActivStatusListReport(New List(Of JobMgrActivStatusRule_cls))
    End Sub

    ''' <summary>
    ''' The next connection waits as long as the server asked for, else as the settings say, unless
    ''' a finished job or a reconnect request made it due at once while the connection ran.
    ''' </summary>
    Public Sub IN_ConnectionClosed(ConnectionClosedInfo As ConnectionClosedInfo) Implements IApplication_cls.IN_ConnectionClosed
        ' A positive wait from the server wins. For example, 2 minutes from the server gives 2
        ' minutes, while zero falls back to the Timeouts setting.
        Dim wait = If(ConnectionClosedInfo.WaitForNextServerConnection > TimeSpan.Zero, ConnectionClosedInfo.WaitForNextServerConnection, Settings.Timeouts.WaitForNextServerConnection)
        ' MaxValue, set when the connection started, is replaced by now plus the wait. A MinValue
        ' set meanwhile is kept, so the next connection happens at once.
        If NextConnection <> Date.MinValue Then NextConnection = Date.Now + wait
        Dim level = If(ConnectionClosedInfo.Reason = ConnectionClosedReason.Normal, LogLevel.Debug, LogLevel.Info)
        Log.Log(level, "JobServer connection closed: {0}, next connection at {1:T}", ConnectionClosedInfo, NextConnection)
        ' The reboot itself waits in CheckFinishPauseReboot until no job runs and nothing waits to
        ' be sent back.
        If ConnectionClosedInfo.RequestedSystemReboot Then SetMode(HostInfo_cls.ClientMode.SetToReboot)
        ' Connecting is cleared last, so the Run loop cannot start a connection before
        ' NextConnection and the mode are updated.
        Connecting = False
    End Sub

    Public Sub IN_SetJobClientMode(JobClientMode As HostInfo_cls.ClientMode) Implements IApplication_cls.IN_SetJobClientMode
        SetMode(JobClientMode)
    End Sub

    Public Sub IN_QueryJobClientMode() Implements IApplication_cls.IN_QueryJobClientMode
        RaiseEvent OUT_ReportJobClientMode(Mode)
    End Sub

    ''' <summary>
    ''' Opens the job's folder, or the data folder when no job is named.
    ''' </summary>
    Public Sub IN_OpenExplorerWithDataFolder(JobName As String) Implements IApplication_cls.IN_OpenExplorerWithDataFolder
        ' For example, "Job42" opens the data folder's Job42 subfolder, and Nothing or an empty
        ' name opens the data folder itself.
        Dim folder = If(String.IsNullOrEmpty(JobName), Settings.Paths.Appl_Data_DP.FullName, Path.Combine(Settings.Paths.Appl_Data_DP.FullName, JobName))
        ' The path is quoted so that spaces in folder names reach explorer.exe as one argument.
        StartProgram("explorer.exe", $"""{folder}""")
    End Sub

    ''' <summary>
    ''' Aborts a started reboot and returns to the mode the UI had before the reboot request.
    ''' </summary>
    Public Sub IN_CancelSystemRebootRequest() Implements IApplication_cls.IN_CancelSystemRebootRequest
        If RebootStarted Then
            StartProgram("shutdown.exe", "/a")
            RebootStarted = False
        End If
        ' The previous mode is known only to the UI. Its answer returns through
        ' IN_PreviousJobClientModeSet.
        If Mode = HostInfo_cls.ClientMode.SetToReboot Then RaiseEvent OUT_PreviousJobClientModeRequest()
    End Sub

    Public Sub IN_PreviousJobClientModeSet(PreviousJobClientMode As HostInfo_cls.ClientMode?) Implements IApplication_cls.IN_PreviousJobClientModeSet
        ' Without a previous mode, the client falls back to Stand and stops connecting.
        SetMode(If(PreviousJobClientMode, HostInfo_cls.ClientMode.Stand))
    End Sub

    ''' <summary>
    ''' Job processes keep running; the next start finds them again.
    ''' </summary>
    Public Sub IN_ApplicationEndRequest() Implements IApplication_cls.IN_ApplicationEndRequest
        Log.Debug("Application end requested")
        EndApplication()
    End Sub

    Public Sub IN_JobWindowModeSet(NewWindowMode As JobToExecute_cls.WindowMode) Implements IApplication_cls.IN_JobWindowModeSet
        ' Only later jobs whose window mode is Undefined get the new default. Jobs already running
        ' are unaffected.
        DefaultWindowMode = NewWindowMode
        RaiseEvent OUT_JobWindowModeChanged(NewWindowMode)
    End Sub

End Class
