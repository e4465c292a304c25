Imports VALSALOR.PlmJobManager.JobServer
Imports VALSALOR.PlmJobManager.JobServer.Management
Imports JobManagerCSLib
Imports System.Threading
Imports System.Net
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication
Imports JobManagerCSLib.HostDrive
Imports JobManagerCSLib.HostSystemUsage
Imports JobManagerContract.ClientCommunication
Imports NLog
Imports VALSALOR.Tools
Imports System.IO
Imports System.Reflection
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Collections.Concurrent
Imports VALSALOR.PlmJobManager.JobClient.DomainModel

Namespace DomainModel

#Region "JobClient base Settings"
    Public Class Settings_cls
        Public Property HostDriveSettings As HostDriveSettings_cls
        Public Property HostCPUUtilizationSettings As HostCPUUtilizationSettings_cls
        Public Property HostMemoryUsageSettings As HostMemoryUsageSettings_cls
        Public Server As New SettingsServer_cls
        Public Timeouts As New SettingsTimeouts_cls
        Public Paths As Paths_cls
        Public CompressionSettings As New CompressionSettings_cls
        ''' <summary>
        ''' The mode starts as the enum's zero value.
        ''' </summary>
        Public JobClientStartMode As HostInfo_cls.ClientMode = 0
        Public JobWindowMode As JobToExecute_cls.WindowMode
        Public JobClientSettingsXML_DPNE As String

        Public Sub New(jobClient_RootL_DP As String)
            ' The root given here is only used as the parent of the data folder when not running
            ' under Mono.
            Paths = New Paths_cls(jobClient_RootL_DP)
        End Sub

        Property AppData_Local_DP As String = ""
        Property JobMgr_JCAliasName As String = ""

        ''' <summary>
        ''' Name of the app/batch file to execute on start of the job client
        ''' </summary>
        Property ExecuteOnStart As String = ""
        ''' <summary>
        ''' Arguments to pass to the execution of the app/batch file
        ''' </summary>
        Property ExecuteOnStartArguments As String = ""

        Public Class SettingsServer_cls
            Private computerName_lp As String = ""
            Private computerNameIsResolvable_lp As Boolean?
            Public IPAddress As IPAddress
            Public IPPort As Integer
            Public WorkInstanceNameCurr As String = ""
            Public WorkInstanceNameTitle As String = ""

            Public Property ComputerName As String
                Set(value As String)
                    ' Nothing is stored as "", so the getter never returns Nothing. An empty name
                    ' is marked unresolvable at once and no DNS lookup is made for it.
                    computerName_lp = If(value, "")
                    If String.IsNullOrEmpty(computerName_lp) Then
                        computerNameIsResolvable_lp = False
                    Else
                        ' A new non-empty name clears the cached result so the next
                        ' ComputerNameIsResolvable read looks it up again.
                        computerNameIsResolvable_lp = Nothing
                    End If
                End Set
                Get
                    Return If(computerName_lp, "")
                End Get
            End Property

            ''' <summary>
            ''' Returns whether or not the ComputerName is resolvable. 
            ''' Will use a cached value (after calling for the first time) 
            ''' to prevent multiple lookups for one or more types of "ConnectUsing".
            ''' </summary>
            Private ReadOnly Property ComputerNameIsResolvable As Boolean
                Get
                    ' Nothing means not looked up yet. The lookup result, including a failure, is
                    ' kept until ComputerName is set again.
                    If Not computerNameIsResolvable_lp.HasValue Then
                        ' Resolve the ComputerName only one time from DNS
                        ' to prevent many failed lookups 
                        Try
                            Dim hostEntry = Dns.GetHostEntry(ComputerName)
                            ' Only an IPv4 address counts. A name that resolves only to IPv6
                            ' addresses is treated as not resolvable.
                            computerNameIsResolvable_lp = (hostEntry IsNot Nothing AndAlso hostEntry.AddressList.Any(Function(x) x.AddressFamily = Sockets.AddressFamily.InterNetwork))
                        Catch ex As Exception
                            ' Any lookup error, such as an unknown host, is cached as False, so no
                            ' further DNS query is made for this name.
                            computerNameIsResolvable_lp = False
                        End Try
                    End If
                    Return computerNameIsResolvable_lp.Value
                End Get
            End Property

            Public ReadOnly Property ConnectUsing As ConnectMode
                Get
                    ' The host name is preferred over the IP endpoint. The first read after
                    ' ComputerName is set does a blocking DNS lookup, and ToString triggers this
                    ' too.
                    If ComputerNameIsResolvable Then
                        Return ConnectMode.HostName
                    ElseIf IPEndPoint IsNot Nothing Then
                        Return ConnectMode.IpAddress
                    Else
                        Return ConnectMode.Unknown
                    End If
                End Get
            End Property

            Public ReadOnly Property IPEndPoint As IPEndPoint
                Get
                    ' A port of zero or less yields Nothing, so ConnectUsing falls back to
                    ' Unknown. A port above 65535 makes the IPEndPoint constructor throw
                    ' ArgumentOutOfRangeException.
                    If (IPAddress Is Nothing) Or (IPPort <= 0) Then Return Nothing
                    Return New IPEndPoint(IPAddress, IPPort)
                End Get
            End Property

            Public Overrides Function ToString() As String
                Select Case ConnectUsing
                    Case ConnectMode.IpAddress
                        Return String.Format("IP: {0}:{1}", IPAddress, IPPort)
                    Case ConnectMode.HostName
                        ' In host name mode the connection still uses IPPort.
                        Return String.Format("HostName: {0} Port: {1}", ComputerName, IPPort)
                    Case Else
                        Return "No server configuration"
                End Select
            End Function

            Public Enum ConnectMode
                Unknown
                IpAddress
                HostName
            End Enum
        End Class
        Public Class SettingsTimeouts_cls
            Public ServerResponseTimeout As TimeSpan
            Public ReceiveCmdTimeout As TimeSpan
            Public JobServer_GenNewJobTimeOut As TimeSpan
            Public WaitForNextServerConnection As TimeSpan
        End Class
        Public Class Paths_cls

            Private Shared Log As Logger = LogManager.GetCurrentClassLogger()

            Private Shared Appl_Root_DP_cache As DirectoryInfo = Nothing
            Private Shared ReadOnly Appl_Root_DP_cache_lock As New Object
            Private ReadOnly JobClient_RootL_DP As String
            Private Shared ReadOnly DirectoryInfoCache As New ConcurrentDictionary(Of String, DirectoryInfo)

            Public Sub New(jobClientRootLDp As String)
                JobClient_RootL_DP = jobClientRootLDp
            End Sub
            Public ReadOnly Property Appl_Root_DP As DirectoryInfo
                Get
                    ' The root is Shared and is computed once per process under the lock. It is
                    ' always the folder of the assembly containing this class, independent of
                    ' JobClient_RootL_DP.
                    SyncLock Appl_Root_DP_cache_lock
                        If Appl_Root_DP_cache Is Nothing Then
                            Dim apps_rootPath As String = New FileInfo([Assembly].GetExecutingAssembly.Location).Directory.FullName
                            Appl_Root_DP_cache = New DirectoryInfo(apps_rootPath)
                            Log.Info("deteced JC path: [{0}] (exist: {1})", apps_rootPath, Appl_Root_DP_cache.Exists)
                        End If
                    End SyncLock
                    Return Appl_Root_DP_cache
                End Get
            End Property
            Public ReadOnly Property Appl_Bin_DP As DirectoryInfo
                Get
                    ' This resolves to the same key GetCachedDirectoryInfo builds from this
                    ' property ("Appl_Bin_DP/BIN"). The check therefore tells whether this is the
                    ' first access, and the path is logged only then.
                    Dim cacheKey = GetDirectoryInfoCacheKey("BIN")
                    Dim cacheExists As Boolean = DirectoryInfoCache.ContainsKey(cacheKey)
                    Dim dir As DirectoryInfo = GetCachedDirectoryInfo(Appl_Root_DP.FullName, "BIN")
                    If Not cacheExists Then
                        Log.Debug("Bin Path: {0} (Existiert: {1})", dir, dir.Exists)
                    End If
                    Return dir
                End Get
            End Property

            ''' <summary>
            ''' Gets the parent path for the JobClient's data directories
            ''' </summary>
            ''' <returns>When Running in Mono Environment path to System Temp Folder else the path of the JobClient application</returns>
            Public ReadOnly Property Appl_Data_DP As DirectoryInfo
                Get
                    ' On Windows operating systems it should be located in the JobClient folder to maintain backward compatibility.
                    ' On all other systems it should be located in the system's 'tmp' folder
                    Dim cacheParentPath As String = If(IsRunningInMono, Path.GetTempPath(), JobClient_RootL_DP)

                    ' The result is "<parent>\JobClient", where the parent is the system temp path
                    ' under Mono and otherwise the root passed to the constructor.
                    Return GetCachedDirectoryInfo(cacheParentPath, "JobClient", False)
                End Get
            End Property

            ''' <summary>
            ''' Checks if the current application is running in a Mono environment on mac OS.
            ''' </summary>
            ''' <returns>True if is mono otherwise false</returns>
            Private Shared ReadOnly Property IsRunningInMono() As Boolean
                ' The following LazyInitializer will not allow us to return a nullbale boolean
                Get
                    ' Evaluated once per process. The flag is not locked, so concurrent first
                    ' reads may each call JF_Tools.IsRunningInMono.
                    If Not isRunningInMono_lp.HasValue Then
                        isRunningInMono_lp = JF_Tools.IsRunningInMono()
                    End If
                    Return isRunningInMono_lp.Value
                End Get
            End Property

            Private Shared isRunningInMono_lp As Boolean?
            Public ReadOnly Property Appl_BackToServer_DP As DirectoryInfo
                Get
                    ' Like the other data folders, this one sits under Appl_Data_DP and is created
                    ' on first access.
                    Return GetCachedDirectoryInfo(Appl_Data_DP.FullName, "_JobLogFilesBackToServer")
                End Get
            End Property
            Public ReadOnly Property Appl_Temp_DP As DirectoryInfo
                Get
                    Return GetCachedDirectoryInfo(Appl_Data_DP.FullName, "_Temp")
                End Get
            End Property

            Public Function Appl_ServerProvidedResources_Get(versionTimestamp As Date) As VALSALOR.PlmJobManager.JobClient.Core.ServerProvidedResourcesDirectory
                ' Seconds are the finest unit, so two timestamps within the same second map to the
                ' same folder. The format must stay in step with the pattern in
                ' Appl_ServerProvidedResources_TryGetTimestampFromPath, or GetAll will skip the
                ' folder.
                Dim versionTimestampText = versionTimestamp.ToString("yyyy-MM-dd__HH-mm-ss")
                Dim path = IO.Path.Combine(Appl_ServerProvidedResources_ROOT_DP.FullName, versionTimestampText)

                Return New VALSALOR.PlmJobManager.JobClient.Core.ServerProvidedResourcesDirectory(path, versionTimestamp)
            End Function

            Public Function Appl_ServerProvidedResources_GetCurrent() As VALSALOR.PlmJobManager.JobClient.Core.ServerProvidedResourcesDirectory
                Dim resources = Appl_ServerProvidedResources_GetAll()
                ' Returns Nothing when no valid resource folder exists.
                Return (From x In resources Order By x.VersionTimestamp Descending Select x).FirstOrDefault
            End Function

            Public Function Appl_ServerProvidedResources_GetAll() As VALSALOR.PlmJobManager.JobClient.Core.ServerProvidedResourcesDirectory()
                Dim rootDi = Appl_ServerProvidedResources_ROOT_DP
                ' Reading Appl_ServerProvidedResources_ROOT_DP creates the folder on first access,
                ' so this branch only applies if it was removed afterwards.
                If Not rootDi.Exists Then Return {}

                Dim resultDirs = From subDi In rootDi.EnumerateDirectories Select subDi.FullName
                Dim resultDirTimestamps = From subDirpath In resultDirs Select subDirpath, timestamp = Appl_ServerProvidedResources_TryGetTimestampFromPath(subDirpath)
                ' Subfolders whose names carry no timestamp pattern are left out.
                Dim resultDirTimestampsValid = From vl In resultDirTimestamps Where vl.timestamp.HasValue Select path = vl.subDirpath, timestamp = vl.timestamp.Value
                Return (From item In resultDirTimestampsValid Select New VALSALOR.PlmJobManager.JobClient.Core.ServerProvidedResourcesDirectory(item.path, item.timestamp)).ToArray
            End Function

            Public Function Appl_ServerProvidedResources_TryGetTimestampFromPath(serverProvidedResourcesPath As String) As Date?
                ' Returns Nothing for a null or empty path.
                If String.IsNullOrEmpty(serverProvidedResourcesPath) Then Exit Function

                ' The leading greedy ".*" makes the last timestamp in the full path win, and a
                ' match can also come from a parent folder name. As a Static local, the regex is
                ' built once per instance.
                Static rgx = New System.Text.RegularExpressions.Regex(".*(?<timestamp>\d{4}-\d{2}-\d{2}__\d{2}-\d{2}-\d{2})", System.Text.RegularExpressions.RegexOptions.Singleline Or System.Text.RegularExpressions.RegexOptions.ExplicitCapture)
                Dim match1 = rgx.Match(serverProvidedResourcesPath)
                If match1.Success AndAlso match1.Groups("timestamp").Success Then
                    Dim timestamp As Date
                    ' A name that fits the pattern but is not a valid date, such as month 13,
                    ' gives Date.MinValue rather than Nothing. The folder is still listed and
                    ' sorts as the oldest.
                    Return If(Date.TryParseExact(match1.Groups("timestamp").Value, "yyyy-MM-dd__HH-mm-ss", CultureInfo.InvariantCulture, DateTimeStyles.None, timestamp), timestamp, Date.MinValue)
                Else
                    Return Nothing
                End If
            End Function

            Public ReadOnly Property Appl_ServerProvidedResources_ROOT_DP As DirectoryInfo
                Get
                    Return GetCachedDirectoryInfo(Appl_Data_DP.FullName, "_ServerProvidedResources")
                End Get
            End Property

            ''' <summary>
            ''' Helper method that will first check the <see cref="DirectoryInfoCache"/> collection for the <paramref name="folderName"/>
            ''' then project information will be created if needed. This helps avoid unnecessary I/O operations, file-locks,
            ''' and minimizes the need to check the filesystem for the same paths over-and-over-and-over again..
            ''' </summary>
            ''' <param name="folderName">Directory Name or Folder Name</param>
            ''' <returns>The path to the target Folder</returns>
            Private Shared Function GetCachedDirectoryInfo(parentPath As String, folderName As String, Optional refreshDirectoryInfo As Boolean = True, <CallerMemberName> Optional callerName As String = Nothing) As DirectoryInfo
                ' callerName is passed on explicitly so the key uses the property that called this
                ' helper, for example "Appl_Temp_DP/_Temp", and not the helper's own name.
                Dim cacheKey = GetDirectoryInfoCacheKey(folderName, callerName)

                ' The cache is Shared and its key holds only the calling property's name and the
                ' folder name, not parentPath. The first parent path seen for a key is therefore
                ' kept for the whole process, across all Paths_cls instances. If the factory
                ' throws, for example on a permission error in CheckCreatePath, nothing is cached
                ' and the next access tries again.
                Dim di = DirectoryInfoCache.GetOrAdd(cacheKey, Function(k As String, arg As (parentPath As String, folderName As String))
                                                                   ' The folder is created only when the entry is first
                                                                   ' added. If it is deleted later, these properties
                                                                   ' return the cached DirectoryInfo and do not create
                                                                   ' it again.
                                                                   Dim retPath = CheckCreatePath(arg.parentPath, arg.folderName)
                                                                   Return New DirectoryInfo(retPath)
                                                               End Function, (parentPath, folderName))

                ' Refresh reloads Exists and the timestamps from disk, so callers see the current
                ' state of a cached entry. Appl_Data_DP passes False and keeps the state from its
                ' first read.
                If refreshDirectoryInfo Then
                    di.Refresh()
                End If

                Return di
            End Function

            Private Shared Function GetDirectoryInfoCacheKey(folderName As String, <CallerMemberName> Optional callerName As String = Nothing) As String
                Return $"{callerName}/{folderName}"
            End Function

            ''' <summary>
            ''' Will determine if the folder <paramref name="folderName"/> Exists within the <paramref name="parentPath"/> path location and will create the Path if it does not exist.
            ''' </summary>
            ''' <param name="parentPath">The parent path in which the Folder should reside in</param>
            ''' <param name="folderName">The  Folder name that needs to be checked/created</param>
            ''' <returns>The target path location of the desired folder</returns>
            Private Shared Function CheckCreatePath(parentPath As String, folderName As String) As String
                Dim filePath As String = Path.Combine(parentPath, folderName)

                Dim exists As Boolean = Directory.Exists(filePath)
                Log.Debug($"Data folder ""{folderName}"" Path: ""{filePath}"" (exist: {exists})")

                If Not exists Then
                    Log.Debug($"Create {folderName} Path[{filePath}]")
                    ' CreateDirectory also creates missing parent folders. Its exceptions pass out
                    ' to the caller of the path property.
                    Directory.CreateDirectory(filePath)
                End If

                Return filePath
            End Function

            Private Function GetAssemblyProductName() As String
                Dim executingAssembly = [Assembly].GetExecutingAssembly()
                Dim attrArr = executingAssembly.GetCustomAttributes(GetType(AssemblyProductAttribute), False)
                Return If(attrArr.Length = 0, "", CType(attrArr(0), AssemblyProductAttribute).Product)
            End Function
        End Class
        Public Class CompressionSettings_cls
            Public Property CompressionImplementationName As String
            Public Property CompressionLevelName As String
        End Class
    End Class
#End Region

#Region "Classes used to implement Client Communication"
    ''' <summary>
    ''' Contains information for the user interface to visualize message boxes
    ''' </summary>
    Public Class UIMessage_cls
        Private level_lp As String = ""
        Public Sub New(message_p As String)
            message = message_p
        End Sub
        ''' <summary>
        ''' Constructor with level information
        ''' </summary>
        ''' <param name="level">the message level <see cref="UIMessageLevel"/></param>
        Public Sub New(level As String, message As String)
            ' Level stays "" unless the level constructor is used.
            Me.New(message)
            level_lp = level
        End Sub

        ''' <summary>
        ''' Constructor for exception handling
        ''' </summary>
        ''' <param name="level">the message level <see cref="UIMessageLevel"/></param>
        ''' <param name="message">The message to display</param>
        ''' <param name="exception">the formatted text of the exception (including the inner exceptions)</param>
        Public Sub New(level As String, message As String, [exception] As String)
            Me.New(level, message)
            exception_lp = [exception]
        End Sub

        Public ReadOnly Property level As String
            Get
                Return level_lp
            End Get
        End Property
        Public Property message As String
        Private exception_lp As String = ""
        Public ReadOnly Property [exception] As String
            Get
                Return exception_lp
            End Get
        End Property
        Public ReadOnly Property containsException As Boolean
            Get
                ' VB string comparison treats Nothing as "", so a Nothing or empty exception text
                ' both give False.
                Return Not ([exception] = "")
            End Get
        End Property
    End Class
