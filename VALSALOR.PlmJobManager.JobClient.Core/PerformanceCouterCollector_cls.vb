' Samples CPU load and free RAM at a fixed interval on the thread that calls Run, keeping the
' latest 600 values of each in ring buffers guarded by separate reader-writer locks. Readers ask
' for a time span, which is turned into a sample count. RequestStop sets a locked flag that Run
' polls every millisecond, so Run returns shortly after.
Imports System.Threading
Imports System.Threading.Thread

Public Class PerformanceCouterCollector_cls
    Implements IPerformanceCouterCollector_cls

    ''' <summary>
    ''' Samples kept per metric; at 1000 ms per sample this covers ten minutes.
    ''' </summary>
    Const BufferSize = 600

    Private CpuUsageHistory As New RingBuffer(Of Single)(BufferSize)
    Private FreeRamHistory As New RingBuffer(Of Single)(BufferSize)
    Private CpuUsageHistoryLock As New ReaderWriterLock()
    Private FreeRamHistoryLock As New ReaderWriterLock()
    Private CollectIntervalMilliseconds As Integer
    Private HostInfoTools As IHostInfoTools_cls
    Private StopRequested As Boolean = False
    Private StopRequestedLock As New ReaderWriterLock()

    Public Sub New(ByVal CollectIntervalMilliseconds As Integer, ByVal HostInfoTools As IHostInfoTools_cls)
        Me.CollectIntervalMilliseconds = CollectIntervalMilliseconds
        Me.HostInfoTools = HostInfoTools
    End Sub

    Public Function GetCpuUsageHistory(ByVal TimeSpan As TimeSpan) As IEnumerable(Of Single) Implements IPerformanceCouterCollector_cls.GetCpuUsageHistory
        Try
            CpuUsageHistoryLock.AcquireReaderLock(10)
            ' The span becomes a sample count, e.g. 60 s at a 1000 ms interval gives 60;
            ' RingBuffer caps it at its size and current fill.
            Dim result = CpuUsageHistory.GetLastNItems(CInt(TimeSpan.TotalMilliseconds / CollectIntervalMilliseconds))
            CpuUsageHistoryLock.ReleaseReaderLock()
            Return result
        Catch ex As ApplicationException
        End Try
        Return New List(Of Single)
    End Function

    Public Function GetFreeRamHistory(ByVal TimeSpan As TimeSpan) As IEnumerable(Of Single) Implements IPerformanceCouterCollector_cls.GetFreeRamHistory
        Try
            FreeRamHistoryLock.AcquireReaderLock(10)
            Dim result = FreeRamHistory.GetLastNItems(CInt(TimeSpan.TotalMilliseconds / CollectIntervalMilliseconds))
            FreeRamHistoryLock.ReleaseReaderLock()
            Return result
        Catch ex As ApplicationException
        End Try
        Return New List(Of Single)
    End Function

    Public Sub Run() Implements IPerformanceCouterCollector_cls.Run
        Dim value As Single
        Dim sw As New Stopwatch()
        Do
            ' Timing starts before sampling, so the time spent sampling counts against the
            ' interval rather than adding to it.
            sw.Reset()
            sw.Start()
            value = HostInfoTools.GetCpuUsage()
            Try
                CpuUsageHistoryLock.AcquireWriterLock(10)
                CpuUsageHistory.Put(value)
                CpuUsageHistoryLock.ReleaseWriterLock()
            Catch ex As ApplicationException
            End Try
            Try
                value = HostInfoTools.GetFreeRamSizeMB()
                FreeRamHistoryLock.AcquireWriterLock(10)
                FreeRamHistory.Put(value)
                FreeRamHistoryLock.ReleaseWriterLock()
            Catch ex As ApplicationException
            End Try
            Do
                If GetStopRequested() Then
                    Exit Do
                End If
                ' Sleeping in 1 ms steps lets a stop request end the wait early instead of after a
                ' full interval.
                Sleep(1)
            Loop While sw.ElapsedMilliseconds < CollectIntervalMilliseconds
        Loop While Not (GetStopRequested())

    End Sub

    Public Sub RequestStop() Implements IPerformanceCouterCollector_cls.RequestStop
        ' Waits up to 1 s for the lock; a timeout would throw ApplicationException to the caller.
        StopRequestedLock.AcquireWriterLock(1000)
        StopRequested = True
        StopRequestedLock.ReleaseWriterLock()
    End Sub

    Private Function GetStopRequested() As Boolean
        Try
            ' With a zero timeout a contended lock reports False, and Run checks again on its next
            ' poll.
            StopRequestedLock.AcquireReaderLock(0)
            Dim result = StopRequested
            StopRequestedLock.ReleaseReaderLock()
            Return result
        Catch ex As ApplicationException
        End Try
        Return False
    End Function

End Class
