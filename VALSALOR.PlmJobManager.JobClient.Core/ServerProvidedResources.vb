' Reports and installs versioned server-provided resources, each version living in its own folder
' keyed by a timestamp. Version information reads the current folder's timestamp and the
' timestamps of the other folders. Installation writes the received archive into the resources
' root, extracts it with the container's ICompression into the version folder, always removes the
' temporary archive, and then prunes old version folders. Settings paths and compression are
' resolved from the Unity container on every call, so no state is kept between calls except the
' shared logger.
Imports System.IO
Imports VALSALOR.PlmJobManager.JobClient.Contracts
Imports VALSALOR.PlmJobManager.JobClient.DomainModel
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication.Compression
Imports VALSALOR.Tools
Imports NLog
Imports RoboSharp

Public Class ServerProvidedResources
    Implements IServerProvidedResources

#Region " Init "

    Private Shared ReadOnly log As ILogger = LogManager.GetCurrentClassLogger
#End Region

#Region " GetResourcesVersionInformation "

    Public Function GetResourcesVersionInformation() As ServerProvidedResourcesVersionInformation Implements IServerProvidedResources.GetResourcesVersionInformation
        ' The Where/Select query below is deferred, so the folder listing runs when the returned
        ' sequence is enumerated, not here.
        Dim paths As Settings_cls.Paths_cls = GetPaths()

        '1]  Read current resources timestamp
        Dim currentResources As ServerProvidedResourcesDirectory = paths.Appl_ServerProvidedResources_GetCurrent
        Dim currentResourcesTimestamp As DateTime? = Nothing

        ' With no current resources the timestamp stays Nothing rather than a default date.
        If (currentResources IsNot Nothing) Then
            currentResourcesTimestamp = currentResources.VersionTimestamp
        End If

        '2]  Determine available versions
        Dim availableTimestamps As IEnumerable(Of Date) =
            paths.Appl_ServerProvidedResources_GetAll.
            Where(Function(x) x.VersionTimestamp <> currentResourcesTimestamp).
            Select(Function(x) x.VersionTimestamp)


        Return New ServerProvidedResourcesVersionInformation(currentResourcesTimestamp, availableTimestamps)
    End Function

#End Region

#Region " InstallNewResources "

    ''' <summary>
    ''' Every exception from the install is caught and only logged as a warning, so a caller cannot
    ''' tell success from failure by this call.
    ''' </summary>
    Public Sub InstallNewResources(ByVal resourcesArchiveData() As Byte,
                                   ByVal resourcesArchiveFileName As String,
                                   ByVal versionTimestamp As DateTime) Implements IServerProvidedResources.InstallNewResources
        Try
            ' Placeholders are zero-based: {1} is the byte length and {2} the timestamp, so the
            ' file name at {0} is not printed.
            log.Info(message:="Installing new server provided resources version {2} ({1} Bytes)...",
                argument1:=resourcesArchiveFileName,
                argument2:=resourcesArchiveData.Length,
                argument3:=versionTimestamp
            )
            InstallNewResourcesImpl(resourcesArchiveData, resourcesArchiveFileName, versionTimestamp)
            log.Info("Server provided resources version {0} installed successfully.", versionTimestamp)
        Catch ex As Exception
            ' Here {0} is the exception message and {1} the version timestamp.
            log.Warn(message:="Failed to install the server provided resources version {1}: {0}",
                     argument1:=ex.Message, argument2:=versionTimestamp)
        End Try
    End Sub

    Private Sub InstallNewResourcesImpl(ByVal resourcesArchiveData() As Byte,
                                        ByVal resourcesArchiveFileName As String,
                                        ByVal versionTimestamp As DateTime)

        '1]  Ensure a new target folder for the version
        Dim archiveType As String = System.IO.Path.GetExtension(resourcesArchiveFileName)

        Dim paths As Settings_cls.Paths_cls = GetPaths()
        ' The target folder is derived from the version timestamp, so reinstalling the same
        ' timestamp reuses the same folder.
        Dim newResourcesTargetFolder As ServerProvidedResourcesDirectory = paths.Appl_ServerProvidedResources_Get(versionTimestamp)

        ' An existing folder is removed first so extraction starts empty and no files of an
        ' earlier install of that timestamp survive; if removal fails the install aborts and the
        ' old content is left in place.
        If (newResourcesTargetFolder.Exists) Then
            If TryDeleteFolder("new resources", newResourcesTargetFolder.FullName) = False Then
                Throw New Exception(String.Format(
                    "The new resources version {0} cannot be installed into {1}. The directory exists and cannot be removed.", versionTimestamp, newResourcesTargetFolder.FullName))
            End If
        End If

        newResourcesTargetFolder.Create()

        '2] Install them
        Dim resourcesArchiveLocalPath As String = System.IO.Path.Combine(paths.Appl_ServerProvidedResources_ROOT_DP.FullName, resourcesArchiveFileName)

        If IsPathInsideFolder(resourcesArchiveLocalPath, paths.Appl_ServerProvidedResources_ROOT_DP.FullName) = False Then
            Throw New Exception(String.Format(
                "The resources archive file name {0} does not resolve to a location inside {1}.", resourcesArchiveFileName, paths.Appl_ServerProvidedResources_ROOT_DP.FullName))
        End If

        ' The Finally block removes the temporary archive whether extraction succeeds or fails.
        Try
            '2.1]  Save temporary
            TryDeleteFile(resourcesArchiveLocalPath)
            System.IO.File.WriteAllBytes(resourcesArchiveLocalPath, resourcesArchiveData)
            log.Debug("Extracting new resources: {0} -> {1}", resourcesArchiveLocalPath, newResourcesTargetFolder.FullName)
            ' Extraction is delegated to the ICompression implementation registered in the
            ' container.
            GetService(Of ICompression).Decompress(resourcesArchiveLocalPath, newResourcesTargetFolder.FullName)
            log.Debug("Successfully extracted server provided resources to {0}", newResourcesTargetFolder.FullName)
        Catch ex As Exception
            ' Only ex.Message is carried into the new exception, which reaches the catch in
            ' InstallNewResources.
            Throw New Exception(String.Format("Failed to extract new resources {0} -> {1}: {2}", resourcesArchiveLocalPath, newResourcesTargetFolder.FullName, ex.Message))
        Finally
            '2.4]  Delete temporary archive
            TryDeleteFile(resourcesArchiveLocalPath)
        End Try

        '3]  Delete older versions beyond the last 3 that are older than 30d
        Dim allFolders As IEnumerable(Of ServerProvidedResourcesDirectory) = paths.Appl_ServerProvidedResources_GetAll
        ' Newest first, the three newest folders are always kept regardless of age; of the rest,
        ' only those older than the installed version and older than 30 days before today are
        ' deleted. Example: installing today's version with folders from today, -10d, -40d, -50d
        ' and -60d keeps the first three and deletes -50d and -60d. A folder newer than the
        ' installed version is never pruned.
        Dim outdatedFolders = allFolders.OrderByDescending(Function(x) x.VersionTimestamp).
            Skip(3).
            Where(Function(x) x.VersionTimestamp < versionTimestamp AndAlso x.VersionTimestamp < Date.Today.AddDays(-30))

        ' A folder that cannot be deleted is only logged, and the install still counts as
        ' successful.
        For Each folder As ServerProvidedResourcesDirectory In outdatedFolders
            If TryDeleteFolder("outdated resource folder", folder.FullName) = False Then
                log.Warn("Failed to delete outdated resource version {0}: {1}", folder.VersionTimestamp, folder.FullName)
            End If
        Next

    End Sub

