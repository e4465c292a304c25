' Bundles one transfer's direction, progress, transported packet and success flag into a single
' mutable object that callers fill and read.
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication

Namespace Communication
   Public Class TransferInfo_cls
      Public Direction As TransferDirection
      Public Progress As SendAndReceiveProgress
      Public TransportPaket As TransportPaket_cls
      Public Successful As Boolean
   End Class
End Namespace
