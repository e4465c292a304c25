' Provides the shared base for the job client's user interfaces. It loads settings from the
' command line and keeps the client mode, window mode and host data last reported to it. It also
' gives derived classes do-nothing message handlers to override and protected helpers that raise
' its OUT_ events. Data is fetched by a request/response handshake: a Try method clears its field,
' raises a request event, and succeeds only if a handler has called the matching IN_ method before
' the event returns. The handlers must therefore answer synchronously on the raising thread, and
' ChangeJobClientModeTo relies on the same pattern to refresh the current mode before acting.
Imports System.Threading
Imports VALSALOR.PlmJobManager.JobClient.Core
Imports VALSALOR.PlmJobManager.JobClient.DomainModel
Imports VALSALOR.PlmJobManager.JobClient.Core.JobExecuting
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication
Imports JobManagerCSLib.HostDrive
Imports JobManagerCSLib.HostSystemUsage
Public MustInherit Class UserInterfaceBase_cls
  Implements IUserInterface

  ''' <summary>
  ''' Filled once in the constructor from the command-line arguments and never replaced afterwards.
  ''' </summary>
  Protected ReadOnly Settings_obj As Settings_cls

  Protected Log As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

  Protected Sub New(CommandLineArgs_p As ObjectModel.ReadOnlyCollection(Of String))

    Dim SettingsMan_obj As ISettingsManager_cls

    SettingsMan_obj = New SettingsManager_cls(CommandLineArgs_p)
    Settings_obj = SettingsMan_obj.GetSettings()


    ' Seeds the window mode from settings so it has a value before the first
    ' IN_JobClientWindowModeResponse arrives.
    CurrentJobClientWindowMode = Settings_obj.JobWindowMode

  End Sub


  ''' <summary>
  ''' Reports an exception from a derived class's main loop to the UI through IN_Message, which does
  ''' nothing unless overridden, and to the log as fatal. It then throttles when exceptions repeat
  ''' quickly.
  ''' </summary>
  Protected Sub RunLoopExceptionHandler(ex As Exception)
    ' Static keeps the time of the previous call between calls; it starts at the default Date
    ' value, so the first exception never pauses.
    Static LastRunLoopException_datetime As Date
    Dim Message As String

    Message = $"Unexpected exception within UI main loop: {ex.Message}"
    IN_Message(New UIMessage_cls(NLog.LogLevel.Fatal.ToString(), Message))
    Message = $"Unexpected exception within UI main loop: {System.Environment.NewLine}{ex}"
    Log.Fatal(ex, Message)

    'Pause for 10 seconds if exceptions are encountered twice within 10 seconds
    If Date.Now < LastRunLoopException_datetime.AddSeconds(10) Then
      IN_Message(New UIMessage_cls(NLog.LogLevel.Info.ToString(), "There was another exception within the last 10 seconds. Pausing 10 seconds to prevent exception flooding."))
      ' Example: exceptions at 0 s and 4 s; 4 s is before 0 + 10 s, so this call blocks about 10 s
      ' before returning to the loop.
      Dim pauseUntil = Date.Now.AddSeconds(10)
      Do
        ' Sleeps in 250 ms slices until the deadline, so the wait can overrun it by up to one
        ' slice.
        Thread.Sleep(250)
      Loop Until Date.Now >= pauseUntil
    End If

    ' Stamped after any pause, so the next 10-second window is measured from the end of the pause,
    ' not from when the exception arrived.
    LastRunLoopException_datetime = Date.Now
  End Sub

