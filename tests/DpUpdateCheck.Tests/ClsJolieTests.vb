Public Class ClsJolieTests
    Public Sub New()
        JolieStandIn.PointSettingsAtIt()
    End Sub

    <Fact>
    Public Sub WithNothingListeningPingIsFalseAndAResultHasHTTPResult0()
        Assert.True(New clsJolie().Ping)

        Dim Unused As New TcpListener(IPAddress.Loopback, 0)
        Unused.Start()
        ' Binding port 0 lets the system pick a free port, and stopping the listener leaves
        ' nothing on it.
        clsSettings.PortNum = CType(Unused.LocalEndpoint, IPEndPoint).Port
        Unused.Stop()
        Assert.False(New clsJolie().Ping)
        ' With nothing listening, GetResult is expected to give HTTPResult "0".
        Assert.Equal("0", New clsJolie().GetResult("?cmd=""pidlist""&col=""Owned""").HTTPResult)
    End Sub

    <Fact>
    Public Sub MissingOnlineProfileIsProfileNotFound()
        Dim Res As TCPResult = New clsJolie().GetResult("?cmd=""xml""&pid=""100000000003""&ol=""true""&pers=""true""&sync=""now""")
        Assert.NotEqual("200", Res.HTTPResult)
        Assert.Equal("Profile not found.", Res.Description)
    End Sub

    <Fact>
    Public Sub SelectAndPreviewChangesSendTheirCommands()
        ' The stand-in prints each command line that it receives.
        Dim Jolie As New clsJolie
        Dim Received As New StringWriter
        Dim Before As TextWriter = Console.Out
        Console.SetOut(Received)
        Try
            Assert.True(Jolie.SelectProfile("100000000002"))
            Assert.True(Jolie.PreviewChanges())
        Finally
            Console.SetOut(Before)
        End Try
        Assert.Equal({"?cmd=""select""&pid=""100000000002""", "?cmd=""previewchanges"""},
                     Received.ToString().Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries))
    End Sub
End Class
