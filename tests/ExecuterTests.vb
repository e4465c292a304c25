Imports System.Collections.Concurrent
Imports VALSALOR.PlmJobManager.JobClient.Core.JobExecuting
Imports VALSALOR.PlmJobManager.JobClient.DomainModel
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication.Compression

Public Class ExecuterTests

    ''' <summary>
    ''' Runs a job whose only file is run.sh with the given script; returns the reports, whether
    ''' the job was finished and the JobLog zip's JobLog.txt.
    ''' </summary>
    Private Function Execute(name As String, executeFileName As String, script As String) As (Reports As List(Of ExecutingJobInformation_cls), Finished As Boolean, JobLog As String)
        ' Clears the data folder and any name_JobLog.zip left from an earlier run before the job
        ' is built.
        CleanDataFolder()
        Dim jobFiles = Path.Combine(Root, "jobfiles-" & name)
        Directory.CreateDirectory(jobFiles)
        File.WriteAllText(Path.Combine(jobFiles, "run.sh"), script)
        Dim zip = Path.Combine(Root, name & ".zip")
        ' ZipFile.CreateFromDirectory throws if the target zip exists, so a zip from an earlier
        ' run is removed first.
        File.Delete(zip)
        IO.Compression.ZipFile.CreateFromDirectory(jobFiles, zip)

        ' Built directly, without BuildAndRun, with the same Root settings and zip compression the
        ' client uses.
        Dim executer As New JobExecuter_cls(New Settings_cls(Root), New ZipCompression_cls("Optimal"))
        Dim reports As New List(Of ExecutingJobInformation_cls)
        Dim finished = False
        ' Reports may be raised on threads other than the test's, so they are only added under
        ' this lock.
        Dim reportsLock As New Object
        AddHandler executer.OUT_ExecutingJobInformationReport, Sub(info)
                                                                   SyncLock reportsLock
                                                                       reports.Add(info)
                                                                   End SyncLock
                                                               End Sub
        AddHandler executer.OUT_JobExecutionFinished, Sub(job) finished = True
        ' "sh run.sh" runs the script inside the unpacked job folder. Nothing waits after this
        ' call: the JobLog zip is opened right away, so IN_ExecuteJob is expected to return only
        ' once the job has ended and been packed.
        executer.IN_ExecuteJob(New JobToExecute_cls With {.JobPaketName = name, .ExecuteFileName = executeFileName, .ExecuteArguments = "run.sh", .JobFilesZip = File.ReadAllBytes(zip)})

        Dim jobLogZip = Path.Combine(Paths.Appl_BackToServer_DP.FullName, name & "_JobLog.zip")
        ' The zip may lack JobLog.txt, as with a program that never started. In that case "" is
        ' returned and ZipEntryText is not called.
        Dim hasJobLog = IO.Compression.ZipFile.OpenRead(jobLogZip).Entries.Any(Function(e) e.Name = "JobLog.txt")
        ' The job's working folder is gone from the data folder once execution is over.
        Assert.False(Directory.Exists(Path.Combine(Paths.Appl_Data_DP.FullName, name)))
        Return (reports, finished, If(hasJobLog, ZipEntryText(jobLogZip, "JobLog.txt"), ""))
    End Function

    <Fact>
    Public Sub JobOutputIsReportedAndPackedAsJobLog()
        Dim result = Execute("output", "sh", "echo out line" & vbLf & "echo err line >&2")
        Assert.True(result.Finished)
        ' Only the start and finish reports are kept. Exactly one of each must appear, in that
        ' order.
        Assert.Equal(New JobInformationType() {JobInformationType.ExecutionStarted, JobInformationType.ExecutingFinished}, result.Reports.Select(Function(r) r.JobInformationTyp).Where(Function(t) t = JobInformationType.ExecutionStarted OrElse t = JobInformationType.ExecutingFinished).ToArray)
        ' Each stream's lines are reported under their own type, without the line break.
        Assert.Contains(result.Reports, Function(r) r.JobInformationTyp = JobInformationType.StandardOutputData AndAlso r.StandardOutputErrorMessage = "out line")
        Assert.Contains(result.Reports, Function(r) r.JobInformationTyp = JobInformationType.StandardErrorData AndAlso r.StandardOutputErrorMessage = "err line")
        Assert.Contains("out line", result.JobLog)
        Assert.Contains("err line", result.JobLog)
    End Sub

    <Fact>
    Public Sub MissingProgramStillFinishesTheJob()
        ' An empty script is enough here, because the program itself cannot be found.
        Dim result = Execute("missing", "no-such-program", "")
        Assert.True(result.Finished)
        ' With no process there is no start report, but the finish event still fires and an error
        ' text is reported.
        Assert.DoesNotContain(result.Reports, Function(r) r.JobInformationTyp = JobInformationType.ExecutionStarted)
        Assert.Contains(result.Reports, Function(r) r.StandardOutputErrorMessage.Contains("could not be started"))
    End Sub

    <Fact>
    Public Sub NonZeroExitCodeIsReportedAndPacked()
        Dim result = Execute("failing", "sh", "echo before failing" & vbLf & "exit 3")
        Assert.True(result.Finished)
        ' The report names the job and passes the script's exit code 3 through.
        Assert.Contains(result.Reports, Function(r) r.StandardOutputErrorMessage = "Job failing process ended, exit code 3")
        Assert.Contains("before failing", result.JobLog)
    End Sub

    ''' <summary>
    ''' Job folders whose processes still run are joined at each start, also after Ctrl-Q; one whose
    ''' process is gone is not. The running jobs are numbered 1 to their count.
    ''' </summary>
    <Fact>
    Public Sub StillRunningJobIsFoundAgainAndFinished()
        CleanDataFolder()
        ' Two live processes keyed by job name. They sleep 30 seconds, longer than the test needs.
        Dim running = {"running", "second"}.ToDictionary(Function(name) name, Function(name) Process.Start("sleep", "30"))
        For Each job In running
            Directory.CreateDirectory(Path.Combine(Paths.Appl_Data_DP.FullName, job.Key))
            ' The process record in a job folder is what a starting client joins.
            Call New JobProcessInfo(job.Value).WriteToFile(New DirectoryInfo(Path.Combine(Paths.Appl_Data_DP.FullName, job.Key)))
        Next
        Dim gone = Process.Start("sleep", "0.1")
        Dim goneInfo As New JobProcessInfo(gone)
        ' The record is taken while "gone" runs and written only after it has exited, which leaves
        ' a folder whose process no longer exists.
        gone.WaitForExit()
        Directory.CreateDirectory(Path.Combine(Paths.Appl_Data_DP.FullName, "gone"))
        goneInfo.WriteToFile(New DirectoryInfo(Path.Combine(Paths.Appl_Data_DP.FullName, "gone")))

        Dim ui As New TestConsoleUI
        ' cleanDataFolder:=False keeps the prepared folders alive through Build.
        Using Build(ui, cleanDataFolder:=False)
            ' Exactly 2 joins: "running" and "second", never "gone".
            Assert.True(WaitFor(Function() ui.Reports.Where(Function(r) r.JobInformationTyp = JobInformationType.ExecutionJoined).Count = 2))
            Assert.Equal({"running", "second"}, ui.Jobs.CurrentExecutingJobs.Select(Function(j) j.Name).OrderBy(Function(n) n))
        End Using
        ' Ending the client with Ctrl-Q left both joined processes running.
        Assert.False(running.Values.Any(Function(p) p.HasExited))

        Dim ui2 As New TestConsoleUI
        Using Build(ui2, cleanDataFolder:=False)
            ' The next start joins the same two folders again.
            Assert.True(WaitFor(Function() ui2.Reports.Where(Function(r) r.JobInformationTyp = JobInformationType.ExecutionJoined).Count = 2))
            ' the job numbered 1 ends: the other one becomes J:1/of:1
            Dim first = ui2.Jobs.CurrentExecutingJobs.Single(Function(j) j.JobNumber = 1).Name
            running(first).Kill()
            Assert.True(WaitFor(Function() ui2.Jobs.CurrentExecutingJobs.Length = 1))
            Assert.Equal(1, ui2.Jobs.CurrentExecutingJobs.Single.JobNumber)
            ' Kills whichever of the two is still alive.
            running(If(first = "running", "second", "running")).Kill()
            Assert.True(WaitFor(Function() ui2.Reports.Where(Function(r) r.JobInformationTyp = JobInformationType.ExecutingFinished).Count = 2))
            ' packed for the way back, and sent already where the stand-in runs
            Assert.True(WaitFor(Function() File.Exists(Path.Combine(Paths.Appl_BackToServer_DP.FullName, "running_JobLog.zip")) OrElse File.Exists(Path.Combine(ServerFolder, "results", "running_JobLog.zip"))))
            ' No report at all names "gone".
            Assert.DoesNotContain(ui2.Reports, Function(r) r.ExecutingJob.JobPaketName = "gone")
            Assert.Empty(ui2.Jobs.CurrentExecutingJobs)
        End Using
    End Sub

End Class
