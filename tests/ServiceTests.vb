Imports VALSALOR.PlmJobManager.JobClient

''' <summary>
''' The service with the calls mono-service makes open to the tests.
''' </summary>
Public Class TestService
    Inherits JobClientService

    Public Sub New()
        MyBase.New(TestEnvironment.Args.ToArray)
    End Sub

    Public Sub Start()
        OnStart(Nothing)
    End Sub

    Public Sub StopService()
        OnStop()
    End Sub

    Public Sub PauseService()
        OnPause()
    End Sub

    Public Sub ContinueService()
        OnContinue()
    End Sub

    Public Sub Command(number As Integer)
        OnCustomCommand(number)
    End Sub

    Public ReadOnly Property WorkerRunning As Boolean
        Get
            ' The private ServiceUI_obj field is read by reflection, and the worker counts as
            ' running while it is not Nothing.
            Return GetType(JobClientService).GetField("ServiceUI_obj", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Me) IsNot Nothing
        End Get
    End Property
End Class

Public Class ServiceTests

    Private Function HostInfoCount() As Integer
        Return StandInOutput.Where(Function(l) l.Contains("HostInfo from")).Count
    End Function

    <Fact>
    Public Sub StartRunsJobsAndStopEndsTheWorker()
        StartStandIn()
        CleanDataFolder()
        AddJob("service", "echo hello from the service")
        Dim service As New TestService
        service.Start()
        Try
            Assert.True(WaitFor(Function() File.Exists(Path.Combine(ServerFolder, "results", "service_JobLog.zip"))))
        Finally
            ' In Finally, so the worker is stopped even when the wait fails.
            service.StopService()
        End Try
        Assert.False(service.WorkerRunning)
    End Sub

    <Fact>
    Public Sub PauseStopsConnectingAndContinueConnectsAtOnce()
        StartStandIn()
        Dim service As New TestService
        service.Start()
        Try
            service.PauseService()
            ' The first second lets a connection already under way finish before the count is
            ' taken.
            Threading.Thread.Sleep(1000)
            Dim pausedCount = HostInfoCount()
            ' The settings file sets the wait between connections to 1 second, so 2.5 seconds
            ' without a new line shows the pause holds.
            Threading.Thread.Sleep(2500)
            Assert.Equal(pausedCount, HostInfoCount())
            service.ContinueService()
            ' The allowed 2 seconds is shorter than the 20-second default wait, so Continue must
            ' connect without waiting out a long pause first.
            Assert.True(WaitFor(Function() HostInfoCount() > pausedCount, 2))
        Finally
            service.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub CustomCommand128FinishesAndQuits()
        StartStandIn()
        CleanDataFolder()
        Dim service As New TestService
        service.Start()
        ' With the data folder cleared there is nothing to finish, so command 128 lets the worker
        ' end.
        service.Command(128)
        Assert.True(WaitFor(Function() Not service.WorkerRunning))
    End Sub

    <Fact>
    Public Sub SecondInstanceOnTheSameRootFailsToStart()
        Dim console = StartProgram("JobClient.exe", String.Join(" ", Args))
        Try
            ' "Window Mode set to" in the first two lines shows the console client is up and holds
            ' the root before the service tries to start.
            Assert.Contains("Window Mode set to", console.StandardOutput.ReadLine & console.StandardOutput.ReadLine)
            Dim failure = Assert.ThrowsAny(Of Exception)(Sub() Call New TestService().Start())
            Assert.Contains("another JobClient instance", failure.Message)
        Finally
            console.Kill()
        End Try
    End Sub

End Class
