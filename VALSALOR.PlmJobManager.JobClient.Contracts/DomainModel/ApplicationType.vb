' Kind of host the client runs as: console, Windows Forms or Windows service.
Namespace DomainModel
Public Enum ApplicationType
  Console
  WinForms
  WinService
End Enum
End Namespace
