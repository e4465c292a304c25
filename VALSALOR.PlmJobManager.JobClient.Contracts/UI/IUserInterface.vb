' Contract for any front end of the job client. The application pushes messages, transfer
' progress, job reports and host settings in through IN_ subroutines. The front end asks for data
' or actions by raising OUT_ events. Since events return nothing, a front end that raises a
' request such as OUT_HostInfosRequest gets its answer through the matching IN_ call, here
' IN_HostInfos.
Imports VALSALOR.PlmJobManager.JobClient.DomainModel
Imports VALSALOR.PlmJobManager.JobClient.Core.JobExecuting
Imports VALSALOR.PlmJobManager.JobClient.Communication
Imports JobManagerCSLib
Imports JobManagerCSLib.HostDrive
Imports JobManagerCSLib.HostSystemUsage

Namespace UI
Public Interface IUserInterface
  Sub Run()
  ''' <summary>
  ''' Tells the core which kind of host implements this interface, using the ApplicationType values.
  ''' </summary>
  ReadOnly Property ApplicationType() As ApplicationType
  Sub IN_Message(message As UIMessage_cls)

  ''' <summary>
  ''' Transfers are reported in three stages, started, progress and finished, each with the same
  ''' TransferInfo_cls type.
  ''' </summary>
  Sub IN_TransferStarted(TransferInfo As TransferInfo_cls)
  Sub IN_TransferProgress(TransferInfo As TransferInfo_cls)
  Sub IN_TransferFinished(TransferInfo As TransferInfo_cls)

  Sub IN_ExecutingJobInformationReport(ExecutingJobInformation As ExecutingJobInformation_cls)

  Event OUT_CurrentExecutingJobsRequest()
  ''' <summary>
  ''' Answers OUT_CurrentExecutingJobsRequest with executing jobs first and waiting jobs second.
  ''' </summary>
  Sub IN_CurrentExecutingJobsReport(CurrentExecutingJobs() As JobServer.ClientCommunication.ExecutingJobInfo_cls, CurrentWaitingForExecutionJobs() As JobServer.ClientCommunication.ExecutingJobInfo_cls)

  ''' <summary>
  ''' The front end can ask for a mode change here or just query the mode; either way the current
  ''' mode arrives through IN_JobClientModeResponse.
  ''' </summary>
  Event OUT_ChangeJobClientMode(JobClientMode As JobServer.ClientCommunication.HostInfo_cls.ClientMode)
  Event OUT_QueryJobClientMode()
  Sub IN_JobClientModeResponse(JobClientMode As JobServer.ClientCommunication.HostInfo_cls.ClientMode)

  Sub IN_JobClientWindowModeResponse(JobClientWindowMode As JobServer.ClientCommunication.JobToExecute_cls.WindowMode)

  Event OUT_ReconnectNowToJobServer()
  Event OUT_RequestOpenExplorerWithDataFolder(JobName As String)
  Event OUT_CancelSystemRebootRequest()
  Event OUT_ApplicationEndRequest()
  Event OUT_AbortJobServerConnection()

  Sub IN_ApplicationEnd()

  ''' <summary>
  ''' A change requested through OUT_RequestDefaultWindowModeChange comes back to the front end
  ''' through this call with the new mode.
  ''' </summary>
  Sub IN_DefaultWindowModeChanged(ByVal NewWindowMode As JobServer.ClientCommunication.JobToExecute_cls.WindowMode)
  Event OUT_RequestDefaultWindowModeChange(ByVal NewWindowMode As JobServer.ClientCommunication.JobToExecute_cls.WindowMode)

  Sub IN_HostInfos(ByVal HostInfo_obj As JobServer.ClientCommunication.HostInfo_cls)
  Event OUT_HostInfosRequest()

  Sub IN_HostDriveSettings(ByVal HostDriveSettings_obj As HostDriveSettings_cls)
  Event OUT_HostDriveSettingsRequest()

  Sub IN_HostCPUUtilizationSettings(ByVal HostCPUUtilizationSettings_obj As HostCPUUtilizationSettings_cls)
  Event OUT_HostCPUUtilizationSettingsRequest()

  Sub IN_HostMemoryUsageSettings(ByVal HostMemoryUsageSettings_obj As HostMemoryUsageSettings_cls)
  Event OUT_HostMemoryUsageSettingsRequest()

  ''' <summary>
  ''' Here the direction is reversed: the IN_ call triggers the exchange, and the answer leaves
  ''' through OUT_PreviousJobClientModeReport, whose Nullable argument may be Nothing.
  ''' </summary>
  Sub IN_PreviousJobClientModeReport()
  Event OUT_PreviousJobClientModeReport(ByVal PreviousJobClientMode As Nullable(Of JobServer.ClientCommunication.HostInfo_cls.ClientMode))

  Sub SetWindowTitleAndBackgroundColor()

End Interface
End Namespace
