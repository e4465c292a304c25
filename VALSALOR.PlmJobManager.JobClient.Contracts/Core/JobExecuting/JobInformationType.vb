' Kinds of job event, from queueing in a serial group through start, progress and output to
' finish.
Namespace Core.JobExecuting
Public Enum JobInformationType
  EnqueuedInSerialExecutionGroup
  DequeuedFromSerialExecutionGroup
  ExecutionStarted
  ExecutionJoined
  ExecutionProgress
  StandardOutputData
  StandardErrorData
  ExecutingFinished
End Enum
End Namespace
