''' <summary>
''' Shape of the JSON reply that clsJolie.GetResult deserializes; fields start empty.
''' </summary>
Public Class TCPResult
    Public Description As String = ""
    Public HTTPResult As String = ""
    Public RawData As String = ""
    Public RequestUrl As String = ""
End Class
