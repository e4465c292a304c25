' Provides the console front end of the job client. Run polls the keyboard on the calling thread
' and maps each key to a client-mode change, a window-mode request or an outbound event. The
' overridden IN_ handlers write incoming notifications to the same console. Nearly every write
' starts with a new line and ends without one, so the cursor stays at the end of the last message
' and transfer progress dots continue the open line. A debugger form runs on its own STA thread;
' it shares the Debugger field with the Run thread, which closes it after the loop ends. The host
' status reports get their settings and HostInfo_cls from the base Try methods and color each
' result by its status.
Option Strict On
Option Explicit On
Imports VALSALOR.PlmJobManager.JobClient.Contracts
Imports VALSALOR.PlmJobManager.JobClient.Communication
Imports VALSALOR.PlmJobManager.JobClient.DomainModel
Imports VALSALOR.PlmJobManager.JobClient.Views.Interfaces
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication

''' <summary>
''' Run, ApplicationType, the IN_ handlers, ChangeJobClientModeTo and
''' SetWindowTitleAndBackgroundColor override UserInterfaceBase_cls members; the private helpers
''' below handle console output and host status.
''' </summary>
Public Class ConsoleUI_cls
    Inherits UserInterfaceBase_cls


    ''' <summary>
    ''' Set by the debugger thread while its form is open and cleared when the form closes.
    ''' CloseDebugger reads and clears it from the Run thread, so two threads share this field.
    ''' </summary>
    Private Debugger As IDebugger
    ''' <summary>
    ''' Kept after Start so a later Ctrl-D can check IsAlive, and so CloseDebugger can wait for and
    ''' end the thread.
    ''' </summary>
    Private DebuggerThread As Threading.Thread


    ''' <summary>
    ''' Only hands the command line arguments to the base class; nothing console-specific is set up
    ''' until Run.
    ''' </summary>
    Sub New(ByVal CommandLineArgs_p As System.Collections.ObjectModel.ReadOnlyCollection(Of String))
        MyBase.New(CommandLineArgs_p)

    End Sub

    ''' <summary>
    ''' Blocks the calling thread until CloseUiRequested is true, which is checked once after every
    ''' pass. Key handlers run on this thread, so a handler that waits, such as the Explorer job
    ''' prompt, stops key polling until it returns.
    ''' </summary>
    Public Overrides Sub Run()
        Log.Debug("Starting Console UI")
        RaiseEvent_OUT_QueryJobClientMode()
        Do
            Try
                ' KeyAvailable is checked first so the loop never blocks waiting for a key and can
                ' still see CloseUiRequested between keys. ReadKey(True) keeps the pressed key
                ' from being echoed.
                If Console.KeyAvailable Then
                    Dim KI As ConsoleKeyInfo
                    Dim ConKey As ConsoleKey
                    KI = Console.ReadKey(True)
                    ConKey = KI.Key
                    ' Every Ctrl check below compares Modifiers for equality with Control alone,
                    ' so Ctrl+Shift+Q or Ctrl+Alt+F takes the Else branch like a plain key.
                    Select Case ConKey

                        'Change the default mode any time
                        Case ConsoleKey.N
                            PrintLocalMessageWithTimeStamp("Set Window Mode to Normal")
                            Log.Debug("Read Key N, Set Window Mode to Normal")
                            RaiseEvent_OUT_RequestDefaultWindowModeChange(JobToExecute_cls.WindowMode.Normal)

                        Case ConsoleKey.M
                            PrintLocalMessageWithTimeStamp("Set Window Mode to Minimized")
                            Log.Debug("Read Key M, Set Window Mode to Minimized")
                            RaiseEvent_OUT_RequestDefaultWindowModeChange(JobToExecute_cls.WindowMode.Minimized)

                        Case ConsoleKey.H
                            PrintLocalMessageWithTimeStamp("Set Window Mode to Hidden")
                            Log.Debug("Read Key H, Set Window Mode to Hidden")
                            RaiseEvent_OUT_RequestDefaultWindowModeChange(JobToExecute_cls.WindowMode.Hidden)

                        'Quit operation immediately (curnent Jobs keep on running, but will not be returned to JobServer)
                        Case ConsoleKey.Q
                            If KI.Modifiers = ConsoleModifiers.Control Then
                                PrintLocalMessageWithTimeStamp("Initiating JobClient shutdown")
                                Log.Debug("Read Key Q, Application QUIT")
                                RaiseEvent_OUT_ApplicationEndRequest()
                            Else
                                PrintLocalMessage("If you want to quit JobClient, please press Ctrl-Q !")
                            End If

                        'Finished job sending, then Quit operation
                        Case ConsoleKey.F
                            If KI.Modifiers = ConsoleModifiers.Control Then
                                Dim newMode As HostInfo_cls.ClientMode = HostInfo_cls.ClientMode.SetToFinish
                                Log.Debug("Read {0}, Changing JobClientMode to {1}",
                                               ConKey.ToString, newMode.ToString)
                                ChangeJobClientModeTo(newMode)
                            Else
                                PrintLocalMessage("If you want to switch JobClient into Finish-and-Quit mode, please press Ctrl-F !")
                            End If

                        ' Ctrl-B selects the reboot-after-finish mode, while a plain B only aborts
                        ' the current JobServer connection and leaves the mode unchanged.
                        Case ConsoleKey.B
                            If KI.Modifiers = ConsoleModifiers.Control Then
                                Dim newMode As HostInfo_cls.ClientMode = HostInfo_cls.ClientMode.SetToReboot
                                Log.Debug("Read {0}, Changing JobClientMode to {1}",
                                                ConKey.ToString, newMode.ToString)
                                ChangeJobClientModeTo(newMode)
                            Else
                                PrintLocalMessageWithTimeStamp("Break current JobServer connection")
                                RaiseEvent_OUT_AbortJobServerConnection()
                            End If

                        'show HelpText on the screen
                        Case ConsoleKey.F1
                            Log.Debug("Read Key F1, Printing Help Informations")
                            PrintHelpInformations()

                        'Print informations of current running Jobs
                        Case ConsoleKey.I
                            'changed from Handle to Info => avoid confusion with Hibernate
                            If Not VALSALOR.Tools.JF_Tools.IsRunningInMono Then
                                ' The four host reports print before the job list. Under Mono they
                                ' are skipped and only the job list appears.
                                RequestLocalDrivesWithAvailableFreeSpace()
                                RequestCPUUtilization()
                                RequestMemoryUsage()
                                RequestUpTimeAndRebootInformations()
                            End If
                            Log.Debug("Read Key I, Printing Job Informations")
                            PrintJobInformations()

                        'Automatic: call new Jobs and execute it on requesting JobServer
                        Case ConsoleKey.A
                            Dim newMode As HostInfo_cls.ClientMode = HostInfo_cls.ClientMode.Automatic
                            Log.Debug("Read {0}, Changing JobClientMode to {1}",
                                                 ConKey.ToString, newMode.ToString)
                            ChangeJobClientModeTo(newMode)
                            RaiseEvent_OUT_ReconnectNowToJobServer()

                        ' Combines with D: from Debug, T gives TestAndDebug; from any other mode,
                        ' including TestAndDebug itself, T gives Test.
                        Case ConsoleKey.T
                            Dim newMode As HostInfo_cls.ClientMode
                            If CurrentJobClientMode = HostInfo_cls.ClientMode.Debug Then
                                newMode = HostInfo_cls.ClientMode.TestAndDebug
                            Else
                                newMode = HostInfo_cls.ClientMode.Test
                            End If

                            Log.Debug("Read {0}, Changing JobClientMode to {1}",
                                                 ConKey.ToString, newMode.ToString)
                            ChangeJobClientModeTo(newMode)

                        'Define behavior of this JobClient
                        Case ConsoleKey.P, ConsoleKey.Pause, ConsoleKey.S
                            ' S and the Pause key act the same as P. A plain press selects Stand,
                            ' and only Ctrl with any of the three selects SetToPause.
                            Dim newMode As HostInfo_cls.ClientMode
                            If KI.Modifiers = ConsoleModifiers.Control Then
                                newMode = HostInfo_cls.ClientMode.SetToPause
                            Else
                                newMode = HostInfo_cls.ClientMode.Stand
                            End If
                            Log.Debug("Read {0}, Changing JobClientMode to {1}",
                                               ConKey.ToString, newMode.ToString)
                            ChangeJobClientModeTo(newMode)

                        'Initiate an Reconnect request to JobServer
                        Case ConsoleKey.R
                            PrintLocalMessageWithTimeStamp("Initiating immediately reconnect to JobServer if possible")
                            RaiseEvent_OUT_ReconnectNowToJobServer()

                        'Open the folder of the current Job in Explorer
                        Case ConsoleKey.E
                            PrintLocalMessageWithTimeStamp("Requesting Windows-Explorer with DataFolder of this JobClient")
                            RequestOpenExplorerWithDataFolder()

                        'Cancel Reboot: may happen, if still a reboot is planed in old JobClients
                        Case ConsoleKey.C
                            PrintLocalMessageWithTimeStamp("Scheduled SystemReboot will be cancelled")
                            RaiseEvent_OUT_CancelSystemRebootRequest()

                        'start the Debugger Form
                        Case ConsoleKey.D
                            ' A plain D mirrors T: from Test it gives TestAndDebug, otherwise
                            ' Debug. Pressing T then D therefore ends in TestAndDebug.
                            If KI.Modifiers = ConsoleModifiers.Control Then
                                PrintLocalMessageWithTimeStamp("Debugger window will be opened")
                                RunDebugger()
                            Else
                                Dim newMode As HostInfo_cls.ClientMode
                                If CurrentJobClientMode = HostInfo_cls.ClientMode.Test Then
                                    newMode = HostInfo_cls.ClientMode.TestAndDebug
                                Else
                                    newMode = HostInfo_cls.ClientMode.Debug
                                End If

                                Log.Debug("Read {0}, Changing JobClientMode to {1}",
                                               ConKey.ToString, newMode.ToString)
                                ChangeJobClientModeTo(newMode)
                            End If

                        'Print informations of local drives
                        Case ConsoleKey.L
                            If Not VALSALOR.Tools.JF_Tools.IsRunningInMono Then
                                PrintLocalMessageWithTimeStamp("Requesting all local drives with available free space of this JobClient")
                                RequestLocalDrivesWithAvailableFreeSpace()
                                ' Writes an empty line so the drive list ends with a fresh line
                                ' before the next output.
                                PrintLocalMessageWithoutPrefix("")
                            Else
                                PrintLocalMessageWithTimeStamp("Requesting all local drives not available on Unix Systems")
                            End If

                        'Print CPU Utilization and Memory Usage (RAM) 
                        Case ConsoleKey.U
                            If Not VALSALOR.Tools.JF_Tools.IsRunningInMono Then
                                PrintLocalMessageWithTimeStamp("Requesting CPU utilization and Memory usage (RAM) of the system")
                                RequestCPUUtilization()
                                RequestMemoryUsage()
                                PrintLocalMessageWithoutPrefix("")
                            Else
                                PrintLocalMessageWithTimeStamp("Requesting CPU utilization and Memory usage (RAM) not available on Unix Systems")
                            End If


                        ' Passes Automatic together with setToPreviousMode True to
                        ' ChangeJobClientModeTo. The line this class prints still names Automatic,
                        ' whatever mode the base method selects.
                        Case ConsoleKey.Spacebar
                            Log.Debug("Read {0}, Changing JobClientMode to previous JobClientMode",
                              ConKey.ToString)
                            ChangeJobClientModeTo(HostInfo_cls.ClientMode.Automatic, True)

                        Case Else
                            'nothing to do
                    End Select
                End If
                ' The 10 ms pause after each pass, with or without a key, keeps the loop from
                ' spinning a CPU core while idle.
                Threading.Thread.Sleep(10)
            Catch ex As System.Exception
                ' An exception from any key handler goes to RunLoopExceptionHandler, and the loop
                ' then goes on polling unless CloseUiRequested has become true.
                RunLoopExceptionHandler(ex)
            End Try
        Loop Until CloseUiRequested
        ' Runs only after the loop has ended, so a debugger form opened during the session is
        ' closed on shutdown.
        CloseDebugger()
    End Sub

    ''' <summary>
    ''' Each call starts a new thread, unless the thread of an open debugger window still runs. A
    ''' form shown on it needs a single-threaded apartment, and the apartment state must be set
    ''' before Start, because SetApartmentState throws once the thread is running.
    ''' </summary>
    Private Sub RunDebugger()
        If DebuggerThread IsNot Nothing AndAlso DebuggerThread.IsAlive Then Return
        DebuggerThread = New Threading.Thread(AddressOf RunDebuggerThreaded)
        Log.Debug("Starting Debugger in separate Thread")
        DebuggerThread.SetApartmentState(Threading.ApartmentState.STA)
        DebuggerThread.Name = "Debugger"
        DebuggerThread.Start()
    End Sub

    Private Sub CloseDebugger()
        ' Does nothing when the debugger thread has already cleared Debugger after its form
        ' closed.
        If Debugger IsNot Nothing Then
            Log.Debug("Closing Debugger")
            ' Closed first, so that its log rule is gone before the thread ends.
            Debugger.Close()
            Debugger = Nothing
            ' Waits at most 5 ms for the form's Run to return on the debugger thread, then aborts
            ' that thread.
            DebuggerThread.Join(5)
            DebuggerThread.Abort()
        End If
    End Sub

    Private Sub RunDebuggerThreaded()
        ' Only one debugger form is allowed at a time. If Debugger is already set, the new thread
        ' ends at once without showing anything. It is cleared when the form's Run returns.
        If Debugger Is Nothing Then
            Log.Debug("Starting Debugger Form")
            ' Resolved on this STA thread, so the form is created on the same thread whose Run
            ' loop then serves it.
            Debugger = VALSALOR.Tools.JF_Unity.GetUnityContainer().Resolve(Of IDebugger)(New Unity.Resolution.ParameterOverride("", ""))
            Debugger.Show()
            Debugger.Run()
            ' After this, a new Ctrl-D can open another form, because both this check and the one
            ' in RunDebugger pass again.
            Debugger = Nothing
            PrintLocalMessageWithTimeStamp("Debugger was closed")
        End If
    End Sub

    ''' <summary>
    ''' Fixed value that tells the base class and its callers this UI is the console variant.
    ''' </summary>
    Public Overrides ReadOnly Property ApplicationType As ApplicationType
        Get
            Return VALSALOR.PlmJobManager.JobClient.DomainModel.ApplicationType.Console
        End Get
    End Property

