''' <summary>
''' The MDI child of WinFormsGUI that shows one running job's lines.
''' </summary>
Public Class JobExecuteForm
    Inherits Form

    Private ReadOnly JobInput As IO.StreamWriter
    Private ReadOnly Output As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False}

    ''' <param name="jobInput">the job's standard input, Nothing where it is not redirected</param>
    Public Sub New(jobInput As IO.StreamWriter)
        Me.JobInput = jobInput
        Controls.Add(Output)
    End Sub

    Public Sub WriteLine(line As String)
        Output.AppendText(line & Environment.NewLine)
    End Sub
End Class
