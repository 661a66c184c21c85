''' <summary>
''' Shows an exception's message and its details, for clsError.
''' </summary>
Public Class winError
    Public Sub New(ex As Exception)
        InitializeComponent()
        txtMessage.Text = ex.Message
        txtDetails.Text = ex.ToString
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Me.Close()
    End Sub
End Class
