' Loads a list of profile IDs and checks each one on a background worker, either after fetching
' the list from the m_Jolie service for a chosen collection or after reading it from a flag-set
' file. The pid-list worker fills m_FoundPids and its completion handler calls RunChecks, which
' the flag-file menu also calls directly. The check worker requests local and online XML for each
' ID, compares them with clsCompare, and collects differing IDs in m_SbPids while counting them in
' m_NumFound. Progress events update the bar, taskbar, title and timings. Completion saves the
' result, or after an abort lets the user save the result, the unchecked IDs, both or neither.
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports GsyDialogs

Public Class MainWindow
    Private Const cAbortedFile As String = "AbortedFile"
    ''' <summary>
    ''' Set only when the startup ping succeeds.
    ''' </summary>
    Private m_AppDataFolder As String
    ''' <summary>
    ''' WithEvents lets the DoWork, ProgressChanged and RunWorkerCompleted handlers below attach
    ''' through Handles clauses.
    ''' </summary>
    Private WithEvents m_BgwPidList As New BackgroundWorker()
    Private WithEvents m_BgwCheck As New BackgroundWorker()
    Private m_ExportFile As String
    ''' <summary>
    ''' The current ID list, replaced by each load; the check worker iterates it and SaveRemaining
    ''' rescans it after an abort.
    ''' </summary>
    Private m_FoundPids() As String
    Private m_Jolie As New clsJolie
    ''' <summary>
    ''' ID the check loop most recently started on; SaveRemaining uses it as the point after which
    ''' IDs count as unchecked.
    ''' </summary>
    Private m_LastPid As String = String.Empty
    ''' <summary>
    ''' Written by the worker thread and read by the progress and completion handlers on the UI
    ''' thread.
    ''' </summary>
    Private m_NumFound As Integer
    Private m_ProfileCount As Integer
    ''' <summary>
    ''' Records a press on the red close button; the close attempt happens only when the pointer
    ''' later leaves it.
    ''' </summary>
    Private m_RedClose As Boolean = False
    ''' <summary>
    ''' One ID per line for each profile whose sections differ; cleared at the start of every check
    ''' run.
    ''' </summary>
    Private m_SbPids As New Text.StringBuilder()
    Private m_SelectedCollection As String
    Private m_StartTime As Date
    ''' <summary>
    ''' Set by Abort or by an error in the check loop, reset by RunChecks; decides which branch the
    ''' completion handler takes.
    ''' </summary>
    Private m_WasCancelled As Boolean = False

#Region "Form control"
    ''' <summary>
    ''' Hovering swaps the black close image for the red one; RedClose_MouseLeave swaps them back.
    ''' </summary>
    Private Sub BlackClose_MouseEnter(sender As Object, e As MouseEventArgs) Handles BlackClose.MouseEnter
        Me.BlackClose.Visibility = Visibility.Collapsed
        Me.RedClose.Visibility = Visibility.Visible
    End Sub


    ''' <summary>
    ''' Closes the window unless the check worker is busy; a successful close runs
    ''' MainWindow_Closing, which saves the settings.
    ''' </summary>
    Private Sub CheckClose()
        Try
            ' Check that Abort is not running...
            If m_BgwCheck.IsBusy Then
                ' Not possible to exit while thread is busy. Need to abort first
                MessageBox.Show($"The background job is running!{vbCrLf}You need to abort it or let it run to completion!", "DpUpdateCheck", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                Me.Close()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' True, after a message, while IDs are fetched or checked, so that no new list replaces
    ''' them under the running job.
    ''' </summary>
    Private Function IsJobRunning() As Boolean
        If m_BgwPidList.IsBusy OrElse m_BgwCheck.IsBusy Then
            MessageBox.Show($"The background job is running!{vbCrLf}You need to abort it or let it run to completion!", "DpUpdateCheck", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Only records the press, so releasing the button does not close anything by itself.
    ''' </summary>
    Private Sub RedClose_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles RedClose.MouseDown
        m_RedClose = True
    End Sub


    Private Sub RedClose_MouseLeave(sender As Object, e As MouseEventArgs) Handles RedClose.MouseLeave
        Try
            Me.RedClose.Visibility = Visibility.Collapsed
            Me.BlackClose.Visibility = Visibility.Visible
            ' The flag is cleared before CheckClose so one press leads to at most one close
            ' attempt, even when the close is refused.
            If m_RedClose Then
                m_RedClose = False
                Me.CheckClose()
            End If


        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub


    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        Try
            ' Runs on every close, including the one Loaded triggers when the ping fails.
            clsSettings.Save()

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub


    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            clsSettings.Load()
            ' When the ping fails the user is warned, the settings dialog opens modally, and this
            ' window then closes whatever was changed there.
            If m_Jolie.Ping Then
                ' Folder under the roaming ApplicationData path; created only when missing.
                m_AppDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Nils Bergman\DpUpdateCheck"
                If Not Directory.Exists(m_AppDataFolder) Then
                    Directory.CreateDirectory(m_AppDataFolder)
                End If
            Else
                MessageBox.Show("WARNING! HTTPJolie not found!" & vbCrLf &
                                "Make sure that you have it installed and enabled." & vbCrLf &
                                "Also check the settings! (Opening them when you click OK)", "DpUpdComp", MessageBoxButton.OK, MessageBoxImage.Warning)
                Dim win As New winSettings()
                win.ShowDialog()
                Me.Close()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub


    Private Sub MainWindow_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles MyBase.MouseDown
        Try
            ' LeftButton is a MouseButtonState whose Pressed value converts to True, so DragMove
            ' runs only while the left button is down, letting the window be dragged from any area
            ' that does not handle the press itself.
            If e.LeftButton Then
                Me.DragMove()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub


    Private Sub MainWindow_StateChanged(sender As Object, e As EventArgs) Handles MyBase.StateChanged
        Try
            ' While minimized, the progress handler writes the count into Title; restoring puts
            ' the plain title back.
            If Me.WindowState <> WindowState.Minimized Then
                Me.Title = "DpUpdateCheck"
            End If
        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub

#End Region

#Region "Main menu"
    Private Sub mnuAbort_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbort.Click
        Try
            ' The flag is set before the request, so completion takes the aborted branch. The loop
            ' tests CancellationPending only before each ID, so the ID in progress finishes first.
            ' Only the check worker is cancelled.
            m_WasCancelled = True
            m_BgwCheck.CancelAsync()

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub


    Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbout.Click
        Try
            Dim win As New winAbout() With {
                .Owner = Me,
                .WindowStartupLocation = WindowStartupLocation.CenterOwner
            }
            win.ShowDialog()

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub


    Private Sub mnuDbUpdComp_Click(sender As Object, e As RoutedEventArgs) Handles mnuDbUpdComp.Click
        Try
            Const cApp As String = "DpUpdateCompare.exe"
            Dim Target As String = My.Application.Info.DirectoryPath & "\" & cApp
            ' Starts the compare program with the argument autorun; this menu item is enabled once
            ' SaveResult has written a file.
            Dim psi As New ProcessStartInfo With {
                .FileName = Target,
                .Arguments = "autorun"
            }
            Process.Start(psi)

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub


    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click
        CheckClose()
    End Sub


    Private Sub mnuHelpComp_Click(sender As Object, e As RoutedEventArgs) Handles mnuHelpComp.Click
        Try
            Const cHelp As String = "DpUpdateCompare.chm"
            Dim target As String = My.Application.Info.DirectoryPath & "\" & cHelp
            ' If the help file is absent nothing happens and no message is shown.
            If File.Exists(target) Then
                Process.Start(New ProcessStartInfo(target) With {.UseShellExecute = True})
            End If

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub


    Private Sub mnuHelp_Click(sender As Object, e As RoutedEventArgs) Handles mnuHelp.Click
        Try
            Const cHelp As String = "DpUpdateCheck.chm"
            Dim target As String = My.Application.Info.DirectoryPath & "\" & cHelp
            If File.Exists(target) Then
                Process.Start(New ProcessStartInfo(target) With {.UseShellExecute = True})
            End If

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub


    Private Sub mnuMinimize_Click(sender As Object, e As RoutedEventArgs) Handles mnuMinimize.Click
        Me.WindowState = WindowState.Minimized
    End Sub


    Private Sub mnuOpenComp_Click(sender As Object, e As RoutedEventArgs) Handles mnuOpenComp.Click
        Try
            Const cApp As String = "DpUpdateCompare.exe"
            Dim Target As String = My.Application.Info.DirectoryPath & "\" & cApp
            Process.Start(Target)

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub


    Private Sub mnuOpenFlags_Click(sender As Object, e As RoutedEventArgs) Handles mnuOpenFlags.Click
        Try
            If IsJobRunning() Then Exit Sub
            ' Get FlagSet path
            Const cBaseKey As String = "Software\Invelos Software\DVD Profiler"
            Const cKey As String = "PathFlagSets"
            ' The flag-set folder is read from the current user's registry; if the key is absent,
            ' OpenSubKey returns Nothing and the resulting exception goes to the Catch.
            Dim flagPath As String = CStr(Registry.CurrentUser.OpenSubKey(cBaseKey).GetValue(cKey))

            Dim DlgOpen As New OpenFileDialog()
            'TaskBar: I'm back!
            TaskbarItemInfo.ProgressState = Shell.TaskbarItemProgressState.Normal

            DlgOpen.InitialDirectory = flagPath
            DlgOpen.Filter = "Flag sets (*.lst)|*.lst"
            DlgOpen.FilterIndex = 0

            ' ShowDialog returns a nullable Boolean; Cancel gives False and nothing is loaded or
            ' started.
            If DlgOpen.ShowDialog() Then
                m_StartTime = Now()

                ' Each line of the file becomes one ID, blank lines included.
                m_FoundPids = File.ReadAllLines(DlgOpen.FileName)

                m_ProfileCount = m_FoundPids.Count
                txtLoadStatus.Text = $"{m_ProfileCount} profile IDs loaded"
                pbar.Value = 0
                ' Maximum equals the ID count because the worker reports the 1-based position of
                ' each ID, so the bar is full at the last one.
                pbar.Maximum = m_ProfileCount
                RunChecks()
            End If

            DlgOpen = Nothing

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub


    Private Sub mnuOpen_Click(sender As Object, e As RoutedEventArgs) Handles mnuOpen.Click
        Try
            If IsJobRunning() Then Exit Sub
            ' The start time is taken before the collection dialog, so elapsed time here includes
            ' choosing the collection and fetching the list.
            m_StartTime = Now()

            ' Ask for SubCollection
            Dim win As New winLoadJolie()
            If win.ShowDialog Then
                m_SelectedCollection = win.SelectedCollection

                txtLoadStatus.Text = "Getting profile IDs"

                ' Run in backgorund
                Dim cmd As String = $"?cmd=""pidlist""&col=""{m_SelectedCollection}"""

                ' Indeterminate because the number of IDs is unknown until the fetch returns.
                pbar.IsIndeterminate = True
                m_BgwPidList.RunWorkerAsync(cmd)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub


    Private Sub mnuSectionSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuSectionSettings.Click
        Try
            Dim win As New winSectionSettings() With {
                .Owner = Me
            }
            win.ShowDialog()

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub


    Private Sub mnuSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettings.Click
        Try
            Dim win As New winSettings With {
                .Owner = Me
            }
            win.ShowDialog()

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try
    End Sub


    Private Sub mnuTopmost_Checked(sender As Object, e As RoutedEventArgs) Handles mnuTopmost.Checked
        Me.Topmost = True
    End Sub


    Private Sub mnuTopmost_Unchecked(sender As Object, e As RoutedEventArgs) Handles mnuTopmost.Unchecked
        Me.Topmost = False
    End Sub

#End Region

#Region "Collection contents"
    ''' <summary>
    ''' Runs on a worker thread. The result stays Nothing when the status is not 200, when the body
    ''' is blank, or when an exception occurs; the completion handler treats Nothing as no profiles
    ''' found.
    ''' </summary>
    Private Sub m_BgwPidList_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_BgwPidList.DoWork
        Try
            Dim foundPids() As String = Nothing
            Dim cmd As String = CStr(e.Argument)
            Dim tcpRes As TCPResult = m_Jolie.GetResult(cmd)
            Const cOk As String = "200"
            ' The HTTP status is compared as a string.
            If tcpRes.HTTPResult = cOk Then
                If tcpRes.RawData.Trim.Length > 0 Then
                    ' With no separators, Split breaks on whitespace, so IDs may be separated
                    ' by spaces or line breaks. Dropping empty entries keeps a CR LF pair from
                    ' giving a blank ID between two IDs.
                    foundPids = tcpRes.RawData.Trim.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)
                End If
            Else
                clsError.ShowError(tcpRes.Description)
            End If
            e.Result = foundPids
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub


    Private Sub m_BgwPidList_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_BgwPidList.RunWorkerCompleted
        Try
            ' Runs on the UI thread, so the shared list and the controls can be updated here.
            m_FoundPids = CType(e.Result, String())
            pbar.IsIndeterminate = False
            If m_FoundPids IsNot Nothing Then
                pbar.Maximum = m_FoundPids.Count
                pbar.Value = 0
                txtLoadStatus.Text = $"{m_FoundPids.Count} profile IDs loaded"
                m_ProfileCount = m_FoundPids.Count


                ' Blocks the UI thread for two seconds, with the loaded count on screen, before
                ' RunChecks starts.
                System.Threading.Thread.Sleep(2 * 1000)
                ' We need to compare
                RunChecks()
            Else
                txtLoadStatus.Text = "No profiles found!"
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

#End Region

#Region "Check section differences"
    ''' <summary>
    ''' For each ID the progress report comes before any request, so the third ID reports 3. A
    ''' profile is recorded only when the local request returns 200, its ID_Type is not ManualID,
    ''' the online request also returns 200, and CompareSections returns True; any other outcome
    ''' skips it.
    ''' </summary>
    Private Sub m_BgwCheck_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_BgwCheck.DoWork
        Try
            Dim cmp As New clsCompare()

            m_SbPids.Clear()
            m_NumFound = 0
            For pc As Integer = 0 To m_FoundPids.Count - 1
                If m_BgwCheck.CancellationPending Then
                    Exit For
                Else
                    m_BgwCheck.ReportProgress(pc + 1)
                    Dim foundPid As String = m_FoundPids(pc)
                    ' Because cancellation is tested only at the top of an iteration, after an
                    ' abort this ID has been fully processed, so SaveRemaining starts with the ID
                    ' after it.
                    m_LastPid = foundPid
                    Dim cmdLocalJolie As String = $"?cmd=""xml""&pid=""{foundPid}""&ol=""false""&pers=""true""&sync=""now"""
                    Dim cmdOnlineJolie As String = $"?cmd=""xml""&pid=""{foundPid}""&ol=""true""&pers=""true""&sync=""now"""
                    Dim tcpRes As TCPResult = m_Jolie.GetResult(cmdLocalJolie)
                    If tcpRes.HTTPResult = "200" Then
                        Dim xeLocal As XElement = XDocument.Parse(tcpRes.RawData).Element("DVD")

                        If xeLocal.Element("ID_Type").Value <> "ManualID" Then
                            tcpRes = m_Jolie.GetResult(cmdOnlineJolie)
                            If tcpRes.HTTPResult = "200" Then
                                Dim xeOnline As XElement = XDocument.Parse(tcpRes.RawData).Element("DVD")
                                If cmp.CompareSections(xeLocal, xeOnline) Then
                                    m_SbPids.AppendLine(foundPid)
                                    m_NumFound += 1
                                End If
                            End If
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            ' An error stops the loop, so the run ends as aborted and not as complete.
            m_WasCancelled = True
            clsError.ShowError(ex)
        End Try

        ' Outside the Try, so it also runs after an abort or an error: the bar fills and the
        ' status shows the total as the current count.
        m_BgwCheck.ReportProgress(m_ProfileCount)
    End Sub


    ''' <summary>
    ''' Found count at the previous progress event; a rise since then turns the status pink for that
    ''' event.
    ''' </summary>
    Dim m_LastNum As Integer


    ''' <summary>
    ''' Runs on the UI thread. When minimized only the title changes, otherwise the status text and
    ''' bar. The taskbar fraction uses floating-point division, so 50 of 200 gives 0.25.
    ''' </summary>
    Private Sub m_BgwCheck_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles m_BgwCheck.ProgressChanged
        Try
            Dim current As Integer = e.ProgressPercentage
            If Me.WindowState = WindowState.Minimized Then
                Me.Title = $"Checking {current}/{m_ProfileCount}"
            Else
                txtProcStatus.Text = $"Checking {current} of {m_ProfileCount} {vbTab} [{m_NumFound}]"
                pbar.Value = current
            End If
            'TaskBar: Keep the user informed
            TaskbarItemInfo.ProgressValue = current / m_ProfileCount
            If m_NumFound > m_LastNum Then
                txtProcStatus.Background = Brushes.Pink
            Else
                txtProcStatus.Background = Brushes.LightGreen
            End If

            ' The format shows hours, minutes and seconds only, so whole days of elapsed time are
            ' not shown.
            Dim elapsed As String = (Now() - m_StartTime).ToString("hh\:mm\:ss")
            txtElapsed.Text = $"Elapsed: {elapsed}"
            ' The estimate is refreshed only when current Mod 5 is 1, that is at 1, 6, 11 and so
            ' on.
            If (current Mod 5) = 1 Then
                Dim remaining As String = clsTimeLeft.TimeLeft(current, m_ProfileCount)
                txtRemain.Text = $"Approx. remaining: {remaining}"
            End If

            m_LastNum = m_NumFound

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Completed runs save through SaveFlagFile; aborted runs ask winAbort which files to write. An
    ''' unknown response throws and is reported by this method's own Catch.
    ''' </summary>
    Private Sub m_BgwCheck_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_BgwCheck.RunWorkerCompleted
        Try
            txtRemain.Text = "Expected remaining: 00:00:00"

            mnuAbort.Visibility = Visibility.Hidden
            If Not m_WasCancelled Then
                ' Completed
                TaskbarItemInfo.ProgressState = Shell.TaskbarItemProgressState.None
                SaveFlagFile()


            Else
                txtProcStatus.Text = "Aborted"
                TaskbarItemInfo.ProgressState = Shell.TaskbarItemProgressState.Error
                Dim win As New winAbort() With {
                    .Owner = Me,
                    .NumFound = m_NumFound
                }
                win.ShowDialog()
                Select Case win.Response
                    Case winAbort.eResponse.SaveNone
                    Case winAbort.eResponse.SaveBoth
                        SaveResult()
                        SaveRemaining()
                    Case winAbort.eResponse.SaveResult
                        SaveResult()
                    Case winAbort.eResponse.SaveRemaining
                        SaveRemaining()
                    Case Else
                        Throw New Exception("Unexpected response from Abort dialog")
                End Select

            End If

            ' The window is restored so the outcome is visible.
            If Me.WindowState = WindowState.Minimized Then
                Me.WindowState = WindowState.Normal
            End If
            txtLoadStatus.Text = "Ready"

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub


    Private Sub RunChecks()
        Try

            mnuAbort.Visibility = Visibility.Visible
            ' Reset before starting so an earlier abort does not mark this run as aborted.
            m_WasCancelled = False
            TaskbarItemInfo.ProgressState = Shell.TaskbarItemProgressState.Normal
            ' Both worker flags must be set before RunWorkerAsync, or ReportProgress and
            ' CancelAsync throw.
            m_BgwCheck.WorkerReportsProgress = True
            m_BgwCheck.WorkerSupportsCancellation = True
            m_BgwCheck.RunWorkerAsync()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub


    Private Sub SaveFlagFile()
        Try
            ' The save dialog opens only when at least one difference was found.
            If m_NumFound = 0 Then
                txtProcStatus.Text = "No differences found"
                txtProcStatus.Background = Brushes.LightGreen
            Else
                txtProcStatus.Text = $"{m_NumFound} profiles with differences."
                txtProcStatus.Background = Brushes.Pink

                SaveResult()

            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Writes every ID after m_LastPid. With A, B, C, D and m_LastPid B it writes C and D. With
    ''' duplicates the first match counts; if m_LastPid matches no entry nothing is collected and
    ''' the file is written empty.
    ''' </summary>
    Private Sub SaveRemaining()
        Try
            Dim sbRemaining As New StringBuilder()
            Dim found As Boolean

            For pc As Integer = 0 To m_FoundPids.Count - 1
                Dim c As String = m_FoundPids(pc)
                If found Then
                    sbRemaining.AppendLine(c)
                Else
                    found = (m_LastPid = c)
                End If
            Next

            ' Starts in the flag-set folder from the settings, with the dialog's standard
            ' overwrite prompt left on.
            Dim SaveDlg As New SaveFileDialog With {
                .InitialDirectory = clsSettings.FlagPath,
                .DefaultExt = ".lst",
                .FileName = "Remaining.lst",
                .Title = "Save Remaining"
            }
            If SaveDlg.ShowDialog() Then
                My.Computer.FileSystem.WriteAllText(SaveDlg.FileName, sbRemaining.ToString(), False)

            End If


        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub


    Private Sub SaveResult()
        Try

            Dim okToSave As Boolean = False
            ' The standard overwrite prompt is off because an existing file is confirmed through
            ' winResult instead.
            Dim SaveDlg As New SaveFileDialog() With {
                .OverwritePrompt = False,
                .InitialDirectory = clsSettings.SaveFolder,
                .FileName = clsSettings.FlagName,
                .DefaultExt = ".lst",
                .Title = "Save RESULT"
            }
            If SaveDlg.ShowDialog Then
                If File.Exists(SaveDlg.FileName) Then
                    Dim win As New winResult() With {
                        .Owner = Me
                    }
                    ' If winResult is declined, SaveResult calls itself to ask for another name;
                    ' okToSave in this call stays False, so only the inner call writes.
                    If win.ShowDialog() Then
                        okToSave = True
                    Else
                        SaveResult()
                    End If
                Else
                    okToSave = True
                End If
            End If

            If okToSave Then
                ' The collected IDs are written as they stand, one per line, replacing any
                ' existing content.
                Dim foundPids As String = m_SbPids.ToString()
                My.Computer.FileSystem.WriteAllText(SaveDlg.FileName, foundPids, False)

                ' The saved path is stored and the settings saved at once, then the compare
                ' launcher is enabled.
                clsSettings.LastSaved = SaveDlg.FileName
                clsSettings.Save()
                mnuDbUpdComp.IsEnabled = True
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
#End Region

End Class
