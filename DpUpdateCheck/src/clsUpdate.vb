' Looks up the newest published version of a program in a remote list and returns it only when it
' is numerically newer than the running version. The other two CheckUpdate overloads get the name
' and a three-part version, from an assembly or from the application info, and pass them to the
' main overload. That overload downloads the list into the shared dictionary and then has
' NewExists compare the two versions.
Imports System.Net
Imports System.Net.NetworkInformation

Public Class clsUpdate

    ''' <summary>
    ''' Rebuilt by BuildDictionary on each check and then read by NewExists, so BuildDictionary must
    ''' run first.
    ''' </summary>
    Private Shared dict As Dictionary(Of String, String)
    Private Const VersionFile = "http://updates.example/Versions.txt"

    ''' <summary>
    ''' Returns an empty string when there is no network, the list cannot be read, the name is not
    ''' listed, the versions match or the listed one is not newer.
    ''' </summary>
    Public Shared Function CheckUpdate(ProgName As String, CurrentVersion As String) As String
        Try
            If Not NetworkInterface.GetIsNetworkAvailable() Then
                Return String.Empty
            End If
            If Not BuildDictionary() Then
                Return String.Empty
            End If
            If Not dict.ContainsKey(ProgName) Then
                Return String.Empty
            End If
            If dict(ProgName) = CurrentVersion Then
                Return String.Empty
            End If
            Dim NewVersion = dict(ProgName)
            ' An unequal version can still be older: with current "2.1.0" and listed "2.0.9",
            ' NewExists returns False and the result is empty.
            If Not NewExists(ProgName, CurrentVersion) Then
                Return String.Empty
            End If
            Return NewVersion
        Catch ex As Exception
            clsError.ShowError(ex)
            Return String.Empty
        End Try

    End Function

    Public Shared Function CheckUpdate(assembly As Reflection.Assembly) As String
        Dim FullNameParts = assembly.FullName.Split(","c)
        Dim ProgName = FullNameParts(0)
        Dim VersionParts = FullNameParts(1).Split("="c)(1).Split("."c)
        Dim Version = String.Join(".", {VersionParts(0), VersionParts(1), VersionParts(2)})
        Return CheckUpdate(ProgName, Version)
    End Function

    Public Shared Function CheckUpdate() As String
        Dim Major = My.Application.Info.Version.Major
        Dim Minor = My.Application.Info.Version.Minor
        Dim Build = My.Application.Info.Version.Build
        Dim Version = $"{Major}.{Minor}.{Build}"
        Return CheckUpdate(My.Application.Info.ProductName, Version)
    End Function

    Private Shared Function BuildDictionary() As Boolean
        Dim MadeDict = False
        Try
            dict = New Dictionary(Of String, String)
            Using wc As New WebClient
                Dim Stream As IO.Stream
                Try
                    wc.Headers.Add("User-Agent: Other")
                    Stream = wc.OpenRead(VersionFile)
                Catch ex As Exception
                    ' A failure to open the list returns False without an error dialog, so being
                    ' offline just means no update.
                    Return False
                End Try

                Using Reader = New IO.StreamReader(Stream)
                    Do While Reader.Peek >= 0
                        ' Split() with no arguments splits on whitespace, and only "name version"
                        ' lines with exactly two tokens are kept. A duplicate name makes Add
                        ' throw, and the error is reported at 105.
                        Dim RowArr = Reader.ReadLine().Split()
                        If RowArr.Count = 2 Then
                            dict.Add(RowArr(0), RowArr(1))
                            MadeDict = True
                        End If
                    Loop
                End Using
            End Using

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return MadeDict

    End Function

    Private Shared Function NewExists(ProgName As String, CurrentVersion As String) As Boolean
        Try
            ' Compares major, then minor, then build as integers. For example, current "1.10.0"
            ' against listed "1.9.5" returns False at the minor step. Equal versions fall through
            ' to False, and non-numeric or short versions throw, are reported, and give False.
            Dim CurVerArr = CurrentVersion.Split(".")
            Dim NewVerArr = dict(ProgName).Split(".")
            If CInt(CurVerArr(0)) > CInt(NewVerArr(0)) Then Return False
            If CInt(CurVerArr(0)) < CInt(NewVerArr(0)) Then Return True
            If CInt(CurVerArr(1)) > CInt(NewVerArr(1)) Then Return False
            If CInt(CurVerArr(1)) < CInt(NewVerArr(1)) Then Return True
            If CInt(CurVerArr(2)) > CInt(NewVerArr(2)) Then Return False
            If CInt(CurVerArr(2)) < CInt(NewVerArr(2)) Then Return True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return False
    End Function


End Class
