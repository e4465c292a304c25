' Runs the job client as a Windows service. Outside callers set request flags through the Request
' methods, and the Run loop polls those flags, turning each one into a client mode change or an
' end request on the base class. Flags are checked in a fixed order: pause, continue, finish,
' stop. Several requests set between two polls are therefore handled in one pass, in that order.
' IN_Message writes incoming messages to the Windows Application event log only when their level
' is Warn, Error or Fatal.
Imports VALSALOR.PlmJobManager.JobClient.DomainModel

Public Class ServiceUI_cls
    Inherits UserInterfaceBase_cls

    ''' <summary>
    ''' Event log writer whose source and log are set in the constructor; only IN_Message writes to
    ''' it.
    ''' </summary>
    Private ReadOnly appEventLog As System.Diagnostics.EventLog

    Sub New(ByVal CommandLineArgs_p As System.Collections.ObjectModel.ReadOnlyCollection(Of String))
        MyBase.New(CommandLineArgs_p)

        'Am Ereignisprotokoll anmelden
        'Quelle soll dieser Applikation eindeutig zugeordnet sein
        appEventLog = New System.Diagnostics.EventLog()
        appEventLog.Source = "addPLM_JobClient"
        appEventLog.Log = "Application"

    End Sub

    ''' <summary>
    ''' Request flags are set by the Request methods and cleared by Run once handled, so a request
    ''' made twice before a poll is handled only once.
    ''' </summary>
    Private IsPauseRequested As Boolean = False
    Private IsContinueRequested As Boolean = False
    Private IsFinishAndQuitRequested As Boolean = False
    Private IsStopRequested As Boolean = False

    Public Overrides Sub Run()

        Do
            Try

                If IsPauseRequested Then
                    Dim m = JobServer.ClientCommunication.HostInfo_cls.ClientMode.Stand
                    Log.Debug("Changing JobClientMode to {0}", m)
                    MyBase.ChangeJobClientModeTo(m, False)
                    IsPauseRequested = False
                End If

                If IsContinueRequested Then
                    Dim m = JobServer.ClientCommunication.HostInfo_cls.ClientMode.Automatic
                    Log.Debug("Changing JobClientMode to {0}", m)
                    MyBase.ChangeJobClientModeTo(m, False)
                    '"Reconnect" initiieren
                    MyBase.RaiseEvent_OUT_ReconnectNowToJobServer()
                    IsContinueRequested = False
                End If

                If IsFinishAndQuitRequested Then
                    Dim m = JobServer.ClientCommunication.HostInfo_cls.ClientMode.SetToFinish
                    Log.Debug("Changing JobClientMode to {0}", m)
                    MyBase.ChangeJobClientModeTo(m, False)
                    IsFinishAndQuitRequested = False
                End If

                If IsStopRequested Then
                    Log.Debug("Stopping JobClient as requested...")
                    'IsFinishAndQuitRequested reicht nicht
                    MyBase.RaiseEvent_OUT_ApplicationEndRequest()
                    IsStopRequested = False
                End If


            Catch ex As Exception
                ' The handler is called and the loop continues; a flag whose handling threw stays
                ' set and is retried on the next pass.
                RunLoopExceptionHandler(ex)
            End Try
            ' The pause stops the loop from spinning, which delays each request by up to about 10
            ' milliseconds.
            System.Threading.Thread.Sleep(10)
        Loop Until CloseUiRequested

        Log.Debug("JobClient stopped.")
    End Sub


    Public Sub RequestPause()
        IsPauseRequested = True
    End Sub

    Public Sub RequestContinue()
        IsContinueRequested = True
    End Sub

    Public Sub RequestStop()
        IsStopRequested = True
    End Sub

    Public Sub RequestFinishAndQuit()
        IsFinishAndQuitRequested = True
    End Sub


    Public Overrides ReadOnly Property ApplicationType As DomainModel.ApplicationType
        Get
            Return ApplicationType.WinService
        End Get
    End Property

    Public Overrides Sub IN_Message(message As DomainModel.UIMessage_cls)
        Dim lvl As NLog.LogLevel
        Try

            ' A level that cannot be parsed falls back to Info, which is never written to the
            ' event log.
            lvl = NLog.LogLevel.FromString(message.level)
        Catch ex As Exception
            lvl = NLog.LogLevel.Info
        End Try
        Dim eventtype As System.Nullable(Of System.Diagnostics.EventLogEntryType) = Nothing

        ' Trace, Debug and Info leave eventtype empty, so only Warn, Error and Fatal produce an
        ' entry; Fatal is logged as an Error entry.
        If lvl = NLog.LogLevel.Warn Then eventtype = Diagnostics.EventLogEntryType.Warning
        If lvl = NLog.LogLevel.Error Then eventtype = Diagnostics.EventLogEntryType.[Error]
        If lvl = NLog.LogLevel.Fatal Then eventtype = Diagnostics.EventLogEntryType.[Error]
        If eventtype.HasValue Then
            Dim txt = message.message
            ' The exception text goes on a new line after the message.
            If message.containsException Then txt += vbCrLf + message.exception
            appEventLog.WriteEntry(txt, eventtype.Value)
        End If

    End Sub
End Class
