''' <summary>
''' Estimates the time left of a check from the time that the profiles done so far have taken.
''' </summary>
Public Class clsTimeLeft
    Private Shared m_RunStart As Date

    ''' <summary>
    ''' Current is the 1-based number of the profile being worked on, so Current - 1 profiles are
    ''' done. Current = 1 starts a run and notes its start time. Before any profile is done there is
    ''' nothing to go by, and "--:--:--" is returned.
    ''' </summary>
    Public Shared Function TimeLeft(ByVal Current As Integer, ByVal Total As Integer) As String
        If Current = 1 Then m_RunStart = Now()
        Dim Done As Integer = Current - 1
        If Done < 1 Then Return "--:--:--"
        Dim PerProfile As Long = (Now() - m_RunStart).Ticks \ Done
        ' Formatted like the elapsed time in MainWindow.
        Return New TimeSpan(PerProfile * (Total - Done)).ToString("hh\:mm\:ss")
    End Function
End Class
