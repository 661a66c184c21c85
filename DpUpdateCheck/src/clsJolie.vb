''' <summary>
''' Sends one-line text commands over TCP to the host and port in clsSettings and reads the reply as
''' text. GetResponse is the single path: it connects when needed, writes the command, waits for
''' data, reads what has arrived and closes the client at the end, so the next call sees a closed
''' client and reconnects. Ping, SelectProfile and PreviewChanges count any non-empty reply as
''' success, and GetResult deserializes the reply JSON into TCPResult.
''' </summary>
Public Class clsJolie

    ''' <summary>
    ''' Kept between calls but closed after each one; a later call finds Connected False and builds
    ''' a new client.
    ''' </summary>
    Private m_TcpClient As Net.Sockets.TcpClient

    ''' <summary>
    ''' Sentinel reply that GetResult checks for and turns into a failed TCPResult.
    ''' </summary>
    Private Const cErrTimeout As String = "ERR: Timeout"

    Private Function GetResponse(ByVal Command As String) As String
        Dim Result As String = ""

        Try

            If m_TcpClient Is Nothing Then
                Try
                    m_TcpClient = New Net.Sockets.TcpClient(clsSettings.IpAddress, clsSettings.PortNum)
                    ' Read calls on this client give up after 1200 ms.
                    m_TcpClient.ReceiveTimeout = 1200
                Catch ex As Exception
                    If m_TcpClient IsNot Nothing Then
                        m_TcpClient.Close()
                    End If
                    ' A failed connect returns an empty string, which every caller treats as
                    ' failure.
                    Return Result
                End Try
            End If

            If Not m_TcpClient.Connected Then
                m_TcpClient.Close()
                m_TcpClient = New Net.Sockets.TcpClient(clsSettings.IpAddress, clsSettings.PortNum)
                m_TcpClient.ReceiveTimeout = 1200
            End If

            Try

                Dim sw As New IO.StreamWriter(m_TcpClient.GetStream)
                Dim sr As New IO.StreamReader(m_TcpClient.GetStream)
                sr.DiscardBufferedData()
                ' AutoFlush makes WriteLine send the command at once.
                sw.AutoFlush = True

                sw.WriteLine(Command)

                Try

                    Dim loopCounter As Integer = 0

                    ' Polls up to 10 times at 100 ms, about one second, and leaves early as soon
                    ' as data is available; exceptions from Peek are ignored while waiting.
                    Do Until loopCounter > 9
                        Try
                            If sr.Peek >= 0 Then Exit Do
                        Catch ex As Exception
                            'Ignore and continue waiting
                        End Try

                        Threading.Thread.Sleep(100)
                        loopCounter += 1
                    Loop

                    If sr.Peek >= 0 Then

                        Dim incoming As New Text.StringBuilder

                        ' Reads what is already buffered character by character, then ReadLine
                        ' picks up the rest of the current line; if that ReadLine throws, the text
                        ' already read is kept.
                        While sr.Peek >= 0
                            incoming.Append(ChrW(sr.Read))

                        End While
                        Result = incoming.ToString

                        Try
                            Result &= sr.ReadLine & vbCrLf

                        Catch

                        End Try

                    Else
                        ' With no data after the wait, one blocking ReadLine bounded by
                        ' ReceiveTimeout is tried; an exception from it leads to the timeout
                        ' sentinel below.
                        Result = sr.ReadLine
                        If String.IsNullOrEmpty(Result) And loopCounter >= 1000 Then
                            Result = cErrTimeout
                        End If

                    End If

                    ' Closing the writer and reader also closes the network stream they share.
                    sw.Close()
                    sr.Close()

                Catch

                    Result = cErrTimeout

                End Try

            Catch ex As Exception
                clsError.ShowError(ex)
            End Try

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        ' Runs on every path, so no connection stays open between calls.
        If m_TcpClient IsNot Nothing Then m_TcpClient.Close()

        Return Result

    End Function

    Public Function Ping() As Boolean
        Dim Result As Boolean = True
        Try
            Dim CommandText As String = "?cmd=""ping""&raw=""true"""
            ' Example: no reply or a failed connect gives an empty string, so Ping returns False.
            Result = (GetResponse(CommandText) <> String.Empty)

        Catch ex As Exception
            Result = False
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Asks the host to select the profile. As for Ping, any non-empty reply counts as done.
    ''' </summary>
    Public Function SelectProfile(ByVal ProfileId As String) As Boolean
        ' Example: ProfileId "42" sends ?cmd="select"&pid="42".
        Return GetResponse($"?cmd=""select""&pid=""{ProfileId}""") <> String.Empty
    End Function

    ''' <summary>
    ''' Asks the host to preview the changes of the selected profile.
    ''' </summary>
    Public Function PreviewChanges() As Boolean
        Return GetResponse("?cmd=""previewchanges""") <> String.Empty
    End Function

    ''' <summary>
    ''' No reply, a timeout or an exception becomes a TCPResult with HTTPResult "0" and the
    ''' reason in Description.
    ''' </summary>
    Public Function GetResult(ByVal Command As String) As TCPResult
        Try
            Dim Result As String = GetResponse(Command)
            ' Only a real reply is parsed; timeout and empty replies take the fallback below.
            If Result <> cErrTimeout AndAlso Result <> "" Then
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of TCPResult)(Result)
            Else
                Dim R As New TCPResult
                R.Description = cErrTimeout
                R.HTTPResult = "0"

                Return R
            End If
        Catch ex As Exception
            clsError.ShowError(ex)

            Dim R As New TCPResult
            R.Description = ex.Message
            R.HTTPResult = "0"

            Return R
        End Try

    End Function

End Class
