''' <summary>
''' DpUpdateCheck's settings, shared with DpUpdateCompare. Load and Save keep them in the registry
''' under HKCU\Software\Solnovia Ixvaza\DpUpdateCheck; apart from DpUpdateCompare's
''' SaveSelected/LoadSelected, nothing else here touches the registry.
''' </summary>
Public Class clsSettings
    Private Const cKey As String = "Software\Solnovia Ixvaza\DpUpdateCheck"
    Private Const cLockKey As String = cKey & "\LockSettings"
    Private Const cHostKey As String = "Software\Invelos Software\DVD Profiler"

    ' The plug-in runs beside the host on the same PC. The plug-in stand-in listens on this port.
    Public Shared IpAddress As String = "127.0.0.1"
    Public Shared PortNum As Integer = 9797
    Public Shared FlagName As String = "DpUpdateCheck"
    Public Shared SaveFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
    Public Shared LastSaved As String = String.Empty
    ''' <summary>
    ''' The host's flag-set folder, read from its own settings and never saved here.
    ''' </summary>
    Public Shared FlagPath As String = String.Empty
    Public Shared IgnoreBy As Boolean = False
    Public Shared LockSettings As Dictionary(Of String, clsLocks.eCompare) =
        clsLocks.LockList.ToDictionary(Function(l) l.LockName, Function(l) clsLocks.eCompare.IfNotLocked)

    ''' <summary>
    ''' A value that is not stored yet keeps its default.
    ''' </summary>
    Public Shared Sub Load()
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cKey)
            IpAddress = key.GetValue("IpAddress", IpAddress)
            PortNum = key.GetValue("PortNum", PortNum)
            FlagName = key.GetValue("FlagName", FlagName)
            SaveFolder = key.GetValue("SaveFolder", SaveFolder)
            LastSaved = key.GetValue("LastSaved", LastSaved)
            IgnoreBy = key.GetValue("IgnoreBy", IgnoreBy)
        End Using
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cLockKey)
            For Each LockName In LockSettings.Keys.ToList()
                LockSettings(LockName) = key.GetValue(LockName, LockSettings(LockName))
            Next
        End Using
        Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(cHostKey)
            If key IsNot Nothing Then FlagPath = key.GetValue("PathFlagSets", FlagPath)
        End Using
    End Sub

    Public Shared Sub Save()
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cKey)
            key.SetValue("IpAddress", IpAddress)
            key.SetValue("PortNum", PortNum)
            key.SetValue("FlagName", FlagName)
            key.SetValue("SaveFolder", SaveFolder)
            key.SetValue("LastSaved", LastSaved)
            key.SetValue("IgnoreBy", IgnoreBy)
        End Using
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cLockKey)
            For Each Pair In LockSettings
                key.SetValue(Pair.Key, CInt(Pair.Value))
            Next
        End Using
    End Sub
End Class
