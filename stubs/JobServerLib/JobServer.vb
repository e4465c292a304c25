' Stand-in for the JobServer's shared library: global instances, the command line arguments and
' the JobServer settings XML file that the JobClient reads.
Imports System.Collections.ObjectModel
Imports System.IO.Compression
Imports JobManagerCSLib.HostDrive
Imports JobManagerCSLib.HostSystemUsage
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication.Compression

Namespace VALSALOR.PlmJobManager.JobServer

    Public Class GlobalInststances
        Public Shared MyApplBase_TP As String
        Public Shared MyAppl_CommandLineArgs As ReadOnlyCollection(Of String)
        Public Shared MyAppl_CmdArgs As SettingsManager.CommandLineArgs_cls
    End Class

    <Serializable> Public Class JobMgrActivStatusRule_cls
    End Class

End Namespace

Namespace VALSALOR.PlmJobManager.JobServer.SettingsManager

    ''' <summary>
    ''' "/Name value" pairs from GlobalInststances.MyAppl_CommandLineArgs; names are case-insensitive.
    ''' </summary>
    Public Class CommandLineArgs_cls
        Private ReadOnly Values As Dictionary(Of String, String) = Parse(GlobalInststances.MyAppl_CommandLineArgs)

        Private Shared Function Parse(args As ReadOnlyCollection(Of String)) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            args = If(args, New ReadOnlyCollection(Of String)({}))
            Dim i = 0
            Do While i < args.Count
                If args(i).StartsWith("/") Then
                    result(args(i).Substring(1)) = If(i + 1 < args.Count, args(i + 1), "")
                    i += 1
                End If
                i += 1
            Loop
            Return result
        End Function

        Private Function Arg(name As String, Optional defaultValue As String = "") As String
            Dim value As String = Nothing
            Return If(Values.TryGetValue(name, value), value, defaultValue)
        End Function

        Private Function IntArg(name As String) As Integer?
            Dim value As Integer
            If Integer.TryParse(Arg(name), value) Then Return value
            Return Nothing
        End Function

        Public Property IgnoreServerSettingsXML As Boolean = Arg("IgnoreServerSettingsXML", "False") <> "False"
        Public Property AlternativeSettingsSource As String = Arg("AlternativeSettingsSource")
        Public ReadOnly Property ServerSettingsXML As String = Arg("ServerSettingsXML")
        Public ReadOnly Property ServerSettingsXML_DPNE As String = Arg("ServerSettingsXML_DPNE")
        Public ReadOnly Property ClientSettingsXML_DPNE As String = Arg("ClientSettingsXML_DPNE")
        Public ReadOnly Property JobClient_ForcePLMPerfMode As Boolean = Arg("JobClient_ForcePLMPerfMode", "False") <> "False"
        Public ReadOnly Property PLMPerf_Root_DP As String = Arg("PLMPerf_Root_DP")
        Public ReadOnly Property PLMPerf_ProfileName As String = Arg("PLMPerf_ProfileName")
        Public ReadOnly Property PLMPerf_ServerNameOrIP As String = Arg("PLMPerf_ServerNameOrIP")
        Public ReadOnly Property PLMPerf_ServerTcpPort As Integer? = IntArg("PLMPerf_ServerTcpPort")
        Public ReadOnly Property ServerNameOrIP As String = Arg("ServerNameOrIP")
        Public ReadOnly Property TCPPort As Integer = If(IntArg("TCPPort"), 0)
        Public ReadOnly Property JobClient_RootL_DP As String = Arg("JobClient_RootL_DP")
        Public ReadOnly Property WorkInstTitel As String = Arg("WorkInstTitel")
        Public ReadOnly Property JobClientStartMode As String = Arg("JobClientStartMode", "Automatic")
        Public ReadOnly Property JobClientWindowMode As String = Arg("JobClientWindowMode", "Normal")
        Public ReadOnly Property JobMgr_JCAliasName As String = Arg("JobMgr_JCAliasName")
    End Class

    ''' <summary>
    ''' The JobServer settings the JobClient reads; stored as XML.
    ''' </summary>
    Public Class ServerSettings_cls
        Public JobServer_WorkInstanceNameCurr As String = ""
        Public JobServer_WorkInstanceTitelName As String = ""
        Public JobServer_ComputerName As String = ""
        Public JobServer_TcpPeerAddr As String = ""
        Public JobServer_TcpPeerPort As Integer
        Public ClientCompression_Provider As CompressionProvider = CompressionProvider.Zip
        Public Compression_Level_ClientToServer As CompressionLevel = CompressionLevel.Optimal
        Public HostDriveSettings As New HostDriveSettings_cls
        Public HostCPUUtilizationSettings As New HostCPUUtilizationSettings_cls
        Public HostMemoryUsageSettings As New HostMemoryUsageSettings_cls
        ''' <summary>Seconds.</summary>
        Public JobClient_ServerResponseTimeout As Double = 30
        Public JobClient_ReceiveCmdTimeOut As Double = 30
        Public JobServer_GenNewJobTimeOut As Double = 60
        Public JobClient_WaitTimeForNextServerConnection As Double = 60
        Public AppData_Local_DP As String = ""
    End Class

    Public Class ServerSettingsLoadResult_cls
        Public ResultMsgEvaluate As String = ""
    End Class

    Public Class Settings_cls
        Public ServerSettings As New ServerSettings_cls
        Public ServerSettings_load_Result As New ServerSettingsLoadResult_cls

        ''' <summary>
        ''' Reads the XML file that /ServerSettingsXML_DPNE, else /ServerSettingsXML names.
        ''' </summary>
        Public Function ServerSettings_Load() As Boolean
            Dim args = If(GlobalInststances.MyAppl_CmdArgs, New CommandLineArgs_cls)
            Dim file = If(String.IsNullOrEmpty(args.ServerSettingsXML_DPNE), args.ServerSettingsXML, args.ServerSettingsXML_DPNE)
            If String.IsNullOrEmpty(file) Then
                ServerSettings_load_Result.ResultMsgEvaluate = "no JobServer settings XML given (/ServerSettingsXML_DPNE)"
                Return False
            End If
            Try
                ServerSettings = VALSALOR.Tools.JF_Tools.ObjectFromXml(Of ServerSettings_cls)(IO.File.ReadAllText(file))
                Return True
            Catch ex As Exception
                ServerSettings_load_Result.ResultMsgEvaluate = $"{file}: {ex.Message}"
                Return False
            End Try
        End Function
    End Class

End Namespace
