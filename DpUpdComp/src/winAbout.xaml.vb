Imports System.Reflection
Imports System.Windows
Imports System.Windows.Navigation
Imports System.IO

Public Class winAbout
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub hlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs) Handles hlink.RequestNavigate
        Try
            ' UseShellExecute lets the operating system open the URI with its default handler;
            ' marking the event handled stops further navigation handling.
            System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri) With {.UseShellExecute = True})
            e.Handled = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub winAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            Dim dtBuildDate As DateTime = New FileInfo(Assembly.GetExecutingAssembly().Location).LastWriteTime
            Dim ver As System.Version
            Dim NewVer As String

            txtProgram.Text = My.Application.Info.ProductName

            ver = My.Application.Info.Version
            txtVersion.Text = String.Format("Version {0}.{1}.{2} {3}", ver.Major, ver.Minor, ver.Build, dtBuildDate.ToShortDateString)

            txtCopyright.Text = My.Application.Info.Copyright

            NewVer = clsUpdate.CheckUpdate()
            ' An empty result means no newer version was reported.
            If NewVer = String.Empty Then
                brdCurrent.Visibility = Visibility.Visible
            Else
                brdNewVersion.Visibility = Visibility.Visible
                txtNewVer.Text = String.Format("Version {0} is available.", NewVer)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
End Class
