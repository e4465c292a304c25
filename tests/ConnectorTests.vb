Imports System.Net
Imports System.Net.Sockets
Imports VALSALOR.PlmJobManager.JobClient.Communication
Imports VALSALOR.PlmJobManager.JobClient.Core
Imports VALSALOR.PlmJobManager.JobClient.DomainModel
Imports VALSALOR.PlmJobManager.JobClient.UI
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication

Public Class ConnectorTests

    <Fact>
    Public Sub JobFromTheStandInRunsAndItsJobLogGoesBack()
        StartStandIn()
        CleanDataFolder()
        AddJob("e2e", "echo hello from e2e")
        Dim ui As New ServiceUI_cls(Args)
        Using builder As New VALSALOR.PlmJobManager.JobClient.ApplicationBuilder
            builder.BuildAndRun(Args, ui)
            ' A background thread, so a UI loop that does not stop cannot keep the test process
            ' alive; RequestStop must end it within five seconds.
            Dim uiThread As New Threading.Thread(AddressOf ui.Run) With {.IsBackground = True}
            uiThread.Start()
            Dim result = Path.Combine(ServerFolder, "results", "e2e_JobLog.zip")
            Assert.True(WaitFor(Function() File.Exists(result)))
            Assert.True(WaitFor(Function() Not Paths.Appl_BackToServer_DP.GetFiles.Any))
            Assert.Contains("hello from e2e", ZipEntryText(result, "JobLog.txt"))
            ui.RequestStop()
            Assert.True(uiThread.Join(5000))
        End Using
    End Sub

    ''' <summary>
    ''' A job that ends while the connection that handed it out still runs goes back at once, not
    ''' after the server's wait.
    ''' </summary>
    <Fact>
    Public Sub JobEndedDuringTheConnectionGoesBackBeforeTheServersWait()
        StartStandIn(wait:=60)
        Try
            AddJob("quick", "", "no_such_program_xyz")
            Dim ui As New TestConsoleUI
            Using Build(ui)
                Assert.True(WaitFor(Function() File.Exists(Path.Combine(ServerFolder, "results", "quick_JobLog.zip"))))
            End Using
        Finally
            StartStandIn()
        End Try
    End Sub

    <Fact>
    Public Sub ServerMessageModeAndResourcesReachTheClient()
        StartStandIn()
        Dim source = Path.Combine(Root, "server-resources")
        Directory.CreateDirectory(source)
        File.WriteAllText(Path.Combine(source, "tool.txt"), "tool")
        ' The zip's last write time, today at 03:00, is what the client must take as the resources
        ' version, as the folder and report checks below show.
        Dim zip = Path.Combine(ServerFolder, "resources", "tools.zip")
        File.Delete(zip)
        IO.Compression.ZipFile.CreateFromDirectory(source, zip)
        Dim version = Date.Today.AddHours(3)
        File.SetLastWriteTime(zip, version)
        File.WriteAllText(Path.Combine(ServerFolder, "message.txt"), "hello from the server")
        File.WriteAllText(Path.Combine(ServerFolder, "mode.txt"), "Test")

        Dim ui As New TestConsoleUI
        Using Build(ui)
            Assert.True(WaitFor(Function() ui.Mode = HostInfo_cls.ClientMode.Test))
            Assert.Contains("hello from the server", ui.Messages)
            Assert.True(WaitFor(Function() File.Exists(Path.Combine(Paths.Appl_ServerProvidedResources_Get(version).FullName, "tool.txt"))))
            Assert.True(WaitFor(Function() StandInOutput.Any(Function(l) l.Contains($"mode Test, running jobs 0, resources version {version}"))))
        End Using
        File.Delete(zip)
    End Sub

    ''' <summary>
    ''' One exchange of a connector of its own, with the settings' server at 127.0.0.1:port.
    ''' </summary>
    Private Function Connect(port As Integer, Optional errorFreeSpaceMB As Double = 0, Optional whileConnected As Action(Of JobServerConnector.JobServerConnector) = Nothing) As (Closed As ConnectionClosedInfo, Jobs As List(Of JobToExecute_cls))
        RegisterServices()
        Dim settings As New Settings_cls(Root) With {.HostDriveSettings = New JobManagerCSLib.HostDrive.HostDriveSettings_cls With {.ErrorFreeSpaceMB = errorFreeSpaceMB}}
        settings.Server.ComputerName = ""
        settings.Server.IPAddress = IPAddress.Loopback
        settings.Server.IPPort = port
        settings.Timeouts.ServerResponseTimeout = TimeSpan.FromSeconds(5)
        Dim tools = HostInfoToolsFactory.GetInstance
        Dim connector As New JobServerConnector.JobServerConnector(settings, New HostInfoCollector_cls(New PerformanceCouterCollector_cls(1000, tools), tools), New ServerProvidedResources)
        Dim closed As ConnectionClosedInfo? = Nothing
        Dim jobs As New List(Of JobToExecute_cls)
        AddHandler connector.OUT_ConnectionClosed, Sub(info) closed = info
        AddHandler connector.OUT_JobExecuteRequest, Sub(job) jobs.Add(job)
        Dim connecting = Threading.Tasks.Task.Run(Sub() connector.IN_Connect(Nothing))
        whileConnected?.Invoke(connector)
        Assert.True(connecting.Wait(20000))
        Return (closed.Value, jobs)
    End Function

    <Fact>
    Public Sub NoServerClosesWithNoJobServerFound()
        ' Port 36198 is taken to have no listener, so the connect ends with NoJobServerFound.
        Assert.Equal(ConnectionClosedReason.NoJobServerFound, Connect(36198).Closed.Reason)
    End Sub

    <Fact>
    Public Sub AbortEndsARunningExchange()
        ' Port 0 lets the OS choose a free port, read back from LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        Dim result = Connect(port, whileConnected:=Sub(connector)
                                                        ' The server accepts but never answers; the abort
                                                        ' after 500 ms, well before the 5-second response
                                                        ' timeout, must give AbortRequested rather than a
                                                        ' timeout.
                                                        Using silentServer = listener.AcceptTcpClient
                                                            Threading.Thread.Sleep(500)
                                                            connector.IN_AbortConnection()
                                                        End Using
                                                    End Sub)
        listener.Stop()
        Assert.Equal(ConnectionClosedReason.AbortRequested, result.Closed.Reason)
    End Sub

    <Fact>
    Public Sub TooLittleFreeSpaceTakesNoJob()
        StartStandIn()
        AddJob("lowdisk", "echo never")
        Dim result = Connect(StandInPort, errorFreeSpaceMB:=1.0E+15)
        Assert.Equal(ConnectionClosedReason.ToLessFreeSpaceOnLocalDrive, result.Closed.Reason)
        Assert.Empty(result.Jobs)
        Assert.True(Directory.Exists(Path.Combine(ServerFolder, "jobs", "lowdisk")))
        Directory.Delete(Path.Combine(ServerFolder, "jobs", "lowdisk"), True)
    End Sub

End Class
