Public Class ClsTimeLeftTests
    <Fact>
    Public Sub EstimateFollowsTheTimeSpentSoFar()
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        clsTimeLeft.TimeLeft(1, 101)
        Threading.Thread.Sleep(1000)
        Dim Left As TimeSpan = TimeSpan.Parse(clsTimeLeft.TimeLeft(2, 101))
        ' One profile took at least the second slept, and 100 are left.
        Assert.InRange(Left.TotalSeconds, 99, Watch.Elapsed.TotalSeconds * 100)
    End Sub
End Class
