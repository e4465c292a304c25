' Reads the version of server-provided resources and installs a new archive passed as bytes, with
' its file name and version timestamp.
Namespace Core
Public Interface IServerProvidedResources
  Function GetResourcesVersionInformation() As ServerProvidedResourcesVersionInformation
  Sub InstallNewResources(ByVal resourcesArchiveData As Byte(), ByVal resourcesArchiveFileName As String, ByVal versionTimestamp As Date)
End Interface
End Namespace
