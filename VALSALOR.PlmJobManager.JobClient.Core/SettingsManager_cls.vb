' Builds the job client's domain settings from the command line plus one of two server sources: a
' PLMPerf profile (a JSON config file, or a host and port given as arguments) or the job server's
' settings XML. GetSettings gets the parsed arguments, tries the PLMPerf route first and falls
' back to loading the server settings. GetJobClientSettings then maps the chosen source onto
' Settings_cls and applies command-line overrides. The parsed arguments and the last good server
' and PLMPerf settings live in Shared fields, so they persist across instances for the life of the
' process. The constructor must run first, because it stores the raw arguments in the JobServer
' globals.
Imports VALSALOR.PlmJobManager.JobClient.DomainModel
Imports VALSALOR.PlmJobManager.JobServer
Imports System.Collections.ObjectModel

Public Class SettingsManager_cls
Implements ISettingsManager_cls
    ''' <summary>
    ''' Raw arguments of this instance; GetArgumentValue scans them directly instead of using the
    ''' parsed object.
    ''' </summary>
    Dim CommandLineArgs As ReadOnlyCollection(Of String)

    ''' <summary>
    ''' Parsed arguments, created once per process on first use. GetSettings and
    ''' LoadPLMPerfServerSettingsFromJsonConfig write flags into this object, and every later
    ''' GetJobServerCommandLineArgs call sees those changes.
    ''' </summary>
    Private Shared jobServerCommandLineArgs_lp As JobServer.SettingsManager.CommandLineArgs_cls = Nothing

    ''' <summary>
    ''' Last server settings that loaded successfully. GetJobServerSettings returns it when a reload
    ''' fails, instead of waiting.
    ''' </summary>
    Private Shared getJobServerSettings_cache As JobServer.SettingsManager.Settings_cls = Nothing

    ''' <summary>
    ''' Last PLMPerf settings read from a JSON file; returned if that file is missing on a later
    ''' call.
    ''' </summary>
    Private Shared plmPerfServerSettingsCache As PLMPerfServerSettings = Nothing

    Public Sub New(CommandLineArgs_p As ReadOnlyCollection(Of String))
        Me.CommandLineArgs = CommandLineArgs_p
        JobServer.GlobalInststances.MyApplBase_TP = "JobManagerV3"
        JobServer.GlobalInststances.MyAppl_CommandLineArgs = CommandLineArgs_p
    End Sub

    ''' <summary>
    ''' Returns PLMPerf-derived settings when TryGetPLMPerfServerSettings succeeds, otherwise
    ''' settings built from the loaded server XML. Exceptions thrown by the PLMPerf checks propagate
    ''' to the caller.
    ''' </summary>
    Public Function GetSettings() As DomainModel.Settings_cls Implements ISettingsManager_cls.GetSettings
        Dim jobServerCommandLineArgs = GetJobServerCommandLineArgs()
        Dim perfServerSettings As PLMPerfServerSettings = Nothing
        Dim jobServerSettings As JobServer.SettingsManager.Settings_cls
        If TryGetPLMPerfServerSettings(jobServerCommandLineArgs, perfServerSettings) Then
            ' Set on the shared parsed arguments so that GetJobClientSettings skips the client
            ' settings XML path from the arguments.
            jobServerCommandLineArgs.IgnoreServerSettingsXML = True
            ' The object is never loaded: only the four fields below are filled. Compression,
            ' host, timeout and data-path values later come from whatever a new Settings_cls
            ' holds.
            jobServerSettings = New JobServer.SettingsManager.Settings_cls()
            With jobServerSettings.ServerSettings
                .JobServer_WorkInstanceNameCurr = perfServerSettings.PLMPerf_ProfileName
                .JobServer_ComputerName = perfServerSettings.ServerHostName
                .JobServer_TcpPeerAddr = perfServerSettings.ServerHostIPAddress
                .JobServer_TcpPeerPort = perfServerSettings.ServerHostTcpPort
            End With
        Else
            jobServerSettings = GetJobServerSettings()
        End If
        Return GetJobClientSettings(jobServerSettings, perfServerSettings)
    End Function

    ''' <summary>
    ''' Lazily creates the shared parsed arguments. The raw arguments are stored in the globals just
    ''' before construction, so they are in place when the object is built.
    ''' </summary>
    Private Function GetJobServerCommandLineArgs() As JobServer.SettingsManager.CommandLineArgs_cls
        Dim res = jobServerCommandLineArgs_lp
        If res Is Nothing Then
            JobServer.GlobalInststances.MyAppl_CommandLineArgs = CommandLineArgs
            res = New JobServer.SettingsManager.CommandLineArgs_cls()
            jobServerCommandLineArgs_lp = res
        End If
        Return res

    End Function

    ''' <summary>
    ''' Blocks until the server settings load. Each failure with no cached copy, and every
    ''' exception, prints an error, waits about ten seconds and calls this method again.
    ''' </summary>
    Private Function GetJobServerSettings() As JobServer.SettingsManager.Settings_cls


        ' Publishes the parsed arguments to the JobServer globals before the load runs.
        JobServer.GlobalInststances.MyAppl_CmdArgs = GetJobServerCommandLineArgs()

        Try
            Dim JobServerSettings_loc As New JobServer.SettingsManager.Settings_cls
            Dim LoadResult As Boolean = JobServerSettings_loc.ServerSettings_Load()
            If Not LoadResult Then

                ' After any earlier success, a failed load returns the stale copy at once instead
                ' of retrying.
                If getJobServerSettings_cache IsNot Nothing Then
                    Return getJobServerSettings_cache
                End If

                System.Console.ForegroundColor = ConsoleColor.Red
                System.Console.WriteLine("------------------------------------------------- {0} -------", DateTime.Now.ToString)
                System.Console.WriteLine("ERR: JobServerSettings Load: {0}", JobServerSettings_loc.ServerSettings_load_Result.ResultMsgEvaluate)
                System.Console.WriteLine("     JobServerSettings Load: Waiting 10 seconds --> try to reload settings")
                System.Console.ResetColor()
                ' Waits about ten seconds by polling the clock every 50 ms.
                Dim VarStartGetSettings As DateTime = DateTime.Now.AddSeconds(10)
                Do While DateTime.Now <= VarStartGetSettings
                    System.Threading.Thread.Sleep(50)
                Loop
                Return GetJobServerSettings()
            Else
                getJobServerSettings_cache = JobServerSettings_loc
                Return JobServerSettings_loc
            End If
        Catch ex As Exception

            ' The exception path does not consult the cache; it always waits and retries.
            System.Console.ForegroundColor = ConsoleColor.Red
            System.Console.WriteLine("------------------------------------------------- {0} -------", DateTime.Now.ToString)
            System.Console.WriteLine("ERR: JobServerSettings Load: please check if path to JobServer Settings xml file is available!")
            System.Console.WriteLine("     JobServerSettings Load: Waiting 10 seconds --> try to reload settings")
            System.Console.ResetColor()
            Dim VarStartGetSettings As DateTime = DateTime.Now + New TimeSpan(0, 0, 10)
            Do While DateTime.Now <= VarStartGetSettings
                System.Threading.Thread.Sleep(50)
            Loop
            Return GetJobServerSettings()
        End Try

    End Function


    ''' <summary>
    ''' Server location resolved through PLMPerf, either from the JSON config file or from the
    ''' server arguments.
    ''' </summary>
    Private Class PLMPerfServerSettings
        Public Property PLMPerf_Root_DP As String

        Public Property PLMPerf_ProfileName As String

        Public Property PlmPerfConfig_DPNE As String

        Public Property ServerHostName As String

        Public Property ServerHostIPAddress As String

        Public Property ServerHostTcpPort As Integer
    End Class


    ''' <summary>
    ''' Decides which source applies, in this order. Unless the PLMPerf mode is forced, a
    ''' ServerSettingsXML argument, or a ServerSettingsXML_DPNE pointing to an existing file,
    ''' selects the XML route (False). Next, a root path loads the profile JSON. Next, a server name
    ''' or IP builds settings directly. Otherwise the result is False.
    ''' </summary>
    Private Function TryGetPLMPerfServerSettings(cla As JobServer.SettingsManager.CommandLineArgs_cls, ByRef plmPerfServerSettings_ref As PLMPerfServerSettings) As Boolean
        Dim hasPLMPerfRootPath = Not String.IsNullOrEmpty(cla.PLMPerf_Root_DP)
        Dim hasPLMPerfProfileName = Not String.IsNullOrEmpty(cla.PLMPerf_ProfileName)
        Dim usePLMPerfServerNameOrIP = Not String.IsNullOrEmpty(cla.PLMPerf_ServerNameOrIP)

        If Not cla.JobClient_ForcePLMPerfMode Then
            Dim hasServerSettingsXMLdpn = Not String.IsNullOrEmpty(cla.ServerSettingsXML)
            Dim hasServerSettingsXMLdpne = Not String.IsNullOrEmpty(cla.ServerSettingsXML_DPNE) AndAlso Io.File.Exists(cla.ServerSettingsXML_DPNE)
            If hasServerSettingsXMLdpn OrElse hasServerSettingsXMLdpne Then
                Return False
            End If
        End If

        If hasPLMPerfRootPath Then
            If Not hasPLMPerfProfileName Then
                ' This is not caught here, so a root path without a profile name stops GetSettings
                ' with this exception.
                Throw New Exception("The PLMPerf_ProfileName must be specified in addition to PLMPerf_Root_DP.")
            End If
            ' A failed JSON load waits about ten seconds and re-runs the whole check. Once a load
            ' has succeeded, a missing file returns the cache and no longer throws.
            Try
                plmPerfServerSettings_ref = LoadPLMPerfServerSettingsFromJsonConfig(cla)
                Return True
            Catch ex As Exception
                System.Console.ForegroundColor = ConsoleColor.Red
                System.Console.WriteLine("------------------------------------------------- {0} -------", DateTime.Now.ToString)
                System.Console.WriteLine("ERR: PLMPerfSettings Load: please check if path to PLMPerf Settings json file is available!")
                System.Console.WriteLine("     PLMPerfSettings Load: Waiting 10 seconds --> try to reload settings")
                System.Console.ResetColor()
                Dim VarStartGetSettings As DateTime = DateTime.Now + New TimeSpan(0, 0, 10)
                Do While DateTime.Now <= VarStartGetSettings
                    System.Threading.Thread.Sleep(50)
                Loop
                Return TryGetPLMPerfServerSettings(cla, plmPerfServerSettings_ref)
            End Try
        End If

        ' Reached only without a root path, so a root path wins when both kinds of argument are
        ' given.
        If usePLMPerfServerNameOrIP Then
            Return TryGetPLMPerfServerSettingsFromServerArguments(cla, plmPerfServerSettings_ref)
        End If

        Return False
    End Function


    ''' <summary>
    ''' Example: root "C:\P" and profile "Prof" give
    ''' "C:\P\20-PLMPerf.Profiles.Custom\Prof\PLMPerf_config.json".
    ''' </summary>
    Private Function LoadPLMPerfServerSettingsFromJsonConfig(cla As JobServer.SettingsManager.CommandLineArgs_cls) As PLMPerfServerSettings
        Dim perfConfig_DPNE = Io.Path.Combine(cla.PLMPerf_Root_DP, "20-PLMPerf.Profiles.Custom", cla.PLMPerf_ProfileName, "PLMPerf_config.json")
        If Not Io.File.Exists(perfConfig_DPNE) Then
            ' Without a cache, the message tells a missing root directory apart from a missing
            ' file inside an existing root.
            If plmPerfServerSettingsCache Is Nothing Then
                If Not Io.Directory.Exists(cla.PLMPerf_Root_DP) Then
                    Throw New Exception($"Cannot find the PLMPerf configuration file. The specified PLMPerf_Root_DP does not exist: {cla.PLMPerf_Root_DP}")
                End If
                Throw New Exception("The specified configuration file was not found: " + perfConfig_DPNE)
            End If
            Return plmPerfServerSettingsCache
        End If

        ' Recorded on the shared arguments; GetJobClientSettings falls back to it as the client
        ' settings file path.
        cla.AlternativeSettingsSource = perfConfig_DPNE
        Dim plmPerfJson = Io.File.ReadAllText(perfConfig_DPNE)
        Dim serverHost As String = Nothing
        Dim serverIP As String = Nothing
        Dim serverPort As Integer
        ParsePLMPerfServerSettingsHostOrIP(plmPerfJson, serverHost, serverIP, serverPort)
        ' Command-line overrides take precedence over the JSON: a positive TCPPort replaces the
        ' port, and ServerNameOrIP replaces both host and IP.
        If cla.TCPPort > 0 Then
            serverPort = cla.TCPPort
        End If
        If Not String.IsNullOrEmpty(cla.ServerNameOrIP) Then
            ParseServerNameOrIP(cla.ServerNameOrIP, serverHost, serverIP)
        End If
        Dim perfServerSettings As New PLMPerfServerSettings() With {
            .PLMPerf_Root_DP = cla.PLMPerf_Root_DP,
            .PLMPerf_ProfileName = cla.PLMPerf_ProfileName,
            .PlmPerfConfig_DPNE = perfConfig_DPNE,
            .ServerHostName = serverHost,
            .ServerHostIPAddress = serverIP,
            .ServerHostTcpPort = serverPort}
        ' Cached only after a full successful read, so a later missing file returns these values.
        plmPerfServerSettingsCache = perfServerSettings
        Return perfServerSettings
    End Function


    ''' <summary>
    ''' Builds settings from the PLMPerf server arguments alone and always returns True. The port
    ''' falls back to 36143 when PLMPerf_ServerTcpPort is Nothing.
    ''' </summary>
    Private Function TryGetPLMPerfServerSettingsFromServerArguments(cla As JobServer.SettingsManager.CommandLineArgs_cls, ByRef plmPerfServerSettings_ref As PLMPerfServerSettings) As Boolean
        Dim serverHost As String = Nothing
        Dim serverIP As String = Nothing
        Dim serverPort As Integer = If(cla.PLMPerf_ServerTcpPort, 36143)
        ParseServerNameOrIP(cla.PLMPerf_ServerNameOrIP, serverHost, serverIP)

        plmPerfServerSettings_ref = New PLMPerfServerSettings()
        With plmPerfServerSettings_ref
            .PLMPerf_Root_DP = cla.PLMPerf_Root_DP
            .PLMPerf_ProfileName = cla.PLMPerf_ProfileName
            ' No JSON file is involved on this route, so no config path is recorded.
            .PlmPerfConfig_DPNE = Nothing
            .ServerHostName = serverHost
            .ServerHostIPAddress = serverIP
            .ServerHostTcpPort = serverPort
        End With

        Return True
    End Function


    ''' <summary>
    ''' Reads two values from the JSON text with regular expressions rather than a JSON parser; only
    ''' the first match of each key counts. A missing host gives an empty string, so both host and
    ''' ip end up "". A port written as 4711 or "4711" yields 4711. A missing or non-numeric port,
    ''' or one too large for Integer, falls back to 36143.
    ''' </summary>
    Private Sub ParsePLMPerfServerSettingsHostOrIP(json As String, ByRef host As String, ByRef ip As String, ByRef port As Integer)
        Dim match = Text.RegularExpressions.Regex.Match(json, """ApplicationServiceHost""\s*:\s*""(?<res>.*?)""")
        Dim hostOrIP = If(match.Success, match.Groups("res").Value, "")
        ParseServerNameOrIP(hostOrIP, host, ip)

        match = Text.RegularExpressions.Regex.Match(json, """JobClientServerPort""\s*:\s*""?(?<res>\d+)""?")
        Dim portStr = If(match.Success, match.Groups("res").Value, "")
        If Not Integer.TryParse(portStr, port) Then
            port = 36143
        End If
    End Sub


    Private Sub ParseServerNameOrIP(hostOrIP As String, ByRef host As String, ByRef ip As String)
        If Text.RegularExpressions.Regex.IsMatch(hostOrIP, "^\d+\.\d+\.\d+\.\d+$") Then
            host = ""
            ip = hostOrIP
        Else
            host = hostOrIP
            ip = ""
        End If
    End Sub


    Private Shared Sub OnTimedEvent(source As Object, e As System.Timers.ElapsedEventArgs)
        Console.WriteLine("The Elapsed event was raised at {0}",
                      e.SignalTime)
    End Sub


    ''' <summary>
    ''' Maps the chosen server source onto the client settings. PLMPerf values are used when that
    ''' object exists, with the server settings as fallback, and explicit command-line values
    ''' override both.
    ''' </summary>
    Private Function GetJobClientSettings(JobServerSettings_p As JobServer.SettingsManager.Settings_cls, plmPerfServerSettings_p As PLMPerfServerSettings) As Settings_cls
        Dim JobClientRoot_DP = GetJobServerCommandLineArgs().JobClient_RootL_DP
        Dim mySettings As Settings_cls = New Settings_cls(JobClientRoot_DP)
        mySettings.Server = New Settings_cls.SettingsServer_cls
        ' Falls back only when there are no PLMPerf settings or the profile name is Nothing; an
        ' empty name is kept.
        mySettings.Server.WorkInstanceNameCurr = If(plmPerfServerSettings_p?.PLMPerf_ProfileName,
                                                    JobServerSettings_p.ServerSettings.JobServer_WorkInstanceNameCurr)
        If Not GetJobServerCommandLineArgs().WorkInstTitel.Equals("") Then
            mySettings.Server.WorkInstanceNameTitle = GetJobServerCommandLineArgs().WorkInstTitel
        Else
            mySettings.Server.WorkInstanceNameTitle = JobServerSettings_p.ServerSettings.JobServer_WorkInstanceTitelName
        End If

        mySettings.Server.ComputerName = If(plmPerfServerSettings_p?.ServerHostName,
                                                    JobServerSettings_p.ServerSettings.JobServer_ComputerName)

        ' With a PLMPerf host name and no IP, ServerHostIPAddress is "" rather than Nothing. The
        ' If therefore keeps "", TryParse fails and IPAddress stays unset, which leaves
        ' ComputerName as the only server location.
        Dim serverIPAddress As Net.IPAddress = Nothing
        If Net.IPAddress.TryParse(If(plmPerfServerSettings_p?.ServerHostIPAddress,
                JobServerSettings_p.ServerSettings.JobServer_TcpPeerAddr), serverIPAddress) Then
            mySettings.Server.IPAddress = serverIPAddress
        End If

        ' An Integer compared with Nothing is a comparison with 0. Example: TCPPort 5000 wins
        ' outright, while 0 takes the PLMPerf port if present, otherwise the XML port.
        If Not GetJobServerCommandLineArgs().TCPPort = Nothing Then
            mySettings.Server.IPPort = GetJobServerCommandLineArgs().TCPPort
        Else
            ' The nullable result is Nothing only when there are no PLMPerf settings, so a PLMPerf
            ' port of 0 is still used.
            mySettings.Server.IPPort = If(plmPerfServerSettings_p?.ServerHostTcpPort,
                                                    JobServerSettings_p.ServerSettings.JobServer_TcpPeerPort)
        End If

        mySettings.CompressionSettings.CompressionImplementationName = JobServerSettings_p.ServerSettings.ClientCompression_Provider.ToString
        mySettings.CompressionSettings.CompressionLevelName = JobServerSettings_p.ServerSettings.Compression_Level_ClientToServer.ToString
        mySettings.JobClientSettingsXML_DPNE = ""

        If Not GetJobServerCommandLineArgs().IgnoreServerSettingsXML Then
            mySettings.JobClientSettingsXML_DPNE = JobServer.GlobalInststances.MyAppl_CmdArgs.ClientSettingsXML_DPNE
        End If
        ' On the PLMPerf JSON route, IgnoreServerSettingsXML is already set, so the path ends up
        ' being the JSON file recorded in LoadPLMPerfServerSettingsFromJsonConfig.
        If String.IsNullOrEmpty(mySettings.JobClientSettingsXML_DPNE) Then
            mySettings.JobClientSettingsXML_DPNE = GetJobServerCommandLineArgs().AlternativeSettingsSource
        End If

        mySettings.HostDriveSettings = JobServerSettings_p.ServerSettings.HostDriveSettings
        mySettings.HostCPUUtilizationSettings = JobServerSettings_p.ServerSettings.HostCPUUtilizationSettings
        mySettings.HostMemoryUsageSettings = JobServerSettings_p.ServerSettings.HostMemoryUsageSettings

        ' A String equals Nothing when it is empty, so this needs a non-empty mode containing both
        ' words. Example: "TestDebug" gives TestAndDebug, "Test" falls to "T" below, and "Preview"
        ' gives PreviewMode. Unknown first letters give Automatic.
        If Not GetJobServerCommandLineArgs().JobClientStartMode = Nothing AndAlso GetJobServerCommandLineArgs().JobClientStartMode.ToUpper.Contains("TEST") AndAlso GetJobServerCommandLineArgs().JobClientStartMode.ToUpper.Contains("DEBUG") Then
            mySettings.JobClientStartMode = JobServer.ClientCommunication.HostInfo_cls.ClientMode.TestAndDebug
        Else
            Select Case GetJobServerCommandLineArgs().JobClientStartMode.Substring(0, 1).ToUpper
                Case "A"
                    mySettings.JobClientStartMode = JobServer.ClientCommunication.HostInfo_cls.ClientMode.Automatic
                Case "T"
                    mySettings.JobClientStartMode = JobServer.ClientCommunication.HostInfo_cls.ClientMode.Test
                Case "P"
                    mySettings.JobClientStartMode = JobServer.ClientCommunication.HostInfo_cls.ClientMode.PreviewMode
                Case "D"
                    mySettings.JobClientStartMode = JobServer.ClientCommunication.HostInfo_cls.ClientMode.Debug
                Case Else
                    mySettings.JobClientStartMode = JobServer.ClientCommunication.HostInfo_cls.ClientMode.Automatic
            End Select
        End If

        ' Only the first letter counts, case-insensitively; for example "hidden" gives Hidden. Any
        ' other letter gives Undefined.
        Select Case GetJobServerCommandLineArgs().JobClientWindowMode.Substring(0, 1).ToUpper
            Case "N"
                mySettings.JobWindowMode = JobServer.ClientCommunication.JobToExecute_cls.WindowMode.Normal
            Case "M"
                mySettings.JobWindowMode = JobServer.ClientCommunication.JobToExecute_cls.WindowMode.Minimized
            Case "H"
                mySettings.JobWindowMode = JobServer.ClientCommunication.JobToExecute_cls.WindowMode.Hidden
            Case Else
                mySettings.JobWindowMode = JobServer.ClientCommunication.JobToExecute_cls.WindowMode.Undefined
        End Select

        mySettings.Timeouts = New Settings_cls.SettingsTimeouts_cls
        ' The server values are whole seconds, for example 30 becomes 00:00:30.
        mySettings.Timeouts.ServerResponseTimeout = TimeSpan.FromSeconds(JobServerSettings_p.ServerSettings.JobClient_ServerResponseTimeout)
        mySettings.Timeouts.ReceiveCmdTimeout = TimeSpan.FromSeconds(JobServerSettings_p.ServerSettings.JobClient_ReceiveCmdTimeOut)
        mySettings.Timeouts.JobServer_GenNewJobTimeOut = TimeSpan.FromSeconds(JobServerSettings_p.ServerSettings.JobServer_GenNewJobTimeOut)
        mySettings.Timeouts.WaitForNextServerConnection = TimeSpan.FromSeconds(JobServerSettings_p.ServerSettings.JobClient_WaitTimeForNextServerConnection)

        mySettings.AppData_Local_DP = JobServerSettings_p.ServerSettings.AppData_Local_DP

        ' A given alias is passed through JF_ToolsString.StringEnvironValuesGet; otherwise the
        ' machine name is used.
        If Not String.IsNullOrEmpty(GetJobServerCommandLineArgs().JobMgr_JCAliasName) Then
            mySettings.JobMgr_JCAliasName = VALSALOR.Tools.JF_ToolsString.StringEnvironValuesGet(GetJobServerCommandLineArgs().JobMgr_JCAliasName)
        Else
            mySettings.JobMgr_JCAliasName = My.Computer.Name
        End If

        ' Only the value part is kept, so a missing argument gives Nothing.
        mySettings.ExecuteOnStart = GetArgumentValue("ExecuteOnStart").Item2
        mySettings.ExecuteOnStartArguments = GetArgumentValue("ExecuteOnStartArguments").Item2
        Return mySettings
    End Function

    ''' <summary>
    ''' Finds the first argument equal to "/" plus the name, ignoring case, and returns the element
    ''' after it. Example: {"/ExecuteOnStart", "run.cmd"} gives (True, "run.cmd"). A flag in last
    ''' position, or no flag at all, gives (False, Nothing). A name that already starts with a
    ''' non-word character such as "/" or "-" is used unchanged.
    ''' </summary>
    Private Function GetArgumentValue(argumentName As String) As (Boolean, String)
        If Text.RegularExpressions.Regex.IsMatch(argumentName, "^\w") Then
            argumentName = "/" & argumentName
        End If
        Dim argumentValue = CommandLineArgs.SkipWhile(Function(x) Not String.Equals(x, argumentName, StringComparison.InvariantCultureIgnoreCase)).Skip(1).Take(1).FirstOrDefault()
        Dim hasArgument = argumentValue IsNot Nothing
        Return (hasArgument, argumentValue)
    End Function

End Class
