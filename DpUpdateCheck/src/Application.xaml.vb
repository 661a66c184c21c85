''' <summary>
''' Partial WPF application class; its base type and Info property live in MyWpfExtension.
''' </summary>
Public Class Application
End Class
