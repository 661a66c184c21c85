''' <summary>
''' Stand-in for the outside GsyDialogs folder browser, which no package registry serves. It holds
''' only what winSettings calls and hands the work on to WPF's own OpenFolderDialog.
''' </summary>
Public Class winFolderBrowser
    Public Property InitialFolder As String
    ''' <summary>
    ''' OpenFolderDialog always lets the user make a new folder, so this is only kept.
    ''' </summary>
    Public Property AllowCreate As Boolean
    Public Property Description As String
    Public Property SelectedFolder As String

    Public Function ShowDialog() As Boolean
        Dim dlg As New Microsoft.Win32.OpenFolderDialog With {
            .InitialDirectory = InitialFolder,
            .Title = Description
        }
        If dlg.ShowDialog() = True Then
            SelectedFolder = dlg.FolderName
            Return True
        End If
        Return False
    End Function
End Class