#Region "General messages"
  Public MustOverride Sub Run() Implements IUserInterface.Run

  Public MustOverride ReadOnly Property ApplicationType As ApplicationType Implements IUserInterface.ApplicationType

  ''' <summary>
  ''' The default handlers do nothing; derived classes override only the notifications they display.
  ''' </summary>
  Public Overridable Sub IN_Message(message As UIMessage_cls) Implements IUserInterface.IN_Message
  End Sub

  Public Overridable Sub IN_TransferStarted(TransferInfo As Communication.TransferInfo_cls) Implements IUserInterface.IN_TransferStarted

  End Sub

  Public Overridable Sub IN_TransferProgress(TransferInfo As Communication.TransferInfo_cls) Implements IUserInterface.IN_TransferProgress

  End Sub

  Public Overridable Sub IN_TransferFinished(TransferInfo As Communication.TransferInfo_cls) Implements IUserInterface.IN_TransferFinished

  End Sub

  Public Overridable Sub IN_ExecutingJobInformationReport(ExecutingJobInformation As ExecutingJobInformation_cls) Implements IUserInterface.IN_ExecutingJobInformationReport
  End Sub
#End Region

#Region "Default window mode"
  Public Overridable Sub IN_DefaultWindowModeChanged(NewWindowMode As JobToExecute_cls.WindowMode) Implements IUserInterface.IN_DefaultWindowModeChanged
  End Sub

  Public Event OUT_RequestDefaultWindowModeChange(NewWindowMode As JobToExecute_cls.WindowMode) Implements IUserInterface.OUT_RequestDefaultWindowModeChange
  ''' <summary>
  ''' These protected RaiseEvent_ helpers let derived classes raise the events, which Visual Basic
  ''' otherwise allows only inside the declaring class.
  ''' </summary>
  Protected Sub RaiseEvent_OUT_RequestDefaultWindowModeChange(NewWindowMode As JobToExecute_cls.WindowMode)
    RaiseEvent OUT_RequestDefaultWindowModeChange(NewWindowMode)
  End Sub
#End Region

  Public Event OUT_ChangeJobClientMode(JobClientMode As HostInfo_cls.ClientMode) Implements IUserInterface.OUT_ChangeJobClientMode
  Protected Sub RaiseEvent_OUT_ChangeJobClientMode(JobClientMode As HostInfo_cls.ClientMode)
    RaiseEvent OUT_ChangeJobClientMode(JobClientMode)
  End Sub

  Public Event OUT_ReconnectNowToJobServer() Implements IUserInterface.OUT_ReconnectNowToJobServer
  Protected Sub RaiseEvent_OUT_ReconnectNowToJobServer()
    RaiseEvent OUT_ReconnectNowToJobServer()
  End Sub

  Public Event OUT_ApplicationEndRequest() Implements IUserInterface.OUT_ApplicationEndRequest
  Protected Sub RaiseEvent_OUT_ApplicationEndRequest()
    RaiseEvent OUT_ApplicationEndRequest()
  End Sub

  Public Event OUT_AbortJobServerConnection() Implements IUserInterface.OUT_AbortJobServerConnection
  Protected Sub RaiseEvent_OUT_AbortJobServerConnection()
    RaiseEvent OUT_AbortJobServerConnection()
  End Sub

  ''' <summary>
  ''' Set by IN_ApplicationEnd and read through CloseUiRequested; nothing here ever clears it.
  ''' </summary>
  Private closeUiRequested_lp As Boolean = False
  Public Overridable Sub IN_ApplicationEnd() Implements IUserInterface.IN_ApplicationEnd
    closeUiRequested_lp = True
  End Sub

  Protected ReadOnly Property CloseUiRequested As Boolean
    Get
      Return closeUiRequested_lp
    End Get
  End Property

  Public Overridable Sub ChangeJobClientModeTo(JobClientMode As HostInfo_cls.ClientMode, Optional setToPreviousMode_p As Boolean = False)

    ' A synchronous handler answers through IN_JobClientModeResponse, updating
    ' CurrentJobClientMode before the checks below. Without an answer, the last known mode is
    ' used.
    RaiseEvent OUT_QueryJobClientMode()

    If setToPreviousMode_p Then
      'Make sure that the preious mode is not the current mode, else we create a deadlock
      If CurrentJobClientMode = HostInfo_cls.ClientMode.Stand Then
        If PreviousClientMode IsNot Nothing Then
          JobClientMode = PreviousClientMode.Value
        Else
          JobClientMode = CurrentJobClientMode
        End If
      End If
    End If

    If CurrentJobClientMode.Equals(JobClientMode) Then
      'No change needed
    Else
      ' Recorded before raising the change, so a later call with setToPreviousMode_p can return to
      ' the mode that was left.
      PreviousClientMode = CurrentJobClientMode
      RaiseEvent_OUT_ChangeJobClientMode(JobClientMode)
    End If

  End Sub

  Public Event OUT_QueryJobClientMode() Implements IUserInterface.OUT_QueryJobClientMode
  Protected Sub RaiseEvent_OUT_QueryJobClientMode()
    RaiseEvent OUT_QueryJobClientMode()
  End Sub

  ''' <summary>
  ''' Answer to OUT_QueryJobClientMode; stores the mode, then refreshes title and color, which does
  ''' nothing unless overridden.
  ''' </summary>
  Public Sub IN_JobClientModeResponse(JobClientMode_p As HostInfo_cls.ClientMode) Implements IUserInterface.IN_JobClientModeResponse
    CurrentJobClientMode = JobClientMode_p
    SetWindowTitleAndBackgroundColor()
  End Sub

  ''' <summary>
  ''' Assigning Nothing to an enum gives its zero value, which stands until the first response.
  ''' </summary>
  Private currentJobClientMode_lp As HostInfo_cls.ClientMode = Nothing
  Protected Property CurrentJobClientMode As HostInfo_cls.ClientMode
    Get
      Return currentJobClientMode_lp
    End Get
    Private Set(value As HostInfo_cls.ClientMode)
      currentJobClientMode_lp = value
    End Set
  End Property

  ''' <summary>
  ''' Answers by raising the report event; the value stays Nothing until ChangeJobClientModeTo has
  ''' raised a change at least once.
  ''' </summary>
  Public Sub IN_PreviousJobClientModeReport() Implements IUserInterface.IN_PreviousJobClientModeReport
    RaiseEvent OUT_PreviousJobClientModeReport(PreviousClientMode)
  End Sub

  Public Event OUT_PreviousJobClientModeReport(PreviousJobClientMode As HostInfo_cls.ClientMode?) Implements IUserInterface.OUT_PreviousJobClientModeReport

  Private Property PreviousClientMode As HostInfo_cls.ClientMode? = Nothing

  Public Sub IN_JobClientWindowModeResponse(JobClientWindowMode As JobToExecute_cls.WindowMode) Implements IUserInterface.IN_JobClientWindowModeResponse
    CurrentJobClientWindowMode = JobClientWindowMode
    SetWindowTitleAndBackgroundColor()
  End Sub

  Private currentJobClientWindowMode_lp As JobToExecute_cls.WindowMode
  Protected Property CurrentJobClientWindowMode As JobToExecute_cls.WindowMode
    Get
      Return currentJobClientWindowMode_lp
    End Get
    Private Set(value As JobToExecute_cls.WindowMode)
      currentJobClientWindowMode_lp = value
    End Set
  End Property

  Public Event OUT_RequestOpenExplorerWithDataFolder(JobName As String) Implements IUserInterface.OUT_RequestOpenExplorerWithDataFolder
  Protected Sub RaiseEvent_OUT_RequestOpenExplorerWithDataFolder(JobName As String)
    RaiseEvent OUT_RequestOpenExplorerWithDataFolder(JobName)
  End Sub

  Public Event OUT_CancelSystemRebootRequest() Implements IUserInterface.OUT_CancelSystemRebootRequest
  Protected Sub RaiseEvent_OUT_CancelSystemRebootRequest()
    RaiseEvent OUT_CancelSystemRebootRequest()
  End Sub

  Public Overridable Sub SetWindowTitleAndBackgroundColor() Implements IUserInterface.SetWindowTitleAndBackgroundColor

  End Sub

  ''' <summary>
  ''' Formats the assembly version with the build number split into two two-digit groups. Example:
  ''' version 3.2, build 512, revision 7 pads the build to "0512" and gives "V3.2 05.12.7". PadLeft
  ''' never shortens, so a build with more than four digits keeps only its first four.
  ''' </summary>
  Protected ReadOnly Property JobClientVersion As String
    Get
      Dim ApplicationInfo_obj As ApplicationServices.AssemblyInfo = My.Application.Info
      Return $"V{ApplicationInfo_obj.Version.Major}.{ApplicationInfo_obj.Version.Minor} " &
      $"{ApplicationInfo_obj.Version.Build.ToString.PadLeft(4, "0"c).Substring(0, 2)}" &
      $".{ApplicationInfo_obj.Version.Build.ToString.PadLeft(4, "0"c).Substring(2, 2)}" &
      $".{ApplicationInfo_obj.Version.Revision.ToString}"
    End Get
  End Property

