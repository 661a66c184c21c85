''' <summary>
''' Tells that the chosen result file exists. ShowDialog gives True to overwrite it and False to
''' choose again.
''' </summary>
Public Class winResult
    Private Sub btnOverwrite_Click(sender As Object, e As RoutedEventArgs) Handles btnOverwrite.Click
        Me.DialogResult = True
    End Sub
End Class
