Imports System.IO
Imports NLog
Imports VALSALOR.PlmJobManager.JobClient.DomainModel
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication.Compression

Namespace JobExecuting
    ''' <summary>
    ''' Runs a job as a process in its own folder under the data folder, reports its output and
    ''' packs the folder as the job's JobLog zip for the way back to the JobServer.
    ''' </summary>
    Public Class JobExecuter_cls
        Implements IJobExecuter_cls

        Private Log As Logger = LogManager.GetCurrentClassLogger()
        Private ReadOnly Settings As Settings_cls
        Private ReadOnly Compression As ICompression
        ''' <summary>
        ''' Once set, this is never reset, so every waiting loop of this executer ends for good.
        ''' </summary>
        Private MonitoringCancelled As Boolean

        Public Event OUT_ExecutingJobInformationReport(ExecutingJobInformation As ExecutingJobInformation_cls) Implements IJobExecuter_cls.OUT_ExecutingJobInformationReport
        Public Event OUT_JobExecutionFinished(JobToExecute As JobToExecute_cls) Implements IJobExecuter_cls.OUT_JobExecutionFinished

        Public Sub New(settings As Settings_cls, compression As ICompression)
            Me.Settings = settings
            Me.Compression = compression
        End Sub

        ''' <summary>
        ''' Blocks until the job's process has ended and its results are packed.
        ''' </summary>
        Public Sub IN_ExecuteJob(JobToExecute As JobToExecute_cls) Implements IJobExecuter_cls.IN_ExecuteJob
            ' The folder under the data folder is named after JobPaketName. FindStillRunningJobs
            ' scans these same folders at the next start.
            Dim jobFolder As New DirectoryInfo(Path.Combine(Settings.Paths.Appl_Data_DP.FullName, JobToExecute.JobPaketName))
            Dim jobProcess As Process = Nothing
            Try
                ' An old folder with the same name is deleted first, so earlier leftovers do not
                ' mix into this job or its JobLog zip.
                If jobFolder.Exists Then jobFolder.Delete(True)
                jobFolder.Create()
                If JobToExecute.JobFilesZip IsNot Nothing Then
                    Report(JobInformationType.ExecutionProgress, JobToExecute, jobFolder, Nothing, $"Unpacking the job files of {JobToExecute.JobPaketName}")
                    ' The zip is written to the temp folder, unpacked and deleted. If unpacking
                    ' throws, the temp file stays and the job is reported as not started.
                    Dim jobFilesZip = Path.Combine(Settings.Paths.Appl_Temp_DP.FullName, JobToExecute.JobPaketName & ".zip")
                    File.WriteAllBytes(jobFilesZip, JobToExecute.JobFilesZip)
                    Compression.Decompress(jobFilesZip, jobFolder.FullName)
                    File.Delete(jobFilesZip)
                End If

                Dim executeFile = Path.Combine(jobFolder.FullName, JobToExecute.ExecuteFileName)
                ' If the file exists in the job folder, its full path is used; otherwise the bare
                ' name goes to the process start. Hidden sets CreateNoWindow and a hidden style,
                ' Minimized gives a minimized style, and every other mode gives Normal.
                jobProcess = New Process With {.StartInfo = New ProcessStartInfo(If(File.Exists(executeFile), executeFile, JobToExecute.ExecuteFileName), JobToExecute.ExecuteArguments) With {
                    .WorkingDirectory = jobFolder.FullName,
                    .UseShellExecute = False,
                    .RedirectStandardOutput = True,
                    .RedirectStandardError = True,
                    .CreateNoWindow = JobToExecute.JobWindowMode = JobToExecute_cls.WindowMode.Hidden,
                    .WindowStyle = If(JobToExecute.JobWindowMode = JobToExecute_cls.WindowMode.Minimized, ProcessWindowStyle.Minimized, If(JobToExecute.JobWindowMode = JobToExecute_cls.WindowMode.Hidden, ProcessWindowStyle.Hidden, ProcessWindowStyle.Normal))}}
                Dim startedProcess = jobProcess
                ' Nothing marks the end of a stream and is skipped. Each line is appended to
                ' JobLog.txt and also reported. These handlers run on other threads, which is why
                ' WriteJobLog locks.
                AddHandler jobProcess.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then WriteJobLog(jobFolder, e.Data) : Report(JobInformationType.StandardOutputData, JobToExecute, jobFolder, startedProcess, e.Data)
                AddHandler jobProcess.ErrorDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then WriteJobLog(jobFolder, e.Data) : Report(JobInformationType.StandardErrorData, JobToExecute, jobFolder, startedProcess, e.Data)
                jobProcess.Start()
                Try
                    ' The stored process info lets FindStillRunningJobs join this process after
                    ' the client restarts.
                    Call New JobProcessInfo(jobProcess).WriteToFile(jobFolder)
                Catch ex As InvalidOperationException
                    ' the process has already ended: there is nothing to find again at the next start
                End Try
                Report(JobInformationType.ExecutionStarted, JobToExecute, jobFolder, jobProcess, $"Job {JobToExecute.JobPaketName} started: {jobProcess.StartInfo.FileName} {jobProcess.StartInfo.Arguments}")
                ' Reading starts only after the ExecutionStarted report, so every output report
                ' follows it.
                jobProcess.BeginOutputReadLine()
                jobProcess.BeginErrorReadLine()
            Catch ex As Exception
                Log.Error(ex, "Job {0} could not be started: {1}", JobToExecute.JobPaketName, ex.Message)
                Report(JobInformationType.ExecutionProgress, JobToExecute, jobFolder, Nothing, $"Job {JobToExecute.JobPaketName} could not be started: {ex.Message}")
                Finish(JobToExecute, jobFolder, Nothing)
                Return
            End Try
            WaitAndFinish(JobToExecute, jobFolder, jobProcess)
        End Sub

        ''' <summary>
        ''' The process was found through its ID, not started here, so no output lines are reported
        ''' for it.
        ''' </summary>
        Public Sub IN_MonitorExistingJob(ExecutingJobInformation As ExecutingJobInformation_cls) Implements IJobExecuter_cls.IN_MonitorExistingJob
            With ExecutingJobInformation
                Report(JobInformationType.ExecutionJoined, .ExecutingJob, .WorkingDirectory, .Process, $"Found still running JobProcess: {ExecutingJobInformation.ExecutingJob.JobPaketName}")
                WaitAndFinish(.ExecutingJob, .WorkingDirectory, .Process)
            End With
        End Sub

        ''' <summary>
        ''' The waiting stops; the job processes keep running.
        ''' </summary>
        Public Sub IN_CancelJobMonitoringEndExit() Implements IJobExecuter_cls.IN_CancelJobMonitoringEndExit
            MonitoringCancelled = True
        End Sub

        Private Sub WaitAndFinish(job As JobToExecute_cls, jobFolder As DirectoryInfo, jobProcess As Process)
            ' Polling every 200 ms lets cancellation stop the wait. A cancelled wait returns
            ' without Finish, leaving the folder and process info for the next start.
            Do Until jobProcess.WaitForExit(200)
                If MonitoringCancelled Then
                    Log.Info("Job {0} keeps running without monitoring", job.JobPaketName)
                    Return
                End If
            Loop
            Dim exitInfo As String
            Try
                ' waits for the redirected output as well
                jobProcess.WaitForExit()
                exitInfo = $"exit code {jobProcess.ExitCode}"
                ' A non-zero exit code is only logged; the results are packed just the same.
                If jobProcess.ExitCode <> 0 Then Log.Warn("Job {0} ended with exit code {1}", job.JobPaketName, jobProcess.ExitCode)
            Catch ex As InvalidOperationException
                ' a process that another JobClient started has no exit code here
                exitInfo = "exit code unknown"
            End Try
            Report(JobInformationType.ExecutionProgress, job, jobFolder, jobProcess, $"Job {job.JobPaketName} process ended, {exitInfo}")
            Finish(job, jobFolder, jobProcess)
        End Sub

        ''' <summary>
        ''' Packs the job folder into the folder of results going back to the JobServer.
        ''' </summary>
        Private Sub Finish(job As JobToExecute_cls, jobFolder As DirectoryInfo, jobProcess As Process)
            Try
                Report(JobInformationType.ExecutionProgress, job, jobFolder, jobProcess, $"Packing the results of {job.JobPaketName}")
                ' For example, "Job42" becomes "Job42_JobLog.zip", which JobServerConnector
                ' reduces back to "Job42".
                Dim zipName = job.JobPaketName & "_JobLog.zip"
                Dim tempZip = Path.Combine(Settings.Paths.Appl_Temp_DP.FullName, zipName)
                ' The zip is built in the temp folder and then moved, so the back-to-server folder
                ' only ever holds complete zips for the connector to send.
                Compression.Compress(jobFolder.FullName, tempZip)
                Dim backToServerZip = Path.Combine(Settings.Paths.Appl_BackToServer_DP.FullName, zipName)
                ' An older zip of the same job is replaced, since File.Move fails when the target
                ' exists.
                If File.Exists(backToServerZip) Then File.Delete(backToServerZip)
                File.Move(tempZip, backToServerZip)
                ' The job folder is deleted only after the move succeeds; on any failure it stays
                ' in place.
                jobFolder.Delete(True)
            Catch ex As Exception
                Log.Error(ex, "Results of job {0} could not be packed: {1}", job.JobPaketName, ex.Message)
            End Try
            ' The finished report and event are raised even when packing failed; in that case no
            ' zip goes back for this job.
            Report(JobInformationType.ExecutingFinished, job, jobFolder, jobProcess, $"JobEnd..................: {job.JobPaketName}")
            RaiseEvent OUT_JobExecutionFinished(job)
        End Sub

        ''' <summary>
        ''' The job's output and error lines go into JobLog.txt in its folder, and so back to the server.
        ''' </summary>
        Private Sub WriteJobLog(jobFolder As DirectoryInfo, line As String)
            ' One lock on the executer serialises appends from the output and error handlers of
            ' all its jobs.
            SyncLock Me
                File.AppendAllText(Path.Combine(jobFolder.FullName, "JobLog.txt"), line & Environment.NewLine)
            End SyncLock
        End Sub

        Private Sub Report(type As JobInformationType, job As JobToExecute_cls, jobFolder As DirectoryInfo, jobProcess As Process, message As String)
            RaiseEvent OUT_ExecutingJobInformationReport(New ExecutingJobInformation_cls(type, job, jobFolder, jobProcess, message))
        End Sub

    End Class
End Namespace