#Region "Current executing job information"

  Public Event OUT_CurrentExecutingJobsRequest() Implements IUserInterface.OUT_CurrentExecutingJobsRequest

  Public Sub IN_CurrentExecutingJobsReport(CurrentExecutingJobs As ExecutingJobInfo_cls(), CurrentWaitingForExecutionJobs As ExecutingJobInfo_cls()) Implements IUserInterface.IN_CurrentExecutingJobsReport
    ' A null array is stored as empty, so a reply without jobs still counts as success; only a
    ' missing reply leaves the fields Nothing.
    Me.CurrentExecutingJobs = If(CurrentExecutingJobs, Array.Empty(Of ExecutingJobInfo_cls)())
    Me.WaitingForExecutionJobs = If(CurrentWaitingForExecutionJobs, Array.Empty(Of ExecutingJobInfo_cls)())
  End Sub


  Private CurrentExecutingJobs As ExecutingJobInfo_cls()
  Private WaitingForExecutionJobs As ExecutingJobInfo_cls()


  ''' <summary>
  ''' Clears both arrays, raises the request, and succeeds only if IN_CurrentExecutingJobsReport ran
  ''' while the event was being raised. On failure the returned arrays are whatever arrived,
  ''' possibly Nothing.
  ''' </summary>
  Protected Function TryGetCurrentExecutingJobs() As (Result As Boolean, CurrentExecutingJobs As ExecutingJobInfo_cls(), CurrentWaitingJobs As ExecutingJobInfo_cls())

    Dim Result As Boolean

    Me.CurrentExecutingJobs = Nothing
    Me.WaitingForExecutionJobs = Nothing

    RaiseEvent OUT_CurrentExecutingJobsRequest()

    Result = (Me.CurrentExecutingJobs IsNot Nothing) AndAlso (Me.WaitingForExecutionJobs IsNot Nothing)

    Return (Result, Me.CurrentExecutingJobs, Me.WaitingForExecutionJobs)

  End Function

#End Region

#Region "Host information"

  Public Sub IN_HostInfos(HostInfo_in As JobServer.ClientCommunication.HostInfo_cls) Implements IUserInterface.IN_HostInfos
    hostInfo = HostInfo_in
  End Sub

  Public Event OUT_HostInfosRequest() Implements IUserInterface.OUT_HostInfosRequest
  Private hostInfo As HostInfo_cls = Nothing
  Protected Function TryGetHostInfos() As (Result As Boolean, HostInfos As HostInfo_cls)

    ' Cleared first so a value from an earlier call cannot pass as a fresh answer.
    hostInfo = Nothing

    RaiseEvent OUT_HostInfosRequest()

    Return (hostInfo IsNot Nothing, hostInfo)

  End Function

  Public Sub IN_HostDriveSettings(HostDriveSettings_in As HostDriveSettings_cls) Implements IUserInterface.IN_HostDriveSettings
    hostDriveSettings = HostDriveSettings_in
  End Sub

  Private hostDriveSettings As HostDriveSettings_cls = Nothing
  Public Event OUT_HostDriveSettingsRequest() Implements IUserInterface.OUT_HostDriveSettingsRequest

  ''' <summary>
  ''' Fetches host info first, then drive settings. Result is True only when both answered, but each
  ''' part is returned as received, so a caller may get drive settings alongside Nothing for host
  ''' info.
  ''' </summary>
  Protected Function TryGetHostDriveSettings() As (Result As Boolean, HostDriveSettings As HostDriveSettings_cls, HostInfos As HostInfo_cls)
    Dim GetHostInfosResult As (Result As Boolean, HostInfos As HostInfo_cls)
    Dim Result As Boolean

    GetHostInfosResult = TryGetHostInfos()

    ' Cleared after the host-info request so that only a reply to the request below counts.
    hostDriveSettings = Nothing

    RaiseEvent OUT_HostDriveSettingsRequest()

    Result = GetHostInfosResult.Result AndAlso (hostDriveSettings IsNot Nothing)

    Return (Result, hostDriveSettings, GetHostInfosResult.HostInfos)

  End Function

  Public Sub IN_HostCPUUtilizationSettings(HostCPUUtilizationSettings_in As HostCPUUtilizationSettings_cls) Implements IUserInterface.IN_HostCPUUtilizationSettings
    hostCPUUtilizationSettings = HostCPUUtilizationSettings_in
  End Sub

  Private hostCPUUtilizationSettings As HostCPUUtilizationSettings_cls = Nothing
  Public Event OUT_HostCPUUtilizationSettingsRequest() Implements IUserInterface.OUT_HostCPUUtilizationSettingsRequest
  ''' <summary>
  ''' Same two-step handshake as TryGetHostDriveSettings, for CPU utilization settings; Result needs
  ''' both replies.
  ''' </summary>
  Protected Function TryGetHostCPUUtilizationSettings() As (Result As Boolean, HostCPUUtilizationSettings As HostCPUUtilizationSettings_cls, HostInfos As HostInfo_cls)
    Dim GetHostInfosResult As (Result As Boolean, HostInfos As HostInfo_cls)
    Dim Result As Boolean

    GetHostInfosResult = TryGetHostInfos()

    hostCPUUtilizationSettings = Nothing

    RaiseEvent OUT_HostCPUUtilizationSettingsRequest()

    Result = GetHostInfosResult.Result AndAlso (hostCPUUtilizationSettings IsNot Nothing)

    Return (Result, hostCPUUtilizationSettings, GetHostInfosResult.HostInfos)

  End Function

  Public Sub IN_HostMemoryUsageSettings(HostMemoryUsageSettings_in As HostMemoryUsageSettings_cls) Implements IUserInterface.IN_HostMemoryUsageSettings
    hostMemoryUsageSettings = HostMemoryUsageSettings_in
  End Sub

  Private hostMemoryUsageSettings As HostMemoryUsageSettings_cls = Nothing
  Public Event OUT_HostMemoryUsageSettingsRequest() Implements IUserInterface.OUT_HostMemoryUsageSettingsRequest
  ''' <summary>
  ''' Same two-step handshake for memory usage settings; Result is True only when host info and
  ''' these settings both arrived.
  ''' </summary>
  Protected Function TryGetHostMemoryUsageSettings() As (Result As Boolean, HostMemoryUsageSettings As HostMemoryUsageSettings_cls, HostInfos As HostInfo_cls)
    Dim GetHostInfosResult As (Result As Boolean, HostInfos As HostInfo_cls)
    Dim Result As Boolean

    GetHostInfosResult = TryGetHostInfos()

    hostMemoryUsageSettings = Nothing

    RaiseEvent OUT_HostMemoryUsageSettingsRequest()

    Result = GetHostInfosResult.Result AndAlso (hostMemoryUsageSettings IsNot Nothing)

    Return (Result, hostMemoryUsageSettings, GetHostInfosResult.HostInfos)

  End Function

#End Region

End Class
