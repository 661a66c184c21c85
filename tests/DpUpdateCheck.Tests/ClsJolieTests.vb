Public Class ClsJolieTests
    Public Sub New()
        JolieStandIn.PointSettingsAtIt()
    End Sub

    <Fact>
    Public Sub PingIsTrueWithThePlugInAndFalseWithNothingListening()
        Assert.True(New clsJolie().Ping)

        Dim Unused As New TcpListener(IPAddress.Loopback, 0)
        Unused.Start()
        clsSettings.PortNum = CType(Unused.LocalEndpoint, IPEndPoint).Port
        Unused.Stop()
        Assert.False(New clsJolie().Ping)
    End Sub

    <Fact>
    Public Sub MissingOnlineProfileIsProfileNotFound()
        Dim Res As TCPResult = New clsJolie().GetResult("?cmd=""xml""&pid=""100000000003""&ol=""true""&pers=""true""&sync=""now""")
        Assert.NotEqual("200", Res.HTTPResult)
        Assert.Equal("Profile not found.", Res.Description)
    End Sub

    <Fact>
    Public Sub SelectAndPreviewChangesAreAnswered()
        Dim Jolie As New clsJolie
        Assert.True(Jolie.SelectProfile("100000000002"))
        Assert.True(Jolie.PreviewChanges())
    End Sub
End Class
