' Read-only queries about the local machine. Counts come back as Integer, while RAM in megabytes
' and CPU usage come back as Single and may be fractional.
Namespace Core
  Public Interface IHostInfoTools_cls
    Function GetHostName() As String
    Function GetHostDnsName() As String
    Function GetCpuCoreCountAll() As Integer
    Function GetCpuMaxClockSpeed() As Integer
    Function GetCpuCoreCountPhysical() As Integer
    Function GetPhysicalProcessorCount() As Integer
    Function GetRamSizeMB() As Single
    Function GetFreeRamSizeMB() As Single
    Function GetCpuUsage() As Single
  End Interface
End Namespace
