' Main window of the job client, implementing IUserInterface so that callers push messages,
' transfer progress, job output and host settings in through the IN_ methods and receive user
' requests back through the OUT_ events. Transfer callbacks drive two status bar panels: a text
' panel for the current action and a progress panel, both reset when a transfer starts and
' finishes. Each executing job gets its own MDI child window, held in a dictionary keyed by job
' package name. That window is opened on start or join, written to as output arrives, and closed
' on finish. Toolbar clicks become mode-change or shutdown requests, and the window title shows
' whatever mode the caller reports back.
Imports VALSALOR.PlmJobManager.JobClient.Core


Public Class WinFormsGUI
    Implements IUserInterface


    ''' <summary>
    ''' GetCurrentClassLogger names the logger after this class, so the message loop entries can be
    ''' filtered by it.
    ''' </summary>
    Private Log As NLog.Logger = NLog.LogManager.GetCurrentClassLogger

    ''' <summary>
    ''' Blocks the caller, because Application.Run(Me) runs the message loop with this form as main
    ''' window and returns only after the form has closed. The second debug entry therefore marks
    ''' the end of the GUI.
    ''' </summary>
    Public Sub Run() Implements IUserInterface.Run

        ' Visual styles must be enabled before any window handle exists, which is why this
        ' precedes Application.Run.
        Application.EnableVisualStyles()
        Log.Debug("GUI MessageLoop Start")
        Application.Run(Me)
        Log.Debug("GUI MessageLoop End")

    End Sub

    ''' <summary>
    ''' Lets the caller tell which kind of front end it is driving.
    ''' </summary>
    Public ReadOnly Property ApplicationType() As DomainModel.ApplicationType Implements IUserInterface.ApplicationType
        Get
            Return DomainModel.ApplicationType.WinForms
        End Get
    End Property

    Public Sub IN_Message(ByVal message As JobClient.DomainModel.UIMessage_cls) Implements IUserInterface.IN_Message
        ' Each message is appended with its own line break, so successive messages stack one per
        ' line and earlier text is kept.
        Me.JobClientMessages_TextBox.AppendText(message.message & Environment.NewLine)
    End Sub


    Public Sub IN_TransferStarted(ByVal TransferInfo As Communication.TransferInfo_cls) Implements IUserInterface.IN_TransferStarted

        ' Clears the action text and empties the bar so a new transfer does not show figures left
        ' over from the previous one.
        Me.StatusBar.Panels("CurrentAction").Text = ""
        Me.StatusBar.Panels("Progress").ProgressBarInfo.Value = 0

    End Sub

    Public Sub IN_TransferProgress(ByVal TransferInfo As Communication.TransferInfo_cls) Implements IUserInterface.IN_TransferProgress

        Dim sb As New Text.StringBuilder
        Dim newProgress As Integer


        ' Only the two known directions produce a verb. Any other value leaves the builder empty,
        ' and the text then starts with the space added below.
        Select Case TransferInfo.Direction
            Case Communication.TransferDirection.ServerToClient
                sb.Append("receiving")
            Case Communication.TransferDirection.ClientToServer
                sb.Append("sending")
        End Select
        ' Shows the total size, not the bytes done so far: BytesTotal is divided by 1024 and
        ' formatted with one decimal in the current culture, so 1536 bytes received reads
        ' "receiving 1.5kb".
        sb.Append(" ").Append(String.Format("{0:N1}kb", TransferInfo.Progress.BytesTotal / 1024))

        Me.StatusBar.Panels("CurrentAction").Text = sb.ToString

        ' CInt rounds to the nearest integer, with halves going to the even neighbour: 99.6
        ' becomes 100, and 48.5 becomes 48.
        newProgress = CInt(TransferInfo.Progress.PercentCompleted)
        ' Clamps the value into the bar's own range before it is assigned. For a bar from 0 to
        ' 100, a reported 104.2 becomes 100 and -3 becomes 0.
        If newProgress > Me.StatusBar.Panels("Progress").ProgressBarInfo.Maximum Then newProgress = Me.StatusBar.Panels("Progress").ProgressBarInfo.Maximum
        If newProgress < Me.StatusBar.Panels("Progress").ProgressBarInfo.Minimum Then newProgress = Me.StatusBar.Panels("Progress").ProgressBarInfo.Minimum
        Me.StatusBar.Panels("Progress").ProgressBarInfo.Value = newProgress

    End Sub

    Public Sub IN_TransferFinished(ByVal TransferInfo As Communication.TransferInfo_cls) Implements IUserInterface.IN_TransferFinished
        ' Same reset as at transfer start, so the bar sits empty between transfers.
        Me.StatusBar.Panels("CurrentAction").Text = ""
        Me.StatusBar.Panels("Progress").ProgressBarInfo.Value = 0

    End Sub


    ''' <summary>
    ''' Routes each job report by its information type; types not listed below are ignored.
    ''' </summary>
    Public Sub IN_ExecutingJobInformationReport(ExecutingJobInformation As Core.JobExecuting.ExecutingJobInformation_cls) Implements IUserInterface.IN_ExecutingJobInformationReport

        Select Case ExecutingJobInformation.JobInformationTyp
            ' Both information types open a tab; only a joined, still running job gets the two
            ' lines that no progress will follow.
            Case JobClient.Core.JobExecuting.JobInformationType.ExecutionStarted, _
                 JobClient.Core.JobExecuting.JobInformationType.ExecutionJoined
                ' The tab is created before any lines are written, so the two notes for a joined
                ' job find their entry in the dictionary.
                AddExecutingJob(ExecutingJobInformation)
                If ExecutingJobInformation.JobInformationTyp = JobClient.Core.JobExecuting.JobInformationType.ExecutionJoined Then
                    WriteLineToExecutingJob(ExecutingJobInformation, String.Format("Found still running JobProcess: {0}", ExecutingJobInformation.ExecutingJob.JobPaketName))
                    WriteLineToExecutingJob(ExecutingJobInformation, "You will not see any progress of this running job.")
                End If


            Case JobClient.Core.JobExecuting.JobInformationType.StandardOutputData, _
                 JobClient.Core.JobExecuting.JobInformationType.StandardErrorData, _
                 JobClient.Core.JobExecuting.JobInformationType.ExecutionProgress
                ' All three types print StandardOutputErrorMessage, so progress reports appear as
                ' plain lines in the job's tab just like stdout and stderr output.
                WriteLineToExecutingJob(ExecutingJobInformation)

            Case JobClient.Core.JobExecuting.JobInformationType.ExecutingFinished
                ' After this, further output for the same package name has no tab and is dropped.
                RemoveExecutingJob(ExecutingJobInformation)

        End Select

    End Sub


    ''' <summary>
    ''' Writes to the console rather than to the form, so the window itself shows nothing for this
    ''' notification.
    ''' </summary>
    Public Sub IN_DefaultWindowModeChanged(ByVal NewWindowMode As JobServer.ClientCommunication.JobToExecute_cls.WindowMode) Implements IUserInterface.IN_DefaultWindowModeChanged
        Console.WriteLine()
        Console.WriteLine("Window Mode set to : {0}", NewWindowMode.ToString)
    End Sub
    Private Event OUT_RequestDefaultWindowModeChange(ByVal NewWindowMode As JobServer.ClientCommunication.JobToExecute_cls.WindowMode) Implements IUserInterface.OUT_RequestDefaultWindowModeChange


#Region "JobClient work mode  things"

    ''' <summary>
    ''' Raised only through ChangeJobClientModeTo from the toolbar. The title changes later, when
    ''' the caller answers through IN_JobClientModeResponse, not at click time.
    ''' </summary>
    Public Event OUT_ChangeJobClientMode(ByVal NewJobClientMode As JobServer.ClientCommunication.HostInfo_cls.ClientMode) Implements IUserInterface.OUT_ChangeJobClientMode
    Private Sub ChangeJobClientModeTo(ByVal JobClientMode As JobServer.ClientCommunication.HostInfo_cls.ClientMode)
        RaiseEvent OUT_ChangeJobClientMode(JobClientMode)
    End Sub


    Public Event OUT_AbortJobServerConnection() Implements IUserInterface.OUT_AbortJobServerConnection

    Public Event OUT_QueryJobClientMode() Implements IUserInterface.OUT_QueryJobClientMode

    ''' <summary>
    ''' The caption always reflects the mode the caller reports, not the one the user last clicked.
    ''' </summary>
    Public Sub IN_JobClientModeResponse(ByVal JobClientMode As JobServer.ClientCommunication.HostInfo_cls.ClientMode) Implements IUserInterface.IN_JobClientModeResponse
        SetWindowTitle(JobClientMode)
    End Sub

    ''' <summary>
    ''' Holds the last host info received; it stays Nothing until IN_HostInfos is first called, and
    ''' each later call replaces it.
    ''' </summary>
    Private HostInfo_obj As JobServer.ClientCommunication.HostInfo_cls = Nothing
    Public Sub IN_HostInfos(ByVal HostInfo_obj As JobServer.ClientCommunication.HostInfo_cls) Implements IUserInterface.IN_HostInfos
        Me.HostInfo_obj = HostInfo_obj
    End Sub

    Private Event OUT_HostInfosRequest() Implements IUserInterface.OUT_HostInfosRequest


    ''' <summary>
    ''' Last drive settings pushed in, replaced on each call and Nothing before the first.
    ''' </summary>
    Private HostDriveSettings_obj As JobManagerCSLib.HostDrive.HostDriveSettings_cls = Nothing
    Public Sub IN_HostDriveSettings(ByVal HostDriveSettings_obj As JobManagerCSLib.HostDrive.HostDriveSettings_cls) Implements IUserInterface.IN_HostDriveSettings
        Me.HostDriveSettings_obj = HostDriveSettings_obj
    End Sub

    Public Event OUT_HostDriveSettingsRequest() Implements IUserInterface.OUT_HostDriveSettingsRequest


    ''' <summary>
    ''' Last CPU utilization settings pushed in, replaced on each call and Nothing before the first.
    ''' </summary>
    Private HostCPUUtilizationSettings_obj As JobManagerCSLib.HostSystemUsage.HostCPUUtilizationSettings_cls = Nothing
    Public Sub IN_HostCPUUtilizationSettings(ByVal HostCPUUtilizationSettings_obj As JobManagerCSLib.HostSystemUsage.HostCPUUtilizationSettings_cls) Implements IUserInterface.IN_HostCPUUtilizationSettings
        Me.HostCPUUtilizationSettings_obj = HostCPUUtilizationSettings_obj
    End Sub

    Public Event OUT_HostCPUUtilizationSettingsRequest() Implements IUserInterface.OUT_HostCPUUtilizationSettingsRequest


    ''' <summary>
    ''' Last memory usage settings pushed in, replaced on each call and Nothing before the first.
    ''' </summary>
    Private HostMemoryUsageSettings_obj As JobManagerCSLib.HostSystemUsage.HostMemoryUsageSettings_cls = Nothing
    Public Sub IN_HostMemoryUsageSettings(ByVal HostMemoryUsageSettings_obj As JobManagerCSLib.HostSystemUsage.HostMemoryUsageSettings_cls) Implements IUserInterface.IN_HostMemoryUsageSettings
        Me.HostMemoryUsageSettings_obj = HostMemoryUsageSettings_obj
    End Sub

    Public Event OUT_HostMemoryUsageSettingsRequest() Implements IUserInterface.OUT_HostMemoryUsageSettingsRequest


    Private Sub SetWindowTitle(ByVal JobClientMode As JobServer.ClientCommunication.HostInfo_cls.ClientMode)
        Dim sb As New Text.StringBuilder

        Dim AppInfo As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo

        ' Product name and version come from the assembly's attributes, so changing them there
        ' changes the title.
        AppInfo = My.Application.Info

        ' For example "Product v2.3  //  current workingMode: Automatic". Build and revision
        ' numbers are left out.
        sb.Append(String.Format("{0} v{1}.{2}", AppInfo.ProductName, AppInfo.Version.Major, AppInfo.Version.Minor))
        sb.Append("  //  current workingMode: ").Append(JobClientMode.ToString)
        ' Replaces the whole caption each time rather than appending to it.
        Me.Text = sb.ToString
    End Sub
#End Region

    Public Sub IN_JobClientWindowModeResponse(ByVal JobClientWindowMode As JobServer.ClientCommunication.JobToExecute_cls.WindowMode) Implements IUserInterface.IN_JobClientWindowModeResponse

    End Sub


    Public Event OUT_ApplicationEndRequest() Implements IUserInterface.OUT_ApplicationEndRequest

    ''' <summary>
    ''' Runs on every close, whether from the window's close box or from the Exit tool. It raises
    ''' the end request, then blocks the UI thread for half a second before the form finishes
    ''' closing.
    ''' </summary>
    Private Sub WinFormsGUI_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        '8.8.2014: However, this setting of the DialogResult had no effect when the form is the MdiParent. On second thought, I do not think it should have any effect. Instead, check e.CloseReason prior to running your closing code, and then directly check this value in your own code.
        '-> see the latest answer in http://stackoverflow.com/questions/6470433/dialogresult-in-formclosing-event-always-return-cancel

        RaiseEvent OUT_ApplicationEndRequest()
        System.Threading.Thread.Sleep(500)
    End Sub

