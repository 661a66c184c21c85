''' <summary>
''' What only DpUpdateCompare keeps beside the shared settings of DpUpdateCheck's clsSettings.
''' </summary>
Partial Public Class clsSettings
    ''' <summary>
    ''' True when DpUpdateCompare is started with the argument "autorun", as DpUpdateCheck does for
    ''' its last result. Not stored.
    ''' </summary>
    Public Shared Autorun As Boolean = Environment.GetCommandLineArgs().Contains("autorun")
    Public Shared ChangedOnly As Boolean = False

    ''' <summary>
    ''' Stores each section's check box by its section name under DpUpdateCheck's key.
    ''' </summary>
    Public Shared Sub SaveSelected(ByVal SectionGrid As Grid)
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cKey)
            For Each Section As ucCompareSection In SectionGrid.Children
                key.SetValue(CStr(Section.cbSection.Content), Section.cbSection.IsChecked = True)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Restores the check boxes that SaveSelected stored and returns how many are checked.
    ''' </summary>
    Public Shared Function LoadSelected(ByVal SectionGrid As Grid) As Integer
        Dim Checked As Integer = 0
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cKey)
            For Each Section As ucCompareSection In SectionGrid.Children
                Section.cbSection.IsChecked = CBool(key.GetValue(CStr(Section.cbSection.Content), False))
                If Section.cbSection.IsChecked Then Checked += 1
            Next
        End Using
        Return Checked
    End Function
End Class
