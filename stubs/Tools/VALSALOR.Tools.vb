' Stand-in for the outside library VALSALOR.Tools: only the members the JobClient calls, written
' from its callers.
Imports System.IO
Imports System.Xml.Serialization

Namespace VALSALOR.Tools

    Public Class JF_Tools
        Public Shared Function IsRunningInMono() As Boolean
            Return Type.GetType("Mono.Runtime") IsNot Nothing
        End Function

        Public Shared Function ObjectToXml(Of T)(obj As T) As String
            Using writer As New StringWriter
                Call New XmlSerializer(GetType(T)).Serialize(writer, obj)
                Return writer.ToString
            End Using
        End Function

        Public Shared Function ObjectFromXml(Of T)(xml As String) As T
            Using reader As New StringReader(xml)
                Return DirectCast(New XmlSerializer(GetType(T)).Deserialize(reader), T)
            End Using
        End Function
    End Class

    ''' <summary>
    ''' One Unity container shared by the whole process.
    ''' </summary>
    Public Class JF_Unity
        Private Shared ReadOnly Container As Global.Unity.IUnityContainer = New Global.Unity.UnityContainer

        Public Shared Function GetUnityContainer() As Global.Unity.IUnityContainer
            Return Container
        End Function
    End Class

    Public Class JF_ToolsString
        ''' <summary>
        ''' Replaces %NAME% with the value of the environment variable NAME.
        ''' </summary>
        Public Shared Function StringEnvironValuesGet(text As String) As String
            Return Environment.ExpandEnvironmentVariables(text)
        End Function
    End Class

    Public Class JF_Time_cls
        ''' <summary>
        ''' Shows at most partCount parts (d, h, min, s) from the largest one that is not zero,
        ''' then the total minutes in numberFormat between the two brackets, e.g. "1h 5min 30s (65.50)".
        ''' </summary>
        Public Shared Function DurationOfTimeSpann_toStr(duration As TimeSpan, partCount As Integer, numberFormat As String, openBracket As String, closeBracket As String) As String
            Dim parts = {(duration.Days, "d"), (duration.Hours, "h"), (duration.Minutes, "min"), (duration.Seconds, "s")}
            Dim shown = parts.SkipWhile(Function(p) p.Item1 = 0).Take(partCount).Select(Function(p) $"{p.Item1}{p.Item2}").ToList
            If shown.Count = 0 Then shown.Add("0s")
            Return $"{String.Join(" ", shown)} {openBracket}{duration.TotalMinutes.ToString(numberFormat)}{closeBracket}"
        End Function
    End Class

    Public Class JF_Tools_OS
        Public Class OsInfo
            Public Shared ReadOnly Property Is64BitOperatingSystem As Boolean
                Get
                    Return Environment.Is64BitOperatingSystem
                End Get
            End Property
        End Class
    End Class

End Namespace

Namespace VALSALOR.Tools

    Public NotInheritable Class ConsoleTools
        ''' <summary>
        ''' Prints the message and counts the seconds down until the time is over.
        ''' </summary>
        Public Shared Sub Timeout(milliseconds As Integer, message As String)
            Console.WriteLine(message)
            Dim endTime = Date.Now.AddMilliseconds(milliseconds)
            Do While Date.Now < endTime
                Console.Write(vbCr & StrF.ObjTxt("exit in", $"{Math.Ceiling((endTime - Date.Now).TotalSeconds)} (sec)  ", 20))
                Threading.Thread.Sleep(Math.Min(1000, Math.Max(1, CInt((endTime - Date.Now).TotalMilliseconds))))
            Loop
            Console.WriteLine()
        End Sub

    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer

        Public ReadOnly Property Height As Integer
            Get
                Return Bottom - Top
            End Get
        End Property
    End Structure

    Public Class StrF
        ''' <summary>
        ''' The label padded with dots to the width, then ": " and the value.
        ''' </summary>
        Public Shared Function ObjTxt(label As String, value As String, width As Integer) As String
            Return label.PadRight(width, "."c) & ": " & value
        End Function
    End Class
    End Class

End Namespace

Namespace Jf.Library.Tools.Filesystem
    Public Class PathOperations
        ''' <summary>
        ''' The full path of an existing file or folder; False for an empty or missing one.
        ''' </summary>
        Public Shared Function TryResolveFinalPath(path As String, ByRef finalPath As String) As Boolean
            If String.IsNullOrEmpty(path) Then Return False
            Try
                Dim fullPath = IO.Path.GetFullPath(path)
                If Not (Directory.Exists(fullPath) OrElse File.Exists(fullPath)) Then Return False
                finalPath = fullPath
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class
End Namespace
