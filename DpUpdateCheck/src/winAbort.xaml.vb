''' <summary>
''' Asked after an aborted check: what to save of it. Closing it without a choice answers SaveNone.
''' </summary>
Public Class winAbort
    Public Enum eResponse
        SaveNone
        SaveResult
        SaveRemaining
        SaveBoth
    End Enum

    Public Property NumFound As Integer
    Public Property Response As eResponse = eResponse.SaveNone

    Private Sub winAbort_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtNumFound.Text = $"The check was aborted. {NumFound} profiles with differences were found."
    End Sub

    ''' <summary>
    ''' Each button's Tag names its response.
    ''' </summary>
    Private Sub Choice_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveNone.Click, btnSaveResult.Click, btnSaveRemaining.Click, btnSaveBoth.Click
        Response = [Enum].Parse(GetType(eResponse), CStr(CType(sender, Button).Tag))
        Me.Close()
    End Sub
End Class
