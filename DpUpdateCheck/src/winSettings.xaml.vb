' A settings dialog that loads clsSettings into its controls, checks the flag file name as it is
' typed, and writes all values back only when OK passes the IP and port checks. The folder browser
' changes only the text box. DialogResult tells the opener whether settings were saved.
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls

Public Class winSettings
    Private Sub winSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            txtFlagFile.Text = clsSettings.FlagName
            txtIpAddress.Text = clsSettings.IpAddress
            txtPortNum.Text = clsSettings.PortNum.ToString
            chkIgnoreBY.IsChecked = clsSettings.IgnoreBy
            txtSaveFolder.Text = clsSettings.SaveFolder
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub txtFlagFile_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtFlagFile.TextChanged
        Try
            ' The button and message are reset on every change, so fixing the text re-enables OK.
            btnOk.IsEnabled = True
            txtMessage.Text = String.Empty
            ' Adding "." means a name like "flag.txt" is rejected, so the flag name cannot carry
            ' an extension.
            Dim InvalidChars = New String(IO.Path.GetInvalidFileNameChars) + "." 'GetInvalidFileNameChars REMOVES "."
            ' The loop does not stop at the first match, so the message names the last invalid
            ' character found in list order.
            For Each item In InvalidChars
                If txtFlagFile.Text.Contains(item) Then
                    btnOk.IsEnabled = False
                    txtMessage.Text = $"The filename cannot contain ""{item}"""
                End If
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Try
            ' A bad address throws FormatException, caught at 180, before any setting is written.
            ' The stored value is the parsed address's normalized text.
            Dim Address = IPAddress.Parse(txtIpAddress.Text)
            ' IsNumeric also accepts text beyond Integer range, and CInt then throws an
            ' OverflowException that reaches the general handler at 182.
            If IsNumeric(txtPortNum.Text) Then
                clsSettings.PortNum = CInt(txtPortNum.Text)
                clsSettings.FlagName = txtFlagFile.Text
                clsSettings.IgnoreBy = chkIgnoreBY.IsChecked
                clsSettings.IpAddress = Address.ToString
                clsSettings.SaveFolder = txtSaveFolder.Text
                ' Setting DialogResult closes the dialog and makes ShowDialog return True to the
                ' opener.
                Me.DialogResult = True
            Else
                MessageBox.Show("Port number must be numeric!")
            End If
        Catch ex As FormatException
            MessageBox.Show($"{txtIpAddress.Text} is not a valid IP address")
        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub

    Private Sub btnSaveFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveFolder.Click
        Try
            Dim win = New GsyDialogs.winFolderBrowser
            win.InitialFolder = clsSettings.SaveFolder
            win.AllowCreate = True
            win.Description = "Select folder for saving results"
            ' Only a confirmed selection updates the text box, and clsSettings.SaveFolder changes
            ' only when OK is pressed.
            If win.ShowDialog Then
                txtSaveFolder.Text = win.SelectedFolder
            End If
        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub
End Class
