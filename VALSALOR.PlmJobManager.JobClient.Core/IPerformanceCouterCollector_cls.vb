''' <summary>
''' Contract for a collector that runs until asked to stop and returns CPU usage and free RAM
''' samples covering a given time span.
''' </summary>
Public Interface IPerformanceCouterCollector_cls
    Sub Run()
    Sub RequestStop()
    Function GetCpuUsageHistory(ByVal TimeSpan As TimeSpan) As IEnumerable(Of Single)
    Function GetFreeRamHistory(ByVal TimeSpan As TimeSpan) As IEnumerable(Of Single)
End Interface
