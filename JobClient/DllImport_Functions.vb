' Declares Win32 entry points used by the console client: a Unicode message box, setting the
' console window icon, and reading the console title into a caller-supplied StringBuilder.
Imports System.Runtime.InteropServices
Imports System.Text

Module DllImport_Functions

  <DllImport("user32.dll", CharSet:=CharSet.Unicode, EntryPoint:="MessageBox")>
  Public Function MessageBox(ByVal hwnd As IntPtr, ByVal text As String, ByVal caption As String, ByVal type As UInteger) As Integer
  End Function

  <DllImport("Kernel32.dll", EntryPoint:="SetConsoleIcon")>
  Public Function SetConsoleIcon(ByVal hicon As IntPtr) As Boolean
  End Function


  ''' <summary>
  ''' Win32 GetConsoleTitle returns the number of characters copied, or 0 on failure, with the error
  ''' code kept for Marshal.GetLastWin32Error.
  ''' </summary>
  <DllImport("kernel32.dll", EntryPoint:="GetConsoleTitle", CharSet:=CharSet.Auto, SetLastError:=True)>
  Public Function GetConsoleTitle(ByVal sb As StringBuilder, ByVal capacity As Integer) As Integer
  End Function

End Module
