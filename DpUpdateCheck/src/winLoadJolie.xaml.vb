''' <summary>
''' Lets the user pick the collection whose profile IDs are checked. The choices are the host's
''' collection types, as a profile's CollectionType names them.
''' </summary>
Public Class winLoadJolie
    Public ReadOnly Property SelectedCollection As String
        Get
            Return cboCollection.Text
        End Get
    End Property

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Me.DialogResult = True
    End Sub
End Class
