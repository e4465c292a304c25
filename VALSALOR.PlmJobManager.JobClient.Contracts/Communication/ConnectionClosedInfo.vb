' Holds why a server connection closed, how long to wait before the next connection, and whether a
' system reboot was requested.
Namespace Communication


    Public Structure ConnectionClosedInfo
        Public Reason As ConnectionClosedReason
        Public WaitForNextServerConnection As TimeSpan
        Public RequestedSystemReboot As Boolean

        ''' <summary>
        ''' The text leaves out RequestedSystemReboot and shows the wait as TotalSeconds, so 90
        ''' seconds appears as "90sec.".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return $"Reason={Reason}, WaitForNextServerConnection={WaitForNextServerConnection.TotalSeconds}sec."
        End Function
    End Structure
End Namespace
