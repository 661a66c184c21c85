' Shows an exception in a modal winError dialog, and sends the call to the WPF dispatcher thread
' when the caller is on a background thread. Callers on any thread can therefore report errors.
Imports System.Threading
Imports System.Windows

Public Class clsError

    Public Delegate Sub ErrorDelegate(ex As Exception)

    Friend Shared Sub ShowError(ex As Exception)
        If Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
            'KALLERN KOMMER FRÅN HUVUD-THREAD
            DisplayError(ex)
        Else
            'KALLERN FINNS I EN SIDOTHREAD
            Dim dlg As New ErrorDelegate(AddressOf DisplayError)
            ' Dispatcher.Invoke is synchronous, so the background caller waits here until the
            ' error dialog is closed.
            Application.Current.Dispatcher.Invoke(dlg, ex)
        End If
    End Sub

    Friend Shared Sub ShowError(Message As String)
        ShowError(New ApplicationException(vbLf & Message))
    End Sub

    Private Shared Sub DisplayError(ex As Exception)
        Dim win As New winError(ex)
        win.ShowDialog()
    End Sub
End Class
