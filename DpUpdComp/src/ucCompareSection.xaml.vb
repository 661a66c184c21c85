' Fills two side-by-side list boxes, one for local and one for online data, with one TextBlock per
' line, then colors each line by whether its comparison key appears in the other list. Lines come
' either from plain text through LocalData and OnlineData or from cast and crew XML through
' SetCastCrew, whose formatters build both a display text and a key. Compare must run after both
' lists are filled; it checks each list against the other and can then prune unchanged cast and
' crew lines.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Xml

Public Class ucCompareSection
    ''' <summary>
    ''' Read only when lines are created, so it must be set before assigning data; changing it later
    ''' does not rewrap existing items.
    ''' </summary>
    Private m_NoWrap As Boolean

    Private Enum eDiff
        Undetermined = 0
        SamePos = 1
        DiffPos = 2
        Missing = 3
    End Enum

    ''' <summary>
    ''' Rebuilds the online or local list from a cast or crew XML node: a node named Actors is read
    ''' as cast with Actor children, any other name as crew with Credit children, and every other
    ''' child becomes a divider line. Text holds what is shown; Tag holds the key Compare matches
    ''' on.
    ''' </summary>
    Public Sub SetCastCrew(ByVal DataNode As XmlNode, ByVal Online As Boolean)
        Dim Lb As ListBox

        If Online Then
            Lb = lstOnline
        Else
            Lb = lstLocal
        End If

        Lb.Items.Clear()

        Select Case DataNode.Name
            Case "Actors"
                For Each ActorNode As XmlNode In DataNode.ChildNodes
                    Dim NewText As New TextBlock

                    ' Both lists take their width from lstLocal, so this assumes the two lists
                    ' share a width and have already been laid out; before layout ActualWidth is
                    ' 0.
                    NewText.Width = (lstLocal.ActualWidth * 0.95)

                    If ActorNode.Name = "Actor" Then
                        NewText.Text = FormatCast(ActorNode, False)
                        ' The key differs from the text only by lowercased names, so a change in
                        ' name capitalisation alone still matches.
                        NewText.Tag = FormatCast(ActorNode, True)
                    Else
                        NewText.Text = FormatDivider(ActorNode)
                    End If

                    Lb.Items.Add(NewText)
                Next
            Case Else
                For Each CreditNode As XmlNode In DataNode.ChildNodes
                    Dim NewText As New TextBlock

                    NewText.Width = (lstLocal.ActualWidth * 0.95)

                    If CreditNode.Name = "Credit" Then
                        NewText.Text = FormatCrew(CreditNode, False)
                        NewText.Tag = FormatCrew(CreditNode, True)
                    Else
                        NewText.Text = FormatDivider(CreditNode)
                    End If

                    Lb.Items.Add(NewText)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Builds one cast line in a fixed order: names, [credited as], (birth year), as role, then the
    ''' flags. For example FirstName John, LastName Doe, BirthYear 0, Role Bob, Voice true gives
    ''' "John Doe as Bob (Voice)", and with ForCompare "john doe as Bob (Voice)".
    ''' </summary>
    Private Function FormatCast(ByVal ActorNode As XmlNode, ForCompare As Boolean) As String
        Dim ReturnText As String = String.Empty

        Try
            Dim TextList As New List(Of String)
            Dim sFname As String
            Dim sMname As String
            Dim sLname As String
            Dim sByear As String
            Dim sRole As String
            Dim sCredAs As String
            Dim sVoice As String
            Dim sUncred As String
            Dim sPuppet As String

            ' Every attribute must exist; a missing one throws, which is reported and leaves the
            ' result empty.
            With ActorNode
                sFname = .Attributes("FirstName").Value
                sMname = .Attributes("MiddleName").Value
                sLname = .Attributes("LastName").Value
                sByear = .Attributes("BirthYear").Value
                sRole = .Attributes("Role").Value
                sCredAs = .Attributes("CreditedAs").Value
                sVoice = .Attributes("Voice").Value
                sUncred = .Attributes("Uncredited").Value
                sPuppet = .Attributes("Puppeteer").Value
            End With

            If ForCompare Then
                sFname = sFname.ToLower
                sMname = sMname.ToLower
                sLname = sLname.ToLower
            End If

            ' TextList fields have specific order
            If Not sFname = String.Empty Then TextList.Add(sFname)
            If Not sMname = String.Empty Then TextList.Add(sMname)
            If Not sLname = String.Empty Then TextList.Add(sLname)
            If Not sCredAs = String.Empty Then TextList.Add(String.Format("[{0}]", sCredAs))
            ' A birth year of "0" is treated as unknown and left out.
            If Not sByear = "0" Then TextList.Add(String.Format("({0})", sByear))
            If Not sRole = String.Empty Then TextList.Add(String.Format("as {0}", sRole))
            ' Flags are shown only when the attribute is exactly lowercase "true".
            If sVoice = "true" Then TextList.Add("(Voice)")
            If sUncred = "true" Then TextList.Add("(Uncredited)")
            If sPuppet = "true" Then TextList.Add("Puppeteer")

            ReturnText = String.Join(" ", TextList.ToArray)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return ReturnText
    End Function

    ''' <summary>
    ''' Builds one crew line the way FormatCast does: names, [credited as], (birth year), then ":
    ''' subtype", so FirstName Ann, LastName Lee, BirthYear 1970, CreditSubtype Director gives "Ann
    ''' Lee (1970) : Director".
    ''' </summary>
    Private Function FormatCrew(ByVal CreditNode As XmlNode, ForCompare As Boolean) As String
        Dim ReturnText As String = String.Empty

        Try
            Dim TextList As New List(Of String)
            Dim sFname As String
            Dim sMname As String
            Dim sLname As String
            Dim sByear As String
            Dim sCrdSub As String
            Dim sCredAs As String

            With CreditNode
                sFname = .Attributes("FirstName").Value
                sMname = .Attributes("MiddleName").Value
                sLname = .Attributes("LastName").Value
                sByear = .Attributes("BirthYear").Value
                sCrdSub = .Attributes("CreditSubtype").Value
                sCredAs = .Attributes("CreditedAs").Value
            End With

            If ForCompare Then
                sFname = sFname.ToLower
                sMname = sMname.ToLower
                sLname = sLname.ToLower
            End If

            If Not sFname = String.Empty Then TextList.Add(sFname)
            If Not sMname = String.Empty Then TextList.Add(sMname)
            If Not sLname = String.Empty Then TextList.Add(sLname)
            If Not sCredAs = String.Empty Then TextList.Add(String.Format("[{0}]", sCredAs))
            If Not sByear = "0" Then TextList.Add(String.Format("({0})", sByear))
            If Not sCrdSub = String.Empty Then TextList.Add(String.Format(": {0}", sCrdSub))

            ReturnText = String.Join(" ", TextList.ToArray)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return ReturnText
    End Function

    ''' <summary>
    ''' Turns a divider node into a starred heading; the "*** Group:" and "*** Episode:" prefixes
    ''' are what Compare and RemoveUnchanged match to style or keep dividers, so changing them here
    ''' breaks that.
    ''' </summary>
    Private Function FormatDivider(DividerNode As XmlNode) As String
        Dim ReturnText As String = String.Empty

        Try
            Dim sType As String
            Dim sCaption As String

            With DividerNode
                sType = .Attributes("Type").Value
                sCaption = .Attributes("Caption").Value
            End With

            If sType = "Episode" Then
                ReturnText = String.Format("*** Episode: {0} ***", sCaption)
            ElseIf sType = "Group" Then
                ReturnText = String.Format("*** Group: {0} ***", sCaption)
            Else
                ' Any Type other than Episode or Group, including an empty one, is shown as a
                ' group end.
                ReturnText = "*** Group End ***"
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return ReturnText
    End Function

    ''' <summary>
    ''' Replaces the local list with one TextBlock per line. LF characters are dropped before
    ''' splitting on CR, so "a\r\nb" gives two lines, text ending in a line break adds one empty
    ''' last line, and LF-only text collapses into a single line.
    ''' </summary>
    Public WriteOnly Property LocalData As String
        Set(value As String)
            Try
                Dim Lines() As String = value.Replace(vbLf, String.Empty).Split(vbCr)

                lstLocal.Items.Clear()

                For Each Line As String In Lines
                    Dim NewText As New TextBlock
                    If m_NoWrap Then
                        NewText.TextWrapping = TextWrapping.NoWrap
                    Else
                        NewText.TextWrapping = TextWrapping.Wrap
                    End If
                    NewText.Width = (Me.lstLocal.ActualWidth * 0.95)
                    NewText.Text = Line.TrimEnd()
                    ' For plain text the key is the trimmed text itself, so matching is
                    ' case-sensitive and ignores only trailing whitespace.
                    NewText.Tag = NewText.Text

                    lstLocal.Items.Add(NewText)
                Next
            Catch ex As Exception
                clsError.ShowError(ex)
            End Try
        End Set
    End Property

    Public WriteOnly Property OnlineData As String
        Set(value As String)
            Try
                Dim Lines() As String

                lstOnline.Items.Clear()

                Lines = value.Replace(vbLf, String.Empty).Split(vbCr)

                For Each Line As String In Lines
                    Dim NewText As New TextBlock
                    If m_NoWrap Then
                        NewText.TextWrapping = TextWrapping.NoWrap
                    Else
                        NewText.TextWrapping = TextWrapping.Wrap
                    End If
                    NewText.Width = (Me.lstOnline.ActualWidth * 0.95)
                    NewText.Text = Line.TrimEnd()
                    NewText.Tag = NewText.Text

                    lstOnline.Items.Add(NewText)
                Next
            Catch ex As Exception
                clsError.ShowError(ex)
            End Try
        End Set
    End Property

    Public Property NoWrap As Boolean
        Get
            Return m_NoWrap
        End Get
        Set(value As Boolean)
            m_NoWrap = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False when any line in either list has no matching key in the other; a line found
    ''' only at another position is colored yellow but does not count as a difference. The xCast and
    ''' xCrew sections are skipped and return True.
    ''' </summary>
    Public Function Compare(SectionName As String) As Boolean
        Dim Same As Boolean = True

        Try
            ' The xCast and xCrew sections are not compared here
            If Not (SectionName = "xCast" Or SectionName = "xCrew") Then
                'Compare works in both directions
                If Not Compare(lstLocal, lstOnline) Then
                    Same = False
                End If

                If Not Compare(lstOnline, lstLocal) Then
                    Same = False
                End If

                ' Pruning must come after both passes, because it reads the pink backgrounds they
                ' set.
                If clsSettings.ChangedOnly Then
                    Select Case SectionName
                        Case "Cast", "Crew"
                            ' If only checking changes, then ignore same text
                            RemoveUnchanged(lstLocal)
                            RemoveUnchanged(lstOnline)
                    End Select
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
            Same = False
        End Try

        Return Same
    End Function

    ''' <summary>
    ''' Walks backward so RemoveAt does not shift the items still to be visited; a line survives
    ''' only if its Background is the LightPink brush object Compare assigned, or if it is an
    ''' episode divider, so unchanged group dividers are removed too.
    ''' </summary>
    Private Sub RemoveUnchanged(Lb As ListBox)
        Try
            ' Delete unchanged lines, since not needed for confirmations, and can be very long
            For i As Integer = Lb.Items.Count - 1 To 0 Step -1
                Dim Line As TextBlock = CType(Lb.Items(i), TextBlock)

                ' Keep changed lines
                If Not Line.Background Is Brushes.LightPink Then
                    ' Keep episode dividers
                    If Not Line.Text.StartsWith("*** Episode:") Then
                        Lb.Items.RemoveAt(i)
                    End If
                End If
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Colors every line of List1 by searching List2 for an equal Tag: green when found at the same
    ''' index, yellow when found only elsewhere, pink when not found. Duplicates are not paired, so
    ''' two equal lines in List1 can both match a single line in List2.
    ''' </summary>
    Private Function Compare(List1 As ListBox, List2 As ListBox) As Boolean
        Dim Same As Boolean = True

        Try
            For Item1 As Integer = List1.Items.Count - 1 To 0 Step -1
                Dim Diff As eDiff = eDiff.Undetermined
                Dim Line1 As TextBlock = CType(List1.Items(Item1), TextBlock)
                ' Visibility, background and font are all rewritten on each call, so running
                ' Compare again overwrites earlier results.
                Line1.Visibility = Visibility.Visible

                For Item2 As Integer = 0 To List2.Items.Count - 1
                    Dim Line2 As TextBlock = CType(List2.Items(Item2), TextBlock)

                    ' Tags come from the formatters or the text setters, so both lists must have
                    ' been filled the same way for keys to match.
                    If Line1.Tag = Line2.Tag Then
                        If Item1 = Item2 Then
                            Diff = eDiff.SamePos
                        Else
                            ' The scan continues after a yellow match so a later same-index match
                            ' can still turn the line green; for example local [A, B] against
                            ' online [B, A] colors every line yellow.
                            Diff = eDiff.DiffPos
                        End If
                    End If

                    Select Case Diff
                        Case eDiff.SamePos
                            Line1.Background = Brushes.LightGreen
                            Exit For
                        Case eDiff.DiffPos
                            Line1.Background = Brushes.Yellow
                        Case eDiff.Missing
                            Line1.Background = Brushes.LightPink

                            Same = False
                    End Select
                Next

                If Diff = eDiff.Undetermined Then
                    Line1.Background = Brushes.LightPink

                    Same = False
                End If

                ' Divider styling depends only on the text prefix, so it is applied whether or not
                ' the line matched.
                If Line1.Text.StartsWith("*** Group:") Then
                    Line1.Foreground = Brushes.DarkBlue
                    Line1.FontWeight = FontWeights.Bold
                ElseIf Line1.Text.StartsWith("*** Episode:") Then
                    Line1.Foreground = Brushes.DarkRed
                    Line1.FontWeight = FontWeights.Bold
                Else
                    Line1.Foreground = Brushes.Black
                    Line1.FontWeight = FontWeights.Normal
                End If
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Same
    End Function
End Class
