Imports System.Threading

''' <summary>
''' A class which takes a message of type T and and synchronizes back into the main (gui) thread
''' Automatically copies the senders synchronization context
''' </summary>
Public Class EBCSyncContextSwitcher(Of T)
    ''' <summary>
    ''' Captures the context of the constructing thread, normally the GUI thread.
    ''' </summary>
    Private ReadOnly ctx As SynchronizationContext = SynchronizationContext.Current
    Private log As NLog.Logger = NLog.LogManager.GetCurrentClassLogger

    Public Sub Process(ByVal msg As T)
        If ctx IsNot Nothing Then
            Try
                ' Send blocks the caller until the handlers finish. Handler exceptions are only
                ' logged here, but without a context they reach the caller.
                ctx.Send(Function(x) OnMessageFunction(msg), Nothing)
            Catch ex As Exception
                log.Warn(ex, "Exception while trying to send informations to GUI-Thread via ContextSwitcher!")
            End Try
        Else
            OnMessageFunction(msg)
        End If
    End Sub

    Private Function OnMessageFunction(ByVal msg As T) As Object
        RaiseEvent OnMessage(msg)
        Return Nothing
    End Function

    Public Event OnMessage As Action(Of T)
End Class
