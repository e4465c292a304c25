Option Explicit On
Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Diagnostics
Imports System.IO
Imports System.ServiceProcess
Imports System.Threading
Imports VALSALOR.PlmJobManager.JobClient.UI
Imports Microsoft.Win32

''' <summary>
''' A class implementing the JobClient as a windows service.
''' </summary>
Public Class JobClientService
   Inherits System.ServiceProcess.ServiceBase
   ''' <summary>
   ''' The default windows service name of the JobClient service.
   ''' </summary>
   Public Const DefaultServiceName As String = "addPLM_JobClient"

   Private ReadOnly applicationArguments As String()
   Private ReadOnly isEventLoggingInitialized As Boolean
   Private ServiceUI_obj As VALSALOR.PlmJobManager.JobClient.UI.ServiceUI_cls
   Private WorkerThread As Thread
   Private WorkerThreadIsRunning As Boolean
   Private WorkerThreadException As Exception
   Private SingleInstanceLock_obj As SingleInstanceLock
   Private Const EventLogBaseKeyPath As String = "SYSTEM\CurrentControlSet\Services\EventLog"
   Private Const FallbackEventSourceDefaultName As String = ".NET Runtime"

   Public Sub New(ByVal applicationArguments As String())
      Me.applicationArguments = applicationArguments
      MyBase.ServiceName = DefaultServiceName
      MyBase.CanPauseAndContinue = True
      MyBase.CanStop = True

      ' Do not write any service activity to the windows event log by default.
      MyBase.AutoLog = False
      ' The constructor runs with AutoLog off, so nothing is written to the event log before
      ' TryInitializeEventLogging has found a usable source.
      Me.isEventLoggingInitialized = TryInitializeEventLogging()
      ' Automatic start/stop entries are enabled only when an event source was set up; otherwise
      ' the service never logs.
      MyBase.AutoLog = Me.isEventLoggingInitialized
   End Sub
   ''' <summary>
   ''' Override the start function and start the jobclient as worker thread 
   ''' and wait for that thread to complete its initialization.<br/>
   ''' Calling this function starts a separate work thread: 
   '''  <code>StartJobClientInWorkerThread<see cref="StartJobClientInWorkerThread">
   ''' </see></code><br/>
   ''' Note: This is called only once, when the service starts (not when it resumes from being paused)
   ''' </summary>
   ''' <param name="serviceStartArguments">The arguments passed either in the controller dialog or the currently saved
   ''' service start arguments.</param>
   Protected Overrides Sub OnStart(ByVal serviceStartArguments As String())
      Dim applicationArguments_ary As String()

      'If the startup arguments were set, use them instead of the default ones.
      If serviceStartArguments IsNot Nothing AndAlso serviceStartArguments.Length > 0 Then
         ' Start arguments from the Service Control Manager replace the command-line arguments
         ' entirely; the two are never merged.
         applicationArguments_ary = serviceStartArguments
      Else
         ' Nothing becomes an empty array, so the worker always receives a non-null String().
         applicationArguments_ary = If(Me.applicationArguments, Array.Empty(Of String)())
      End If

      Try
         ' Only start the JobClient as service if no other instance is running using the same jobserver folder.
         If SingleInstanceLock.TryAcquire(applicationArguments_ary, SingleInstanceLock_obj) Then
            Dim ThreadStart As ParameterizedThreadStart = AddressOf StartJobClientInWorkerThread
            WorkerThread = New System.Threading.Thread(ThreadStart)
            WorkerThread.Name = "Start"
            ' The arguments are passed as Object; StartJobClientInWorkerThread casts them back to
            ' String().
            WorkerThread.Start(applicationArguments_ary)

            ' Wait for the worker thread to initialize. It usually takes about 1 second to do so.
            ' To avoid locking up the service start procedure, delay up to 10 seconds. 
            Dim EndWaitTime As DateTime = DateTime.Now.AddSeconds(10)
            ' Polls every 10 ms and leaves only on WorkerThreadIsRunning, a stored worker
            ' exception, or the 10 second timeout.
            Do
               System.Threading.Thread.Sleep(10)
               If DateTime.Now > EndWaitTime Then
                  Throw New Exception($"Timeout waiting for worker thread initialization. The final thread state was {WorkerThread.ThreadState}.")
               End If
               ' The worker clears WorkerThreadIsRunning before it stores the exception, so once
               ' the exception is seen the loop cannot also report success.
               If WorkerThreadException IsNot Nothing Then
                  EventLogSafeWriteEntry($"Worker Thread start fail exception:{vbCrLf}{WorkerThreadException}", EventLogEntryType.Error)
                  Throw New Exception($"The worker thread failed to start. The final thread state was {WorkerThread.ThreadState}. For details see previously logged exception.", WorkerThreadException)
               End If
            Loop Until WorkerThreadIsRunning
            EventLogSafeWriteEntry($"Worker thread started successfully. Current thread state is {WorkerThread.ThreadState}.", EventLogEntryType.Information)
         Else
            ' Any exception in this block, including the timeout, reaches the Catch, which
            ' releases a lock that was acquired.
            Throw New Exception("There is another JobClient instance running and only one instance at a time is allowed.")
         End If
      Catch ex As Exception
         ' Release the SingleInstanceLock so another process may try to start the process.
         SingleInstanceLock_obj?.Dispose()
         ' Throwing from OnStart makes the service fail to start instead of running without a
         ' worker.
         Throw New Exception($"Failed to start the JobClient Service: {ex.Message}", ex)
      End Try
   End Sub
   ''' <summary>
   ''' Override the custom command function and handle the request Commands 
   ''' </summary>
   ''' <param name="command"></param>
   Protected Overrides Sub OnCustomCommand(ByVal command As Integer)
      ' The Service Control Manager only forwards custom commands from 128 to 255, so 128 is the
      ' lowest usable value.
      Select Case command
         Case 128
            EventLogSafeWriteEntry($"Received custom command #{command}, requesting service finish-and-quit.", EventLogEntryType.Warning)
            ServiceUI_obj?.RequestFinishAndQuit()

         Case Else
            EventLogSafeWriteEntry($"Received unknown custom command #{command}, ignoring command.", EventLogEntryType.Warning)
            ' ignored
      End Select
   End Sub
   ''' <summary>
   ''' Override the stop function and stop the jobclient as worker thread 
   ''' and wait for that thread to release all the subsytem locks and object
   ''' </summary>
   Protected Overrides Sub OnStop()
      ' ServiceUI_obj is Nothing when the worker never initialized or has already left Run; then
      ' only the lock is released.
      If ServiceUI_obj IsNot Nothing Then
         EventLogSafeWriteEntry("Requesting the JobClient worker thread to stop.", EventLogEntryType.Information)
         ServiceUI_obj.RequestStop()

         ' Wait for the worker thread to quit. It usually takes about 1 second to shutdown.
         ' Therefore For the moment this is a 10 second delay. Change if needed.
         Dim EndWaitTime As DateTime = DateTime.Now.AddSeconds(10)
         Do
            System.Threading.Thread.Sleep(10)
            ' Ends the wait when either the worker cleared its flag or the thread itself has
            ' ended.
            If Not WorkerThreadIsRunning OrElse WorkerThread.ThreadState = Threading.ThreadState.Stopped OrElse WorkerThread.ThreadState = Threading.ThreadState.Aborted Then
               EventLogSafeWriteEntry($"The worker thread was {WorkerThread.ThreadState}, workerThreadIsRunning was {WorkerThreadIsRunning}. Ending service.", EventLogEntryType.Information)
               Exit Do
            End If
            If DateTime.Now > EndWaitTime Then
               Throw New Exception("Failed to stop JobClient service: Timeout waiting for worker thread to end.")
            End If
         Loop
      End If
      ' Release the SingleInstanceLock so another process may try to start the process.
      SingleInstanceLock_obj?.Dispose()
   End Sub
   ''' <summary>
   ''' Override the pause function and request the jobclient to pause.
   ''' </summary>
   Protected Overrides Sub OnPause()
      ' Pause and continue requests are no-ops while no worker is running.
      ServiceUI_obj?.RequestPause()
   End Sub
   ''' <summary>
   ''' Override the continue function and request the jobclient to continue.
   ''' </summary>
   Protected Overrides Sub OnContinue()
      ServiceUI_obj?.RequestContinue()
   End Sub

   ''' <summary>
   ''' Start a new JobClient application instance
   ''' that will run until the service ends
   ''' </summary>
   ''' <param name="args">Arguments to be passed as the JobClient application arguments</param>
   Private Sub StartJobClientInWorkerThread(args As Object)
      Try
         ' OnStart keeps waiting until this flag turns True after BuildAndRun returns.
         WorkerThreadIsRunning = False
         Dim ServiceStartParamProcess As ReadOnlyCollection(Of String) = Array.AsReadOnly(CType(args, String()))
         ' Assigned before BuildAndRun so that stop, pause and continue requests can reach the
         ' worker as soon as it is running.
         ServiceUI_obj = New VALSALOR.PlmJobManager.JobClient.UI.ServiceUI_cls(ServiceStartParamProcess)
         Using ApplicationBuilder As New VALSALOR.PlmJobManager.JobClient.ApplicationBuilder
            ApplicationBuilder.BuildAndRun(ServiceStartParamProcess, ServiceUI_obj)
            ' This is the signal OnStart polls for; it must stay after BuildAndRun so a failed
            ' build is reported as a failure.
            WorkerThreadIsRunning = True

            ' ServiceUI_obj.Run stops only when the service ends by the Service Control Manager.
            ServiceUI_obj.Run()
            ' Do not block the service control manager while we're cleaning up.
            Task.Run(Sub() Me.Stop())
         End Using
      Catch ex As Exception
         ' True when BuildAndRun had succeeded, so OnStart has returned and will not read the field.
         Dim startedBefore As Boolean = WorkerThreadIsRunning
         ' State is cleared before the exception is stored, so OnStart never sees the exception
         ' together with a running flag.
         ServiceUI_obj = Nothing
         WorkerThreadIsRunning = False
         ' Stored rather than rethrown, because an unhandled exception on a thread ends the
         ' process; OnStart reads this field while it waits for the start.
         WorkerThreadException = ex
         If startedBefore Then
            ' After the start nobody reads the field: log the failure and stop the service.
            EventLogSafeWriteEntry($"Worker thread failed:{vbCrLf}{ex}", EventLogEntryType.Error)
            Task.Run(Sub() Me.Stop())
         End If
         Return
      End Try
      ServiceUI_obj = Nothing
      WorkerThreadIsRunning = False
   End Sub
   ''' <summary>
   ''' Ignores all exceptions written to the windows event log entry.
   ''' </summary>
   ''' <param name="message">Event log message</param>
   ''' <param name="type">Message type (error, warning or information)</param>
   Private Sub EventLogSafeWriteEntry(message As String, type As EventLogEntryType)
      ' Without an initialized source every write is skipped.
      If Not Me.isEventLoggingInitialized Then Return
      Try
         EventLog.WriteEntry(message, type)
      Catch
         ' Ignore errors where we cannot write a windows event log entry.
      End Try
   End Sub
   ''' <summary>
   ''' Try to initialize a wind event log event source. 
   ''' </summary>
   ''' <returns>True if an appropriate event source was found and we could initialize an event log event source.
   ''' False if we are unable to use the windows event log for this application.</returns>
   Private Function TryInitializeEventLogging() As Boolean
      ' Registers the service's own source first; the fallback is used only when that fails.
      If TryEnsureSourceViaRegistry(DefaultServiceName) Then
         ' There is a bug in the .NET Framework when using EventLog.Source:
         ' Even when an exception is caught that Initialization.EventLog.SyncObject remains locked.
         ' It will block forever. We only call these functions once.
         Try
            ' Log is set before Source so the source is bound to the Application log.
            EventLog.Log = "Application"
            EventLog.Source = DefaultServiceName
            Return True
         Catch
         End Try
      End If

      ' Fall back to using some other existing event source. If we cannot find one, return False
      Dim FallbackEventSource As String = Nothing
      Try
         ' The key is opened read-only; only its existence is checked.
         Using regKey As RegistryKey = Registry.LocalMachine.OpenSubKey($"{EventLogBaseKeyPath}\Application\.NET Runtime", False)
            If regKey IsNot Nothing Then
               ' The .NET Runtime event source always exists (it's us).
               FallbackEventSource = FallbackEventSourceDefaultName
            End If
         End Using
      Catch
         FallbackEventSource = Nothing
      End Try

      If Not String.IsNullOrEmpty(FallbackEventSource) Then
         Try
            EventLog.Log = "Application"
            ' There is a bug in the .NET Framework when using EventLog.Source:
            ' Even when an exception is caught that Initialization.EventLog.SyncObject remains locked.
            ' It will block forever. We only call these functions once.
            EventLog.Source = FallbackEventSource
            Return True
         Catch
         End Try
      End If
      ' With False, AutoLog stays off and EventLogSafeWriteEntry writes nothing.
      Return False
   End Function
   ''' <summary>
   ''' Try to ensure the existence of the specified windows event log event source by constructing the
   ''' Windows Registry Key manually.
   ''' </summary>
   ''' <param name="source">The desired windows event log event source name</param>
   ''' <param name="logName">The windows event log to be used with the source. If omitted
   ''' the "Application" event log is assumed.</param>
   ''' <returns>True if the source was successfully created or if it already exists.
   ''' False if the source could not be created.</returns>
   ''' <remarks>This requires administrator privileges</remarks>
   Private Shared Function TryEnsureSourceViaRegistry(ByVal source As String, Optional logName As String = "Application") As Boolean
      Try
         ' Opening read-only first means an existing source needs no administrator rights.
         Using regKey As RegistryKey = Registry.LocalMachine.OpenSubKey($"{EventLogBaseKeyPath}\{logName}\{source}", False)
            If regKey IsNot Nothing Then
               ' The source already exists
               Return True
            End If
         End Using

         ' Create the desired source (Needs administrator privileges)
         Using regKey As RegistryKey = Registry.LocalMachine.CreateSubKey($"{EventLogBaseKeyPath}\{logName}\{source}")
            If regKey Is Nothing Then
               Return False
            Else
               ' The framework folder matches the process bitness; v4.0.30319 is the .NET
               ' Framework 4.x folder.
               Dim FrameworkTypeSubkeyName As String = If(Environment.Is64BitProcess, "Framework64\v4.0.30319", "Framework\v4.0.30319")
               Dim eventLogMessagesDllPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows),
                                                                    "Microsoft.NET", FrameworkTypeSubkeyName, "EventLogMessages.dll")
               ' Lets Event Viewer find the message text for entries written by this source.
               regKey.SetValue("EventMessageFile", eventLogMessagesDllPath)
               ' 7 = Error (1) + Warning (2) + Information (4), the three entry types written
               ' here.
               regKey.SetValue("TypesSupported", 7, RegistryValueKind.DWord)
            End If
         End Using
         Return True
      Catch
         ' Any failure, such as missing rights to create the key, returns False so the caller can
         ' try the fallback source.
         Return False
      End Try
   End Function

End Class