#Region "UserInterfaceBase_cls implements"

    Public Overrides Sub IN_Message(message As UIMessage_cls)
        ' Starts a new line first because earlier output, such as a message or a progress-dot
        ' line, is left without a trailing newline.
        Console.WriteLine("")
        ' Levels are compared by their NLog names as strings. Warn shows in cyan, Error and Fatal
        ' in red, and any other level in the current color, which the colored ones give back.
        Dim modeColor As ConsoleColor = Console.ForegroundColor
        If message.level = NLog.LogLevel.Warn.ToString Then
            Console.ForegroundColor = ConsoleColor.Cyan
            Console.Write(message.message)
            Console.ForegroundColor = modeColor
        ElseIf message.level = NLog.LogLevel.Error.ToString Or message.level = NLog.LogLevel.Fatal.ToString Then
            Console.ForegroundColor = ConsoleColor.Red
            Console.Write(message.message)
            Console.ForegroundColor = modeColor
        Else
            Console.Write(message.message)
        End If
    End Sub

    ''' <summary>
    ''' Both branches start a new line and leave it open, so the dots from IN_TransferProgress
    ''' follow the job name or the byte count on the same line.
    ''' </summary>
    Public Overrides Sub IN_TransferStarted(TransferInfo As TransferInfo_cls)
        If TransferInfo.Direction = Communication.TransferDirection.ClientToServer Then
            Console.WriteLine("")
            Console.Write("sending completed Job...: {0} ", TransferInfo.TransportPaket.ExecutedJobInfo.Name)
        Else
            Console.WriteLine("")
            Console.Write("receiving File with.....: {0} [bytes] ", TransferInfo.Progress.BytesTotal)
        End If
    End Sub

    Public Overrides Sub IN_TransferProgress(TransferInfo As TransferInfo_cls)
        ' Writes one dot per progress report, with no count or percentage, and without ending the
        ' line.
        Console.Write("."c)
    End Sub

    Public Overrides Sub IN_TransferFinished(TransferInfo As TransferInfo_cls)
        ' Ends the dotted line first; packet types other than GetJob and SendJobEnd print nothing
        ' more.
        Console.WriteLine()
        Select Case TransferInfo.TransportPaket.PaketType
            Case PaketTyp.GetJob
                Console.WriteLine("")
                Console.Write("End receiving NEW Job...: {0}:{1}",
                        TransferInfo.TransportPaket.JobToExecute.JobPaketName,
                        TransferInfo.TransportPaket.JobToExecute.ExecuteFileName)
            Case PaketTyp.SendJobEnd
                Console.WriteLine("")
                Console.Write("End sending JobLog.zip..: {0}",
                        TransferInfo.TransportPaket.ExecutedJobInfo.Name)
        End Select
    End Sub

    ''' <summary>
    ''' This maps a direction to a lowercase word. Any value other than ServerToClient or ClientToServer gives
    ''' "unknown".
    ''' </summary>
    Private Overloads Function GetDirectionMeaning(direction As TransferDirection) As String
        Dim sDirectionMeaning As String
        Select Case direction
            Case TransferDirection.ServerToClient
                sDirectionMeaning = "receiving"
            Case TransferDirection.ClientToServer
                sDirectionMeaning = "sending"
            Case Else
                sDirectionMeaning = "unknown"
        End Select
        Return sDirectionMeaning
    End Function

    Public Overrides Sub IN_ExecutingJobInformationReport(ExecutingJobInformation As Core.JobExecuting.ExecutingJobInformation_cls)

        Select Case ExecutingJobInformation.JobInformationTyp
            ' ExecutingFinished and StandardOutputData print the same captured message. All other types print
            ' nothing.
            Case Core.JobExecuting.JobInformationType.ExecutingFinished
                Console.WriteLine("")
                Console.Write(ExecutingJobInformation.StandardOutputErrorMessage)
            Case Core.JobExecuting.JobInformationType.StandardOutputData
                Console.WriteLine("")
                Console.Write(ExecutingJobInformation.StandardOutputErrorMessage)
            Case Else
                'nothing to do
        End Select
    End Sub

    Public Overrides Sub IN_DefaultWindowModeChanged(NewWindowMode As JobToExecute_cls.WindowMode)
        Console.WriteLine()
        Console.WriteLine("Window Mode set to : {0}", NewWindowMode.ToString)
    End Sub

    Public Overrides Sub ChangeJobClientModeTo(ByVal JobClientMode As HostInfo_cls.ClientMode, Optional setToPreviousMode_p As Boolean = False)
        ' The base method runs first, so the mode has been handed on before the confirmation line
        ' with its time stamp appears.
        MyBase.ChangeJobClientModeTo(JobClientMode, setToPreviousMode_p)
        Dim sDisplayText As String = String.Format("JobClient Mode changed to {0}", JobClientMode)
        PrintLocalMessageWithTimeStamp(sDisplayText)
    End Sub

    ''' <summary>
    ''' The title for an example client reads JC:[alias]  JS:[server:instance]  Mode:[Automatic]
    ''' WiMode:[Normal]  F1=Help. Only the foreground color is changed below.
    ''' </summary>
    Public Overrides Sub SetWindowTitleAndBackgroundColor()
        Dim sWindowTitle As New System.Text.StringBuilder

        sWindowTitle.Append($"JC:[{Settings_obj.JobMgr_JCAliasName}]")
        sWindowTitle.Append("  ").Append($"JS:[{Settings_obj.Server.ComputerName}:{Settings_obj.Server.WorkInstanceNameTitle}]")
        sWindowTitle.Append("  ").Append($"Mode:[{CurrentJobClientMode.ToString}]")
        sWindowTitle.Append("  ").Append($"WiMode:[{CurrentJobClientWindowMode.ToString}]")
        sWindowTitle.Append("  ").Append("F1=Help")
        System.Console.Title = sWindowTitle.ToString

        ' The chosen foreground becomes the color that PrintLocalMessageWithColor and IN_Message
        ' restore after their own colored text. SetToPause, and any mode not listed, leave the
        ' previous color in place.
        Select Case CurrentJobClientMode
            Case HostInfo_cls.ClientMode.Automatic
                Console.ForegroundColor = ConsoleColor.Green
            Case HostInfo_cls.ClientMode.Stand
                Console.ForegroundColor = ConsoleColor.Gray
            Case HostInfo_cls.ClientMode.Test
                Console.ForegroundColor = ConsoleColor.Cyan
            Case HostInfo_cls.ClientMode.Debug
                Console.ForegroundColor = ConsoleColor.Yellow
            Case HostInfo_cls.ClientMode.TestAndDebug
                Console.ForegroundColor = ConsoleColor.DarkYellow
            Case HostInfo_cls.ClientMode.SetToFinish
                Console.ForegroundColor = ConsoleColor.DarkRed
            Case HostInfo_cls.ClientMode.SetToReboot
                Console.ForegroundColor = ConsoleColor.Red
            Case HostInfo_cls.ClientMode.SetToPause
                'keep current color
            Case Else
                'nothing to do
        End Select
    End Sub

