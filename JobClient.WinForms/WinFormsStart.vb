''' <summary>
''' The WinForms program: the window as the JobClient's user interface.
''' </summary>
Module WinFormsStart
    <STAThread>
    Sub Main(args As String())
        Dim gui As New WinFormsGUI
        Using builder As New ApplicationBuilder
            builder.BuildAndRun(Array.AsReadOnly(args), gui)
            gui.Run()
        End Using
    End Sub
End Module
