' Stand-in for the JobServer (a server that commands other machines): a plain program on
' 127.0.0.1 that hands out the jobs a tester puts in its folder, stores the JobLog zips that come
' back and sends a message, a mode change or a resources archive where the tester gives one.
'
'   JobServer.exe /Port 36143 /Folder DIR [/Wait seconds]
'   DIR/jobs/NAME/        a job: its files and _command.txt, the program (line 1) and its arguments (line 2)
'   DIR/results/          the JobLog zips that came back
'   DIR/message.txt       sent with the next connection, then deleted
'   DIR/mode.txt          a client mode name (e.g. Stand), sent with the next connection, then deleted
'   DIR/resources/*.zip   the newest one goes to every client whose HostInfo names another version
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports VALSALOR.PlmJobManager.JobServer.ClientCommunication

Module JobServerStandIn
    Private Folder As String
    Private Wait As TimeSpan
    Private JobNumberLast As Integer

    Sub Main(args As String())
        Dim port = CInt(Arg(args, "Port", "36143"))
        Folder = Path.GetFullPath(Arg(args, "Folder", "JobServerData"))
        Wait = TimeSpan.FromSeconds(CDbl(Arg(args, "Wait", "5")))
        For Each subFolder In {"jobs", "results", "resources"}
            Directory.CreateDirectory(Path.Combine(Folder, subFolder))
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        listener.Start()
        Print($"JobServer stand-in on 127.0.0.1:{port}, folder {Folder}")
        Do
            Using client = listener.AcceptTcpClient()
                Try
                    client.GetStream.ReadTimeout = 60000
                    Exchange(client.GetStream)
                Catch ex As Exception
                    Print($"exchange failed: {ex.Message}")
                End Try
            End Using
        Loop
    End Sub

    Private Function Arg(args As String(), name As String, defaultValue As String) As String
        Dim index = Array.FindIndex(args, Function(a) a.Equals("/" & name, StringComparison.OrdinalIgnoreCase))
        Return If(index >= 0 AndAlso index + 1 < args.Length, args(index + 1), defaultValue)
    End Function

    Private Sub Print(text As String)
        Console.WriteLine($"{Date.Now:HH:mm:ss} {text}")
    End Sub

    Private Sub Exchange(stream As NetworkStream)
        Dim hostInfo = Receive(stream).HostInfo
        Print($"HostInfo from {hostInfo.HostName}: mode {hostInfo.JobClientMode}, running jobs {If(hostInfo.ExecutingJobsCurrent?.Length, 0)}, resources version {hostInfo.ServerProvidedResourcesCurrentVersionTimestamp}")
        Do
            Dim paket = Receive(stream)
            Select Case paket.PaketType
                Case PaketTyp.SendJobEnd
                    File.WriteAllBytes(Path.Combine(Folder, "results", Path.GetFileName(paket.FileName)), paket.Data)
                    Print($"JobLog of {paket.ExecutedJobInfo.Name} stored: results/{paket.FileName}")
                    Send(stream, New TransportPaket_cls With {.PaketType = PaketTyp.SendJobEnd})
                Case PaketTyp.GetJob
                    Dim job = NextJob()
                    Print(If(job Is Nothing, "GetJob: no job waiting", $"GetJob: {job.JobPaketName} handed out"))
                    Send(stream, New TransportPaket_cls With {.PaketType = PaketTyp.GetJob, .JobToExecute = job})
                Case PaketTyp.ConnectionEnd
                    SendClosingPakets(stream, hostInfo)
                    Exit Do
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' The first job folder by name, zipped; the folder is gone once handed out.
    ''' </summary>
    Private Function NextJob() As JobToExecute_cls
        Dim jobFolder = New DirectoryInfo(Path.Combine(Folder, "jobs")).GetDirectories.OrderBy(Function(d) d.Name).FirstOrDefault
        If jobFolder Is Nothing Then Return Nothing
        Dim command = File.ReadAllLines(Path.Combine(jobFolder.FullName, "_command.txt"))
        Dim zip = Path.GetTempFileName
        File.Delete(zip)
        ZipFile.CreateFromDirectory(jobFolder.FullName, zip)
        JobNumberLast += 1
        Dim job As New JobToExecute_cls With {.JobNumber = JobNumberLast, .JobPaketName = jobFolder.Name, .ExecuteFileName = command(0),
                                              .ExecuteArguments = If(command.Length > 1, command(1), ""), .JobFilesZip = File.ReadAllBytes(zip)}
        File.Delete(zip)
        jobFolder.Delete(True)
        Return job
    End Function

    Private Sub SendClosingPakets(stream As NetworkStream, hostInfo As HostInfo_cls)
        Dim messageFile = Path.Combine(Folder, "message.txt")
        If File.Exists(messageFile) Then
            Send(stream, New TransportPaket_cls With {.PaketType = PaketTyp.Message, .Message = File.ReadAllText(messageFile).Trim})
            File.Delete(messageFile)
            Print("message sent")
        End If
        Dim modeFile = Path.Combine(Folder, "mode.txt")
        If File.Exists(modeFile) Then
            Dim mode = DirectCast([Enum].Parse(GetType(HostInfo_cls.ClientMode), File.ReadAllText(modeFile).Trim, True), HostInfo_cls.ClientMode)
            Send(stream, New TransportPaket_cls With {.PaketType = PaketTyp.ChangeJobClientMode, .JobClientMode = mode})
            File.Delete(modeFile)
            Print($"mode change to {mode} sent")
        End If
        Dim resources = New DirectoryInfo(Path.Combine(Folder, "resources")).GetFiles("*.zip").OrderByDescending(Function(f) f.LastWriteTime).FirstOrDefault
        If resources IsNot Nothing Then
            Dim version = resources.LastWriteTime.AddTicks(-(resources.LastWriteTime.Ticks Mod TimeSpan.TicksPerSecond))
            If Not hostInfo.ServerProvidedResourcesCurrentVersionTimestamp.Equals(version) Then
                Send(stream, New TransportPaket_cls With {.PaketType = PaketTyp.ServerProvidedResources, .FileName = resources.Name, .Data = File.ReadAllBytes(resources.FullName), .VersionTimestamp = version})
                Print($"resources {resources.Name} version {version} sent")
            End If
        End If
        Send(stream, New TransportPaket_cls With {.PaketType = PaketTyp.ConnectionEnd, .WaitForNextServerConnection = Wait})
    End Sub

    Private Sub Send(stream As Stream, paket As TransportPaket_cls)
        Dim bytes = paket.ToBytes
        Dim writer As New BinaryWriter(stream)
        writer.Write(bytes.Length)
        writer.Write(paket.CarriesFile)
        writer.Write(bytes)
    End Sub

    Private Function Receive(stream As Stream) As TransportPaket_cls
        Dim reader As New BinaryReader(stream)
        Dim length = reader.ReadInt32
        reader.ReadBoolean()
        Return TransportPaket_cls.FromBytes(reader.ReadBytes(length))
    End Function
End Module
