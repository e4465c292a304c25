' Stand-in for the outside library RoboSharp (a robocopy wrapper): only what the obsolete
' ServerProvidedResources.TryMirrorFolder names. Start mirrors the source folder into the target.
Imports System.IO

Namespace RoboSharp

    Public Class RoboCommand
        Implements IDisposable

        Public Event OnFileProcessed As EventHandler(Of FileProcessedEventArgs)
        Public Event OnCommandError As EventHandler(Of CommandErrorEventArgs)
        Public Event OnError As EventHandler(Of ErrorEventArgs)

        Public ReadOnly Property CopyOptions As New CopyOptions
        Public ReadOnly Property RetryOptions As New RetryOptions
        Private Results As New Results.RoboCopyResults

        Public Sub Start(domain As String, username As String, password As String)
            Try
                Results.Status.ExitCodeValue = Mirror(New DirectoryInfo(CopyOptions.Source), New DirectoryInfo(CopyOptions.Destination))
            Catch ex As Exception
                Results.Status.ExitCodeValue = 16
                RaiseEvent OnCommandError(Me, New CommandErrorEventArgs With {.Error = ex.Message, .Exception = ex})
            End Try
        End Sub

        Private Function Mirror(source As DirectoryInfo, target As DirectoryInfo) As Integer
            Dim code = 0
            target.Create()
            For Each file In source.GetFiles
                Try
                    file.CopyTo(Path.Combine(target.FullName, file.Name), True)
                    code = code Or 1
                    RaiseEvent OnFileProcessed(Me, New FileProcessedEventArgs With {.ProcessedFile = file.FullName})
                Catch ex As IOException
                    code = code Or 8
                    RaiseEvent OnError(Me, New ErrorEventArgs With {.Error = ex.Message, .ErrorCode = ex.HResult, .ErrorPath = file.FullName, .ErrorDescription = ex.ToString})
                End Try
            Next
            If CopyOptions.CopySubdirectoriesIncludingEmpty Then
                For Each subDir In source.GetDirectories
                    code = code Or Mirror(subDir, New DirectoryInfo(Path.Combine(target.FullName, subDir.Name)))
                Next
            End If
            If CopyOptions.Purge Then
                For Each extra In target.GetFileSystemInfos.Where(Function(x) Not File.Exists(Path.Combine(source.FullName, x.Name)) AndAlso Not Directory.Exists(Path.Combine(source.FullName, x.Name)))
                    If TypeOf extra Is DirectoryInfo Then DirectCast(extra, DirectoryInfo).Delete(True) Else extra.Delete()
                    code = code Or 2
                Next
            End If
            Return code
        End Function

        Public Function GetResults() As Results.RoboCopyResults
            Return Results
        End Function

        Public Overrides Function ToString() As String
            Return $"""{CopyOptions.Source}"" ""{CopyOptions.Destination}"" /COPY:{CopyOptions.CopyFlags}{If(CopyOptions.CopySubdirectoriesIncludingEmpty, " /E", "")}{If(CopyOptions.Purge, " /PURGE", "")} /R:{RetryOptions.RetryCount} /W:{RetryOptions.RetryWaitTime}"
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

    ''' <summary>
    ''' Robocopy's exit code bits: 1 copied, 2 extra, 8 failed, 16 fatal.
    ''' </summary>
    Public Class RoboCopyExitStatus
        Public Property ExitCodeValue As Integer

        Public ReadOnly Property ExitCode As String
            Get
                Return If(HasErrors, "Failed", If(HasWarnings, "Extra", "Success"))
            End Get
        End Property

        Public ReadOnly Property HasWarnings As Boolean
            Get
                Return (ExitCodeValue And 2) <> 0
            End Get
        End Property

        Public ReadOnly Property HasErrors As Boolean
            Get
                Return ExitCodeValue >= 8
            End Get
        End Property

        Public ReadOnly Property Successful As Boolean
            Get
                Return ExitCodeValue < 8
            End Get
        End Property
    End Class

End Namespace
