' Runs new jobs or monitors existing ones. Work comes in through IN_ subroutines, and progress and
' completion go out as events; the finish event carries the same JobToExecute_cls type that
' IN_ExecuteJob receives.
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication

Namespace Core.JobExecuting
Public Interface IJobExecuter_cls
  Sub IN_ExecuteJob(ByVal JobToExecute As JobToExecute_cls)
  Sub IN_MonitorExistingJob(ByVal ExecutingJobInformation As ExecutingJobInformation_cls)
  Sub IN_CancelJobMonitoringEndExit()
  Event OUT_ExecutingJobInformationReport(ByVal ExecutingJobInformation As ExecutingJobInformation_cls)
  Event OUT_JobExecutionFinished(ByVal JobToExecute As JobToExecute_cls)
End Interface
End Namespace
