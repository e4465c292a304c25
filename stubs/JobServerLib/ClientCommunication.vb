' Stand-in for the JobServer's shared library: the classes that travel between the JobClient and
' the JobServer. Both ends use these same classes.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.Serialization.Formatters.Binary
Imports JobManagerCSLib.HostSystemUsage

Namespace VALSALOR.PlmJobManager.JobServer.ClientCommunication

    <Serializable> Public Class HostInfo_cls
        Public Enum ClientMode
            Stand
            Automatic
            Test
            Debug
            TestAndDebug
            PreviewMode
            SetToPause
            SetToFinish
            SetToReboot
            ChooseJobForExplorer
        End Enum

        Public HostName As String
        Public HostDnsName As String
        Public CpuCoreCountAll As Integer
        Public CpuMaxClockSpeed As Integer
        Public CpuCoreCountPhysical As Integer
        Public PhysicalProcessorCount As Integer
        Public RamSizeMB As Single
        Public freeRamMB As Single
        Public DateTimeLocal As Date
        Public DateTimeUTC As Date
        Public JobClientTimeZoneInfo As TimeZoneInfo
        Public LocalDrives As JobManagerCSLib.HostDrive.HostDrivesInfo_cls
        Public SystemLoadTotalLast10Seconds As SystemLoad_cls
        Public SystemLoadTotalLast60Seconds As SystemLoad_cls
        Public SystemLoadTotalLast5Minutes As SystemLoad_cls
        Public SystemLoadTotalLast10Minutes As SystemLoad_cls
        Public SystemLoadTotalLast15Minutes As SystemLoad_cls
        Public JobClientRuntimeDuration As TimeSpan
        Public UpTime As TimeSpan
        Public ServerProvidedResourcesCurrentVersionTimestamp As Date?
        Public RebootRequired As Boolean
        Public RebootRegKey As String = ""
        Public ExecutingJobsCurrent As ExecutingJobInfo_cls()
        Public WaitingForExecutionJobsCurrent As ExecutingJobInfo_cls()
        Public JobClientMode As ClientMode
        Public JobControlActivStatusList As List(Of JobMgrActivStatusRule_cls)

        ''' <summary>
        ''' The average CPU usage of the last 60 seconds against the settings.
        ''' </summary>
        Public Function CPUUtilizationResultGet(settings As HostCPUUtilizationSettings_cls) As HostCPUUtilizationResult_cls
            Return New HostCPUUtilizationResult_cls(settings, If(SystemLoadTotalLast60Seconds?.CpuUsage.Avg, -1))
        End Function

        ''' <summary>
        ''' The used part of the RAM in percent against the settings.
        ''' </summary>
        Public Function MemoryUsageResultGet(settings As HostMemoryUsageSettings_cls) As HostMemoryUsageResult_cls
            Dim percent = If(RamSizeMB > 0 AndAlso freeRamMB >= 0, (RamSizeMB - freeRamMB) / RamSizeMB * 100, -1)
            Return New HostMemoryUsageResult_cls(settings, percent)
        End Function

        <Serializable> Public Class SystemLoad_cls
            Public CpuUsage As MinMaxAvg_cls
            Public FreeRam As MinMaxAvg_cls

            Public Sub New(cpuUsage As MinMaxAvg_cls, freeRam As MinMaxAvg_cls)
                Me.CpuUsage = cpuUsage
                Me.FreeRam = freeRam
            End Sub

            <Serializable> Public Class MinMaxAvg_cls
                Public Min As Single
                Public Max As Single
                Public Avg As Single

                Public Sub New(min As Single, max As Single, avg As Single)
                    Me.Min = min
                    Me.Max = max
                    Me.Avg = avg
                End Sub
            End Class
        End Class
    End Class

    ''' <summary>
    ''' A job: its files as a zip archive, the program to start among them and its arguments.
    ''' </summary>
    <Serializable> Public Class JobToExecute_cls
        Public Enum WindowMode
            Undefined
            Normal
            Minimized
            Hidden
        End Enum

        Public JobNumber As Integer
        Public JobPaketName As String
        Public ExecuteFileName As String
        Public ExecuteArguments As String = ""
        Public JobWindowMode As WindowMode
        Public JobFilesZip As Byte()
    End Class

    <Serializable> Public Class ExecutingJobInfo_cls
        Public JobNumber As Integer
        Public Name As String
        Public RunTime As TimeSpan
    End Class

    Public Enum PaketTyp
        HostInfo
        GetJob
        SendJobEnd
        Message
        ChangeJobClientMode
        ServerProvidedResources
        ConnectionEnd
    End Enum

    ''' <summary>
    ''' One message between JobClient and JobServer. Which fields are set depends on PaketType.
    ''' </summary>
    <Serializable> Public Class TransportPaket_cls
        Public PaketType As PaketTyp
        Public HostInfo As HostInfo_cls
        Public JobToExecute As JobToExecute_cls
        Public ExecutedJobInfo As ExecutingJobInfo_cls
        Public Data As Byte()
        Public FileName As String
        Public VersionTimestamp As Date
        Public Message As String
        Public JobClientMode As HostInfo_cls.ClientMode
        Public WaitForNextServerConnection As TimeSpan
        Public RequestedSystemReboot As Boolean

        ''' <summary>
        ''' A packet with a job or a file; only these show as transfers.
        ''' </summary>
        Public ReadOnly Property CarriesFile As Boolean
            Get
                Return JobToExecute IsNot Nothing OrElse Data IsNot Nothing
            End Get
        End Property

        Public Function ToBytes() As Byte()
            Using stream As New MemoryStream
                Call New BinaryFormatter().Serialize(stream, Me)
                Return stream.ToArray
            End Using
        End Function

        Public Shared Function FromBytes(bytes As Byte()) As TransportPaket_cls
            Using stream As New MemoryStream(bytes)
                Return DirectCast(New BinaryFormatter().Deserialize(stream), TransportPaket_cls)
            End Using
        End Function
    End Class

    Public Class SendAndReceiveProgress
        Public BytesDone As Long
        Public BytesTotal As Long

        Public ReadOnly Property PercentCompleted As Double
            Get
                Return If(BytesTotal > 0, BytesDone * 100.0 / BytesTotal, 0)
            End Get
        End Property
    End Class

End Namespace

Namespace VALSALOR.PlmJobManager.JobServer.ClientCommunication.Compression

    Public Interface ICompression
        Sub Compress(sourceFolder As String, archiveFile As String)
        Sub Decompress(archiveFile As String, targetFolder As String)
    End Interface

    Public Enum CompressionProvider
        Zip
    End Enum

    Public Class ZipCompression_cls
        Implements ICompression

        Private ReadOnly Level As CompressionLevel

        Public Sub New(levelName As String)
            Level = DirectCast([Enum].Parse(GetType(CompressionLevel), levelName), CompressionLevel)
        End Sub

        Public Sub Compress(sourceFolder As String, archiveFile As String) Implements ICompression.Compress
            If File.Exists(archiveFile) Then File.Delete(archiveFile)
            ZipFile.CreateFromDirectory(sourceFolder, archiveFile, Level, False)
        End Sub

        Public Sub Decompress(archiveFile As String, targetFolder As String) Implements ICompression.Decompress
            ZipFile.ExtractToDirectory(archiveFile, targetFolder)
        End Sub
    End Class

End Namespace
