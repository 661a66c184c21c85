''' <summary>
''' Jobs 2 and 3: the IDs of a collection, then each profile's local and online XML from the
''' plug-in, compared section by section, as MainWindow's workers join them.
''' </summary>
Public Class CheckJobTests
    Public Sub New()
        JolieStandIn.PointSettingsAtIt()
    End Sub

    <Fact>
    Public Sub CheckOfACollectionFlagsOnlyTheProfileThatDiffersOnline()
        Dim Jolie As New clsJolie
        Dim PidList As TCPResult = Jolie.GetResult("?cmd=""pidlist""&col=""Owned""")
        Assert.Equal("200", PidList.HTTPResult)
        ' Passing Nothing as the separators splits on white space, so the CR and the LF between
        ' two IDs each end a piece, and RemoveEmptyEntries drops the empty piece between them.
        Dim Pids() As String = PidList.RawData.Trim.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal({"100000000001", "100000000002", "100000000003"}, Pids)

        Dim Flagged As New List(Of String)
        For Each Pid In Pids
            Dim LocalRes As TCPResult = Jolie.GetResult($"?cmd=""xml""&pid=""{Pid}""&ol=""false""&pers=""true""&sync=""now""")
            Dim OnlineRes As TCPResult = Jolie.GetResult($"?cmd=""xml""&pid=""{Pid}""&ol=""true""&pers=""true""&sync=""now""")
            Assert.Equal("200", LocalRes.HTTPResult)
            ' A profile with no online file gets a non-200 answer and is skipped rather than
            ' flagged, as 100000000003 is.
            If OnlineRes.HTTPResult = "200" Then
                Dim xeLocal As XElement = XDocument.Parse(LocalRes.RawData).Element("DVD")
                Dim xeOnline As XElement = XDocument.Parse(OnlineRes.RawData).Element("DVD")
                If New clsCompare().CompareSections(xeLocal, xeOnline) Then Flagged.Add(Pid)
            End If
        Next
        Assert.Equal({"100000000002"}, Flagged)
    End Sub
End Class