#End Region

#Region "private helper functions"


    ''' <summary>
    ''' Lists the executing jobs from TryGetCurrentExecutingJobs, or a single placeholder line when
    ''' the array is Nothing or empty.
    ''' </summary>
    Private Sub PrintJobInformations()
        Dim res = TryGetCurrentExecutingJobs()
        Dim jobArray As ExecutingJobInfo_cls() = res.Item2


        PrintLocalMessageWithoutPrefix("")
        Dim jobFormat As String = ""
        Dim jobCounter As String = ""
        Dim jobLongestRun As ExecutingJobInfo_cls = Nothing
        PrintLocalMessageWithoutPrefix("List of current running Jobs:")
        If jobArray IsNot Nothing AndAlso jobArray.Length > 0 Then
            ' Pads job numbers to the digit count of the job total; for example, 12 jobs give
            ' format "00", so job 3 prints as J:03/of:12. A job number longer than the pad still
            ' prints in full.
            jobFormat = StrDup(jobArray.Length.ToString.Length, "0"c)
            jobLongestRun = jobArray(0)
            jobCounter = jobArray.Length.ToString(jobFormat)
            For Each singleJobInfo In jobArray
                If jobLongestRun.RunTime < singleJobInfo.RunTime Then
                    jobLongestRun = singleJobInfo
                End If
                With singleJobInfo
                    ' The start time is not stored; it is derived as the current time minus
                    ' RunTime. For example, a RunTime of 90 minutes at 14:00 shows 12:30 on the
                    ' current date.
                    PrintLocalMessageWithoutPrefix($" - J:{.JobNumber.ToString(jobFormat)}/of:{jobCounter} {.Name} Started:{Date.Now.Subtract(.RunTime)} Dura.:{VALSALOR.Tools.JF_Time_cls.DurationOfTimeSpann_toStr(TimeSpan.FromMinutes(.RunTime.TotalMinutes), 3, "0.00", "(", ")")}")
                End With
            Next
        Else
            PrintLocalMessageWithoutPrefix(" - no current running Job")
        End If
        PrintLocalMessageWithoutPrefix("")
    End Sub

    ''' <summary>
    ''' Only JobClientVersion and the alias name are inserted; all other lines are fixed text.
    ''' </summary>
    Private Sub PrintHelpInformations()
        PrintLocalMessageWithoutPrefix("")
        PrintLocalMessageWithoutPrefix($"JobClient {JobClientVersion} running on {Settings_obj.JobMgr_JCAliasName}")
        PrintLocalMessageWithoutPrefix("")
        PrintLocalMessageWithoutPrefix("Help available Keys:")
        PrintLocalMessageWithoutPrefix("  Ctrl-Q = Quit         - JobClient will exit immediately, but current Jobs keep running")
        PrintLocalMessageWithoutPrefix("      F1 = Help         - Print this help text")
        PrintLocalMessageWithoutPrefix("       I = Info         - Print the Informaion for actual Jobs")
        PrintLocalMessageWithoutPrefix("       A = Automatic    - Switch JobClient to automatic mode (will get new Jobs from Server)")
        PrintLocalMessageWithoutPrefix("       T = Test         - Switch JobClient to test mode (like Automatic, but tells JobServer about test mode)")
        PrintLocalMessageWithoutPrefix("       D = Debug        - Switch JobClient to debug mode (like Automatic, but tells JobServer about debug mode)")
        PrintLocalMessageWithoutPrefix("      TD = TestAndDebug - Switch JobClient to test-and-debug mode")
        PrintLocalMessageWithoutPrefix("       P = Pause        - Switch JobClient to pause mode (does not connect to the JobServer any more)")
        PrintLocalMessageWithoutPrefix("Spacebar = Prev Mode    - Switch JobClient to previous job client mode, when current mode is 'pause'")
        PrintLocalMessageWithoutPrefix("       R = Reconnect    - request an immediate connection to the JobServer")
        PrintLocalMessageWithoutPrefix("       B = Break        - Break current JobServer connection")
        PrintLocalMessageWithoutPrefix("  Ctrl-F = Finish       - exit JobClient after last Job sent back to Jobserver (can be switched to other modes any time)")
        PrintLocalMessageWithoutPrefix("  Ctrl-P = FinishPause  - Switch JobClient to pause mode after last Job sent back to Jobserver")
        PrintLocalMessageWithoutPrefix("  Ctrl-B = FinishBoot   - Reboot Computer when last Job is sent back to Jobserver (can be cancelled by Key C)")
        PrintLocalMessageWithoutPrefix("       E = Explorer     - open folder in explorer of the last job")
        PrintLocalMessageWithoutPrefix("       C = CancelBoot   - cancels a scheduled reboot request")
        PrintLocalMessageWithoutPrefix("       N = Normal       - start job with normal window")
        PrintLocalMessageWithoutPrefix("       M = Minimized    - start job with minimized window")
        PrintLocalMessageWithoutPrefix("       H = Hidden       - start job with hidden window")
        PrintLocalMessageWithoutPrefix("       L = local drives - show available free disc space of all local drives")
        PrintLocalMessageWithoutPrefix("       U = System Usage - show CPU Utilization and Memory Usage (RAM) of the system")
    End Sub

    ''' <summary>
    ''' Prints a new line, then the "Process Msg" prefix, in white on the current background.
    ''' </summary>
    Private Sub PrintLocalMessage(ByVal line As String)
        PrintLocalMessageWithColor(line, ConsoleColor.White, Console.BackgroundColor, True)
    End Sub

    ''' <summary>
    ''' Prints a new line and a single leading space instead of the prefix, for list and report
    ''' lines.
    ''' </summary>
    Private Sub PrintLocalMessageWithoutPrefix(ByVal line As String)
        PrintLocalMessageWithColor(line, ConsoleColor.White, Console.BackgroundColor, False)
    End Sub

    ''' <summary>
    ''' Leaves the cursor after the text without a new line first, so the prompt and the answer read
    ''' by Console.ReadLine share a line.
    ''' </summary>
    Private Sub PrintLocalMessageWithoutPrefixNoNewLine(ByVal line As String)
        PrintLocalMessageWithColor(line, ConsoleColor.White, Console.BackgroundColor, False, False)
    End Sub

    ''' <summary>
    ''' Appends the current time in the culture's long time format in brackets, for example
    ''' "Debugger was closed [14:05:33]".
    ''' </summary>
    Private Sub PrintLocalMessageWithTimeStamp(ByVal line As String)
        line = line & " [" & Date.Now.ToLongTimeString & "]"
        PrintLocalMessageWithColor(line, ConsoleColor.White, Console.BackgroundColor, True)
    End Sub

    ''' <summary>
    ''' The new line is written before the text, never after, which keeps the open-line style used
    ''' by the rest of the class.
    ''' </summary>
    Private Sub PrintLocalMessageWithColor(ByVal line As String, ByVal ForegroundColor As ConsoleColor, ByVal BackgroundColor As ConsoleColor, Optional ByVal printPrefix As Boolean = True, Optional newLine As Boolean = True)
        'Save Color settings
        Dim SaveForeGroundColor As System.ConsoleColor = Console.ForegroundColor
        Dim SaveBackgroundColor As System.ConsoleColor = Console.BackgroundColor

        Console.ForegroundColor = ForegroundColor
        Console.BackgroundColor = BackgroundColor
        If printPrefix Then
            If newLine Then
                Console.WriteLine("")
            End If
            Console.Write("Process Msg.............: {0}", line)
        Else
            If newLine Then
                Console.WriteLine("")
            End If
            Console.Write(" {0}", line)
        End If

        'Restore Color settings
        If Console.ForegroundColor = ForegroundColor Then
            Console.ForegroundColor = SaveForeGroundColor
        End If
        If Console.BackgroundColor = BackgroundColor Then
            Console.BackgroundColor = SaveBackgroundColor
        End If
    End Sub


    ''' <summary>
    ''' With more than one job the user picks one by number; with exactly one it opens directly, and
    ''' with none it requests the client's job directory.
    ''' </summary>
    Private Sub RequestOpenExplorerWithDataFolder()
        Dim res = TryGetCurrentExecutingJobs()
        Dim jobArray As ExecutingJobInfo_cls() = res.Item2

        If jobArray IsNot Nothing AndAlso jobArray.Length > 1 Then
            PrintLocalMessageWithoutPrefix("List of current running Jobs:")

            Dim JobCounter As Integer = 1
            For Each singleJobInfo In jobArray
                ' Numbers below 10 get a leading space so one- and two-digit numbers line up, for
                ' example " 9 - name" and "10 - name".
                Dim numberStringPlace = " "
                If JobCounter > 9 Then
                    numberStringPlace = ""
                End If
                With singleJobInfo
                    PrintLocalMessageWithoutPrefix($"{numberStringPlace}{JobCounter.ToString} - {.Name}: Started at {Date.Now.Subtract(.RunTime)} running {VALSALOR.Tools.JF_Time_cls.DurationOfTimeSpann_toStr(TimeSpan.FromMinutes(.RunTime.TotalMinutes), 3, "0.00", "(", ")")}")
                End With
                JobCounter = JobCounter + 1
            Next
            PrintLocalMessageWithoutPrefix("")
            Dim oldMode = CurrentJobClientMode
            ' Raised directly instead of through ChangeJobClientModeTo, so no mode-change line is
            ' printed. The saved mode is raised again after the answer, whether or not it is
            ' valid.
            RaiseEvent_OUT_ChangeJobClientMode(HostInfo_cls.ClientMode.ChooseJobForExplorer)

            PrintLocalMessageWithoutPrefix("View Dir of Process")
            PrintLocalMessageWithoutPrefixNoNewLine("please select process number and press ENTER: ")
            ' Blocks the Run thread until Enter is pressed, so no other key is handled while the
            ' prompt is open.
            Dim consoleAnswer As String = Console.ReadLine

            RaiseEvent_OUT_ChangeJobClientMode(oldMode)

            Dim answer As Integer = -1
            If Integer.TryParse(consoleAnswer, answer) Then
                ' Input is 1-based. With 3 jobs, "2" selects jobArray(1), while "0", "4" or
                ' non-numeric text falls through to the error line.
                If answer >= 1 AndAlso answer <= jobArray.Length Then
                    PrintLocalMessage("Starting Explorer for Job " & jobArray(answer - 1).Name)
                    RaiseEvent_OUT_RequestOpenExplorerWithDataFolder(jobArray(answer - 1).Name)
                    Return
                End If
            End If
            PrintLocalMessageWithoutPrefix("No correct Number!")
        ElseIf jobArray IsNot Nothing AndAlso jobArray.Length = 1 Then
            PrintLocalMessage("Starting Explorer for Job " & jobArray(0).Name)
            RaiseEvent_OUT_RequestOpenExplorerWithDataFolder(jobArray(0).Name)
        Else
            PrintLocalMessage("Starting Explorer for JobClient Job dir")
            RaiseEvent_OUT_RequestOpenExplorerWithDataFolder("")
        End If
    End Sub

    ''' <summary>
    ''' Prints nothing at all when TryGetHostDriveSettings reports failure. Otherwise each drive
    ''' result gets one line.
    ''' </summary>
    Private Sub RequestLocalDrivesWithAvailableFreeSpace()
        Dim hostDriveSettings As JobManagerCSLib.HostDrive.HostDriveSettings_cls = Nothing
        Dim hostInfo As HostInfo_cls = Nothing
        Dim res = TryGetHostDriveSettings()

        Dim stateOK = res.Item1
        hostDriveSettings = res.Item2
        hostInfo = res.Item3

        If stateOK Then
            Dim ConsoleForeGroundColor As ConsoleColor

            PrintLocalMessageWithoutPrefix("")
            Dim hostDriveResultList = hostInfo.LocalDrives.FreeSpaceResultsGet(hostDriveSettings)
            Dim printPreps As Boolean = False
            For Each singleDriveStatus In hostDriveResultList

                ' The default color is read again for each drive, so WarningValueNotAvailable and
                ' unknown statuses print in whatever color is current.
                ConsoleForeGroundColor = Console.ForegroundColor
                Select Case singleDriveStatus.Status
                    Case JobManagerCSLib.HostDrive.HostDriveResultEnum.OK
                        ConsoleForeGroundColor = ConsoleColor.Green
                    Case JobManagerCSLib.HostDrive.HostDriveResultEnum.Warning
                        ConsoleForeGroundColor = ConsoleColor.Yellow
                    Case JobManagerCSLib.HostDrive.HostDriveResultEnum.Error
                        ConsoleForeGroundColor = ConsoleColor.Red
                    Case JobManagerCSLib.HostDrive.HostDriveResultEnum.WarningValueNotAvailable
                        'keep current color
                    Case Else
                        'nothing to do
                End Select
                ' The condition line appears once, just before the first drive result, and not at
                ' all when the result list is empty.
                If Not printPreps Then
                    PrintLocalMessageWithoutPrefix($"Diskspace Condition....: {hostInfo.LocalDrives.DiskSpaceConditionStringGet(hostDriveSettings)}")
                    printPreps = True
                End If
                PrintLocalMessageWithColor($"Local Diskspace status.: {singleDriveStatus.Message}", ConsoleForeGroundColor, Console.BackgroundColor, False)
            Next
        End If
    End Sub

    ''' <summary>
    ''' When the settings cannot be obtained, the method prints nothing. Otherwise it prints the
    ''' condition and then the status line, colored by status.
    ''' </summary>
    Private Sub RequestCPUUtilization()
        Dim cpuUtilizationSettings As JobManagerCSLib.HostSystemUsage.HostCPUUtilizationSettings_cls = Nothing
        Dim hostInfo As HostInfo_cls = Nothing
        Dim res = TryGetHostCPUUtilizationSettings()

        Dim stateOK = res.Item1
        cpuUtilizationSettings = res.Item2
        hostInfo = res.Item3

        If stateOK Then
            Dim result = hostInfo.CPUUtilizationResultGet(cpuUtilizationSettings)

            Dim ConsoleForeGroundColor As ConsoleColor
            PrintLocalMessageWithoutPrefix("")

            ConsoleForeGroundColor = Console.ForegroundColor
            Select Case result.Status
                Case JobManagerCSLib.HostSystemUsage.HostCPUUtilizationResultEnum.OK
                    ConsoleForeGroundColor = ConsoleColor.Green
                Case JobManagerCSLib.HostSystemUsage.HostCPUUtilizationResultEnum.Warning
                    ConsoleForeGroundColor = ConsoleColor.Yellow
                Case JobManagerCSLib.HostSystemUsage.HostCPUUtilizationResultEnum.Error
                    ConsoleForeGroundColor = ConsoleColor.Red
                Case Else
                    'nothing to do
            End Select
            PrintLocalMessageWithoutPrefix($"CPU Utilization Cond...: {cpuUtilizationSettings.ToString}")
            PrintLocalMessageWithColor($"CPU Utilization status.: {result.ResultStringGet}", ConsoleForeGroundColor, Console.BackgroundColor, False)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the CPU and drive reports, a failed settings lookup still prints a line, in dark
    ''' cyan.
    ''' </summary>
    Private Sub RequestMemoryUsage()
        Dim memoryUsageSettings As JobManagerCSLib.HostSystemUsage.HostMemoryUsageSettings_cls = Nothing
        Dim hostInfo As HostInfo_cls = Nothing
        Dim res = TryGetHostMemoryUsageSettings()

        Dim stateOK = res.Item1
        memoryUsageSettings = res.Item2
        hostInfo = res.Item3

        If Not stateOK Then
            PrintLocalMessageWithColor($"Memory Usage status.....: not available", ConsoleColor.DarkCyan, Console.BackgroundColor, False)
            Return
        End If

        ' Both RAM figures start at 1 MB and fall back to 1 MB if ComputerInfo throws, so
        ' MemoryUsageResultGet is never called with the fields left unset here.
        hostInfo.RamSizeMB = 1
        Dim pc = New Microsoft.VisualBasic.Devices.ComputerInfo
        Dim physicalMemory As Double
        hostInfo.freeRamMB = 1

        Try
            physicalMemory = pc.TotalPhysicalMemory
            ' Converts bytes to MB by dividing by 1048576; for example, 17179869184 bytes give
            ' 16384 MB.
            hostInfo.RamSizeMB = CSng(physicalMemory / (1024 * 1024))

            physicalMemory = pc.AvailablePhysicalMemory
            hostInfo.freeRamMB = CSng(physicalMemory / (1024 * 1024))
        Catch ex As Exception
            hostInfo.RamSizeMB = 1
            hostInfo.freeRamMB = 1
        End Try

        Dim result = hostInfo.MemoryUsageResultGet(memoryUsageSettings)

        Dim ConsoleForeGroundColor As ConsoleColor
        PrintLocalMessageWithoutPrefix("")

        ConsoleForeGroundColor = Console.ForegroundColor
        Select Case result.Status
            Case JobManagerCSLib.HostSystemUsage.HostMemoryUsageResultEnum.OK
                ConsoleForeGroundColor = ConsoleColor.Green
            Case JobManagerCSLib.HostSystemUsage.HostMemoryUsageResultEnum.Warning
                ConsoleForeGroundColor = ConsoleColor.Yellow
            Case JobManagerCSLib.HostSystemUsage.HostMemoryUsageResultEnum.Error
                ConsoleForeGroundColor = ConsoleColor.Red
            Case Else
                'nothing to do
        End Select
        PrintLocalMessageWithoutPrefix($"Memory Usage Condition..: {memoryUsageSettings.ToString}")
        PrintLocalMessageWithColor($"Memory Usage status.....: {result.ResultStringGet}", ConsoleForeGroundColor, Console.BackgroundColor, False)
    End Sub

    ''' <summary>
    ''' Uses the memory settings lookup to obtain hostInfo and a status color. Unlike
    ''' RequestMemoryUsage, it does not refresh the RAM figures before calling MemoryUsageResultGet.
    ''' </summary>
    Private Sub RequestUpTimeAndRebootInformations()
        Dim memoryUsageSettings As JobManagerCSLib.HostSystemUsage.HostMemoryUsageSettings_cls = Nothing
        Dim hostInfo As HostInfo_cls = Nothing
        Dim res = TryGetHostMemoryUsageSettings()
        Dim stateOK = res.Item1
        memoryUsageSettings = res.Item2
        hostInfo = res.Item3

        If stateOK Then

            Dim result = hostInfo.MemoryUsageResultGet(memoryUsageSettings)

            Dim ConsoleForeGroundColor As ConsoleColor
            PrintLocalMessageWithoutPrefix("")

            ' All uptime and reboot lines share the color of the memory usage status.
            ConsoleForeGroundColor = Console.ForegroundColor
            Select Case result.Status
                Case JobManagerCSLib.HostSystemUsage.HostMemoryUsageResultEnum.OK
                    ConsoleForeGroundColor = ConsoleColor.Green
                Case JobManagerCSLib.HostSystemUsage.HostMemoryUsageResultEnum.Warning
                    ConsoleForeGroundColor = ConsoleColor.Yellow
                Case JobManagerCSLib.HostSystemUsage.HostMemoryUsageResultEnum.Error
                    ConsoleForeGroundColor = ConsoleColor.Red
                Case Else
                    'nothing to do
            End Select
            PrintLocalMessageWithoutPrefix($"Uptime/Reboot Info......: {hostInfo.HostName.ToString}")

            ' Whole hours come from the total, so days are folded in. For example, 1 day, 3 hours
            ' and 25 minutes gives TotalHours 27.41, printed as 27h:25m.
            PrintLocalMessageWithColor($"Uptime..................: {Math.Floor(hostInfo.UpTime.TotalHours).ToString}h:{hostInfo.UpTime.Minutes.ToString}m", ConsoleForeGroundColor, Console.BackgroundColor, False)
            PrintLocalMessageWithColor($"Reboot Required.........: {hostInfo.RebootRequired.ToString}", ConsoleForeGroundColor, Console.BackgroundColor, False)
            ' The registry key text is printed only when a reboot is reported as required.
            If (hostInfo.RebootRequired) Then
                PrintLocalMessageWithColor($"Reboot reason...........: {hostInfo.RebootRegKey.ToString}", ConsoleForeGroundColor, Console.BackgroundColor, False)
            End If

        End If
    End Sub
#End Region

End Class