#End Region


#Region " Tools "

    ''' <summary>
    ''' Returns True when the folder is absent or deleted recursively, False with a warning on any
    ''' exception. The optional extra file is deleted first and its result is ignored.
    ''' </summary>
    Private Function TryDeleteFolder(ByVal folderInfoName As String,
                                     ByVal folderPath As String,
                                     Optional ByVal additionalFileToDeletePath As String = Nothing) As Boolean
        If (String.IsNullOrEmpty(additionalFileToDeletePath) = False) Then
            TryDeleteFile(additionalFileToDeletePath)
        End If

        Try
            If (System.IO.Directory.Exists(folderPath) = False) Then
                Return True
            End If
            log.Debug("Deleting existing {0} folder: {1}", folderInfoName, folderPath)
            System.IO.Directory.Delete(folderPath, True)
            Return True
        Catch ex As Exception
            log.Warn("Failed to delete existing {0} folder {1}: {2}", folderInfoName, folderPath, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A missing file counts as success; File.Exists returns False for null or invalid paths, so
    ''' those also return True without deleting anything.
    ''' </summary>
    Private Function TryDeleteFile(ByVal fileToDeletePath As String) As Boolean
        Try
            If (System.IO.File.Exists(fileToDeletePath)) Then
                log.Debug("Deleting existing file: {0}", fileToDeletePath)
                System.IO.File.Delete(fileToDeletePath)
            End If
            Return True
        Catch ex As Exception
            log.Warn("Failed to delete existing file {0}: {1}", fileToDeletePath, ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Both paths go through GetFullPath so relative parts and ".." are resolved before comparing.
    ''' GetFullPath throws on an invalid path, and that exception propagates to the caller.
    ''' </summary>
    Private Function IsPathInsideFolder(ByVal candidatePath As String, ByVal baseFolderPath As String) As Boolean
        Dim fullBasePath As String = System.IO.Path.GetFullPath(baseFolderPath)
        ' The trailing separator stops a sibling that shares the prefix from matching: base C:\Res
        ' becomes C:\Res\, so C:\Res2\a.zip is rejected.
        If fullBasePath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) = False Then
            fullBasePath &= System.IO.Path.DirectorySeparatorChar
        End If
        Dim fullCandidatePath As String = System.IO.Path.GetFullPath(candidatePath)
        ' The comparison ignores case, so C:\RES\x.zip counts as inside C:\Res.
        Return fullCandidatePath.StartsWith(fullBasePath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Reads the paths from the settings manager resolved through the container on each call.
    ''' </summary>
    Private Function GetPaths() As Settings_cls.Paths_cls
        Return GetService(Of ISettingsManager_cls).GetSettings.Paths
    End Function

    Private Function GetService(Of TInterface)() As TInterface
        ' Resolves the requested interface from the shared Unity container.
        Return VALSALOR.Tools.JF_Unity.GetUnityContainer.Resolve(Of TInterface)(New Unity.Resolution.ParameterOverride("", ""))
    End Function

#Region " Can be removed once ServerProvidedResources.Version.TXT can be ignored "
    ''' <summary>
    ''' Marked obsolete with the error flag, so any reference to it fails to compile. Returns an
    ''' empty string when the file is missing or cannot be read.
    ''' </summary>
    <Obsolete("No longer required", True)>
    Public Function TryReadTextFileIfExists(filePath As String) As String
        Dim versionContent As String = ""
        Try
            If (System.IO.File.Exists(filePath) = False) Then
                Return ""
            End If
            versionContent = System.IO.File.ReadAllText(filePath)
        Catch ex As Exception
            versionContent = ""
        End Try
        Return versionContent
    End Function

    ''' <summary>
    ''' Also obsolete as an error. Mirrors the source folder into the target with robocopy through
    ''' RoboSharp, returning the command's success status, or False when the source is missing or an
    ''' exception occurs.
    ''' </summary>
    <Obsolete("No longer required", True)>
    Private Function TryMirrorFolder(ByVal actionInfo As String,
                                     ByVal sourceFolderPath As String,
                                     ByVal targetFolderPath As String) As Boolean

        Try
            log.Debug("Action {0} - trying to mirror folder {1} to {2}...", actionInfo, sourceFolderPath, targetFolderPath)
            If (System.IO.Directory.Exists(sourceFolderPath) = False) Then
                log.Warn("Action {0} - cannot copy folder {1} to {2}: Source folder does not exist.", actionInfo, sourceFolderPath, targetFolderPath)
                Return False
            End If

            ' Creates the destination first when it does not exist yet.
            If (System.IO.Directory.Exists(targetFolderPath) = False) Then System.IO.Directory.CreateDirectory(targetFolderPath)

            '1]  Copy
            Using command As New RoboCommand()

                ' The per-file handler is attached only when trace logging is on, so normal runs
                ' skip a log call per copied file.
                If (log.IsTraceEnabled) Then
                    AddHandler command.OnFileProcessed,
                        Sub(sender, args)
                            log.Trace(" - processed: {0}", args.ProcessedFile)
                        End Sub
                End If

                AddHandler command.OnCommandError,
                    Sub(sender, args)
                        log.Warn(args.Exception, "Action {0} - CommandError: {1}", actionInfo, args.Error)
                    End Sub
                AddHandler command.OnError,
                    Sub(sender, args)
                        log.Warn(String.Format("Action {0} - CopyError Code {1} ({2}) on ""{3}"": {4}", actionInfo, args.ErrorCode, args.Error, args.ErrorPath, args.ErrorDescription), actionInfo, args.ErrorCode, args.Error)
                    End Sub

                command.CopyOptions.Source = sourceFolderPath
                command.CopyOptions.Destination = targetFolderPath

                ' Copies subdirectories including empty ones, with data, attributes and timestamps
                ' (robocopy /COPY:DAT).
                command.CopyOptions.CopySubdirectoriesIncludingEmpty = True
                command.CopyOptions.CopyFlags = "DAT"
                ' Purge deletes destination files and folders that are not in the source, which
                ' makes the copy a mirror.
                command.CopyOptions.Purge = True

                ' Retries a failed copy 6 times, waiting 10 seconds between tries.
                command.RetryOptions.RetryCount = 6
                command.RetryOptions.RetryWaitTime = 10

                log.Debug("Action {0} - executing: robocopy.exe {1}", actionInfo, command.ToString)

                command.Start("", "", "")

                Dim results As RoboSharp.Results.RoboCopyResults = command.GetResults
                ' The log level escalates from Info to Warn on warnings and to Error on errors;
                ' errors win when both are present.
                Dim estLogLevel As LogLevel = LogLevel.Info
                If (results.Status.HasWarnings) Then estLogLevel = LogLevel.Warn
                If (results.Status.HasErrors) Then estLogLevel = LogLevel.Error

                log.Log(estLogLevel, "Action {0} - copy folder ""{1}"" to ""{2}"" Result: {3} (Code {4})",
                        actionInfo, sourceFolderPath, targetFolderPath, results.Status.ExitCode, results.Status.ExitCodeValue
                )

                Return results.Status.Successful
            End Using
        Catch ex As Exception
            log.Warn("Action {0} - failed to copy folder {1} to {2}: {3}", actionInfo, sourceFolderPath, targetFolderPath, ex.Message)
            Return False
        End Try

    End Function
#End Region

#End Region

End Class
