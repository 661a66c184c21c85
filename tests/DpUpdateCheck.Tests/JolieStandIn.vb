' The tests share clsSettings, so they run one after the other.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the plug-in stand-in from stubs/ once, on 127.0.0.1 and a free port, with its sample
''' collection, and points clsSettings at it.
''' </summary>
Public Module JolieStandIn
    Private ReadOnly m_Port As New Lazy(Of Integer)(
        Function()
            Dim Listener As New TcpListener(IPAddress.Loopback, 0)
            Listener.Start()
            Dim Folder As String = Path.Combine(AppContext.BaseDirectory, "data")
            Dim Server As New Threading.Thread(Sub() JolieStub.Program.Serve(Listener, Folder)) With {.IsBackground = True}
            Server.Start()
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Function)

    Public Sub PointSettingsAtIt()
        clsSettings.IpAddress = "127.0.0.1"
        clsSettings.PortNum = m_Port.Value
    End Sub

    ''' <summary>
    ''' A sample profile as the stand-in's data holds it, side "local" or "online".
    ''' </summary>
    Public Function SampleProfile(Side As String, Pid As String) As XElement
        Return XDocument.Load(Path.Combine(AppContext.BaseDirectory, "data", Side, Pid & ".xml")).Element("DVD")
    End Function
End Module
