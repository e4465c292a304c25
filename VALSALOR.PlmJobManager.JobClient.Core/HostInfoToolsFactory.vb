''' <summary>
''' Returns the Mono host-info tools when the process runs under Mono, and the regular
''' HostInfoTools_cls otherwise.
''' </summary>
Public Class HostInfoToolsFactory

	Public Shared Function GetInstance() As IHostInfoTools_cls
		If Not VALSALOR.Tools.JF_Tools.IsRunningInMono Then
			Return New HostInfoTools_cls
		Else
			Return New MonoHostInfoTools_cls
		End If
	End Function
End Class
