' Hands the JobClient service to the Service Control Manager when the process runs without an
' interactive user; from a console it only prints PowerShell commands that install the service and
' set delayed automatic start.
Option Explicit On
Option Strict On

Imports System
Imports System.ServiceProcess
Imports System.Environment
Imports System.Reflection

Public Module Program
   ' The main entry point for the process.
   <MTAThread>
   Sub Main(ByVal args As String())
      ' Built in both branches, so the constructor's event log registration also runs when only
      ' instructions are printed.
      Dim service As New JobClientService(args)

      ' When not running interactively, run as the windows service.
      ' Otherwise only print the installation instructions.
      If Not Environment.UserInteractive Then
         ' Run the method as the windows service.
         ServiceBase.Run(New ServiceBase() {service})
      Else
         Dim exePath As String = System.Reflection.Assembly.GetEntryAssembly.Location

         Console.WriteLine("JobClient Service can only run as a windows service.")
         Console.WriteLine("")
         Console.WriteLine("To install using PowerShell:")
         Console.WriteLine($"  New-Service -Name ""{JobClientService.DefaultServiceName}"" `")
         ' Doubled quotes put literal quotes around the path inside the single-quoted PowerShell
         ' string, so a path with spaces stays one argument.
         Console.WriteLine($"              -BinaryPathName '""{exePath}""' `")
         Console.WriteLine("              -StartupType ""Manual"" <# Automatic, Manual or Disabled #> `")
         Console.WriteLine("              -DisplayName ""addPLM JobClient Service"" `")
         Console.WriteLine("              -Description ""Processes Jobs provided by addPLM JobServer or PLMPerformanceAnalytics""")
         Console.WriteLine("")
         Console.WriteLine("To set automatic delayed start mode using PowerShell:")
         Console.WriteLine($"  Set-Service -Name ""{JobClientService.DefaultServiceName}"" -StartupType ""Automatic""")
         ' DelayedAutostart set to 1 under the service's key delays the Automatic start chosen by
         ' the previous command.
         Console.WriteLine($"  Set-ItemProperty -Path ""HKLM:\SYSTEM\CurrentControlSet\Services\{JobClientService.DefaultServiceName}"" -Name ""DelayedAutostart"" -Value 1")
         Console.WriteLine("")
         Console.WriteLine("")
      End If
   End Sub
End Module
