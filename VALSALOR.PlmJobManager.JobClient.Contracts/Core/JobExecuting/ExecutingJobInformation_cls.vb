' Describes one event in a job's execution: the kind of event, the job, its working directory and
' the process running it. All values are set by a constructor and are read-only afterwards. The
' five-argument constructor chains to the four-argument one and then adds a standard output or
' error text. ToString turns the event into a short label made of the event kind and the job's
' JobPaketName.
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication

Namespace Core.JobExecuting
   Public Class ExecutingJobInformation_cls
      Private JobInformationTyp_lp As JobInformationType
      Private ExecutingJob_lp As JobToExecute_cls
      Private WorkingDirectory_lp As System.IO.DirectoryInfo
      Private Process_lp As System.Diagnostics.Process
      ''' <summary>
      ''' Stays Nothing unless the five-argument constructor supplies it.
      ''' </summary>
      Private StandardOutputErrorMessage_lp As String

      Sub New(JobInformationTyp As JobInformationType,
              ExecutingJob As JobToExecute_cls,
              WorkingDirectory As System.IO.DirectoryInfo,
              Process As Process)
         JobInformationTyp_lp = JobInformationTyp
         ExecutingJob_lp = ExecutingJob
         WorkingDirectory_lp = WorkingDirectory
         Process_lp = Process
      End Sub

      Sub New(JobInformationTyp As JobInformationType,
              ExecutingJob As JobToExecute_cls,
              WorkingDirectory As System.IO.DirectoryInfo,
              Process As Process, StandardOutputErrorMessage As String)
         ' Chaining keeps the four shared assignments in one place, so both constructors fill them
         ' identically.
         Me.New(JobInformationTyp, ExecutingJob, WorkingDirectory, Process)
         StandardOutputErrorMessage_lp = StandardOutputErrorMessage
      End Sub

      Public ReadOnly Property JobInformationTyp As JobInformationType
         Get
            Return JobInformationTyp_lp
         End Get
      End Property

      Public ReadOnly Property ExecutingJob As JobToExecute_cls
         Get
            Return ExecutingJob_lp
         End Get
      End Property

      Public ReadOnly Property WorkingDirectory As System.IO.DirectoryInfo
         Get
            Return WorkingDirectory_lp
         End Get
      End Property

      Public ReadOnly Property Process As System.Diagnostics.Process
         Get
            Return Process_lp
         End Get
      End Property

      Public ReadOnly Property StandardOutputErrorMessage As String
         Get
            Return StandardOutputErrorMessage_lp
         End Get
      End Property

      ''' <summary>
      ''' ToString
      ''' </summary>
      Public Overrides Function ToString() As String
         ' For example, ExecutionStarted with a JobPaketName of "A" yields "ExecutionStarted: A".
         ' ExecutingJob must not be Nothing here, because reading its JobPaketName would throw a
         ' NullReferenceException.
         Dim sb As New System.Text.StringBuilder(JobInformationTyp.ToString)
         sb.Append(": ").Append(ExecutingJob.JobPaketName)

         Select Case JobInformationTyp
            Case JobInformationType.ExecutionStarted
            Case JobInformationType.ExecutionJoined
            Case JobInformationType.ExecutionProgress
            Case JobInformationType.StandardOutputData
            Case JobInformationType.StandardErrorData
            Case JobInformationType.ExecutingFinished
         End Select

         Return sb.ToString
      End Function

   End Class
End Namespace