#Region "JobExecuteForms"

    ''' <summary>
    ''' One tab per job package name. Keys are compared with the default ordinal comparer, so names
    ''' differing only in case get separate tabs.
    ''' </summary>
    Private ExecutingJobForms As New Dictionary(Of String, JobExecuteForm)

    Private Sub AddExecutingJob(ByVal ExecutingJobInformation As Core.JobExecuting.ExecutingJobInformation_cls)

        Dim myJobForm As JobExecuteForm
        Dim myJobOutStream As IO.StreamWriter = Nothing

        ' Process.StandardInput may only be read when input is redirected; otherwise it throws
        ' InvalidOperationException. In that case the child form is given Nothing instead of a
        ' stream.
        If ExecutingJobInformation.Process.StartInfo.RedirectStandardInput = True Then
            myJobOutStream = ExecutingJobInformation.Process.StandardInput
        End If

        ' The child form receives the job's input stream, or Nothing, at construction.
        myJobForm = New JobExecuteForm(myJobOutStream)

        myJobForm.Name = "JobExecuteForm_" & ExecutingJobInformation.ExecutingJob.JobPaketName
        myJobForm.Text = ExecutingJobInformation.ExecutingJob.JobPaketName
        ' Makes the job window a child of this form, shown inside it rather than as a separate
        ' top-level window.
        myJobForm.MdiParent = Me
        myJobForm.Show()

        ' Dictionary.Add throws ArgumentException on a duplicate key. A second start for a package
        ' name whose tab is still open therefore fails here, after its form has already been
        ' shown.
        ExecutingJobForms.Add(ExecutingJobInformation.ExecutingJob.JobPaketName, myJobForm)

    End Sub


    ''' <summary>
    ''' Output for a job name with no open tab is dropped. That covers anything arriving before
    ''' ExecutionStarted or after ExecutingFinished.
    ''' </summary>
    Private Sub WriteLineToExecutingJob(ExecutingJobInformation As Core.JobExecuting.ExecutingJobInformation_cls)
        If ExecutingJobForms.ContainsKey(ExecutingJobInformation.ExecutingJob.JobPaketName) = True Then
            ' The package name is appended in brackets: message "done" for package "P1" appears as
            ' "done (P1)".
            ExecutingJobForms(ExecutingJobInformation.ExecutingJob.JobPaketName).WriteLine(ExecutingJobInformation.StandardOutputErrorMessage & " (" & ExecutingJobInformation.ExecutingJob.JobPaketName & ")")
        End If
    End Sub

    ''' <summary>
    ''' Same lookup and suffix, but with caller-supplied text in place of the job's output message.
    ''' </summary>
    Private Sub WriteLineToExecutingJob(ExecutingJobInformation As Core.JobExecuting.ExecutingJobInformation_cls, line As String)
        If ExecutingJobForms.ContainsKey(ExecutingJobInformation.ExecutingJob.JobPaketName) = True Then
            ExecutingJobForms(ExecutingJobInformation.ExecutingJob.JobPaketName).WriteLine(line & " (" & ExecutingJobInformation.ExecutingJob.JobPaketName & ")")
        End If
    End Sub


    ''' <summary>
    ''' The form is closed first and then removed from the map. A later ExecutingFinished for the same
    ''' name does nothing.
    ''' </summary>
    Private Sub RemoveExecutingJob(ExecutingJobInformation As Core.JobExecuting.ExecutingJobInformation_cls)
        If ExecutingJobForms.ContainsKey(ExecutingJobInformation.ExecutingJob.JobPaketName) = True Then
            ' The child form is closed before its entry is removed; the summary above covers the
            ' consequences.
            ExecutingJobForms(ExecutingJobInformation.ExecutingJob.JobPaketName).Close()
            ExecutingJobForms.Remove(ExecutingJobInformation.ExecutingJob.JobPaketName)
        End If
    End Sub


#End Region
    
#Region "Handling toolbar clicking"


    Private Sub UltraToolbarsManager1_ToolClick(ByVal sender As System.Object, ByVal e As Infragistics.Win.UltraWinToolbars.ToolClickEventArgs) Handles UltraToolbarsManager1.ToolClick

        ' Keys must match the tool keys defined on the toolbar manager; a click on any other key
        ' does nothing.
        Select Case e.Tool.Key
            Case "Exit"
                RaiseEvent OUT_ApplicationEndRequest()
                '8.8.2014: However, this setting of the DialogResult had no effect when the form is the MdiParent. On second thought, I do not think it should have any effect. Instead, check e.CloseReason prior to running your closing code, and then directly check this value in your own code.
                '-> see the latest answer in http://stackoverflow.com/questions/6470433/dialogresult-in-formclosing-event-always-return-cancel
                System.Threading.Thread.Sleep(500)
                ' Close fires FormClosing, which raises OUT_ApplicationEndRequest and sleeps
                ' again. The Exit tool therefore raises the request twice and blocks for about one
                ' second in total.
                Me.Close()

            Case "AutomaticMode"
                ' Toolbar keys map to client modes as follows: AutomaticMode to Automatic,
                ' TestMode to Debug, and StopMode to Stand.
                ChangeJobClientModeTo(JobServer.ClientCommunication.HostInfo_cls.ClientMode.Automatic)

            Case "TestMode"
                ChangeJobClientModeTo(JobServer.ClientCommunication.HostInfo_cls.ClientMode.Debug)

            Case "StopMode"
                ChangeJobClientModeTo(JobServer.ClientCommunication.HostInfo_cls.ClientMode.Stand)

            Case "Debugging"
                ' Shows only a notice; no debugging window is opened.
                MsgBox("Debugging Form is not available yet!")

        End Select

    End Sub

#End Region

    Public Event OUT_ReconnectNowToJobServer() Implements IUserInterface.OUT_ReconnectNowToJobServer
    Public Event OUT_RequestOpenExplorerWithDataFolder(ByVal FolderName As String) Implements IUserInterface.OUT_RequestOpenExplorerWithDataFolder

    Public Event OUT_CancelSystemRebootRequest() Implements IUserInterface.OUT_CancelSystemRebootRequest


    Public Sub IN_CurrentExecutingJobsReport(CurrentExecutingJobs() As JobServer.ClientCommunication.ExecutingJobInfo_cls, CurrentWaitingForExecutionJobs() As JobServer.ClientCommunication.ExecutingJobInfo_cls) Implements IUserInterface.IN_CurrentExecutingJobsReport

    End Sub

    Public Event OUT_CurrentExecutingJobsRequest() Implements IUserInterface.OUT_CurrentExecutingJobsRequest


    Public Sub IN_ApplicationEnd() Implements IUserInterface.IN_ApplicationEnd
    End Sub

    Public Sub IN_PreviousJobClientModeReport() Implements IUserInterface.IN_PreviousJobClientModeReport
    End Sub

    Public Sub SetWindowTitleAndBackgroundColor() Implements IUserInterface.SetWindowTitleAndBackgroundColor
    End Sub

    Public Event OUT_PreviousJobClientModeReport(ByVal PreviousJobClientMode As Nullable(Of JobServer.ClientCommunication.HostInfo_cls.ClientMode)) Implements IUserInterface.OUT_PreviousJobClientModeReport

End Class
