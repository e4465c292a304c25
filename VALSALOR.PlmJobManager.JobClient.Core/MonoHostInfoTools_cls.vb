' Supplies host details for the job client when it runs under Mono. Uses environment,
' network-properties, WMI and VisualBasic ComputerInfo queries. Most results are cached in shared
' or Static fields, and -1 marks a value that could not be read. Free RAM and CPU usage are not
' measured here at all.
Imports System.Management
Imports System.Net.NetworkInformation

Public Class MonoHostInfoTools_cls
	Implements IHostInfoTools_cls

	''' <summary>
	''' Speichert den Namen des <see cref="Host" /> der (gemappten) Netzwerklaufwerke. Ist er nicht gesetzt, wird der Server-Name genommen.
	''' </summary>
	''' <remarks></remarks>
	Public Shared HostNameCurrent As String = ""

	''' <summary>
	''' Empty means not resolved yet; once filled, it is kept for the life of the process.
	''' </summary>
	Private Shared hostDnsName_cache As String = ""

	Public Function GetHostName() As String Implements IHostInfoTools_cls.GetHostName
		' HostNameCurrent is Shared, so setting it changes the result for every instance; empty or
		' Nothing falls back to the machine name.
		If String.IsNullOrEmpty(HostNameCurrent) Then
			Return System.Environment.MachineName
		End If
		Return HostNameCurrent
	End Function

	Public Function GetHostDnsName() As String Implements IHostInfoTools_cls.GetHostDnsName
		If String.IsNullOrEmpty(hostDnsName_cache) Then
			Try
				Dim properties As IPGlobalProperties = IPGlobalProperties.GetIPGlobalProperties()
				If String.IsNullOrEmpty(properties.DomainName) Then
					hostDnsName_cache = properties.HostName
				Else
					' A host "node1" in domain "lab" gives "node1.lab".
					hostDnsName_cache = String.Format("{0}.{1}", properties.HostName, properties.DomainName)
				End If
			Catch ex As Exception
				' The plain host name is cached on failure, so the lookup is not retried later.
				hostDnsName_cache = GetHostName()
			End Try
		End If
		Return hostDnsName_cache
	End Function

	Public Function GetCpuCoreCountAll() As Integer Implements IHostInfoTools_cls.GetCpuCoreCountAll
		' Zero means not read yet; a -1 from a failure is kept too, because it differs from 0.
		Static _logicalProcessorCount As Integer = 0
		If _logicalProcessorCount = 0 Then
			Try
				_logicalProcessorCount = System.Environment.ProcessorCount
			Catch ex As Exception
				_logicalProcessorCount = -1
			End Try
		End If
		Return _logicalProcessorCount
	End Function

	Public Function GetPhysicalProcessorCount() As Integer Implements IHostInfoTools_cls.GetPhysicalProcessorCount
		Static _processorCount As Integer = 0
		Try
			' The query runs on every call. If several rows come back, the last one wins; with no
			' rows, the previous value (initially 0) is returned.
			Dim mos As New ManagementObjectSearcher("Select NumberOfProcessors from Win32_ComputerSystem")
			For Each mo As ManagementBaseObject In mos.Get()
				_processorCount = CInt(mo("NumberOfProcessors"))
			Next
		Catch ex As Exception
			Return -1
		End Try
		Return _processorCount
	End Function

	Public Function GetCpuCoreCountPhysical() As Integer Implements IHostInfoTools_cls.GetCpuCoreCountPhysical
		Static _coreCount As Integer = 0
		Try
			Dim mos As New ManagementObjectSearcher("Select NumberOfCores from Win32_Processor")
			' Reset before summing so that cores add up across sockets: two processors with 4
			' cores each give 8.
			_coreCount = 0
			For Each mo As ManagementBaseObject In mos.Get()
				_coreCount += Integer.Parse(mo("NumberOfCores").ToString())
			Next
		Catch ex As Exception
			Return -1
		End Try
		Return _coreCount
	End Function

	Public Function GetCpuMaxClockSpeed() As Integer Implements IHostInfoTools_cls.GetCpuMaxClockSpeed
		Static _maxClockSpeed As Integer = 0
		Try
			Dim mos As New ManagementObjectSearcher("Select MaxClockSpeed from Win32_Processor")
			For Each mo As ManagementBaseObject In mos.Get()
				_maxClockSpeed = Integer.Parse(mo("MaxClockSpeed").ToString())
				' Only the first processor's speed is taken.
				Exit For
			Next
		Catch ex As Exception
			Return -1
		End Try
		Return _maxClockSpeed
	End Function

	Public Function GetRamSizeMB() As Single Implements IHostInfoTools_cls.GetRamSizeMB
		Static _sizeMB As Single = 0.0F
		' Read once; a -1 from a failure is cached as well.
		If _sizeMB = 0 Then
			Try
				Dim ComputerInfo As New Microsoft.VisualBasic.Devices.ComputerInfo
				Dim SizeDouble As Double = ComputerInfo.TotalPhysicalMemory
				' 8589934592 bytes / 1048576 = 8192 MB.
				_sizeMB = CSng(SizeDouble / 1048576) 'in MB! 1024 Kilobytes * 1024 Bytes
			Catch ex As Exception
				_sizeMB = -1
			End Try
		End If
		Return _sizeMB
	End Function

	Public Function GetFreeRamSizeMB() As Single Implements IHostInfoTools_cls.GetFreeRamSizeMB
		' Always returns -1, the same marker the other methods return when a value cannot be read.
		Return -1
	End Function

	Public Function GetCpuUsage() As Single Implements IHostInfoTools_cls.GetCpuUsage
		' Always returns -1, so callers get the not-available marker here as well.
		Return -1
	End Function

End Class
