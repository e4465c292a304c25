' Records which process runs a job and which job client process started it, and saves that record
' as XML in the job's folder. The process constructor takes ids, names and start time from a live
' process. WriteToFile and LoadFromFile both use one shared path helper, so a record written for a
' folder can be read back from it. Errors are swallowed: loading returns Nothing and writing does
' nothing.
Imports System.IO
Imports VALSALOR.Tools.JF_Tools

Namespace JobExecuting
<Serializable()> Public Class JobProcessInfo


    Public JobClientProcessID As Integer
    Public JobClientProcessName As String

    Public ProcessID As Integer
    Public ProcessName As String
    Public ProcessStartTime As Date


    Public Sub New()
        'nothing
    End Sub
    Public Sub New(Process As Process)
        ' The current process is the job client creating this record, unlike the job process
        ' passed in.
        Me.JobClientProcessID = System.Diagnostics.Process.GetCurrentProcess.Id
        Me.JobClientProcessName = System.Diagnostics.Process.GetCurrentProcess.ProcessName

        Me.ProcessID = Process.Id
        Me.ProcessName = Process.ProcessName
        ' StartTime can throw if the process has already exited, and this constructor doesn't
        ' catch it.
        Me.ProcessStartTime = Process.StartTime
    End Sub


    Shared Function LoadFromFile(JobFolder As DirectoryInfo) As JobProcessInfo
        Try
            Return ObjectFromXml(Of JobProcessInfo)(File.ReadAllText(XmlDPNE_Get(JobFolder)))
        Catch ex As Exception
            ' Nothing covers a missing, unreadable or unparseable file, so callers must check for
            ' it.
            Return Nothing
        End Try
    End Function
    Public Sub WriteToFile(JobFolder As DirectoryInfo)
        Try
            File.WriteAllText(XmlDPNE_Get(JobFolder), ObjectToXml(Of JobProcessInfo)(Me))
        Catch ex As Exception
            ''nothing
        End Try
    End Sub

    Private Shared Function XmlDPNE_Get(JobFolder As DirectoryInfo) As String
        ' The file name is fixed, so each job folder holds one record and a later write replaces
        ' it.
        Return Path.Combine(JobFolder.FullName, "zzJobProcessInfo.xml")
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("JobProcessInfo: JobClientPID={0}, JobClientPN={1}, JobPID={2}, JobPN={3}", JobClientProcessID, JobClientProcessName, ProcessID, ProcessName)
    End Function

End Class
End Namespace
