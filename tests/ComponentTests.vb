Imports System.Threading
Imports VALSALOR.PlmJobManager.JobClient.Core
Imports VALSALOR.PlmJobManager.JobClient.UI

''' <summary>
''' Reads the settings of one argument set in an AppDomain of its own.
''' </summary>
Public Class SettingsProbe
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Reads the settings inside the domain this object lives in and returns server, work instance
    ''' name, start mode and window mode as one line; an exception comes back as "error: " plus its
    ''' message, so a failing case is compared as text like any other.
    ''' </summary>
    Public Function Read(args As String()) As String
        Try
            Dim settings = New SettingsManager_cls(Array.AsReadOnly(args)).GetSettings
            Return $"{settings.Server} {settings.Server.WorkInstanceNameCurr} {settings.JobClientStartMode} {settings.JobWindowMode}"
        Catch ex As Exception
            Return "error: " & ex.Message
        End Try
    End Function
End Class

Public Class ComponentTests

    ''' <summary>
    ''' The XML names port 36143 and /TCPPort 4000 overrides it; debug-test maps to TestAndDebug, p
    ''' to PreviewMode, h to Hidden and the unknown x to Undefined; a PLMPerf root with a profile
    ''' takes localhost:36200 from the profile's JSON and Prod as instance name unless
    ''' /ServerNameOrIP and /TCPPort are given; a root without a profile name fails.
    ''' </summary>
    <Theory>
    <InlineData("/ServerSettingsXML_DPNE {xml}", "IP: 127.0.0.1:36143  Automatic Normal")>
    <InlineData("/ServerSettingsXML_DPNE {xml} /TCPPort 4000 /JobClientStartMode debug-test /JobClientWindowMode h", "IP: 127.0.0.1:4000  TestAndDebug Hidden")>
    <InlineData("/ServerSettingsXML_DPNE {xml} /JobClientStartMode p /JobClientWindowMode x", "IP: 127.0.0.1:36143  PreviewMode Undefined")>
    <InlineData("/PLMPerf_Root_DP {root} /PLMPerf_ProfileName Prod", "HostName: localhost Port: 36200 Prod Automatic Normal")>
    <InlineData("/PLMPerf_Root_DP {root} /PLMPerf_ProfileName Prod /TCPPort 4000 /ServerNameOrIP 127.0.0.1", "IP: 127.0.0.1:4000 Prod Automatic Normal")>
    <InlineData("/PLMPerf_ServerNameOrIP 127.0.0.1", "IP: 127.0.0.1:36143  Automatic Normal")>
    <InlineData("/PLMPerf_ServerNameOrIP 127.0.0.1 /PLMPerf_ServerTcpPort 4001 /JobClientStartMode Test", "IP: 127.0.0.1:4001  Test Normal")>
    <InlineData("/PLMPerf_Root_DP {root}", "error: The PLMPerf_ProfileName must be specified in addition to PLMPerf_Root_DP.")>
    Public Sub SettingsFindTheServer(arguments As String, expected As String)
        Dim xml = WriteSettings(Path.Combine(Root, "settings-36143.xml"), 36143)
        Dim profile = Path.Combine(Root, "plmperf", "20-PLMPerf.Profiles.Custom", "Prod")
        Directory.CreateDirectory(profile)
        File.WriteAllText(Path.Combine(profile, "PLMPerf_config.json"), "{ ""ApplicationServiceHost"": ""localhost"", ""JobClientServerPort"": ""36200"" }")
        ' The arguments are split at each single space, so the substituted paths must contain no
        ' space.
        Dim args = arguments.Replace("{xml}", xml).Replace("{root}", Path.Combine(Root, "plmperf")).Split(" "c)

        ' A fresh AppDomain per case starts every Shared field at its default, so state filled
        ' while reading one argument set cannot reach the next; Finally unloads the domain even
        ' when the assertion fails.
        Dim domain = AppDomain.CreateDomain("settings", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Dim probe = DirectCast(domain.CreateInstanceAndUnwrap(GetType(SettingsProbe).Assembly.FullName, GetType(SettingsProbe).FullName), SettingsProbe)
            Assert.Equal(expected, probe.Read(args))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    <Fact>
    Public Sub RingBufferKeepsTheNewestItemsInOrder()
        ' Capacity 3 with five puts overwrites 1 and 2, so asking for 10 gives only the three
        ' held, oldest first, and Reverse with 2 gives the newest two, newest first.
        Dim buffer As New RingBuffer(Of Integer)(3)
        For i = 1 To 5
            buffer.Put(i)
        Next
        Assert.Equal({3, 4, 5}, buffer.GetLastNItems(10))
        Assert.Equal({5, 4}, buffer.GetLastNItems(2, Direction.Reverse))
    End Sub

    <Fact>
    Public Sub FiltersMatchTheirWords()
        Dim simple As New SimpleFilter(True)
        Assert.True(simple.Matches("anything"))
        ' The double space still yields the two words error and WARN; "a Warning" matches because
        ' case is ignored and WARN is found inside Warning, while "info" holds neither word.
        simple.Set("error  WARN")
        Assert.True(simple.Matches("a Warning"))
        Assert.False(simple.Matches("info"))

        Dim complex As New ComplexFilter
        ' The results read as (Job or Debug) and start: "debug: Start" has both parts, "job end"
        ' lacks start although it has Job, and after Clear any text matches.
        complex.Set("Job or Debug and start")
        Assert.True(complex.Matches("debug: Start"))
        Assert.False(complex.Matches("job end"))
        complex.Clear()
        Assert.True(complex.Matches("job end"))
    End Sub

    <Fact>
    Public Sub RawLogItemsSaveAndLoad()
        Dim items As New RawLogItems_cls From {New RawLogItem_cls("1", "10:00:00.1", "Info", "7", "Main", "hello", "boom" & vbLf & "at x", "Tests.Call")}
        Dim xmlFile = Path.Combine(Root, "log.xml")
        ' The same Save writes XML for .xml, which reloads to an equal item, and aligned text for
        ' .log, where the exception's second line appears as "EXCEPTION at x".
        items.Save(xmlFile)
        Dim loaded = RawLogItems_cls.LoadFromXML(xmlFile)
        Assert.Equal(items(0).ToString, loaded.Single.ToString)

        Dim textFile = Path.Combine(Root, "log.log")
        items.Save(textFile)
        Assert.Contains("  Info     Main           Tests.Call hello", File.ReadAllText(textFile))
        Assert.Contains("EXCEPTION at x", File.ReadAllText(textFile))
    End Sub

    <Fact>
    Public Sub ServerProvidedResourcesInstallListAndCleanUp()
        RegisterServices()
        ' All version folders are removed first, so with none present the current timestamp is
        ' Nothing.
        Dim resourcesRoot = Paths.Appl_ServerProvidedResources_ROOT_DP
        For Each folder In resourcesRoot.GetDirectories
            folder.Delete(True)
        Next
        Dim resources As New ServerProvidedResources
        Assert.Null(resources.GetResourcesVersionInformation.CurrentTimestamp)

        ' Five older versions at 01:00 on 60, 45, 10, 5 and 2 days back; the new version is today
        ' at 02:00, later than all of them.
        Dim days = {-60, -45, -10, -5, -2}
        For Each daysBack In days
            Paths.Appl_ServerProvidedResources_Get(Date.Today.AddDays(daysBack).AddHours(1)).Create()
        Next
        Dim source = Path.Combine(Root, "resources-source")
        Directory.CreateDirectory(source)
        File.WriteAllText(Path.Combine(source, "tool.txt"), "tool")
        Dim zip = Path.Combine(Root, "resources.zip")
        File.Delete(zip)
        IO.Compression.ZipFile.CreateFromDirectory(source, zip)
        Dim version = Date.Today.AddHours(2)

        ' Afterwards the new version is current and holds tool.txt, the previous list keeps only
        ' -10, -5 and -2, oldest first, and no zip is left in the resources root.
        resources.InstallNewResources(File.ReadAllBytes(zip), "resources.zip", version)

        Dim info = resources.GetResourcesVersionInformation
        Assert.Equal(version, info.CurrentTimestamp.Value)
        Assert.True(File.Exists(Path.Combine(Paths.Appl_ServerProvidedResources_Get(version).FullName, "tool.txt")))
        Assert.Equal({-10, -5, -2}.Select(Function(d) Date.Today.AddDays(d).AddHours(1)), info.PreviousTimestamps)
        Assert.False(File.Exists(Path.Combine(resourcesRoot.FullName, "resources.zip")))
    End Sub

    ''' <summary>
    ''' CPU samples 10, 20, 60 and free RAM 1000, 2000, 3000; the third sample stops the collector.
    ''' </summary>
    Private Class SampleHostInfoTools
        Implements IHostInfoTools_cls
        Public Collector As PerformanceCouterCollector_cls
        Private Samples As New Queue(Of Single)({10, 20, 60})

        Public Function GetCpuUsage() As Single Implements IHostInfoTools_cls.GetCpuUsage
            ' With one sample left this is the third call, so the stop is requested while its
            ' value of 60 is still returned and counted.
            If Samples.Count = 1 Then Collector.RequestStop()
            Return Samples.Dequeue
        End Function

        Public Function GetFreeRamSizeMB() As Single Implements IHostInfoTools_cls.GetFreeRamSizeMB
            ' Derived from the samples left, so it must be read after GetCpuUsage in each round:
            ' after the first dequeue (3 - 2) * 1000 = 1000, then 2000 and 3000; read before it,
            ' the values would be 0, 1000 and 2000.
            Return (3 - Samples.Count) * 1000
        End Function

        Public Function GetHostName() As String Implements IHostInfoTools_cls.GetHostName
            Return "host"
        End Function
        Public Function GetHostDnsName() As String Implements IHostInfoTools_cls.GetHostDnsName
            Return "host.test"
        End Function
        Public Function GetCpuCoreCountAll() As Integer Implements IHostInfoTools_cls.GetCpuCoreCountAll
            Return 4
        End Function
        Public Function GetCpuMaxClockSpeed() As Integer Implements IHostInfoTools_cls.GetCpuMaxClockSpeed
            Return 1000
        End Function
        Public Function GetCpuCoreCountPhysical() As Integer Implements IHostInfoTools_cls.GetCpuCoreCountPhysical
            Return 2
        End Function
        Public Function GetPhysicalProcessorCount() As Integer Implements IHostInfoTools_cls.GetPhysicalProcessorCount
            Return 1
        End Function
        Public Function GetRamSizeMB() As Single Implements IHostInfoTools_cls.GetRamSizeMB
            Return 8000
        End Function
    End Class

    <Fact>
    Public Sub HostInfoCollectorComputesTheSystemLoadFromTheSamples()
        RegisterServices()
        Dim tools As New SampleHostInfoTools
        tools.Collector = New PerformanceCouterCollector_cls(10, tools)
        tools.Collector.Run()

        Dim hostInfo = New HostInfoCollector_cls(tools.Collector, tools).Get(Date.Now.AddHours(-1))

        With hostInfo.SystemLoadTotalLast10Seconds
            ' CPU 10, 20 and 60 give min 10, max 60 and average 90 / 3 = 30; free RAM 1000, 2000
            ' and 3000 give average 2000.
            Assert.Equal({10.0F, 60.0F, 30.0F}, {.CpuUsage.Min, .CpuUsage.Max, .CpuUsage.Avg})
            Assert.Equal({1000.0F, 3000.0F, 2000.0F}, {.FreeRam.Min, .FreeRam.Max, .FreeRam.Avg})
        End With
        Assert.InRange(hostInfo.JobClientRuntimeDuration.TotalMinutes, 59.9, 60.1)
    End Sub

End Class
