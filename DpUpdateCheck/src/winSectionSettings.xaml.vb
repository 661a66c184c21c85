''' <summary>
''' One row per section of clsLocks.LockList: when it is compared, shown from
''' clsSettings.LockSettings and written back on OK.
''' </summary>
Public Class winSectionSettings
    ''' <summary>
    ''' Maps each section's lock name to its combo box: filled in Loaded and read back on OK. A lock
    ''' name that appears twice in LockList makes Add throw, and clsError shows the error.
    ''' </summary>
    Private ReadOnly m_Choices As New Dictionary(Of String, ComboBox)

    Private Sub winSectionSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' One array serves every combo box, so all rows list the same four options in this
            ' order.
            Dim Choices() As clsLocks.eCompare = {clsLocks.eCompare.Always, clsLocks.eCompare.IfNotLocked, clsLocks.eCompare.IfLocked, clsLocks.eCompare.Never}
            For Each LockDef In clsLocks.LockList
                grdSections.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
                Dim Row As Integer = grdSections.RowDefinitions.Count - 1
                Dim lbl As New Label With {.Content = LockDef.LockName}
                Dim cbo As New ComboBox With {
                    .Margin = New Thickness(3),
                    .ItemsSource = Choices,
                    .SelectedItem = clsSettings.LockSettings(LockDef.LockName)
                }
                Grid.SetRow(lbl, Row)
                Grid.SetRow(cbo, Row)
                Grid.SetColumn(cbo, 1)
                grdSections.Children.Add(lbl)
                grdSections.Children.Add(cbo)
                m_Choices.Add(LockDef.LockName, cbo)
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        For Each Pair In m_Choices
            ' Only the in-memory LockSettings changes here; nothing reaches the registry until
            ' clsSettings.Save runs.
            clsSettings.LockSettings(Pair.Key) = Pair.Value.SelectedItem
        Next
        Me.DialogResult = True
    End Sub
End Class
