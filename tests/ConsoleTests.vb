Imports System.Threading
Imports VALSALOR.PlmJobManager.JobClient
Imports VALSALOR.PlmJobManager.JobClient.UI
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication
Imports Mode = VALSALOR.PlmJobManager.JobServer.ClientCommunication.HostInfo_cls.ClientMode

''' <summary>
''' The console client's jobs through BuildAndRun, driven by the calls its keys make.
''' </summary>
Public Class ConsoleTests

    ''' <summary>
    ''' With the second argument True the call stands for the spacebar: it leaves Stand for the mode
    ''' held before the pause, which is TestAndDebug here, not the Automatic it names. The client
    ''' also posts "JobClient Mode is TestAndDebug".
    ''' </summary>
    <Fact>
    Public Sub ModeKeysChangeTheModeAndSpacebarReturnsFromPause()
        Dim ui As New TestConsoleUI
        Using Build(ui)
            ' Polled, not read once, because the test does not count on the start mode being set
            ' by the time Build returns.
            Assert.True(WaitFor(Function() ui.Mode = Mode.Automatic))
            ui.ChangeJobClientModeTo(Mode.Test)
            ui.ChangeJobClientModeTo(Mode.TestAndDebug)
            Assert.Equal(Mode.TestAndDebug, ui.Mode)
            ui.ChangeJobClientModeTo(Mode.Stand)
            Assert.Equal(Mode.Stand, ui.Mode)
            ui.ChangeJobClientModeTo(Mode.Automatic, True)
            ' The pause began from TestAndDebug, so returning from it restores TestAndDebug even
            ' though Automatic was passed.
            Assert.Equal(Mode.TestAndDebug, ui.Mode)
            Assert.Contains("JobClient Mode is TestAndDebug", ui.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub WindowModeKeysSetTheDefaultWindowMode()
        Dim ui As New TestConsoleUI
        Using Build(ui)
            ' The value is read back with no wait, so the request event is expected to change the
            ' default window mode before it returns.
            ui.PressWindowModeKey(JobToExecute_cls.WindowMode.Hidden)
            Assert.Equal(JobToExecute_cls.WindowMode.Hidden, ui.WindowMode)
        End Using
    End Sub

    <Fact>
    Public Sub InfoKeyListsNoRunningJob()
        Dim ui As New TestConsoleUI
        Using Build(ui)
            Dim jobs = ui.Jobs
            ' Build cleared the data folder, so the query succeeds and finds no running job.
            Assert.True(jobs.Result)
            Assert.Empty(jobs.CurrentExecutingJobs)
        End Using
    End Sub

    <Fact>
    Public Sub CtrlQEndsTheClient()
        Dim ui As New TestConsoleUI
        Using Build(ui)
            ' PressCtrlQ raises the same end request as the key, and the close flag is expected to
            ' be set at once.
            ui.PressCtrlQ()
            Assert.True(ui.Closed)
            ' Run must return now that closing was requested, or the test hangs here.
            ' BuiltClient.Dispose then skips a second Ctrl-Q because Closed is already True.
            ui.Run()
        End Using
    End Sub

    <Fact>
    Public Sub CtrlFWithNothingToDoEndsAndCtrlPPauses()
        Dim ui As New TestConsoleUI
        Using Build(ui)
            ' Pause turns into Stand once no job runs. Finish then closes the client because it
            ' has no job and no result to wait for.
            ui.ChangeJobClientModeTo(Mode.SetToPause)
            Assert.True(WaitFor(Function() ui.Mode = Mode.Stand))
            ui.ChangeJobClientModeTo(Mode.SetToFinish)
            Assert.True(WaitFor(Function() ui.Closed))
        End Using
    End Sub

    <Fact>
    Public Sub CtrlFEndsOnlyAfterTheResultsWentBack()
        StartStandIn()
        Dim ui As New TestConsoleUI
        Using Build(ui)
            ui.ChangeJobClientModeTo(Mode.Stand)
            ' An empty file with a job log name in Appl_BackToServer_DP is enough to count as a
            ' result still owed to the server.
            File.WriteAllText(Path.Combine(Paths.Appl_BackToServer_DP.FullName, "waiting_JobLog.zip"), "")
            ui.ChangeJobClientModeTo(Mode.SetToFinish)
            Assert.True(WaitFor(Function() ui.Closed))
            Assert.True(File.Exists(Path.Combine(ServerFolder, "results", "waiting_JobLog.zip")))
        End Using
    End Sub

    <Fact>
    Public Sub LogLinesFromInfoOnReachTheConsole()
        Dim ui As New TestConsoleUI
        Using Build(ui)
            NLog.LogManager.GetLogger("test").Info("info line for the console")
            NLog.LogManager.GetLogger("test").Debug("debug line for the file only")
            ' Asserted straight after logging with no WaitFor, so Info lines are expected to reach
            ' IN_Message before the logging call returns, and Debug lines not at all.
            Assert.Contains("info line for the console", ui.Messages)
            Assert.DoesNotContain("debug line for the file only", ui.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ExplorerRebootAndCancelStartTheOsPrograms()
        Dim standInLog = Path.Combine(Path.GetTempPath, "os-standins.log")
        File.Delete(standInLog)
        Dim ui As New TestConsoleUI
        Using Build(ui)
            ' An empty job name opens the data folder itself, as the last assertion checks.
            ui.PressE("")
            ui.ChangeJobClientModeTo(Mode.Stand)
            ui.ChangeJobClientModeTo(Mode.SetToReboot)
            Assert.True(WaitFor(Function() File.Exists(standInLog) AndAlso File.ReadAllText(standInLog).Contains("shutdown.exe /r")))
            ui.PressC()
            ' C cancels the pending reboot with "/a" and puts the mode back to Stand.
            Assert.True(WaitFor(Function() File.ReadAllText(standInLog).Contains("shutdown.exe /a")))
            Assert.Equal(Mode.Stand, ui.Mode)
            Assert.Contains($"explorer.exe {Paths.Appl_Data_DP.FullName}", File.ReadAllText(standInLog))
        End Using
    End Sub

    ''' <summary>
    ''' The window opened as Ctrl-D opens it, or Nothing when none other than the previous one opens.
    ''' </summary>
    Private Function OpenedDebugger(previous As UI.Debugger) As UI.Debugger
        Dim debugger As UI.Debugger = Nothing
        ' Waits up to 10 seconds for a visible window that is not the previous one. The lambda
        ' keeps the last instance it saw, so that one is returned on success.
        If WaitFor(Function()
                       debugger = TryCast(UI.Debugger.CurrentDebugger, UI.Debugger)
                       Return debugger IsNot Nothing AndAlso debugger IsNot previous AndAlso debugger.IsVisible
                   End Function, 10) Then Return debugger
        Return Nothing
    End Function

    <Fact>
    Public Sub DebuggerWindowListsLogLinesAndOpensAgainAfterClosing()
        Dim ui As New TestConsoleUI
        Using Build(ui)
            ' no connections: the window's log rule sees only the lines of this test
            ui.ChangeJobClientModeTo(Mode.Stand)
            ' PressCtrlD blocks until its window closes, so it runs on the shared STA thread, and
            ' the task tells when the window has ended.
            Dim window = UiThread.Run(AddressOf ui.PressCtrlD)
            ' Whatever window is current now, possibly Nothing or one left from an earlier test,
            ' must not count as the new one.
            Dim debugger = OpenedDebugger(TryCast(VALSALOR.PlmJobManager.JobClient.UI.Debugger.CurrentDebugger, UI.Debugger))
            Assert.NotNull(debugger)
            ' the window's Load adds its log rule
            Assert.True(WaitFor(Function() NLog.LogManager.Configuration.LoggingRules.ToList.Any(Function(r) r.Targets.Any(Function(t) t.Name = VALSALOR.PlmJobManager.JobClient.UI.Debugger.LogTargetName))))
            ' DebugList is not public, so it is read by reflection.
            Dim list = DirectCast(GetType(UI.Debugger).GetProperty("DebugList", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(debugger), ListView)
            ' The items are read through Invoke on the window's own thread. Sub item 4 holds the
            ' message text, and the Count guard skips rows that have fewer columns.
            Dim listed = Function(line As String) WaitFor(Function() CBool(debugger.Invoke(Function() list.Items.Cast(Of ListViewItem).Any(Function(i) i.SubItems.Count > 4 AndAlso i.SubItems(4).Text = line))))
            NLog.LogManager.GetLogger("test").Warn("line for the debugger")
            Assert.True(listed("line for the debugger"))

            ' a worker logs while the window's own thread logs too
            Dim bothLogged = debugger.BeginInvoke(Sub()
                                                      Call New Thread(Sub() NLog.LogManager.GetLogger("test").Warn("line from a worker")).Start()
                                                      Thread.Sleep(500)
                                                      NLog.LogManager.GetLogger("test").Warn("line from the window")
                                                  End Sub)
            ' The handle is signalled when the queued sub ends. If it is not signalled within 5
            ' seconds, the window's thread got stuck while the two threads were logging.
            Assert.True(bothLogged.AsyncWaitHandle.WaitOne(5000), "window thread blocked")
            Assert.True(listed("line from a worker"))

            debugger.Invoke(Sub() debugger.Close())
            ' Closing the window lets PressCtrlD return, which completes the task.
            Assert.True(window.Wait(5000))

            window = UiThread.Run(AddressOf ui.PressCtrlD)
            ' Passing the closed window makes only a new instance count, which proves Ctrl-D opens
            ' again.
            Dim second = OpenedDebugger(debugger)
            Assert.NotNull(second)
            second.Invoke(Sub() second.Close())
            Assert.True(window.Wait(5000))
        End Using
    End Sub

    <Fact>
    Public Sub SecondStartOnTheSameRootIsRefused()
        Dim held As SingleInstanceLock = Nothing
        ' This process holds the lock for the same Args first. The Using block releases it when
        ' the test ends.
        Assert.True(SingleInstanceLock.TryAcquire(Args.ToArray, held))
        Using held
            Dim second = StartProgram("JobClient.exe", String.Join(" ", Args))
            ' The refusal is expected within the first four lines. Each ReadLine blocks until a
            ' line arrives or the stream ends.
            Dim output = second.StandardOutput.ReadLine & second.StandardOutput.ReadLine & second.StandardOutput.ReadLine & second.StandardOutput.ReadLine
            ' Killed whatever its state, so that the refused process does not outlive the test.
            second.Kill()
            Assert.Contains("only one instance at a time is allowed", output)
        End Using
    End Sub

End Class
