' A WinForms log viewer that NLog feeds live. On load it adds a logging rule whose
' MethodCallTarget makes NLog call the shared LogTargetMethod, which forwards each event to the
' instance that Run stored in CurrentDebugger. WriteDebugLine moves the event onto the UI thread
' and stores the raw record in RawLogItems, used for Save and ID numbering. It then builds list
' rows, with one extra row per exception line, and keeps them in LogItems. Filter and highlight
' changes replay LogItems into DebugList, and closing the form removes the rule again.
Imports NLog
Imports NLog.Targets
Imports NLog.Config
Imports VALSALOR.PlmJobManager.JobClient
Imports System.Text

Partial Public Class Debugger
    Implements IDebugger

    '*****************************************************************
    ' INTERNAL OBJECT ACCESS
    '*****************************************************************
    Private Shared Log As Logger = LogManager.GetCurrentClassLogger
    ''' <summary>
    ''' Shared, so it gates LogTargetMethod for whichever window is current; while true, incoming
    ''' events are dropped rather than buffered.
    ''' </summary>
    Private Shared paused As Boolean = False
    Private RawLogItems As New RawLogItems_cls
    ''' <summary>
    ''' Every built row, shown or hidden, including exception rows, so that a filter change can
    ''' rebuild the list without the raw records.
    ''' </summary>
    Private LogItems As New List(Of ListViewItem)

    ''' <summary>
    ''' NLog calls the shared LogTargetMethod by reflection without an instance, so this field is
    ''' its only route to a window; it stays Nothing until Run is called.
    ''' </summary>
    Public Shared CurrentDebugger As IDebugger

    Public Const LogTargetName As String = "DebuggerMethodCall"

    Private LogTarget As MethodCallTarget
    Private logRule As LoggingRule

    ''' <summary>
    ''' The filter decides whether a row is shown at all; the highlight only recolours rows that are
    ''' shown.
    ''' </summary>
    Private Filter_lp As IFilter = New SimpleFilter(True) ' Filter
    Private Highlight_lp As IFilter = New SimpleFilter(False) ' Highlight

    '*****************************************************************
    ' MESSAGE LOOP / WINDOW
    '*****************************************************************
    Public Sub Run() Implements IDebugger.Run

        ' This must happen before the message loop starts, or events arriving after Load would be
        ' dropped by LogTargetMethod.
        CurrentDebugger = Me

        Log.Debug("Starting Debugger MessageLoop")
        ' Shows the form and blocks the calling thread until the form closes.
        Application.Run(Me)
        Log.Debug("Debugger MessageLoop exited")
    End Sub


    Private Sub Debugger_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Registration happens after the form exists, so the InvokeRequired check in
        ' WriteDebugLine has a window handle to marshal to.
        ClearDebugList()
        RegisterLogManager()
    End Sub

    Public Shadows Sub Show() Implements IDebugger.Show
        MyBase.Show()
    End Sub

    Public Shadows Sub Close() Implements IDebugger.Close
        MyBase.Close()
    End Sub

    Public ReadOnly Property IsVisible() As Boolean Implements IDebugger.IsVisible
        Get
            Return Me.Visible
        End Get
    End Property

    '*****************************************************************
    ' INIT / DE-INIT
    '*****************************************************************
    Private Sub Debugger_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Removing the rule stops NLog from calling into the form once it is closing.
        DeRegisterLogManager()
    End Sub

    Private Sub RegisterLogManager()
        Log.Debug("Register NLog MethodCall for Debug Window")
        LogTarget = New MethodCallTarget
        LogTarget.Name = LogTargetName
        ' The type name is assembly-qualified so NLog can resolve it by reflection; MethodName
        ' must name a public Shared method.
        LogTarget.ClassName = GetType(Debugger).AssemblyQualifiedName
        LogTarget.MethodName = "LogTargetMethod"
        ' These six parameters are passed by position, so their order must match LogTargetMethod's
        ' signature: level, thread id, thread name, message, exception, callsite.
        LogTarget.Parameters.Add(New MethodCallParameter("${level}"))
        LogTarget.Parameters.Add(New MethodCallParameter("${threadid}"))
        LogTarget.Parameters.Add(New MethodCallParameter("${threadname}"))
        LogTarget.Parameters.Add(New MethodCallParameter("${message}"))
        LogTarget.Parameters.Add(New MethodCallParameter("${exception:format=tostring}"))
        LogTarget.Parameters.Add(New MethodCallParameter("${callsite}"))

        ' Applies to all loggers at Debug and above; Trace stays off until TraceButton enables it.
        Me.logRule = New LoggingRule("*", LogLevel.Debug, LogTarget)
        LogManager.Configuration.LoggingRules.Add(Me.logRule)
        ' Loggers that already exist, such as the shared Log, only pick up the rule changes after
        ' this call.
        LogManager.ReconfigExistingLoggers()
    End Sub

    Private Sub DeRegisterLogManager()
        LogManager.Configuration.LoggingRules.Remove(Me.logRule)
        LogManager.ReconfigExistingLoggers()
    End Sub

    '*****************************************************************
    ' EVENT HANDLERS
    '*****************************************************************

    Private Sub ClearDebugList()
        ' All three stores are cleared together, so IDs restart at 1 and a later save contains
        ' only newer entries.
        DebugList.Items.Clear()
        RawLogItems.Clear()
        LogItems.Clear()
    End Sub

    Private Sub LoadButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadButton.Click
        If OpenFileDialog.ShowDialog() = DialogResult.OK Then
            ' Loaded records go through WriteDebugLine, so they keep their stored IDs and are
            ' appended to RawLogItems; after loading 5 records, the next live event gets ID "6".
            Dim items As RawLogItems_cls = RawLogItems_cls.LoadFromXML(OpenFileDialog.FileName)
            For Each Item As RawLogItem_cls In items
                WriteDebugLine(Item)
            Next
        End If
    End Sub

    Private Sub SaveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveButton.Click
        If SaveFileDialog.ShowDialog(Me) = DialogResult.OK Then
            RawLogItems.Save(SaveFileDialog.FileName)
        End If
    End Sub

    Private Sub TestButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestButton.Click

        Log.Trace("Tracing log line")
        Log.Debug("Debugging log line")
        Log.Info("Informational log line")
        Log.Warn("Warning log line")
        Log.Error("Error log line")
        Log.Fatal("Fatal error log line")
        Try
            ' arr(1) has indices 0 and 1, so arr(3) throws and exercises the exception rows; the
            ' Trace line only shows once Trace is enabled.
            Dim arr(1) As Integer
            Log.Info("test {0}", arr(3))
        Catch ex As Exception
            Log.Error(ex, "Test Fehler mit Exception")

        End Try
    End Sub
    ''' <summary>
    ''' Its signature matches the six-string overload so that BeginInvoke can re-enter that overload
    ''' on the UI thread.
    ''' </summary>
    Private Delegate Sub WriteDebugLineDelegate(ByVal level As String, ByVal threadId As String, ByVal thread As String, ByVal message As String, ByVal exception As String, ByVal callsite As String)

    Public Overloads Sub WriteDebugLine(ByVal level As String, ByVal threadId As String, ByVal thread As String, ByVal message As String, ByVal exception As String, ByVal callsite As String) Implements IDebugger.WriteDebugLine
        If Me.InvokeRequired Then
            ' BeginInvoke does not wait for the UI thread, so the logging thread leaves NLog's
            ' target lock at once and the UI thread can log meanwhile without a deadlock.
            Me.BeginInvoke(New WriteDebugLineDelegate(AddressOf Me.WriteDebugLine), New Object() {level, threadId, thread, message, exception, callsite})

        Else
            ' The ID is the record count plus one; with 3 stored records the next one is "4".
            Dim id As String = (RawLogItems.Count + 1).ToString
            ' The milliseconds are not zero-padded, so 7 ms renders as ".7".
            Dim timestamp As String = DateTime.Now.ToLongTimeString + "." + DateTime.Now.Millisecond.ToString
            Dim loggerLine As New RawLogItem_cls(id, timestamp, level, threadId, thread, message, exception, callsite)
            WriteDebugLine(loggerLine)
        End If
    End Sub

    ''' <summary>
    ''' Must run on the UI thread; the live path marshals first, and the load path starts from a
    ''' click handler.
    ''' </summary>
    Public Overloads Sub WriteDebugLine(ByVal rawLogItem As RawLogItem_cls)
        RawLogItems.Add(rawLogItem)

        Dim lItem As New ListViewItem(rawLogItem.ID)

        Dim newSub As New ListViewItem.ListViewSubItem()
        newSub.Text = rawLogItem.Timestamp
        lItem.SubItems.Add(newSub)

        newSub = New ListViewItem.ListViewSubItem()
        newSub.Text = rawLogItem.level
        lItem.SubItems.Add(newSub)

        newSub = New ListViewItem.ListViewSubItem()
        ' An unnamed thread shows its number instead, e.g. "ID: 12".
        If rawLogItem.thread <> "" Then
            newSub.Text = rawLogItem.thread
        Else
            newSub.Text = "ID: " + rawLogItem.threadId
        End If
        lItem.SubItems.Add(newSub)

        newSub = New ListViewItem.ListViewSubItem()
        newSub.Text = rawLogItem.message
        lItem.SubItems.Add(newSub)

        newSub = New ListViewItem.ListViewSubItem()
        newSub.Text = rawLogItem.callsite.Replace("VALSALOR.PlmJobManager.", "")
        lItem.SubItems.Add(newSub)

        ' The cases match the level names that NLog's ${level} renders; unknown levels fall back
        ' to black.
        Select Case rawLogItem.level
            Case "Trace"
                lItem.ForeColor = System.Drawing.Color.DarkGray
            Case "Debug"
                lItem.ForeColor = System.Drawing.Color.Black
            Case "Info"
                lItem.ForeColor = System.Drawing.Color.Blue
            Case "Warn"
                lItem.ForeColor = System.Drawing.Color.Orange
            Case "Error", "Fatal"
                lItem.ForeColor = System.Drawing.Color.Red
            Case Else
                lItem.ForeColor = System.Drawing.Color.Black
        End Select

        LogItems.Add(lItem)
        ' The row is kept in LogItems even if the current filter hides it.
        AddLogItemToListWithFilter(lItem)

        If rawLogItem.exception <> "" Then
            ' CRLF and bare CR are both turned into LF, and empty pieces are dropped; "A\r\n\r\nB"
            ' yields the two rows "A" and "B".
            Dim exceptionText As String = rawLogItem.exception.Replace(Environment.NewLine, vbLf)
            exceptionText = exceptionText.Replace(vbCr, vbLf)
            Dim lines() As String = exceptionText.Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries)

            For Each Line As String In lines
                lItem = New ListViewItem("")

                newSub = New ListViewItem.ListViewSubItem()
                newSub.Text = ""
                lItem.SubItems.Add(newSub)

                newSub = New ListViewItem.ListViewSubItem()
                newSub.Text = ""
                lItem.SubItems.Add(newSub)

                ' "EXCEPTION" sits where a main row has its thread name, which
                ' AddLogItemToListWithFilter detects through ThreadColumn.Index; this row's
                ' callsite keeps the full namespace.
                newSub = New ListViewItem.ListViewSubItem()
                newSub.Text = "EXCEPTION"
                lItem.SubItems.Add(newSub)

                newSub = New ListViewItem.ListViewSubItem()
                newSub.Text = Line
                lItem.SubItems.Add(newSub)

                newSub = New ListViewItem.ListViewSubItem()
                newSub.Text = rawLogItem.callsite
                lItem.SubItems.Add(newSub)

                LogItems.Add(lItem)
                AddLogItemToListWithFilter(lItem)
            Next Line
        End If
    End Sub

    ''' <summary>
    ''' Only the visible list is rebuilt; LogItems itself is never filtered.
    ''' </summary>
    Private Sub RefreshLogItemList()
        DebugList.Items.Clear()

        For Each LogItem As ListViewItem In LogItems
            AddLogItemToListWithFilter(LogItem)
        Next

    End Sub

    Private Sub AddLogItemToListWithFilter(ByVal LogItem As ListViewItem)
        ' SubItems(0) is the item text itself, so the ID appears twice, e.g.
        ' "4;4;12:00:01.5;Info;Main;hello;Cls.M".
        Dim text As String = GetLogItemFullText(LogItem)

        If Filter_lp.Matches(text) = True Then
            If Highlight_lp.Matches(text) = True Then
                LogItem.BackColor = System.Drawing.Color.Cyan
            Else
                LogItem.BackColor = System.Drawing.Color.White
            End If

            ' Applied after the highlight, so exception rows are always white on red and never
            ' cyan.
            If LogItem.SubItems(Me.ThreadColumn.Index).Text = "EXCEPTION" Then
                LogItem.ForeColor = System.Drawing.Color.White
                LogItem.BackColor = System.Drawing.Color.Red
            End If

            DebugList.Items.Add(LogItem)
            ' Scrolls to every added row, so a full refresh ends at the last visible row.
            LogItem.EnsureVisible()
        End If
    End Sub

    Private Function GetLogItemFullText(ByVal LogItem As ListViewItem) As String
        Dim sb As New StringBuilder

        sb.Append(LogItem.Text)
        For Each SubItem As ListViewItem.ListViewSubItem In LogItem.SubItems
            sb.Append(";"c).Append(SubItem.Text)
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Runs on whichever thread logged the event; events are dropped while no window is current or
    ''' while paused.
    ''' </summary>
    Public Shared Sub LogTargetMethod(ByVal level As String, ByVal threadID As String, ByVal thread As String, ByVal message As String, ByVal exception As String, ByVal callsite As String)
        If CurrentDebugger IsNot Nothing Then
            If Debugger.paused = False Then
                CurrentDebugger.WriteDebugLine(level, threadID, thread, message, exception, callsite)
            End If
        End If
    End Sub

    Private Sub PauseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PauseButton.Click
        Debugger.paused = Not Debugger.paused
        Me.PauseButton.Checked = Debugger.paused
    End Sub

    Private Sub ClearButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearButton.Click
        ClearDebugList()
    End Sub

    Private Sub DebugButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DebugButton.Click
        ' Only Trace is turned off on this rule; Debug and above keep flowing after the
        ' reconfiguration.
        Me.logRule.DisableLoggingForLevel(LogLevel.Trace)
        LogManager.ReconfigExistingLoggers()
        Log.Debug("Trace-Level debugging disabled")
        Me.DebugButton.Checked = True
        Me.TraceButton.Checked = False
    End Sub

    Private Sub TraceButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TraceButton.Click
        ' Trace is enabled before the confirmation line so that the Trace message itself gets
        ' through.
        Me.logRule.EnableLoggingForLevel(LogLevel.Trace)
        LogManager.ReconfigExistingLoggers()
        Log.Trace("Trace-Level debugging enabled")

        Me.DebugButton.Checked = False
        Me.TraceButton.Checked = True
    End Sub

    Private Sub FilterTextbox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles FilterTextbox.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Filtering is applied only on Enter; suppressing the key press keeps Enter from
            ' reaching the textbox.
            Filter_lp.Set(FilterTextbox.Text)
            e.SuppressKeyPress = True

            RefreshLogItemList()
        End If
    End Sub

    Private Sub FilterClearButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FilterClearButton.Click
        ' The textbox and the filter object are cleared together so that the view matches the
        ' empty box.
        FilterTextbox.Text = ""
        Filter_lp.Clear()

        RefreshLogItemList()
    End Sub

    Private Sub HighlightTextbox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles HighlightTextBox.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' The highlight pattern is applied only on Enter, and the rebuild recolours every row
            ' that is shown.
            Highlight_lp.Set(HighlightTextBox.Text)
            e.SuppressKeyPress = True

            RefreshLogItemList()
        End If
    End Sub

    Private Sub HighlightClearButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HighlightClearButton.Click
        ' Clearing resets the highlight, so the refresh returns every shown non-exception row to
        ' white.
        HighlightTextBox.Text = ""
        Highlight_lp.Clear()
        RefreshLogItemList()
    End Sub

End Class