#End Region

End Namespace

Namespace Communication

#Region "Classes used to implement Client Communication"
    Public Enum ConnectionClosedReason
        Normal = 0
        AbortRequested = 1
        ErrorOccured = 2
        NoJobServerFound = 3
        ToLessFreeSpaceOnLocalDrive = 4
    End Enum

    ''' <summary>
    ''' Interface for the communication between a host application (WPF or WinForm or ...) and the JobClientCore
    ''' </summary>
    Public Interface IJobServerConnector_cls

        ' IN parameters: inputs that are given to the JobClientCore
        ' OUT parameters: outputs that returns from the JobClientCore

        ''' <summary>
        ''' Parameter to execute a connect to the JobServer
        ''' </summary>
        Sub IN_Connect(dummy As Object)
        ''' <summary>
        ''' Parameter to abort a running connect to the JobServer
        ''' </summary>
        ''' <remarks>Function is called non asynchron, so the UI is not blocked when abort is needed and no internet connection is available</remarks>
        Sub IN_AbortConnection()

        ''' <summary>
        ''' fires the UIMessages received from the JobServer
        ''' </summary>
        ''' <param name="msg"></param>
        Event OUT_MessageReceived(ByVal msg As UIMessage_cls)
        ''' <summary>
        ''' fires the TransferInfo when a transfer starts
        ''' </summary>
        Event OUT_TransferStarted(ByVal TransferInfo As TransferInfo_cls)
        ''' <summary>
        ''' fires the TransferInfo when a transfer makes progress
        ''' </summary>
        Event OUT_TransferProgress(ByVal TransferInfo As TransferInfo_cls)
        ''' <summary>
        ''' fires the TransferInfo when a transfer finished
        ''' </summary>
        Event OUT_TransferFinished(ByVal TransferInfo As TransferInfo_cls)

        ''' <summary>
        ''' fires a request of the HostInfos
        ''' </summary>
        Sub IN_HostInfosRequest()
        ''' <summary>
        ''' fires the HostInfos of the host
        ''' </summary>
        Event OUT_HostInfos(ByVal HostInfo_obj As HostInfo_cls)

        ''' <summary>
        ''' fires a request of the HostDriveSettings
        ''' </summary>
        Sub IN_HostDriveSettingsRequest()
        ''' <summary>
        ''' fires the HostDriveSettings
        ''' </summary>
        Event OUT_HostDriveSettings(ByVal HostDriveSettings_obj As HostDriveSettings_cls)

        ''' <summary>
        ''' fires a request of the HostCPUUtilizationSettings
        ''' </summary>
        Sub IN_HostCPUUtilizationSettingsRequest()
        ''' <summary>
        ''' fires the HostCPUUtilizationSettings
        ''' </summary>
        Event OUT_HostCPUUtilizationSettings(ByVal HostCPUUtilizationSettings_obj As HostCPUUtilizationSettings_cls)

        ''' <summary>
        ''' fires a request of the HostMemoryUsageSettings
        ''' </summary>
        Sub IN_HostMemoryUsageSettingsRequest()
        ''' <summary>
        ''' fires the HostMemoryUsageSettings
        ''' </summary>
        Event OUT_HostMemoryUsageSettings(ByVal HostMemoryUsageSettings_obj As HostMemoryUsageSettings_cls)

        ''' <summary>
        ''' fires the request to execute a job
        ''' </summary>
        Event OUT_JobExecuteRequest(ByVal JobToExecute As JobToExecute_cls)

        ''' <summary>
        ''' fires the request change the JobClient Mode during the JobClient is in IDLE (e.g. close ClientMode, NotEditingMode or OrderBasedAgent)
        ''' </summary>
        Event OUT_ChangeJobClientMode(ByVal JobClientMode As HostInfo_cls.ClientMode)

        ''' <summary>
        ''' fires the connection to the server was closed
        ''' </summary>
        Event OUT_ConnectionClosed(ByVal ConnectionClosedInfo As ConnectionClosedInfo)

    End Interface

    Public Enum TransferDirection
        ServerToClient = 0
        ClientToServer = 1
    End Enum
#End Region

End Namespace
