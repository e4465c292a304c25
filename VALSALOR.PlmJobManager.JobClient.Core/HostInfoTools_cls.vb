' Reports host identity and hardware figures (CPU clock, core and processor counts, total and free
' RAM, CPU load) through WMI queries, Environment and performance counters. Most getters keep
' their result in a Static local, so the expensive query runs once per process, while the DNS name
' cache and the HostNameCurrent override are shared by all instances. Free RAM and CPU load
' instead create a counter once and read a fresh sample on every call, which is what periodic
' sampling needs. Failures come back as -1 rather than as exceptions.
Imports System.Diagnostics
Imports System.Management
Imports System.Net.NetworkInformation
Imports NLog


Public Class HostInfoTools_cls
    Implements IHostInfoTools_cls

    ''' <summary>
    ''' Optional shared override of the reported host name; while it is empty, GetHostName falls
    ''' back to Environment.MachineName.
    ''' </summary>
    Public Shared HostNameCurrent As String = ""
    ''' <summary>
    ''' Filled on the first GetHostDnsName call and reused afterwards, including the fallback value
    ''' stored after an error.
    ''' </summary>
    Private Shared hostDnsName_cache As String = ""


    Public Function GetCpuMaxClockSpeed() As Integer Implements IHostInfoTools_cls.GetCpuMaxClockSpeed
        ' Zero doubles as "not yet read", so a successful read is cached but a failure (-1,
        ' returned without storing it) is retried on the next call.
        Static result As Integer = Nothing
        If result <> Nothing Then
            Return result
        End If
        Try
            Dim search As ManagementObjectSearcher = New ManagementObjectSearcher("Select MaxClockSpeed from Win32_Processor")
            For Each info In search.Get()
                result = Int32.Parse(info("MaxClockSpeed").ToString())
                ' Only the first Win32_Processor row is read, so on a multi-socket host this is
                ' the first socket's speed.
                Exit For
            Next
        Catch ex As Exception
            Return -1
        End Try
        Return result
    End Function

    Public Function GetHostName() As String Implements IHostInfoTools_cls.GetHostName
        If String.IsNullOrEmpty(HostNameCurrent) Then
            Return Environment.MachineName
        Else
            Return HostNameCurrent
        End If
    End Function


    Public Function GetHostDnsName() As String Implements IHostInfoTools_cls.GetHostDnsName
        If String.IsNullOrEmpty(hostDnsName_cache) Then
            Try
                Dim props As Net.NetworkInformation.IPGlobalProperties
                props = Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()
                If (String.IsNullOrEmpty(props.DomainName)) Then
                    hostDnsName_cache = props.HostName
                Else
                    ' Builds the fully qualified name, e.g. HostName "node1" with DomainName
                    ' "example.org" gives "node1.example.org".
                    hostDnsName_cache = String.Format("{0}.{1}", props.HostName, props.DomainName)
                End If
            Catch ex As Exception
                hostDnsName_cache = GetHostName()
            End Try
        End If
        Return hostDnsName_cache
    End Function

    Public Function GetCpuCoreCountAll() As Int32 Implements IHostInfoTools_cls.GetCpuCoreCountAll
        Static result As Integer = Nothing
        ' Unlike the WMI getters, a -1 from a failure is cached here too, because only zero counts
        ' as unset.
        If result = Nothing Then
            Try
                result = Environment.ProcessorCount
            Catch ex As Exception
                result = -1
            End Try
        End If
        Return result
    End Function


    Public Function GetPhysicalProcessorCount() As Int32 Implements IHostInfoTools_cls.GetPhysicalProcessorCount
        Static result As Integer = Nothing
        If result <> Nothing Then
            Return result
        End If
        Try
            Dim search As ManagementObjectSearcher = New ManagementObjectSearcher("Select NumberOfProcessors from Win32_ComputerSystem")
            For Each info In search.Get()
                ' If the query yields several rows, the value from the last one is kept.
                result = CType(info("NumberOfProcessors"), Int32)
            Next
        Catch ex As Exception
            Return -1
        End Try
        ' Fills the Static cache of GetCpuCoreCountPhysical; its return value is discarded here.
        GetCpuCoreCountPhysical()
        Return result
    End Function

    Public Function GetCpuCoreCountPhysical() As Int32 Implements IHostInfoTools_cls.GetCpuCoreCountPhysical
        Static result As Integer = Nothing
        If result <> Nothing Then
            Return result
        End If
        Try
            Dim search As ManagementObjectSearcher = New ManagementObjectSearcher("Select NumberOfCores from Win32_Processor")
            For Each info In search.Get()
                ' Core counts are summed over all processor rows, e.g. two sockets of 8 cores each
                ' give 16.
                result += Int32.Parse(info("NumberOfCores").ToString())
            Next
        Catch ex As Exception
            Return -1
        End Try
        Return result
    End Function

    Public Function GetRamSizeMB() As Single Implements IHostInfoTools_cls.GetRamSizeMB
        Static result As Single = Nothing
        If result = Nothing Then
            Dim computerSystem As Management.ManagementObject
            Try
                Dim gtms As Management.ManagementObjectSearcher = New ManagementObjectSearcher("Select TotalPhysicalMemory From Win32_ComputerSystem")
                For Each computerSystem In gtms.Get()
                    Dim totalPhysicalMemory As Double = CDbl(computerSystem("TotalPhysicalMemory"))
                    ' Bytes are divided by 1048576 (2^20), e.g. 17179869184 bytes gives 16384 MB.
                    result = CSng(totalPhysicalMemory / 1048576)
                Next
            Catch ex As Exception
                result = -1
            End Try
        End If
        Return result
    End Function

    Public Function GetFreeRamSizeMB() As Single Implements IHostInfoTools_cls.GetFreeRamSizeMB
        Static memoryCounter As PerformanceCounter
        Static memoryCounter_isCreated As Boolean
        ' Creation is attempted only once; the flag is set even when PerformanceCounterCreate
        ' returned Nothing.
        If Not memoryCounter_isCreated Then
            memoryCounter = PerformanceCounterCreate("Memory", "Available Bytes", "")
            memoryCounter_isCreated = True
        End If
        Return PerformanceCounterGetNextValue(memoryCounter) / 1048576
    End Function

    Public Function GetCpuUsage() As Single Implements IHostInfoTools_cls.GetCpuUsage
        Static cpuCounter As PerformanceCounter
        Static cpuCounter_isCreated As Boolean
        If Not cpuCounter_isCreated Then
            ' "_Total" aggregates all logical processors; the first NextValue on a fresh counter
            ' returns 0 because the percentage needs two samples.
            cpuCounter = PerformanceCounterCreate("Processor", "% Processor Time", "_Total")
            cpuCounter_isCreated = True
        End If
        Return PerformanceCounterGetNextValue(cpuCounter)
    End Function

    Public Function PerformanceCounterCreate(ByVal categoryName As String, ByVal counterName As String, ByVal instanceName As String) As Diagnostics.PerformanceCounter
        Dim result As PerformanceCounter = Nothing
        Try
            ' Single-instance categories such as Memory need the two-argument constructor, so an
            ' empty instance name selects it.
            If instanceName = "" Then
                result = New PerformanceCounter(categoryName, counterName)
            Else
                result = New PerformanceCounter(categoryName, counterName, instanceName)
            End If
        Catch ex As UnauthorizedAccessException

        Catch ex As Exception

        End Try
        Return result
    End Function

    Public Function PerformanceCounterGetNextValue(ByVal performanceCounter As Diagnostics.PerformanceCounter) As Single
        ' A missing counter maps to -1, the same error value the other getters use.
        If performanceCounter IsNot Nothing Then
            Return performanceCounter.NextValue()
        End If
        Return -1
    End Function
End Class
