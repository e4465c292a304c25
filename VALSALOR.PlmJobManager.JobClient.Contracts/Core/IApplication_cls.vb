' The application core's contract. Calls into it are IN_ subroutines that return nothing, and
' everything it sends out is an OUT_ event, so callers get answers only by subscribing to those
' events. Several members pair up by signature. IN_CurrentExecutingJobsRequest matches
' OUT_CurrentExecutingJobsReport, and IN_QueryJobClientMode matches OUT_ReportJobClientMode. The
' pair OUT_PreviousJobClientModeRequest and IN_PreviousJobClientModeSet runs the other way, with
' the core asking and the listener answering.
Imports VALSALOR.PlmJobManager.JobClient.Communication
Imports VALSALOR.PlmJobManager.JobClient.Core.JobExecuting
Imports VALSALOR.PlmJobManager.JobClient.DomainModel
Imports VALSALOR.PlmJobManager.JobClient.UI.WinForms

Namespace Core

Public Interface IApplication_cls
  Sub Run()

  ''' <summary>
  ''' The same ClientMode type is taken by IN_SetJobClientMode and sent out again by
  ''' OUT_ReportJobClientMode.
  ''' </summary>
  ReadOnly Property JobClientMode() As JobServer.ClientCommunication.HostInfo_cls.ClientMode

  Sub IN_ReconnectNowToJobServer()
  ''' <summary>
  ''' The same JobToExecute_cls type is passed on by OUT_ExecuteJob and comes back through
  ''' IN_JobExecutionCompleted.
  ''' </summary>
  Sub IN_JobExecuteRequest(JobToExecute As JobServer.ClientCommunication.JobToExecute_cls)
  Event OUT_ExecuteJob(JobToExecute As JobServer.ClientCommunication.JobToExecute_cls)
  Event OUT_MonitorExistingJob(ExecutingJobInformation As JobExecuting.ExecutingJobInformation_cls)

  Sub IN_CurrentExecutingJobsRequest()
  ''' <summary>
  ''' Both arguments are arrays of the same element type, executing jobs first and waiting jobs
  ''' second, so handlers must keep that order.
  ''' </summary>
  Event OUT_CurrentExecutingJobsReport(CurrentExecutingJobs() As JobServer.ClientCommunication.ExecutingJobInfo_cls, CurrentWaitingForExecutionJobs() As JobServer.ClientCommunication.ExecutingJobInfo_cls)

  Sub IN_CurrentJobControlActivStatusList()
  Event Out_CurrentJobControlActivStatusListReport(CurrentJobControlActivStatusList As List(Of JobServer.JobMgrActivStatusRule_cls))

  Sub IN_ExecutingJobInformationReport(ExecutingJobInformation As JobExecuting.ExecutingJobInformation_cls)
  Sub IN_JobExecutionCompleted(JobExecuted As JobServer.ClientCommunication.JobToExecute_cls)
  Event OUT_CancelJobMonitoringEndExit()

  Event OUT_ConnectToJobServer(dummy As Object)
  Event OUT_AbortJobServerConnection()

  Sub IN_ConnectionClosed(ConnectionClosedInfo As ConnectionClosedInfo)

  Event OUT_Message(msg As UIMessage_cls) 

  Sub IN_SetJobClientMode(JobClientMode As JobServer.ClientCommunication.HostInfo_cls.ClientMode)
  Sub IN_QueryJobClientMode()
  Event OUT_ReportJobClientMode(JobClientMode As JobServer.ClientCommunication.HostInfo_cls.ClientMode)
  Sub IN_OpenExplorerWithDataFolder(JobName As String)

  Sub IN_CancelSystemRebootRequest()
  Sub IN_ApplicationEndRequest()
  Event OUT_ApplicationEnd()

  Sub IN_JobWindowModeSet(ByVal NewWindowMode As JobServer.ClientCommunication.JobToExecute_cls.WindowMode)
  Event OUT_JobWindowModeChanged(ByVal NewWindowMode As JobServer.ClientCommunication.JobToExecute_cls.WindowMode)

  ''' <summary>
  ''' The mode is Nullable, so the answer to OUT_PreviousJobClientModeRequest may be Nothing and
  ''' implementations must handle that.
  ''' </summary>
  Sub IN_PreviousJobClientModeSet(ByVal PreviousJobClientMode As Nullable(Of JobServer.ClientCommunication.HostInfo_cls.ClientMode))
  Event OUT_PreviousJobClientModeRequest()

End Interface
End Namespace
