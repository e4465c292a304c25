' Debug-window contract. WriteDebugLine takes every log field as a plain string, including the
' exception and thread ID.
Namespace UI
Public Interface IDebugger
  Sub Run()
  ' show debug window
  Sub Show()
  ' close debug window
  Sub [Close]()
  ReadOnly Property IsVisible() As Boolean

  Sub WriteDebugLine(level As String, threadID As String, thread As String, message As String, exception As String, callsite As String)

End Interface
End Namespace
