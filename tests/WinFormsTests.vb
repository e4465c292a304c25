Imports System.Threading
Imports VALSALOR.PlmJobManager.JobClient
Imports VALSALOR.PlmJobManager.JobClient.UI

Public Class WinFormsTests

    Private Function ToolButton(gui As WinFormsGUI, caption As String) As ToolStripItem
        Return gui.Controls.OfType(Of Infragistics.Win.UltraWinToolbars.UltraToolbarsDockArea).SelectMany(Function(area) area.Controls.OfType(Of ToolStrip)).
            SelectMany(Function(strip) strip.Items.Cast(Of ToolStripItem)).First(Function(item) item.Text = caption)
    End Function

    ''' <summary>
    ''' The window as the WinForms program starts it: a job from the stand-in gets its tab until it
    ''' ends, Test changes the mode in the title, Exit ends the program.
    ''' </summary>
    <Fact>
    Public Sub WindowShowsJobsChangesModeAndExits()
        StartStandIn()
        CleanDataFolder()
        AddJob("gui", "echo line from the gui job" & vbLf & "sleep 2")
        Dim gui As WinFormsGUI = Nothing
        Dim running = UiThread.Run(Sub()
                                       ' as on the program's main thread, not the test's context
                                       SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
                                       Dim window As New WinFormsGUI
                                       Using builder As New ApplicationBuilder
                                           builder.BuildAndRun(Args, window)
                                           gui = window
                                           window.Run()
                                       End Using
                                   End Sub)
        Try
            Assert.True(WaitFor(Function() gui IsNot Nothing AndAlso gui.IsHandleCreated AndAlso CStr(gui.Invoke(Function() gui.Text)).EndsWith("Automatic")), $"title: {gui?.Text}, handle: {gui?.IsHandleCreated}")
            Assert.True(WaitFor(Function() CBool(gui.Invoke(Function() gui.MdiChildren.Any(Function(f) f.Text = "gui")))))
            Assert.True(WaitFor(Function() File.Exists(Path.Combine(ServerFolder, "results", "gui_JobLog.zip"))))
            Assert.True(WaitFor(Function() CBool(gui.Invoke(Function() gui.MdiChildren.Length = 0))))

            gui.Invoke(Sub() ToolButton(gui, "Test").PerformClick())
            Assert.EndsWith("Debug", CStr(gui.Invoke(Function() gui.Text)))
            gui.Invoke(Sub() ToolButton(gui, "Exit").PerformClick())
            Assert.True(running.Wait(10000))
        Finally
            If Not running.IsCompleted AndAlso gui IsNot Nothing Then gui.BeginInvoke(Sub() gui.Close())
            ' The log lines of later tests go to a console UI again, not to the ended window's thread.
            Build(New TestConsoleUI).Dispose()
        End Try
    End Sub

End Class
