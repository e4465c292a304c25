Imports System.IO
Imports System.Net.Sockets
Imports NLog
Imports VALSALOR.PlmJobManager.JobClient.Communication
Imports VALSALOR.PlmJobManager.JobClient.Core
Imports VALSALOR.PlmJobManager.JobClient.DomainModel
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication
Imports JobManagerCSLib.HostDrive

''' <summary>
''' One IN_Connect is one exchange with the JobServer over TCP: the host info goes out, then the
''' waiting JobLog zips, then a job request; the server's closing packets come back. Each packet is
''' one TransportPaket_cls behind a length prefix and a flag telling whether it carries a file.
''' </summary>
Public Class JobServerConnector
    Implements IJobServerConnector_cls

    Private Log As Logger = LogManager.GetCurrentClassLogger()
    Private ReadOnly Settings As Settings_cls
    Private ReadOnly HostInfoCollector As IHostInfoCollector_cls
    Private ReadOnly ServerProvidedResources As IServerProvidedResources
    ''' <summary>
    ''' Captured once when the connector is built, and every HostInfoCollector.Get call passes this
    ''' same value, so the host info of each connection and of IN_HostInfosRequest refers to one
    ''' client start time.
    ''' </summary>
    Private ReadOnly JobClientStartTime As Date = Date.Now
    ''' <summary>
    ''' IN_Connect replaces this with a new TcpClient each time, and IN_AbortConnection closes
    ''' whichever client is current at that moment, possibly from another thread.
    ''' </summary>
    Private Client As TcpClient
    ''' <summary>
    ''' IN_Connect resets this, and IN_AbortConnection sets it before it closes the client. The
    ''' first Catch filter reads it, so whatever exception the forced close causes is reported as
    ''' AbortRequested.
    ''' </summary>
    Private AbortRequested As Boolean

    Public Event OUT_MessageReceived(msg As UIMessage_cls) Implements IJobServerConnector_cls.OUT_MessageReceived
    Public Event OUT_TransferStarted(TransferInfo As TransferInfo_cls) Implements IJobServerConnector_cls.OUT_TransferStarted
    Public Event OUT_TransferProgress(TransferInfo As TransferInfo_cls) Implements IJobServerConnector_cls.OUT_TransferProgress
    Public Event OUT_TransferFinished(TransferInfo As TransferInfo_cls) Implements IJobServerConnector_cls.OUT_TransferFinished
    Public Event OUT_HostInfos(HostInfo_obj As HostInfo_cls) Implements IJobServerConnector_cls.OUT_HostInfos
    Public Event OUT_HostDriveSettings(HostDriveSettings_obj As HostDriveSettings_cls) Implements IJobServerConnector_cls.OUT_HostDriveSettings
    Public Event OUT_HostCPUUtilizationSettings(HostCPUUtilizationSettings_obj As JobManagerCSLib.HostSystemUsage.HostCPUUtilizationSettings_cls) Implements IJobServerConnector_cls.OUT_HostCPUUtilizationSettings
    Public Event OUT_HostMemoryUsageSettings(HostMemoryUsageSettings_obj As JobManagerCSLib.HostSystemUsage.HostMemoryUsageSettings_cls) Implements IJobServerConnector_cls.OUT_HostMemoryUsageSettings
    Public Event OUT_JobExecuteRequest(JobToExecute As JobToExecute_cls) Implements IJobServerConnector_cls.OUT_JobExecuteRequest
    Public Event OUT_ChangeJobClientMode(JobClientMode As HostInfo_cls.ClientMode) Implements IJobServerConnector_cls.OUT_ChangeJobClientMode
    Public Event OUT_ConnectionClosed(ConnectionClosedInfo As ConnectionClosedInfo) Implements IJobServerConnector_cls.OUT_ConnectionClosed

    Public Sub New(settings As Settings_cls, hostInfoCollector As IHostInfoCollector_cls, serverProvidedResources As IServerProvidedResources)
        Me.Settings = settings
        Me.HostInfoCollector = hostInfoCollector
        Me.ServerProvidedResources = serverProvidedResources
    End Sub

    ''' <summary>
    ''' The dummy argument is not used. The whole exchange runs synchronously on the calling thread.
    ''' The Finally raises OUT_ConnectionClosed once on every path, including the early Return for
    ''' an unknown connect mode.
    ''' </summary>
    Public Sub IN_Connect(dummy As Object) Implements IJobServerConnector_cls.IN_Connect
        ' The reason starts as Normal. Exchange receives this object ByRef and may set the reason,
        ' the server's wait time and its reboot request, and the Catch blocks overwrite the reason
        ' on failure.
        Dim closedInfo As New ConnectionClosedInfo With {.Reason = ConnectionClosedReason.Normal}
        AbortRequested = False
        Try
            Client = New TcpClient
            Dim connecting As IAsyncResult
            ' A host name is resolved by BeginConnect, while IpAddress uses the configured
            ' endpoint. Any other mode ends the attempt as NoJobServerFound without connecting,
            ' and the Finally still closes the unused client.
            Select Case Settings.Server.ConnectUsing
                Case Settings_cls.SettingsServer_cls.ConnectMode.HostName
                    connecting = Client.BeginConnect(Settings.Server.ComputerName, Settings.Server.IPPort, Nothing, Nothing)
                Case Settings_cls.SettingsServer_cls.ConnectMode.IpAddress
                    connecting = Client.BeginConnect(Settings.Server.IPEndPoint.Address, Settings.Server.IPEndPoint.Port, Nothing, Nothing)
                Case Else
                    closedInfo.Reason = ConnectionClosedReason.NoJobServerFound
                    Return
            End Select
            Log.Debug("Connecting to JobServer {0}", Settings.Server)
            ' WaitOne bounds the connect by ServerResponseTimeout, and a zero or negative setting
            ' waits without limit. A timeout throws while the client is not yet connected, so it
            ' is classified as NoJobServerFound.
            If Not connecting.AsyncWaitHandle.WaitOne(Milliseconds(Settings.Timeouts.ServerResponseTimeout)) Then Throw New SocketException(SocketError.TimedOut)
            ' EndConnect rethrows a failed connect, such as a refused connection, and this also
            ' takes the NoJobServerFound path.
            Client.EndConnect(connecting)
            Exchange(Client.GetStream, closedInfo)
        Catch ex As Exception When AbortRequested
            closedInfo.Reason = ConnectionClosedReason.AbortRequested
        Catch ex As SocketException When Not Client.Connected
            Log.Debug("No JobServer at {0}: {1}", Settings.Server, ex.Message)
            closedInfo.Reason = ConnectionClosedReason.NoJobServerFound
        Catch ex As Exception
            Log.Warn("JobServer connection failed: {0}", ex.Message)
            closedInfo.Reason = ConnectionClosedReason.ErrorOccured
        Finally
            Client.Close()
            RaiseEvent OUT_ConnectionClosed(closedInfo)
        End Try
    End Sub

    ''' <summary>
    ''' The order is fixed: host info first, then each waiting JobLog zip with one answer apiece,
    ''' then an optional job request, then ConnectionEnd and the server's closing packets. Ordinary
    ''' answers wait up to ReceiveCmdTimeout.
    ''' </summary>
    Private Sub Exchange(stream As NetworkStream, ByRef closedInfo As ConnectionClosedInfo)
        stream.ReadTimeout = Milliseconds(Settings.Timeouts.ReceiveCmdTimeout)
        stream.WriteTimeout = Milliseconds(Settings.Timeouts.ServerResponseTimeout)

        ' The collector is refreshed before Get, so the host info sent reflects the current jobs.
        HostInfoCollector.HostJobInfoRequest()
        Dim hostInfo = HostInfoCollector.Get(JobClientStartTime)
        Send(stream, New TransportPaket_cls With {.PaketType = PaketTyp.HostInfo, .HostInfo = hostInfo})

        ' A zip is deleted only when the server answers with a SendJobEnd packet; otherwise it
        ' stays for the next connection. Application_cls keeps the finishing modes waiting while
        ' any file remains in this folder.
        For Each jobLogZip In Settings.Paths.Appl_BackToServer_DP.GetFiles("*.zip")
            ' For example, "Job42_JobLog.zip" gives the job name "Job42", matching the name
            ' JobExecuter_cls.Finish builds.
            Dim jobName = jobLogZip.Name.Replace("_JobLog.zip", "")
            Send(stream, New TransportPaket_cls With {.PaketType = PaketTyp.SendJobEnd, .FileName = jobLogZip.Name, .Data = File.ReadAllBytes(jobLogZip.FullName),
                                                     .ExecutedJobInfo = New ExecutingJobInfo_cls With {.Name = jobName}})
            If Receive(stream).PaketType = PaketTyp.SendJobEnd Then jobLogZip.Delete()
        Next

        ' Only these modes ask for a new job. Any other mode, such as the SetTo modes, goes
        ' straight to ConnectionEnd after sending results back.
        Select Case hostInfo.JobClientMode
            Case HostInfo_cls.ClientMode.Automatic, HostInfo_cls.ClientMode.Test, HostInfo_cls.ClientMode.Debug, HostInfo_cls.ClientMode.TestAndDebug, HostInfo_cls.ClientMode.PreviewMode
                ' If any local drive reports Error for its free space, no job is requested. The
                ' reason is recorded, but the exchange still closes normally with ConnectionEnd.
                If hostInfo.LocalDrives.FreeSpaceResultsGet(Settings.HostDriveSettings).Any(Function(r) r.Status = HostDriveResultEnum.Error) Then
                    Log.Warn("No new job: too little free space on a local drive ({0})", hostInfo.LocalDrives.DiskSpaceConditionStringGet(Settings.HostDriveSettings))
                    closedInfo.Reason = ConnectionClosedReason.ToLessFreeSpaceOnLocalDrive
                Else
                    Send(stream, New TransportPaket_cls With {.PaketType = PaketTyp.GetJob})
                    ' Generating a job may take longer than an ordinary answer, so the read
                    ' timeout is widened for this one Receive and then restored.
                    stream.ReadTimeout = Milliseconds(Settings.Timeouts.JobServer_GenNewJobTimeOut)
                    Dim answer = Receive(stream)
                    stream.ReadTimeout = Milliseconds(Settings.Timeouts.ReceiveCmdTimeout)
                    ' An answer without a job raises nothing. RaiseEvent runs the handlers
                    ' synchronously before the exchange continues.
                    If answer.JobToExecute IsNot Nothing Then RaiseEvent OUT_JobExecuteRequest(answer.JobToExecute)
                End If
        End Select

        ' After sending ConnectionEnd, the client reads until the server's own ConnectionEnd and
        ' ignores packet types not listed. A server that stays silent longer than the read timeout
        ' ends the exchange with an exception.
        Send(stream, New TransportPaket_cls With {.PaketType = PaketTyp.ConnectionEnd})
        Do
            Dim paket = Receive(stream)
            Select Case paket.PaketType
                Case PaketTyp.Message
                    RaiseEvent OUT_MessageReceived(New UIMessage_cls(LogLevel.Info.ToString, paket.Message))
                Case PaketTyp.ChangeJobClientMode
                    RaiseEvent OUT_ChangeJobClientMode(paket.JobClientMode)
                Case PaketTyp.ServerProvidedResources
                    ' Resources are installed synchronously inside the exchange, so a slow install
                    ' delays the remaining packets.
                    ServerProvidedResources.InstallNewResources(paket.Data, paket.FileName, paket.VersionTimestamp)
                Case PaketTyp.ConnectionEnd
                    ' These values reach Application_cls.IN_ConnectionClosed through
                    ' OUT_ConnectionClosed, where they set the next connection time and a reboot.
                    closedInfo.WaitForNextServerConnection = paket.WaitForNextServerConnection
                    closedInfo.RequestedSystemReboot = paket.RequestedSystemReboot
                    Exit Do
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' For example, 30 seconds gives 30000. TimeSpan.Zero or a negative span gives Timeout.Infinite
    ''' (-1), which stream timeouts and WaitOne treat as no limit.
    ''' </summary>
    Private Shared Function Milliseconds(timeout As TimeSpan) As Integer
        Return If(timeout > TimeSpan.Zero, CInt(timeout.TotalMilliseconds), Threading.Timeout.Infinite)
    End Function

    ''' <summary>
    ''' This is the number of bytes per Write or Read, so transfer progress rises in steps of at
    ''' most this size. For example, a 150000-byte packet goes out as 65536, 65536 and 18928.
    ''' </summary>
    Private Const ChunkSize = 65536

    ''' <summary>
    ''' The wire format is an Int32 payload length, a one-byte Boolean file flag, then the payload,
    ''' which Receive reads back in the same order. The BinaryWriter is not disposed, since
    ''' disposing it would close the network stream.
    ''' </summary>
    Private Sub Send(stream As NetworkStream, paket As TransportPaket_cls)
        Dim bytes = paket.ToBytes
        Dim transfer As New TransferInfo_cls With {.Direction = TransferDirection.ClientToServer, .TransportPaket = paket, .Progress = New SendAndReceiveProgress With {.BytesTotal = bytes.Length}}
        ' Only packets that carry a file raise transfer events, so command packets stay out of the
        ' progress display.
        If paket.CarriesFile Then RaiseEvent OUT_TransferStarted(transfer)
        Dim header As New BinaryWriter(stream)
        header.Write(bytes.Length)
        header.Write(paket.CarriesFile)
        Do While transfer.Progress.BytesDone < bytes.Length
            Dim count = CInt(Math.Min(ChunkSize, bytes.Length - transfer.Progress.BytesDone))
            stream.Write(bytes, CInt(transfer.Progress.BytesDone), count)
            transfer.Progress.BytesDone += count
            If paket.CarriesFile Then RaiseEvent OUT_TransferProgress(transfer)
        Loop
        ' Successful is set only after every byte is written. A write that throws raises no
        ' TransferFinished.
        transfer.Successful = True
        If paket.CarriesFile Then RaiseEvent OUT_TransferFinished(transfer)
    End Sub

    Private Function Receive(stream As NetworkStream) As TransportPaket_cls
        Dim header As New BinaryReader(stream)
        ' The length prefix sizes the buffer exactly. A length of 0 gives an empty array, so the
        ' read loop is skipped.
        Dim bytes(header.ReadInt32 - 1) As Byte
        Dim carriesFile = header.ReadBoolean
        Dim transfer As New TransferInfo_cls With {.Direction = TransferDirection.ServerToClient, .Progress = New SendAndReceiveProgress With {.BytesTotal = bytes.Length}}
        If carriesFile Then RaiseEvent OUT_TransferStarted(transfer)
        Do While transfer.Progress.BytesDone < bytes.Length
            ' Read may return fewer bytes than requested, so the loop continues until the buffer
            ' is full.
            Dim count = stream.Read(bytes, CInt(transfer.Progress.BytesDone), CInt(Math.Min(ChunkSize, bytes.Length - transfer.Progress.BytesDone)))
            If count = 0 Then Throw New EndOfStreamException("The JobServer closed the connection")
            transfer.Progress.BytesDone += count
            If carriesFile Then RaiseEvent OUT_TransferProgress(transfer)
        Loop
        ' The packet is decoded only once the whole payload has arrived. Received TransferStarted
        ' and TransferProgress events therefore carry no TransportPaket yet.
        transfer.TransportPaket = TransportPaket_cls.FromBytes(bytes)
        transfer.Successful = True
        If carriesFile Then RaiseEvent OUT_TransferFinished(transfer)
        Return transfer.TransportPaket
    End Function

    ''' <summary>
    ''' Breaks a running exchange; it ends with AbortRequested.
    ''' </summary>
    Public Sub IN_AbortConnection() Implements IJobServerConnector_cls.IN_AbortConnection
        ' The flag is set before Close, so the exception this causes in IN_Connect already passes
        ' the abort filter. The ?. covers the case where no connection has been made yet.
        AbortRequested = True
        Client?.Close()
    End Sub

    Public Sub IN_HostInfosRequest() Implements IJobServerConnector_cls.IN_HostInfosRequest
        ' This answers locally from the collector and the start time, without contacting the
        ' server.
        HostInfoCollector.HostJobInfoRequest()
        RaiseEvent OUT_HostInfos(HostInfoCollector.Get(JobClientStartTime))
    End Sub

    Public Sub IN_HostDriveSettingsRequest() Implements IJobServerConnector_cls.IN_HostDriveSettingsRequest
        ' This and the two request methods below answer from the settings held since construction,
        ' without any server contact.
        RaiseEvent OUT_HostDriveSettings(Settings.HostDriveSettings)
    End Sub

    Public Sub IN_HostCPUUtilizationSettingsRequest() Implements IJobServerConnector_cls.IN_HostCPUUtilizationSettingsRequest
        RaiseEvent OUT_HostCPUUtilizationSettings(Settings.HostCPUUtilizationSettings)
    End Sub

    Public Sub IN_HostMemoryUsageSettingsRequest() Implements IJobServerConnector_cls.IN_HostMemoryUsageSettingsRequest
        RaiseEvent OUT_HostMemoryUsageSettings(Settings.HostMemoryUsageSettings)
    End Sub

End Class
