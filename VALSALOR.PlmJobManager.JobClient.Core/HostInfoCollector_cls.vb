' Builds a snapshot of this job client's host in one HostInfo_cls instance that is kept in a field
' and reused on every call. The snapshot holds host identity, CPU and RAM figures, drives, clock
' and time zone, load history, the server resource version and whether a reboot is pending. Get
' fills the hardware, time and load parts through the injected host tools and performance-counter
' collector. HostJobInfoRequest fills the job, mode and status-list parts by raising OUT_ events,
' whose handlers answer through the matching IN_ methods. The IN_ methods only store their
' arguments, so the two halves of the snapshot can be refreshed separately and in either order.
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication
Imports Unity

Public Class HostInfoCollector_cls
	Implements IHostInfoCollector_cls

#Region " Members "

	Private PerformanceCounterCollector As IPerformanceCouterCollector_cls
	Private HostInfoTools As IHostInfoTools_cls

	''' <summary>
	''' Filled only by IN_CurrentExecutingJobsReport, and read back in HostJobInfoRequest.
	''' </summary>
	Private ExecutingJobsCurrent() As ExecutingJobInfo_cls
	Private WaitingForExecutionJobsCurrent() As ExecutingJobInfo_cls
	Event OUT_CurrentExecutingJobsRequest() Implements IHostInfoCollector_cls.OUT_CurrentExecutingJobsRequest

	Private JobControlActivStatusListCurrent As List(Of JobServer.JobMgrActivStatusRule_cls)
	Event OUT_CurrentJobControlActivStatusList() Implements IHostInfoCollector_cls.OUT_CurrentJobControlActivStatusList

	''' <summary>
	''' Stays Automatic until a handler of OUT_QueryJobClientMode answers through
	''' IN_JobClientModeResponse.
	''' </summary>
	Private JobClientMode As HostInfo_cls.ClientMode = HostInfo_cls.ClientMode.Automatic
	Event OUT_QueryJobClientMode() Implements IHostInfoCollector_cls.OUT_QueryJobClientMode

	''' <summary>
	''' The same instance is filled and returned by every Get call, so callers share it, and job
	''' fields set earlier by HostJobInfoRequest stay in it.
	''' </summary>
	Public HostInfo_Obj As New HostInfo_cls
#End Region

#Region " Functions "

	Public Sub New(PerformanceCounterCollector As IPerformanceCouterCollector_cls,
	               HostInfoTools As IHostInfoTools_cls)

		Me.PerformanceCounterCollector = PerformanceCounterCollector
		Me.HostInfoTools = HostInfoTools

	End Sub

	Public Function [Get](JobClientStartTime_p As DateTime) As HostInfo_cls Implements IHostInfoCollector_cls.Get
		Return GetHostInfos(JobClientStartTime_p)
	End Function

	Public Sub IN_CurrentExecutingJobsReport(CurrentExecutingJobs() As ExecutingJobInfo_cls,
	                                         CurrentWaitingForExecutionJobs() As ExecutingJobInfo_cls) Implements IHostInfoCollector_cls.IN_CurrentExecutingJobsReport

		' A Nothing argument becomes an empty array, so after the first report these fields are
		' never Nothing.
		ExecutingJobsCurrent = If(CurrentExecutingJobs, {})
		WaitingForExecutionJobsCurrent = If(CurrentWaitingForExecutionJobs, {})

	End Sub

	Public Sub IN_CurrentJobControlActivStatusListReport(CurrentJobControlActivStatusList_p As List(Of JobServer.JobMgrActivStatusRule_cls)) Implements IHostInfoCollector_cls.IN_CurrentJobControlActivStatusListReport

		' Keeps the caller's list reference as given, including Nothing.
		JobControlActivStatusListCurrent = CurrentJobControlActivStatusList_p

	End Sub

	Public Sub IN_JobClientModeResponse(JobClientMode As HostInfo_cls.ClientMode) Implements IHostInfoCollector_cls.IN_JobClientModeResponse

		Me.JobClientMode = JobClientMode

	End Sub

    ''' <summary>
    ''' Overwrites the hardware, time and load fields of the shared snapshot in place, and leaves
    ''' the job, mode and status-list fields as HostJobInfoRequest last set them.
    ''' </summary>
    Private Function GetHostInfos(JobClientStartTime_p As DateTime) As HostInfo_cls
        HostInfo_Obj.HostName = HostInfoTools.GetHostName
        HostInfo_Obj.HostDnsName = HostInfoTools.GetHostDnsName
           HostInfo_Obj.CpuCoreCountAll = HostInfoTools.GetCpuCoreCountAll
	    HostInfo_Obj.CpuMaxClockSpeed = HostInfoTools.GetCpuMaxClockSpeed
	    HostInfo_Obj.CpuCoreCountPhysical = HostInfoTools.GetCpuCoreCountPhysical
	    HostInfo_Obj.PhysicalProcessorCount = HostInfoTools.GetPhysicalProcessorCount
        HostInfo_Obj.RamSizeMB = HostInfoTools.GetRamSizeMB
        HostInfo_Obj.DateTimeLocal = Date.Now
        HostInfo_Obj.DateTimeUTC = Date.UtcNow
        HostInfo_Obj.JobClientTimeZoneInfo = TimeZoneInfo.Local
           ' Drive information is read again on each call.
           HostInfo_Obj.LocalDrives = New JobManagerCSLib.HostDrive.HostDrivesInfo_cls(IO.DriveInfo.GetDrives)

	    ' Each window asks the collector for CPU-usage and free-RAM history over that span, and
	    ' reduces each history to minimum, maximum and average.
	    HostInfo_Obj.SystemLoadTotalLast10Seconds = GetSystemLoad(TimeSpan.FromSeconds(10))
	    HostInfo_Obj.SystemLoadTotalLast60Seconds = GetSystemLoad(TimeSpan.FromSeconds(60))
	    HostInfo_Obj.SystemLoadTotalLast5Minutes = GetSystemLoad(TimeSpan.FromMinutes(5))
	    HostInfo_Obj.SystemLoadTotalLast10Minutes = GetSystemLoad(TimeSpan.FromMinutes(10))
	    HostInfo_Obj.SystemLoadTotalLast15Minutes = GetSystemLoad(TimeSpan.FromMinutes(15))
	    ' Elapsed time since the given start, measured against local time: a start at 08:00 read
	    ' at 10:30 gives 2:30.
	    HostInfo_Obj.JobClientRuntimeDuration = Date.Now - JobClientStartTime_p

	    Dim ServerProvidedResourcesVersionInformation = GetServerProvidedResourcesVersionInformation()
	    HostInfo_Obj.ServerProvidedResourcesCurrentVersionTimestamp = ServerProvidedResourcesVersionInformation.CurrentTimestamp

        HostInfo_Obj.RebootRequired = CheckIfRebootIsRequired()

	    Return HostInfo_Obj

	End Function

	Private Function GetSystemLoad(TimeSpan_p As TimeSpan) As HostInfo_cls.SystemLoad_cls
		Return New HostInfo_cls.SystemLoad_cls(GetMinMaxAverage(PerformanceCounterCollector.GetCpuUsageHistory(TimeSpan_p)),
		                                       GetMinMaxAverage(PerformanceCounterCollector.GetFreeRamHistory(TimeSpan_p)))
	End Function

	Private Function GetServerProvidedResourcesVersionInformation() As ServerProvidedResourcesVersionInformation
		' Resolves the resources service from the Unity container on every call, so whatever
		' registration the container holds at that moment is used.
		Return Tools.JF_Unity.GetUnityContainer.Resolve(Of IServerProvidedResources)().GetResourcesVersionInformation
	End Function

	Private Function CheckIfRebootIsRequired() As Boolean
           ' HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update\RebootRequired
        Const key As String = "SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\WindowsUpdate\\Auto Update\\RebootRequired"
        ' Picks the registry view by OS bitness, so a 32-bit process on a 64-bit Windows reads the
        ' 64-bit hive instead of the redirected 32-bit view.
        Dim KeyView As Microsoft.Win32.RegistryView = Microsoft.Win32.RegistryView.Registry32
        If Tools.JF_Tools_OS.OsInfo.Is64BitOperatingSystem Then
            KeyView = Microsoft.Win32.RegistryView.Registry64
        End If
        Const hive As Microsoft.Win32.RegistryHive = Microsoft.Win32.RegistryHive.LocalMachine
        Using sk As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(hive, KeyView).OpenSubKey(key)
            ' Only whether the subkey exists counts; no values under it are read.
            If sk Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Using
    End Function

	''' <summary>
	''' The events are raised synchronously, so handlers must call the matching IN_ method
	''' before returning. The field is copied only after that. Without a handler, the previous
	''' value is copied: Nothing for jobs and list before the first report, Automatic for the
	''' mode.
	''' </summary>
	Public Sub HostJobInfoRequest() Implements IHostInfoCollector_cls.HostJobInfoRequest
           ' Get current executing Jobs on the Job Client
		RaiseEvent OUT_CurrentExecutingJobsRequest()
		HostInfo_Obj.ExecutingJobsCurrent = ExecutingJobsCurrent
		HostInfo_Obj.WaitingForExecutionJobsCurrent = WaitingForExecutionJobsCurrent

           ' Get the current JobClientMode
		RaiseEvent OUT_QueryJobClientMode()
		HostInfo_Obj.JobClientMode = JobClientMode

		' Get the CurrentJobControlActivStatusList from the Server
		RaiseEvent OUT_CurrentJobControlActivStatusList()
		HostInfo_Obj.JobControlActivStatusList = JobControlActivStatusListCurrent

	End Sub

#Region " Privates "

	''' <summary>
	''' The total is kept as Double to limit rounding when many Single samples are added. Example:
	''' 10, 30, 20 give min 10, max 30, total 60, count 3, average 20.
	''' </summary>
	Private Function GetMinMaxAverage(values As IEnumerable(Of Single)) As HostInfo_cls.SystemLoad_cls.MinMaxAvg_cls
	    Dim minimum = Single.MaxValue
	    Dim maximum = Single.MinValue
	    Dim total As Double
	    Dim count = 0
	    For Each value In values
	        If value < minimum Then minimum = value
	        If value > maximum Then maximum = value
	        total += value
	        count += 1
	    Next
	    Dim average As Single
	    ' With no samples, min and max would still hold Single.MaxValue and Single.MinValue, so
	    ' all three are set to 0 instead.
	    If count > 0 Then
	        average = CSng(total / count)
	    Else
	        minimum = 0
	        maximum = 0
	        average = 0
	    End If
	    Return New HostInfo_cls.SystemLoad_cls.MinMaxAvg_cls(minimum, maximum, average)
	End Function

#End Region

#End Region

End Class
