' Single-method contract through which components get the client's Settings_cls.
Imports VALSALOR.PlmJobManager.JobClient.DomainModel

Namespace Core
Public Interface ISettingsManager_cls

  Function GetSettings() As Settings_cls

End Interface
End Namespace
