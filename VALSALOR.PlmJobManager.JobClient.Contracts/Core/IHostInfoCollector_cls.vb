' Gathers host information. [Get] builds a HostInfo_cls from the given client start time. Job
' lists, activ-status rules and the client mode are fetched the other way round: the collector
' raises an OUT_ event, and the answer comes back through the matching IN_ subroutine.
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication

Namespace Core
  Public Interface IHostInfoCollector_cls

    ''' <summary>
    ''' gets a host system info (among other things the number of cpu cores)
    ''' </summary>
    Function [Get](ByVal JobClientStartTime_p As DateTime) As HostInfo_cls
    Sub HostJobInfoRequest()
    Event OUT_CurrentExecutingJobsRequest()
    Sub IN_CurrentExecutingJobsReport(ByVal CurrentExecutingJobs() As ExecutingJobInfo_cls, ByVal CurrentWaitingForExecutionJobs() As ExecutingJobInfo_cls)

    Event OUT_CurrentJobControlActivStatusList()
    Sub IN_CurrentJobControlActivStatusListReport(CurrentJobControlActivStatusList As List(Of VALSALOR.PlmJobManager.JobServer.JobMgrActivStatusRule_cls))

    Event OUT_QueryJobClientMode()
    Sub IN_JobClientModeResponse(JobClientMode As HostInfo_cls.ClientMode)

  End Interface
End Namespace
