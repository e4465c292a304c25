' Stand-in for the outside library RoboSharp (a robocopy wrapper): only the types and members that
' the obsolete ServerProvidedResources.TryMirrorFolder names, so that it compiles. No code can call
' that method, so Start does nothing.
Namespace RoboSharp

    Public Class RoboCommand
        Implements IDisposable

        Public Event OnFileProcessed As EventHandler(Of FileProcessedEventArgs)
        Public Event OnCommandError As EventHandler(Of CommandErrorEventArgs)
        Public Event OnError As EventHandler(Of ErrorEventArgs)

        Public ReadOnly Property CopyOptions As New CopyOptions
        Public ReadOnly Property RetryOptions As New RetryOptions

        Public Sub Start(domain As String, username As String, password As String)
        End Sub

        ''' <summary>
        ''' GetResults here always gives a new result with a zero exit code value, no exit code and
        ''' every flag False, whereas RoboSharp reports the results of the finished run.
        ''' </summary>
        Public Function GetResults() As Results.RoboCopyResults
            Return New Results.RoboCopyResults
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class CopyOptions
        Public Property Source As String
        Public Property Destination As String
        Public Property CopySubdirectoriesIncludingEmpty As Boolean
        Public Property CopyFlags As String
        Public Property Purge As Boolean
    End Class

    Public Class RetryOptions
        Public Property RetryCount As Integer
        Public Property RetryWaitTime As Integer
    End Class

    Public Class FileProcessedEventArgs
        Inherits EventArgs
        Public Property ProcessedFile As String
    End Class

    Public Class CommandErrorEventArgs
        Inherits EventArgs
        Public Property [Error] As String
        Public Property Exception As Exception
    End Class

    Public Class ErrorEventArgs
        Inherits EventArgs
        Public Property [Error] As String
        Public Property ErrorCode As Integer
        Public Property ErrorPath As String
        Public Property ErrorDescription As String
    End Class

End Namespace

Namespace RoboSharp.Results

    Public Class RoboCopyResults
        Public ReadOnly Property Status As New RoboCopyExitStatus
    End Class

    Public Class RoboCopyExitStatus
        Public Property ExitCodeValue As Integer
        Public Property ExitCode As String
        Public Property HasWarnings As Boolean
        Public Property HasErrors As Boolean
        Public Property Successful As Boolean
    End Class

End Namespace
