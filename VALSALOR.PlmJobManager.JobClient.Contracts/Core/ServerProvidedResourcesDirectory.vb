' Pairs a directory path with the version timestamp it belongs to, and lets callers check for the
' directory and create it on demand.
Namespace Core
    ''' <summary>
    ''' Bereitstellung Verzeichnis (... ServerProvidedResourcesVersions ...)
    ''' </summary>
    Public Class ServerProvidedResourcesDirectory
        Private _VersionTimestamp As Date
        Private _Directory As System.IO.DirectoryInfo

        Public Sub New(path As String, versionTimestamp As Date)
            _Directory = New System.IO.DirectoryInfo(path)
            _VersionTimestamp = versionTimestamp
        End Sub

        Public ReadOnly Property VersionTimestamp As Date
            Get
                Return _VersionTimestamp
            End Get
        End Property

        Public ReadOnly Property Directory As System.IO.DirectoryInfo
            Get
                Return _Directory
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return Directory.FullName
            End Get
        End Property

        Public ReadOnly Property Exists As Boolean
            Get
                ' DirectoryInfo caches its state after the first query. Refreshing first means a
                ' directory created or deleted elsewhere since then is reported correctly.
                Directory.Refresh()
                Return Directory.Exists
            End Get
        End Property

        Public Sub Create()
            ' Goes through Exists, and therefore through a fresh Refresh, so the directory is only
            ' created when it is actually missing at this moment.
            If Not Exists Then Directory.Create()
        End Sub
    End Class
End Namespace
