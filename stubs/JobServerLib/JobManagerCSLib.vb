' Stand-in for the outside library JobManagerCSLib: drive, CPU and memory settings with their
' thresholds, and results computed from the host's values against them.

Namespace JobManagerCSLib.HostDrive

    <Serializable> Public Class HostDriveSettings_cls
        Public Property WarningFreeSpaceMB As Double = 5000
        Public Property ErrorFreeSpaceMB As Double = 1000

        Public Overrides Function ToString() As String
            Return $"Warning below {WarningFreeSpaceMB:N0} MB free, Error below {ErrorFreeSpaceMB:N0} MB free"
        End Function
    End Class

    Public Enum HostDriveResultEnum
        OK
        Warning
        [Error]
        WarningValueNotAvailable
    End Enum

    <Serializable> Public Class HostDriveResult_cls
        Public Status As HostDriveResultEnum
        Public Message As String
    End Class

    <Serializable> Public Class HostDriveInfo_cls
        Public Name As String
        Public TotalSizeMB As Double = -1
        Public FreeSpaceMB As Double = -1
    End Class

    ''' <summary>
    ''' The ready, fixed drives of the host with their size and free space.
    ''' </summary>
    <Serializable> Public Class HostDrivesInfo_cls
        Public Drives As New List(Of HostDriveInfo_cls)

        Public Sub New(drives As IO.DriveInfo())
            For Each drive In drives.Where(Function(d) d.DriveType = IO.DriveType.Fixed)
                Dim info As New HostDriveInfo_cls With {.Name = drive.Name}
                Try
                    info.TotalSizeMB = drive.TotalSize / 1048576
                    info.FreeSpaceMB = drive.AvailableFreeSpace / 1048576
                Catch ex As Exception
                    ' not ready: the values stay unknown
                End Try
                Me.Drives.Add(info)
            Next
        End Sub

        Public Function FreeSpaceResultsGet(settings As HostDriveSettings_cls) As List(Of HostDriveResult_cls)
            Dim results As New List(Of HostDriveResult_cls)
            For Each drive In Drives
                Dim result As New HostDriveResult_cls With {.Message = $"{drive.Name}: {drive.FreeSpaceMB:N0} MB free of {drive.TotalSizeMB:N0} MB"}
                If drive.FreeSpaceMB < 0 Then
                    result.Status = HostDriveResultEnum.WarningValueNotAvailable
                    result.Message = $"{drive.Name}: free space not available"
                ElseIf drive.FreeSpaceMB < settings.ErrorFreeSpaceMB Then
                    result.Status = HostDriveResultEnum.Error
                ElseIf drive.FreeSpaceMB < settings.WarningFreeSpaceMB Then
                    result.Status = HostDriveResultEnum.Warning
                Else
                    result.Status = HostDriveResultEnum.OK
                End If
                results.Add(result)
            Next
            Return results
        End Function

        Public Function DiskSpaceConditionStringGet(settings As HostDriveSettings_cls) As String
            Return settings.ToString
        End Function
    End Class

End Namespace

Namespace JobManagerCSLib.HostSystemUsage

    ''' <summary>
    ''' Percent thresholds of a usage value.
    ''' </summary>
    <Serializable> Public MustInherit Class HostUsageSettings_cls
        Public Property WarningPercent As Double = 80
        Public Property ErrorPercent As Double = 95

        Public Overrides Function ToString() As String
            Return $"Warning above {WarningPercent}%, Error above {ErrorPercent}%"
        End Function

        Friend Function Evaluate(percent As Double) As Integer
            If percent < 0 Then Return -1
            If percent > ErrorPercent Then Return 2
            If percent > WarningPercent Then Return 1
            Return 0
        End Function
    End Class

    <Serializable> Public Class HostCPUUtilizationSettings_cls
        Inherits HostUsageSettings_cls
    End Class

    <Serializable> Public Class HostMemoryUsageSettings_cls
        Inherits HostUsageSettings_cls
    End Class

    Public Enum HostCPUUtilizationResultEnum
        NotAvailable = -1
        OK
        Warning
        [Error]
    End Enum

    Public Enum HostMemoryUsageResultEnum
        NotAvailable = -1
        OK
        Warning
        [Error]
    End Enum

    ''' <summary>
    ''' A usage value in percent against its settings; the status enums share their values.
    ''' </summary>
    Public MustInherit Class HostUsageResult_cls(Of TStatus As Structure)
        Public Status As TStatus
        Public Percent As Double
        Private ReadOnly ValueName As String

        Protected Sub New(settings As HostUsageSettings_cls, percent As Double, valueName As String)
            Me.Percent = percent
            Me.ValueName = valueName
            Status = DirectCast([Enum].ToObject(GetType(TStatus), settings.Evaluate(percent)), TStatus)
        End Sub

        Public Function ResultStringGet() As String
            Return If(Percent < 0, "not available", $"{Status}: {Percent:0.0}% {ValueName}")
        End Function
    End Class

    Public Class HostCPUUtilizationResult_cls
        Inherits HostUsageResult_cls(Of HostCPUUtilizationResultEnum)

        Public Sub New(settings As HostCPUUtilizationSettings_cls, percent As Double)
            MyBase.New(settings, percent, "CPU utilization")
        End Sub
    End Class

    Public Class HostMemoryUsageResult_cls
        Inherits HostUsageResult_cls(Of HostMemoryUsageResultEnum)

        Public Sub New(settings As HostMemoryUsageSettings_cls, percent As Double)
            MyBase.New(settings, percent, "memory used")
        End Sub
    End Class

End Namespace
