Imports System.Threading

''' <summary>
''' A class which takes a message of type T and does the work asynchronously
''' </summary>
Public Class EBCAsynchronizer(Of T)

    Public Sub ProcessAsync(ByVal msg As T)
        ' Each message runs on its own thread-pool item, so the order of handling between messages
        ' is not guaranteed.
        ThreadPool.QueueUserWorkItem(Function(x) OnAsyncProcessingFunction(msg))
    End Sub

    Private Function OnAsyncProcessingFunction(ByVal msg As T) As Object
        'Called on another thread.
        RaiseEvent OnAsyncProcessing(msg)
        Return Nothing
    End Function

    Public Event OnAsyncProcessing As Action(Of T)
End Class
