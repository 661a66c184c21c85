''' <summary>
''' Stand-in for the host program's HTTPJolie plug-in, which runs inside a Windows program that is
''' not rebuilt here. It serves the commands that clsJolie sends, from profile files:
''' data/local/ID.xml and data/online/ID.xml. One command line in, one line of JSON with
''' TCPResult's fields out, then the connection is closed.
''' Start: JolieStub [port [data folder]]
''' </summary>
Public Module Program
    ''' <summary>
    ''' The same as clsSettings' default PortNum.
    ''' </summary>
    Public Const DefaultPort As Integer = 9797
    Private Const cNotFound As String = "Profile not found."

    Public Sub Main(args As String())
        Dim Port As Integer = If(args.Length > 0, CInt(args(0)), DefaultPort)
        Dim DataFolder As String = If(args.Length > 1, args(1), Path.Combine(AppContext.BaseDirectory, "data"))
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine($"JolieStub listening on 127.0.0.1:{Port}, profiles in {DataFolder}")
        Serve(Listener, DataFolder)
    End Sub

    ''' <summary>
    ''' Answers one connection after the other, for as long as the program runs.
    ''' </summary>
    Public Sub Serve(Listener As TcpListener, DataFolder As String)
        Do
            Using Client As TcpClient = Listener.AcceptTcpClient()
                Dim Stream As NetworkStream = Client.GetStream()
                Dim Command As String = New StreamReader(Stream).ReadLine()
                Console.WriteLine(Command)
                Dim Writer As New StreamWriter(Stream)
                Writer.WriteLine(Newtonsoft.Json.JsonConvert.SerializeObject(Answer(Command, DataFolder)))
                Writer.Flush()
            End Using
        Loop
    End Sub

    Public Function Answer(Command As String, DataFolder As String) As TCPResult
        ' Each argument is written as name="value".
        Dim Args As Dictionary(Of String, String) = Regex.Matches(If(Command, ""), "(\w+)=""([^""]*)""").
            ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Groups(2).Value)
        Dim Pid As String = Args.GetValueOrDefault("pid", "")
        Dim LocalFile As String = Path.Combine(DataFolder, "local", Pid & ".xml")
        Dim Result As New TCPResult With {.RequestUrl = Command, .HTTPResult = "200", .Description = "OK"}

        Select Case Args.GetValueOrDefault("cmd", "")
            Case "ping"
                Result.RawData = "pong"
            Case "pidlist"
                Dim Col As String = Args.GetValueOrDefault("col", "")
                Result.RawData = String.Join(vbCrLf,
                    From f In Directory.GetFiles(Path.Combine(DataFolder, "local"), "*.xml").Order()
                    Where XDocument.Load(f).Root.Element("CollectionType")?.Value = Col
                    Select Path.GetFileNameWithoutExtension(f))
            Case "xml", "select"
                If Pid = "" OrElse Not File.Exists(LocalFile) Then
                    Return Failure(Result, "404", $"Unknown profile ID: {Pid}")
                End If
                If Args("cmd") = "xml" Then
                    Dim Side As String = If(Args.GetValueOrDefault("ol", "false") = "true", "online", "local")
                    Dim ProfileFile As String = Path.Combine(DataFolder, Side, Pid & ".xml")
                    If Not File.Exists(ProfileFile) Then Return Failure(Result, "404", cNotFound)
                    Result.RawData = File.ReadAllText(ProfileFile)
                End If
            Case "previewchanges"
            Case Else
                Return Failure(Result, "400", $"Unknown command: {Command}")
        End Select
        Return Result
    End Function

    Private Function Failure(Result As TCPResult, Code As String, Description As String) As TCPResult
        Result.HTTPResult = Code
        Result.Description = Description
        Return Result
    End Function
End Module
