' Starts the console job client as a single instance. Main asks SingleInstanceLock for the lock
' using the command-line arguments, and only the first instance runs the client while holding it.
' A later instance shows a red refusal message instead. MainCmdJobClientStart hooks the
' unhandled-exception handler first, sizes the console and moves it to the bottom-left of the
' Windows work area through user32 calls. It then builds the application around a ConsoleUI_cls
' and blocks in its Run. The handler appends the error to a temp log, prints the exception chain
' through PrintException, and pauses so the output stays readable.
Imports VALSALOR.PlmJobManager.JobClient.UI
Imports VALSALOR.Tools.ConsoleTools
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Reflection
Imports VALSALOR.Tools

Module JobClientStart

    Const SWP_NOSIZE As Integer = 1
    Const SPI_GETWORKAREA As Integer = 48

    Const HWND_TOP As Integer = 0
    Const SWP_NOZORDER As Integer = 4

    Dim mutex As New Mutex(True, "{34576820-3DE7-41FA-BA38-03AA80288CC6}")

    <DllImport("user32", EntryPoint:="SystemParametersInfoA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Private Function SystemParametersInfo(uiAction As Integer, uiParam As Integer, ByRef pvParam As RECT, fWinIni As Integer) As Integer
    End Function
    ' получаем HWND
    <DllImport("kernel32.dll", ExactSpelling:=True)>
    Private Function GetConsoleWindow() As IntPtr
    End Function
    ' получаем размер окна приложения
    <DllImport("user32.dll")>
    Private Function GetWindowRect(
            ByVal hWnd As IntPtr,
            ByRef lpRect As RECT) As Boolean
    End Function
    ' перемещаем окно
    <DllImport("user32.dll")>
    Private Function SetWindowPos(
            ByVal hWnd As IntPtr,
            ByVal hWndInsertAfter As Integer,
            ByVal x As Integer,
            ByVal Y As Integer,
            ByVal cx As Integer,
            ByVal cy As Integer,
            ByVal wFlags As Integer) As IntPtr
    End Function

    <MTAThread>
    Sub Main()

        Dim args() As String = My.Application.CommandLineArgs.ToArray

        Dim sglInstLock As SingleInstanceLock = Nothing
        ' TryAcquire reports through its return value whether this process got the lock, and it
        ' hands the lock back through the ByRef argument.
        Dim firstInstance As Boolean = SingleInstanceLock.TryAcquire(args, sglInstLock)

        If firstInstance Then
            ' The Using block releases the lock only after the client's main UI has returned.
            Using sglInstLock
                MainCmdJobClientStart()
            End Using
        Else
            Dim msg As String
            msg = String.Format("{0}{1} JobClient:Start NO,{2} - because only one instance at a time is allowed.{3}", vbNewLine, vbNewLine, vbNewLine, vbNewLine)
            Call New ConsoleUI_cls(My.Application.CommandLineArgs).SetWindowTitleAndBackgroundColor()
            Console.ForegroundColor = ConsoleColor.Red
            Console.Beep()
            ' ConsoleTools.Timeout gets 10000 along with the message to show.
            ConsoleTools.Timeout(10000, msg)
        End If

    End Sub

    Sub MainCmdJobClientStart()

        ' This is registered before any window or builder work, so failures in those steps are
        ' logged too.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf HandleAppDomainUnhandledException

        Thread.CurrentThread.Name = "Start"

        ' The window is capped at 120 columns and 20 rows. A screen allowing 200 columns gives
        ' 120, while one allowing 100 keeps 100.
        Dim largestWindowWidth As Integer = If(Console.LargestWindowWidth >= 120, 120, Console.LargestWindowWidth)
        Dim largestWindowHeight As Integer = If(Console.LargestWindowHeight >= 20, 20, Console.LargestWindowHeight)

        ' The two listed machine names keep their current window size, and every other machine is
        ' resized.
        Select Case My.Computer.Name.ToUpper

            Case "WORKSTATION-11", "VALSALOR-35"

            Case Else
                Console.SetWindowSize(largestWindowWidth, largestWindowHeight)

        End Select
        Console.SetWindowPosition(0, 0)

        ' The native placement calls run only when JF_Tools.IsRunningInMono returns False.
        If Not JF_Tools.IsRunningInMono() Then

            ' Получаем размер доступной области экрана (без учета панели задач и других элементов Windows)
            Dim rc As RECT
            SystemParametersInfo(SPI_GETWORKAREA, 0, rc, 0)
            Dim hWnd As IntPtr
            hWnd = GetConsoleWindow()
            Dim myRect As RECT
            ' Example: if the work area bottom is 1040 and the window is 500 high, Y becomes 540,
            ' so the window sits flush on the taskbar edge. SWP_NOSIZE makes the zero width and
            ' height arguments ignored.
            If (GetWindowRect(hWnd, myRect)) Then
                ' Перемещаем окно в нижний левый угол (с учетом размера окна)
                SetWindowPos(hWnd, HWND_TOP, rc.Left, rc.Bottom - myRect.Height, 0, 0, SWP_NOSIZE)

            End If

        End If

        Dim jobClientUI As IUserInterface = New ConsoleUI_cls(My.Application.CommandLineArgs)

        Using Builder As New ApplicationBuilder
            ' BuildAndRun receives the same UI instance whose Run is then called. The builder is
            ' disposed only after Run returns.
            Builder.BuildAndRun(My.Application.CommandLineArgs, jobClientUI)
            'This calls the Run method of the project as a main UI. This method will block until the user or application exits the main UI.
            jobClientUI.Run()

        End Using

    End Sub

    ''' <summary>
    ''' The log is written before anything is printed, so the details are kept even if console
    ''' output fails.
    ''' </summary>
    Private Sub HandleAppDomainUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        Dim sb As New Text.StringBuilder
        sb.AppendLine().AppendLine().AppendFormat("{0:dd.MM.yyyy HH:mm:ss} - Program terminated caused by the following unhandled exception:", DateTime.Now).AppendLine().Append("                      ---------------------------------------------------------------").AppendLine()
        sb.AppendFormat("IsTerminating: {0}", e.IsTerminating).AppendLine()
        sb.AppendFormat("{0}", e.ExceptionObject)
        ' A fixed file name in the temp folder means AppendAllText adds to it across runs and
        ' creates it if it is missing.
        Dim LogFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "JobClient_UnhandledException.log")
        IO.File.AppendAllText(LogFile, sb.ToString)
        ' ExceptionObject is not guaranteed to be an Exception, so the console details are printed
        ' only when the cast succeeds.
        Dim ex As Exception = TryCast(e.ExceptionObject, Exception)
        If ex IsNot Nothing Then PrintException(ex)
        Console.ForegroundColor = ConsoleColor.White
        Console.WriteLine()
        Console.WriteLine()
        Console.WriteLine("The exception occured at {0:dd.MM.yyyy HH:mm:ss}. The details were saved to the following file:", DateTime.Now)
        Console.WriteLine("{0}", LogFile)
        Console.WriteLine(StrF.ObjTxt("JobClient exit in", "120 (sec) automatically", 34))
        Console.WriteLine()
        ' The thread sleeps 120000 ms, the 120 seconds announced above, so the console stays
        ' visible before the process ends.
        Threading.Thread.Sleep(120000)
    End Sub


    ''' <summary>
    ''' Prints the type and message of the outer exception and of each nested inner exception,
    ''' followed only by the outer stack trace.
    ''' </summary>
    Sub PrintException(ex As Exception)

        Console.ForegroundColor = System.ConsoleColor.Red
        Console.WriteLine()
        Console.WriteLine("The following unexpected fatal error occoured:")
        Console.WriteLine("----------------------------------------------")

        Console.WriteLine()
        Console.WriteLine("Exception: {0}", ex.GetType().Name)
        Console.WriteLine("Message:   {0}", ex.Message)
        Console.WriteLine()

        Dim innerException As Exception = ex.InnerException
        ' The loop follows InnerException until it reaches Nothing, so a chain of any depth is
        ' listed from outermost to innermost.
        While innerException IsNot Nothing
            Console.WriteLine("innerException: {0}", innerException.GetType().Name)
            Console.WriteLine("innerMessage:   {0}", innerException.Message)
            Console.WriteLine()
            innerException = innerException.InnerException
        End While

        Console.WriteLine("Stack Trace:")
        Console.WriteLine(ex.StackTrace)
        Console.WriteLine()

    End Sub

End Module
