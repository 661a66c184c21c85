' Steps through a list of profile IDs, fetches a local and an online XML copy of each profile
' through m_Jolie, and shows them side by side, one ucCompareSection per comparable section. A
' list comes from mnuLoad_Click or AutoRun into m_PidArray. ProcessPid clears both roots and
' starts m_Bgw. DoWork fills m_LocalRoot and m_OnlineRoot, and RunWorkerCompleted calls
' ShowComparison, which picks a Load routine by section name. Each Load routine fills LocalData
' and OnlineData through a Format routine, and Compare then decides whether the section shows.
' Resizes, select-all changes and the changed-only box re-run ShowComparison through
' m_ResizeTimer; the sections themselves are built by LoadClearSections.
Imports System.Xml
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Holds a single pair of roots, for the profile at m_PidIndex. Every Load routine reads both
''' fields, so they must be set before ShowComparison runs any of them.
''' </summary>
Class MainWindow
    ''' <summary>
    ''' The caption of btnSelect is also the mode flag: btnSelect_Click compares Content with
    ''' cPreviewChanges to decide whether to preview as well as select.
    ''' </summary>
    Private Const cSelect As String = "Select"
    Private Const cPreviewChanges As String = "Preview Changes"

    ''' <summary>
    ''' A single worker serves every fetch. BackgroundWorker.RunWorkerAsync throws
    ''' InvalidOperationException while a run is still busy, which is one reason ProcessPid disables
    ''' dpBottom until RunWorkerCompleted turns it back on.
    ''' </summary>
    Private WithEvents m_Bgw As New BackgroundWorker
    Private m_Jolie As New clsJolie
    ''' <summary>
    ''' Document element of the last local fetch. Nothing means no fetch yet, a fetch in progress,
    ''' or a failed one; ShowComparison tests for that.
    ''' </summary>
    Private m_LocalRoot As XmlNode
    ''' <summary>
    ''' Same as m_LocalRoot but for the online copy. It also stays Nothing when the profile is not
    ''' online at all, a case marked by m_NotOnline.
    ''' </summary>
    Private m_OnlineRoot As XmlNode
    ''' <summary>
    ''' Last valid index into m_PidArray, so it is -1 for an empty list; the "n of m" header shows
    ''' it plus one.
    ''' </summary>
    Private m_MaxIndex As Integer
    ''' <summary>
    ''' True only when the online query answered with the exact text "Profile not found."; every
    ''' other failure leaves it False.
    ''' </summary>
    Private m_NotOnline As Boolean
    ''' <summary>
    ''' One profile ID per line of the loaded .lst file, read as-is with File.ReadAllLines.
    ''' </summary>
    Private m_PidArray() As String
    Private m_PidIndex As Integer

    ''' <summary>
    ''' Drives the deferred redraws. Its Tag sets the number of passes: 1 gives two ShowComparison
    ''' passes, 2 gives one.
    ''' </summary>
    Private WithEvents m_ResizeTimer As New System.Windows.Threading.DispatcherTimer()
    ''' <summary>
    ''' Also called from the Right arrow key with Nothing arguments, so it must not use sender or e.
    ''' </summary>
    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs) Handles btnNext.Click
        Try
            ' The guard keeps the index in range. With three IDs m_MaxIndex is 2, so from index 2
            ' nothing moves.
            If m_PidIndex < m_MaxIndex Then
                m_PidIndex += 1
                ProcessPid(m_PidArray(m_PidIndex))
                btnPrev.IsEnabled = True
            End If

            ' Checked after the increment, so the click that reaches the last ID disables Next at
            ' once.
            If m_PidIndex = m_MaxIndex Then
                btnNext.IsEnabled = False
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Mirror of btnNext_Click; the Left arrow key also calls it with Nothing arguments.
    ''' </summary>
    Private Sub btnPrev_Click(sender As Object, e As RoutedEventArgs) Handles btnPrev.Click
        Try
            If m_PidIndex > 0 Then
                m_PidIndex -= 1
                ProcessPid(m_PidArray(m_PidIndex))
                btnNext.IsEnabled = True
            End If

            ' After the step back to index 0, Prev is turned off, just as Next is at the last
            ' index.
            If m_PidIndex = 0 Then
                btnPrev.IsEnabled = False
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Always selects the current profile. While Shift is held the caption reads cPreviewChanges,
    ''' and then the changes are previewed as well.
    ''' </summary>
    Private Sub btnSelect_Click(sender As Object, e As RoutedEventArgs) Handles btnSelect.Click
        m_Jolie.SelectProfile(m_PidArray(m_PidIndex))
        If btnSelect.Content = cPreviewChanges Then
            m_Jolie.PreviewChanges()
            ' Putting the caption back at once means the next click only selects, unless a Shift
            ' key-down sets the preview caption again.
            btnSelect.Content = cSelect
        End If
    End Sub
    ''' <summary>
    ''' Saves the general settings and then the checkbox states of the sections in grdMain, so
    ''' LoadSelected can restore them at the next start.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        clsSettings.Save()
        clsSettings.SaveSelected(grdMain)
    End Sub
    ''' <summary>
    ''' Builds "Content / Format / Channels" from three child elements. If any of them is missing,
    ''' the NullReferenceException is shown and an empty string is returned.
    ''' </summary>
    Private Function FormatAudioTrack(TrackNode As XmlNode) As String
        Dim AudioTrack As String = String.Empty

        Try
            Dim Content As String = TrackNode.SelectSingleNode("AudioContent").InnerText
            Dim Format As String = TrackNode.SelectSingleNode("AudioFormat").InnerText
            Dim Channels As String = TrackNode.SelectSingleNode("AudioChannels").InnerText

            AudioTrack = String.Format("{0} / {1} / {2}", Content, Format, Channels)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return AudioTrack
    End Function
    ''' <summary>
    ''' Puts one formatted line per AudioTrack under the Audio element on each side. Trim drops the
    ''' newline that follows the last line.
    ''' </summary>
    Private Sub LoadAudioTracks(uccs As ucCompareSection)
        Try
            Dim sb As New Text.StringBuilder
            Dim LocalAudios As XmlNodeList = m_LocalRoot.SelectSingleNode("Audio").SelectNodes("AudioTrack")
            For Each AudioTrack As XmlNode In LocalAudios
                sb.AppendLine(FormatAudioTrack(AudioTrack))
            Next
            uccs.LocalData = sb.ToString.Trim
            ' Clearing the builder lets it be reused, so the online text does not begin with the
            ' local lines.
            sb.Clear()

            Dim OnlineAudios As XmlNodeList = m_OnlineRoot.SelectSingleNode("Audio").SelectNodes("AudioTrack")
            For Each AudioTrack As XmlNode In OnlineAudios
                sb.AppendLine(FormatAudioTrack(AudioTrack))
            Next
            uccs.OnlineData = sb.ToString.Trim
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A missing CaseType element throws before the Try, so the exception goes to LoadCaseType's
    ''' handler instead of this one.
    ''' </summary>
    Private Function FormatCaseType(Root As XmlNode) As String
        Dim CaseType As String = Root.SelectSingleNode("CaseType").InnerText

        Try
            ' Only the presence of CaseSlipCover counts, not its value; with a case type of "Keep
            ' Case" the result becomes "Keep Case, SlipCover".
            If Root.SelectSingleNode("CaseSlipCover") IsNot Nothing Then
                CaseType += ", SlipCover"
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return CaseType
    End Function
    Private Sub LoadCaseType(uccs As ucCompareSection)
        Try
            uccs.LocalData = FormatCaseType(m_LocalRoot)
            uccs.OnlineData = FormatCaseType(m_OnlineRoot)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Joins the set name parts and flags with single spaces. For example First, Last, BirthYear
    ''' "1950", Role "Hero" and Voice "true" give "First Last (1950) as Hero (Voice)".
    ''' </summary>
    Private Function FormatActor(ActorNode As XmlNode) As String
        Dim Actor As String = String.Empty

        Try
            Dim l As New List(Of String)
            With ActorNode
                ' Every one of these nine attributes must exist. A missing one makes
                ' Attributes(...) Nothing, and .Value then throws, which shows an error and
                ' returns "".
                Dim FirstName As String = .Attributes("FirstName").Value
                Dim MiddleName As String = .Attributes("MiddleName").Value
                Dim LastName As String = .Attributes("LastName").Value
                Dim BirthYear As String = .Attributes("BirthYear").Value
                Dim Role As String = .Attributes("Role").Value
                Dim CreditedAs As String = .Attributes("CreditedAs").Value
                Dim Voice As String = .Attributes("Voice").Value
                Dim Uncredited As String = .Attributes("Uncredited").Value
                Dim Puppeteer As String = .Attributes("Puppeteer").Value

                If FirstName <> String.Empty Then l.Add(FirstName)
                If MiddleName <> String.Empty Then l.Add(MiddleName)
                If LastName <> String.Empty Then l.Add(LastName)
                If CreditedAs <> String.Empty Then l.Add(String.Format("[{0}]", CreditedAs))
                ' BirthYear is compared as text, and "0" stands for an unset year, so it is left
                ' out.
                If BirthYear <> "0" Then l.Add(String.Format("({0})", BirthYear))
                If Role <> String.Empty Then l.Add(String.Format("as {0}", Role))
                ' The flags are compared with the exact lowercase text "true", as XML booleans are
                ' written.
                If Voice = "true" Then l.Add("(Voice)")
                If Uncredited = "true" Then l.Add("(Uncredited)")
                If Puppeteer = "true" Then l.Add("Puppeteer")
            End With

            Actor = String.Join(" ", l.ToArray)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Actor
    End Function
    ''' <summary>
    ''' Walks every child of the Actors node. Actor elements become actor lines, and any other child
    ''' is taken to be a divider and goes through FormatDivider.
    ''' </summary>
    Private Function FormatCast(ActorsNode As XmlNode) As String
        Dim Cast As String = String.Empty

        Try
            Dim sb As New Text.StringBuilder
            Dim Items As XmlNodeList = ActorsNode.ChildNodes
            For Each Item As XmlNode In Items
                If Item.Name = "Actor" Then
                    sb.AppendLine(FormatActor(Item))
                Else
                    sb.AppendLine(FormatDivider(Item))
                End If
            Next

            Cast = sb.ToString.Trim
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Cast
    End Function
    ''' <summary>
    ''' The Type attribute picks the text: "Episode" gives "*** Episode: X ***", "Group" gives "***
    ''' Group: X ***", and any other value gives "*** Group End ***".
    ''' </summary>
    Private Function FormatDivider(DividerNode As XmlNode) As String
        Dim Divider As String = String.Empty

        Try
            Dim GroupType As String = DividerNode.Attributes("Type").Value
            ' Caption is read even for the end marker, so every divider needs a Caption attribute
            ' or FormatDivider shows an error and returns "".
            Dim Caption As String = DividerNode.Attributes("Caption").Value

            If GroupType = "Episode" Then
                Divider = String.Format("*** Episode: {0} ***", Caption)
            ElseIf GroupType = "Group" Then
                Divider = String.Format("*** Group: {0} ***", Caption)
            Else
                Divider = "*** Group End ***"
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Divider
    End Function
    ''' <summary>
    ''' Hands the raw Actors nodes to the section control, False for the local node and True for the
    ''' online one. The text is not built here.
    ''' </summary>
    Private Sub LoadCast(uccs As ucCompareSection)
        Try
            uccs.SetCastCrew(m_LocalRoot.SelectSingleNode("Actors"), False)
            uccs.SetCastCrew(m_OnlineRoot.SelectSingleNode("Actors"), True)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same scheme as FormatActor, but it ends with the subtype. "First Last (1960)" with subtype
    ''' "Director" gives "First Last (1960) : Director", because the ": " piece is joined with a
    ''' space.
    ''' </summary>
    Private Function FormatCredit(CreditNode As XmlNode) As String
        Dim Credit As String = String.Empty

        Try
            Dim l As New List(Of String)
            With CreditNode
                Dim FirstName As String = .Attributes("FirstName").Value
                Dim MiddleName As String = .Attributes("MiddleName").Value
                Dim LastName As String = .Attributes("LastName").Value
                Dim BirthYear As String = .Attributes("BirthYear").Value
                Dim CreditSubtype As String = .Attributes("CreditSubtype").Value
                Dim CreditedAs As String = .Attributes("CreditedAs").Value

                If FirstName <> String.Empty Then l.Add(FirstName)
                If MiddleName <> String.Empty Then l.Add(MiddleName)
                If LastName <> String.Empty Then l.Add(LastName)
                If CreditedAs <> String.Empty Then l.Add(String.Format("[{0}]", CreditedAs))
                If BirthYear <> "0" Then l.Add(String.Format("({0})", BirthYear))
                If CreditSubtype <> String.Empty Then l.Add(String.Format(": {0}", CreditSubtype))
            End With

            Credit = String.Join(" ", l.ToArray)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Credit
    End Function
    ''' <summary>
    ''' Same walk as FormatCast over Credits: Credit elements go through FormatCredit, and any other
    ''' child is taken to be a divider.
    ''' </summary>
    Private Function FormatCrew(CreditsNode As XmlNode) As String
        Dim Crew As String = String.Empty

        Try
            Dim sb As New Text.StringBuilder
            Dim Items As XmlNodeList = CreditsNode.ChildNodes
            For Each Item As XmlNode In Items
                If Item.Name = "Credit" Then
                    sb.AppendLine(FormatCredit(Item))
                Else
                    sb.AppendLine(FormatDivider(Item))
                End If
            Next

            Crew = sb.ToString.Trim
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Crew
    End Function
    ''' <summary>
    ''' As LoadCast, the Credits nodes go to SetCastCrew unformatted, False for local and True for
    ''' online.
    ''' </summary>
    Private Sub LoadCrew(uccs As ucCompareSection)
        Try
            uccs.SetCastCrew(m_LocalRoot.SelectSingleNode("Credits"), False)
            uccs.SetCastCrew(m_OnlineRoot.SelectSingleNode("Credits"), True)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Gives one line per side whose disc ID is not empty. A side with an empty ID is skipped even
    ''' if it has a description.
    ''' </summary>
    Private Function FormatDiscInfo(Disc As XmlNode) As String
        Dim s As New System.Text.StringBuilder

        Try
            Dim SideAID As String = Disc.SelectSingleNode("DiscIDSideA").InnerText
            Dim SideBID As String = Disc.SelectSingleNode("DiscIDSideB").InnerText

            If SideAID <> String.Empty Then
                s.AppendLine(FormatSingleDiscInfo(Disc, "A"))
            End If
            If SideBID <> String.Empty Then
                s.AppendLine(FormatSingleDiscInfo(Disc, "B"))
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return s.ToString.Trim
    End Function
    ''' <summary>
    ''' Element names are built from the side letter, so Side "A" reads DescriptionSideA,
    ''' DiscIDSideA, LabelSideA and DualLayeredSideA.
    ''' </summary>
    Private Function FormatSingleDiscInfo(Disc As XmlNode, Side As String) As String
        Dim DiscInfo As String = String.Empty

        Try
            Dim Description As String = Disc.SelectSingleNode(String.Format("DescriptionSide{0}", Side)).InnerText
            Dim DiscID As String = Disc.SelectSingleNode(String.Format("DiscIDSide{0}", Side)).InnerText
            Dim LabelInfo As String = Disc.SelectSingleNode(String.Format("LabelSide{0}", Side)).InnerText
            Dim DiscLayer As String = "SL" 'Single layer
            Dim DiscLayers As String = Disc.SelectSingleNode(String.Format("DualLayeredSide{0}", Side)).InnerText
            If DiscLayers = "true" Then DiscLayer = "DL" 'Dual layer
            ' An example: "Side A: Feature : Label [ID] DL", or SL when DualLayeredSide is not
            ' "true".
            DiscInfo = String.Format("Side {0}: {1} : {2} [{3}] {4}", Side, Description, LabelInfo, DiscID, DiscLayer)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return DiscInfo
    End Function
    ''' <summary>
    ''' For Each over an XmlNode walks its child nodes, so each child of Discs is formatted as one
    ''' disc, and its side lines follow in order.
    ''' </summary>
    Private Sub LoadDiscInformation(uccs As ucCompareSection)
        Try
            Dim sb As New Text.StringBuilder

            Dim LocalDiscs As XmlNode = m_LocalRoot.SelectSingleNode("Discs")
            For Each Disc As XmlNode In LocalDiscs
                sb.AppendLine(FormatDiscInfo(Disc))
            Next
            uccs.LocalData = sb.ToString.Trim
            sb.Clear()

            Dim OnlineDiscs As XmlNode = m_OnlineRoot.SelectSingleNode("Discs")
            For Each Disc As XmlNode In OnlineDiscs
                sb.AppendLine(FormatDiscInfo(Disc))
            Next
            uccs.OnlineData = sb.ToString.Trim
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The path "Genres/Genre" is relative to Root, and each genre goes on its own line. With no
    ''' genres the result is "".
    ''' </summary>
    Private Function FormatGenres(Root As XmlNode) As String
        Dim Genres As String = String.Empty

        Try
            Dim s As New Text.StringBuilder
            Dim Items As XmlNodeList = Root.SelectNodes("Genres/Genre")
            For Each Item As XmlNode In Items
                s.AppendLine(Item.InnerText)
            Next
            Genres = s.ToString.Trim
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Genres
    End Function
    Private Sub LoadGenres(uccs As ucCompareSection)
        Try
            uccs.LocalData = FormatGenres(m_LocalRoot)
            uccs.OnlineData = FormatGenres(m_OnlineRoot)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The order is fixed at UltraHD, Blu-ray, HDDVD, DVD. BluRay and DVD both "true" give
    ''' "Blu-ray, DVD".
    ''' </summary>
    Private Function FormatMedia(MediaNode As XmlNode) As String
        Dim Media As String = String.Empty

        Try
            Dim l As New List(Of String)

            ' All four child elements are required. A missing one throws, which shows an error and
            ' returns "".
            If MediaNode.SelectSingleNode("UltraHD").InnerText = "true" Then l.Add("UltraHD")
            If MediaNode.SelectSingleNode("BluRay").InnerText = "true" Then l.Add("Blu-ray")
            If MediaNode.SelectSingleNode("HDDVD").InnerText = "true" Then l.Add("HDDVD")
            If MediaNode.SelectSingleNode("DVD").InnerText = "true" Then l.Add("DVD")

            Media = String.Join(", ", l.ToArray)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Media
    End Function
    Private Sub LoadMediaType(uccs As ucCompareSection)
        Try
            uccs.LocalData = FormatMedia(m_LocalRoot.SelectSingleNode("MediaTypes"))
            uccs.OnlineData = FormatMedia(m_OnlineRoot.SelectSingleNode("MediaTypes"))
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' ProductionYear "1999" with countries "A", "" and "C" gives "1999 in A, C". Year "0" with "A"
    ''' gives "In A", and year "0" with no countries gives "".
    ''' </summary>
    Private Function FormatProduced(Root As XmlNode) As String
        Dim Produced As String = String.Empty

        Try
            '"<Year> in <Country(ies)>" or
            'Only <Year> or
            'Only "In <Country(ies)>"
            Dim l As New List(Of String)

            Dim Year As String = Root.SelectSingleNode("ProductionYear").InnerText
            Dim Country As String = Root.SelectSingleNode("CountryOfOrigin").InnerText
            Dim Country2 As String = Root.SelectSingleNode("CountryOfOrigin2").InnerText
            Dim Country3 As String = Root.SelectSingleNode("CountryOfOrigin3").InnerText

            ' Empty countries are dropped before the join, so a blank second country cannot leave
            ' ", ," in the text.
            If Country <> String.Empty Then l.Add(Country)
            If Country2 <> String.Empty Then l.Add(Country2)
            If Country3 <> String.Empty Then l.Add(Country3)

            Dim Countries As String = String.Join(", ", l).Trim

            ' The outer test covers the case where both parts are empty, and then Produced stays
            ' "".
            If Year <> "0" OrElse Countries <> String.Empty Then
                If Year = "0" Then
                    Produced = String.Format("In {0}", Countries)
                ElseIf Countries = String.Empty Then
                    Produced = Year
                Else
                    Produced = String.Format("{0} in {1}", Year, Countries)
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Produced
    End Function
    Private Sub LoadProductionYear(uccs As ucCompareSection)
        Try
            uccs.LocalData = FormatProduced(m_LocalRoot)
            uccs.OnlineData = FormatProduced(m_OnlineRoot)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Concatenates system, ", value" and " - details". RatingSystem "S", Rating "16" and
    ''' RatingDetails "Violence" give "S, 16 - Violence".
    ''' </summary>
    Private Function FormatRating(Root As XmlNode) As String
        Dim Rating As String = String.Empty

        Try
            'Rating system and/or rating value and/or <RatingDetails> maybe blank or missing.
            'For example, it could be just "FSK" or just "16" or just "- Mature content"
            '  or "FSK, 16" or "FSK - Mature content" or "16 - Mature content"
            Dim RatingSystem As String = String.Empty
            ' The inner Try keeps a missing RatingSystem element from raising an error dialog; the
            ' system then stays "".
            Try : RatingSystem = Root.SelectSingleNode("RatingSystem").InnerText : Catch ex As Exception : End Try 'Might not exist in XML

            ' Unlike RatingSystem, the Rating element is required. A missing one throws to the
            ' outer handler and the result is "".
            Dim RatingValue As String = Root.SelectSingleNode("Rating").InnerText
            If RatingValue <> String.Empty Then RatingValue = ", " & RatingValue

            Dim Details As String = String.Empty
            Dim RatingDetails As XmlNode = Root.SelectSingleNode("RatingDetails")
            ' RatingDetails is optional. When it is present, " - " is added even if its text is
            ' empty.
            If RatingDetails IsNot Nothing Then Details = String.Format(" - {0}", RatingDetails.InnerText)

            Rating = String.Format("{0}{1}{2}", RatingSystem, RatingValue, Details)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Rating
    End Function
    Private Sub LoadRating(uccs As ucCompareSection)
        Try
            uccs.LocalData = FormatRating(m_LocalRoot)
            uccs.OnlineData = FormatRating(m_OnlineRoot)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Joins the Region texts with ", ". With none, both sides read "All (or not set)", so two
    ''' profiles without regions show the same text.
    ''' </summary>
    Private Function FormatRegions(Root As XmlNode) As String
        Dim Regions As String = String.Empty

        Try
            Dim l As New List(Of String)
            Dim Items As XmlNodeList = Root.SelectNodes("Regions/Region")
            For Each Item As XmlNode In Items
                l.Add(Item.InnerText)
            Next

            Regions = String.Join(", ", l.ToArray).Trim
            If Regions = String.Empty Then Regions = "All (or not set)"
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Regions
    End Function
    Private Sub LoadRegions(uccs As ucCompareSection)
        Try
            uccs.LocalData = FormatRegions(m_LocalRoot)
            uccs.OnlineData = FormatRegions(m_OnlineRoot)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Private Function FormatReleaseDate(Root As XmlNode) As String
        Dim ReleaseDate As String = String.Empty

        Try
            ' Any failure here, such as a missing Released element, is dropped without a dialog,
            ' and "" is returned.
            ReleaseDate = Root.SelectSingleNode("Released").InnerText
        Catch ex As Exception
        End Try

        Return ReleaseDate
    End Function
    Private Sub LoadReleaseDate(uccs As ucCompareSection)
        Try
            uccs.LocalData = FormatReleaseDate(m_LocalRoot)
            uccs.OnlineData = FormatReleaseDate(m_OnlineRoot)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' FormattedValue and DenominationDesc are attributes of SRP, so values "12.99" and "USD" give
    ''' "12.99 (USD)".
    ''' </summary>
    Private Function FormatSRP(Root As XmlNode) As String
        Dim SRP As String = String.Empty

        Try
            Dim SrpNode As XmlNode = Root.SelectSingleNode("SRP")
            Dim ValText As String = SrpNode.Attributes.GetNamedItem("FormattedValue").InnerText
            Dim Denom As String = SrpNode.Attributes.GetNamedItem("DenominationDesc").InnerText

            SRP = String.Format("{0} ({1})", ValText, Denom)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return SRP
    End Function
    Private Sub LoadSRP(uccs As ucCompareSection)
        Try
            uccs.LocalData = FormatSRP(m_LocalRoot)
            uccs.OnlineData = FormatSRP(m_OnlineRoot)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a "Studios:" block and a "Media Companies:" block. The blank line between them is
    ''' written only when both have entries, and when both are empty the result is "".
    ''' </summary>
    Private Function FormatAllStudios(Root As XmlNode) As String
        Dim ss As New Text.StringBuilder

        Try
            Dim Studios As String = FormatStudios(Root)
            If Studios <> String.Empty Then
                ss.AppendLine("Studios:")
                ss.AppendLine(Studios)
            End If

            Dim MCs As String = FormatMCs(Root)
            If MCs <> String.Empty Then
                If Studios <> String.Empty Then ss.AppendLine()
                ss.AppendLine("Media Companies:")
                ss.AppendLine(MCs)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return ss.ToString.Trim
    End Function
    ''' <summary>
    ''' Lists one MediaCompany text per line. The trimmed result is "" when there are none, and
    ''' FormatAllStudios relies on that to leave the heading out.
    ''' </summary>
    Private Function FormatMCs(Root As XmlNode) As String
        Dim ss As New Text.StringBuilder

        Try
            Dim Items As XmlNodeList = Root.SelectNodes("MediaCompanies/MediaCompany")
            For Each Item As XmlNode In Items
                ss.AppendLine(Item.InnerText)
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return ss.ToString.Trim
    End Function
    ''' <summary>
    ''' Same as FormatMCs, but for Studios/Studio; an empty result leaves the "Studios:" heading
    ''' out.
    ''' </summary>
    Private Function FormatStudios(Root As XmlNode) As String
        Dim ss As New Text.StringBuilder

        Try
            Dim Items As XmlNodeList = Root.SelectNodes("Studios/Studio")
            For Each Item As XmlNode In Items
                ss.AppendLine(Item.InnerText)
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return ss.ToString.Trim
    End Function
    Private Sub LoadStudios(uccs As ucCompareSection)
        Try
            uccs.LocalData = FormatAllStudios(m_LocalRoot)
            uccs.OnlineData = FormatAllStudios(m_OnlineRoot)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Lists one subtitle per line, in document order; the trimmed text is "" when there are none.
    ''' </summary>
    Private Function FormatSubtitles(Root As XmlNode) As String
        Dim ss As New Text.StringBuilder

        Try
            Dim Items As XmlNodeList = Root.SelectNodes("Subtitles/Subtitle")
            For Each Item As XmlNode In Items
                ss.AppendLine(Item.InnerText)
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return ss.ToString.Trim
    End Function
    Private Sub LoadSubtitles(uccs As ucCompareSection)
        Try
            uccs.LocalData = FormatSubtitles(m_LocalRoot)
            uccs.OnlineData = FormatSubtitles(m_OnlineRoot)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The Title line is always written. The Edition line (from DistTrait) and the Original Title
    ''' line are written only when their text is not empty, but all three elements must exist.
    ''' </summary>
    Private Function FormatTitle(Root As XmlNode) As String
        Dim ss As New Text.StringBuilder

        Try
            Dim Title As String = Root.SelectSingleNode("Title").InnerText
            Dim Characteristic As String = Root.SelectSingleNode("DistTrait").InnerText
            Dim OriginalTitle As String = Root.SelectSingleNode("OriginalTitle").InnerText
            ss.AppendLine(String.Format("Title: {0}", Title))

            If Characteristic <> String.Empty Then ss.AppendLine(String.Format("Edition: {0}", Characteristic))
            If OriginalTitle <> String.Empty Then ss.AppendLine(String.Format("Original Title: {0}", OriginalTitle))
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return ss.ToString.Trim
    End Function
    Private Sub LoadTitle(uccs As ucCompareSection)
        Try
            uccs.LocalData = FormatTitle(m_LocalRoot)
            uccs.OnlineData = FormatTitle(m_OnlineRoot)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds one line from flags in the Format element, adding pieces with trailing spaces.
    ''' Format16X9, LetterBox, ratio "2.40", Color and Dim2D give "Anamorphic Widescreen 2.40 Color
    ''' 2D" after Trim.
    ''' </summary>
    Private Function FormatVideo(Root As XmlNode) As String
        Dim ss As New Text.StringBuilder

        Try
            Dim Format As XmlNode = Root.SelectSingleNode("Format")
            Dim ColorFormat As XmlNode = Format.SelectSingleNode("ColorFormat")
            Dim Dimensions As XmlNode = Format.SelectSingleNode("Dimensions")

            'Video format, e.g. Anamorphic Widescreen Color, 2.40:1
            'Format.Format16X9.InnerText = "true" means Anamorphic.
            If Format.SelectSingleNode("Format16X9").InnerText = "true" Then ss.Append("Anamorphic ")
            Dim ScreenList As New List(Of String)
            If Format.SelectSingleNode("FormatLetterBox").InnerText = "true" Then ScreenList.Add("Widescreen")
            If Format.SelectSingleNode("FormatFullFrame").InnerText = "true" Then ScreenList.Add("Full frame")
            If Format.SelectSingleNode("FormatPanAndScan").InnerText = "true" Then ScreenList.Add("Pan & Scan")
            ' A space follows even an empty list, and the final Trim removes the spaces left at
            ' the end.
            ss.Append(String.Join(", ", ScreenList.ToArray) & " ")
            Dim Ratio As String = Format.SelectSingleNode("FormatAspectRatio").InnerText
            If Ratio <> String.Empty Then ss.Append(Ratio & " ")

            Dim ColorList As New List(Of String)
            If ColorFormat.SelectSingleNode("ClrColor").InnerText = "true" Then ColorList.Add("Color")
            If ColorFormat.SelectSingleNode("ClrBlackAndWhite").InnerText = "true" Then ColorList.Add("Black & White")
            If ColorFormat.SelectSingleNode("ClrColorized").InnerText = "true" Then ColorList.Add("Colorized")
            If ColorFormat.SelectSingleNode("ClrMixed").InnerText = "true" Then ColorList.Add("Mixed")
            ss.Append(String.Join(", ", ColorList.ToArray) & " ")

            Dim DimensionList As New List(Of String)
            If Dimensions.SelectSingleNode("Dim2D").InnerText = "true" Then DimensionList.Add("2D ")
            If Dimensions.SelectSingleNode("Dim3DAnaglyph").InnerText = "true" Then DimensionList.Add("Anaglyph 3D")
            If Dimensions.SelectSingleNode("Dim3DBluRay").InnerText = "true" Then DimensionList.Add("Blu-ray 3D")
            ss.Append(String.Join(", ", DimensionList.ToArray))
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return ss.ToString.Trim
    End Function
    Private Sub LoadVideoFormats(uccs As ucCompareSection)
        Try
            uccs.LocalData = FormatVideo(m_LocalRoot)
            uccs.OnlineData = FormatVideo(m_OnlineRoot)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The EasterEggs text goes across unformatted. A missing element on either side throws, and
    ''' then neither side is set.
    ''' </summary>
    Private Sub LoadEasterEggs(uccs As ucCompareSection)
        Try
            Dim LocalEggs As String = m_LocalRoot.SelectSingleNode("EasterEggs").InnerText
            Dim OnlineEggs As String = m_OnlineRoot.SelectSingleNode("EasterEggs").InnerText


            uccs.LocalData = LocalEggs
            uccs.OnlineData = OnlineEggs
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Lists the description of each standard feature set to true on each side, then appends the
    ''' free-text OtherFeatures as the last line.
    ''' </summary>
    Private Sub LoadFeatures(uccs As ucCompareSection)
        Try
            Dim LocalFeatures As New Text.StringBuilder
            Dim OnlineFeatures As New Text.StringBuilder

            'Standard items
            Dim FeatureCount As Integer = clsFeatures.FeatureName.Count
            ' FeatureName and FeatureDesc are read by the same index, so the two lists must be
            ' parallel and of equal length.
            For n As Integer = 0 To FeatureCount - 1
                Dim sName As String = clsFeatures.FeatureName(n)
                Dim sDesc As String = clsFeatures.FeatureDesc(n)
                ' The InnerText is turned into a Boolean implicitly. "true" and "false" convert,
                ' but a missing element or empty text throws, and the whole Features section is
                ' left unset.
                Dim vLocal As Boolean = m_LocalRoot.SelectSingleNode(String.Format("Features/{0}", sName)).InnerText
                Dim vOnline As Boolean = m_OnlineRoot.SelectSingleNode(String.Format("Features/{0}", sName)).InnerText

                If vLocal = True Then LocalFeatures.AppendLine(sDesc)
                If vOnline = True Then OnlineFeatures.AppendLine(sDesc)
            Next

            'The Other item
            Dim LocalOther As XmlNode = m_LocalRoot.SelectSingleNode("Features/OtherFeatures")
            Dim OnlineOther As XmlNode = m_OnlineRoot.SelectSingleNode("Features/OtherFeatures")
            ' OtherFeatures is optional, and text that is only whitespace is ignored. It is added
            ' with Append, without a newline, because it comes last.
            If LocalOther IsNot Nothing Then
                If LocalOther.InnerText.Trim.Length > 0 Then
                    LocalFeatures.Append(String.Format("Other: {0}", LocalOther.InnerText))
                End If
            End If

            If OnlineOther IsNot Nothing Then
                If OnlineOther.InnerText.Trim.Length > 0 Then
                    OnlineFeatures.Append(String.Format("Other: {0}", OnlineOther.InnerText))
                End If
            End If

            ' Trim drops the newline after the last standard feature when OtherFeatures adds
            ' nothing.
            uccs.LocalData = LocalFeatures.ToString.Trim
            uccs.OnlineData = OnlineFeatures.ToString.Trim
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Private Sub LoadOverview(uccs As ucCompareSection)
        Try
            ' The overview text is copied without any formatting; an element missing on either
            ' side shows an error.
            uccs.LocalData = m_LocalRoot.SelectSingleNode("Overview").InnerText
            uccs.OnlineData = m_OnlineRoot.SelectSingleNode("Overview").InnerText
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Private Sub LoadRunningTime(uccs As ucCompareSection)
        Try
            ' RunningTime is shown as stored. Both sides are compared as plain text.
            uccs.LocalData = m_LocalRoot.SelectSingleNode("RunningTime").InnerText
            uccs.OnlineData = m_OnlineRoot.SelectSingleNode("RunningTime").InnerText
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' LayoutUpdated fires very often. The Static flag lets it draw only once for the window's
    ''' lifetime, and only after a list and both roots exist.
    ''' </summary>
    Private Sub MainWindow_LayoutUpdated(sender As Object, e As EventArgs) Handles Me.LayoutUpdated
        Static First As Boolean = True

        Try
            ' Because m_OnlineRoot must be set, a first profile that is missing online does not
            ' use up the one-time draw.
            If m_PidArray IsNot Nothing AndAlso First = True AndAlso m_LocalRoot IsNot Nothing AndAlso m_OnlineRoot IsNot Nothing Then
                ShowComparison(m_NotOnline)
                First = False
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The order matters: settings load first, the service check comes next, then the sections are
    ''' built, and only then are the saved checkbox states restored and AutoRun maybe started.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            clsSettings.Load()
            ' 50 ms is the delay between the deferred redraw passes of m_ResizeTimer.
            m_ResizeTimer.Interval = New TimeSpan(0, 0, 0, 0, 50)

            ' Only a successful Ping builds the section rows; on failure the settings window opens
            ' and then the main window closes.
            If m_Jolie.Ping Then
                'OK
                LoadClearSections()
            Else
                MessageBox.Show("WARNING! HTTPJolie not found!" & vbCrLf &
                                "Make sure that you have it installed and enabled." & vbCrLf &
                                "Also check the settings! (Opening them when you click OK)",
                                "DpUpdateCompare",
                                MessageBoxButton.OK,
                                MessageBoxImage.Exclamation)

                Dim win As New winSettings
                win.ShowDialog()
                Me.Close()
            End If

            ' LoadSelected sets checkboxes on the rows LoadClearSections just made and returns how
            ' many it checked. When none were saved, every section is checked.
            Dim SelectedCount As Integer = clsSettings.LoadSelected(grdMain)
            If SelectedCount = 0 Then mnuSelectAll_Click(mnuSelectAll, Nothing)
            If clsSettings.Autorun Then AutoRun()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The tunnelling Preview event lets the window see keys before the focused control. Shift is
    ''' marked handled, but the arrow keys still go on to the focused control.
    ''' </summary>
    Private Sub MainWindow_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            If e.Key = Key.LeftShift OrElse e.Key = Key.RightShift Then
                btnSelect.Content = cPreviewChanges
                e.Handled = True
            Else
                Select Case e.Key
                    Case Key.Right
                        ' The arrow keys follow the button states, so they never go past either
                        ' end of the list or act while a button is disabled.
                        If btnNext.IsEnabled Then btnNext_Click(btnNext, Nothing)

                    Case Key.Left
                        If btnPrev.IsEnabled Then btnPrev_Click(btnPrev, Nothing)

                    Case Key.Up
                        If btnSelect.IsEnabled Then btnSelect_Click(btnSelect, Nothing)
                End Select
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Releasing either Shift key restores the plain Select caption, which ends preview mode.
    ''' </summary>
    Private Sub MainWindow_PreviewKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyUp
        Try
            If e.Key = Key.LeftShift OrElse e.Key = Key.RightShift Then
                btnSelect.Content = cSelect
                e.Handled = True
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Nothing redraws before a profile has loaded. Afterwards, Tag 1 gives two redraw passes, and
    ''' the scroller stays hidden until the second one.
    ''' </summary>
    Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            If m_LocalRoot IsNot Nothing Then
                scroller.Visibility = Visibility.Hidden
                m_ResizeTimer.Tag = 1
                m_ResizeTimer.Start()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbout.Click
        Dim win As New winAbout
        win.ShowDialog()
    End Sub
    Private Sub mnuClose_Click(sender As Object, e As RoutedEventArgs) Handles mnuClose.Click
        ' Rebuilds empty sections and clears both roots, then checks every section again. Because
        ' m_LocalRoot is Nothing by then, no redraw is queued.
        LoadClearSections()
        mnuSelectAll_Click(mnuSelectAll, Nothing)
    End Sub
    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub
    Private Sub mnuHelp_Click(sender As Object, e As RoutedEventArgs) Handles mnuHelp.Click
        Try
            ' The help file must sit in the program's folder. When it is missing, nothing happens
            ' and no message is shown.
            Dim HelpFile As String = My.Application.Info.DirectoryPath & "\DpUpdateCompare.chm"
            If System.IO.File.Exists(HelpFile) Then
                ' UseShellExecute opens the .chm with whatever program the shell has registered
                ' for it.
                Process.Start(New ProcessStartInfo(HelpFile) With {.UseShellExecute = True})
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Private Sub mnuLatest_Click(sender As Object, e As RoutedEventArgs) Handles mnuLatest.Click
        AutoRun()
    End Sub
    ''' <summary>
    ''' Loading a list by hand turns Autorun off, so ShowComparison keeps the user's own checkboxes
    ''' and no longer applies the lock settings.
    ''' </summary>
    Private Sub mnuLoad_Click(sender As Object, e As RoutedEventArgs) Handles mnuLoad.Click
        Try
            Dim dlg As New Microsoft.Win32.OpenFileDialog
            dlg.Filter = "Flag sets (*.lst)|*.lst"
            dlg.InitialDirectory = clsSettings.FlagPath
            ' ShowDialog returns a Nullable(Of Boolean). Cancel gives False and leaves the current
            ' list and profile as they were.
            If dlg.ShowDialog Then
                clsSettings.Autorun = False
                m_PidArray = IO.File.ReadAllLines(dlg.FileName)
                SetWindowTitle(dlg.FileName)    'Filename
                m_PidIndex = 0
                ' An empty file gives -1, and Next and Select are turned off.
                m_MaxIndex = m_PidArray.Count - 1
                If m_PidArray.Length > 0 Then
                    btnNext.IsEnabled = True
                    btnSelect.IsEnabled = True
                    ProcessPid(m_PidArray(0))
                Else
                    btnNext.IsEnabled = False
                    btnSelect.IsEnabled = False
                End If
            End If
            dlg = Nothing
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Handles the main menu and the context menu alike. Every section is checked, then a two-pass
    ''' redraw runs when a profile is shown.
    ''' </summary>
    Private Sub mnuSelectAll_Click(sender As Object, e As RoutedEventArgs) Handles mnuSelectAll.Click, cmnuSelectAll.Click
        Try
            For Each grdItem As ucCompareSection In grdMain.Children
                grdItem.cbSection.IsChecked = True
            Next

            If m_LocalRoot IsNot Nothing Then
                scroller.Visibility = Visibility.Hidden
                ' The interval is set again here, so the redraw delay is 50 ms even if it was
                ' changed elsewhere.
                m_ResizeTimer.Interval = New TimeSpan(0, 0, 0, 0, 50)
                m_ResizeTimer.Tag = 1
                m_ResizeTimer.Start()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Mirror of mnuSelectAll_Click. With every box clear, ShowComparison collapses the grid of
    ''' each section.
    ''' </summary>
    Private Sub mnuUnselectAll_Click(sender As Object, e As RoutedEventArgs) Handles mnuUnselectAll.Click, cmnuUnselectAll.Click
        Try
            For Each grdItem As ucCompareSection In grdMain.Children
                grdItem.cbSection.IsChecked = False
            Next

            If m_LocalRoot IsNot Nothing Then
                scroller.Visibility = Visibility.Hidden
                m_ResizeTimer.Interval = New TimeSpan(0, 0, 0, 0, 50)
                m_ResizeTimer.Tag = 1
                m_ResizeTimer.Start()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Private Sub AutoRun()
        Try
            ' CreateSubKey opens the key, or creates it if it does not exist. A missing LastSaved
            ' value reads as "", File.Exists then fails, and the file-not-found text is shown.
            Dim RegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Solnovia Ixvaza\DpUpdateCheck")
            Dim LatestUsed As String = CStr(RegKey.GetValue("LastSaved", String.Empty))
            RegKey.Close()
            ' The title is set before the check, so it names the file even when the file is
            ' missing.
            SetWindowTitle(LatestUsed)      'Path + filename of latest

            If IO.File.Exists(LatestUsed) Then
                ' Autorun makes ShowComparison set each checkbox from clsSettings.LockSettings for
                ' every profile.
                clsSettings.Autorun = True
                m_PidArray = IO.File.ReadAllLines(LatestUsed)
                m_PidIndex = 0
                ' As in mnuLoad_Click, an empty list gives -1 and turns Next and Select off.
                m_MaxIndex = m_PidArray.Count - 1
                If m_PidArray.Length > 0 Then
                    btnNext.IsEnabled = True
                    btnSelect.IsEnabled = True
                    ProcessPid(m_PidArray(0))
                Else
                    btnNext.IsEnabled = False
                    btnSelect.IsEnabled = False
                End If

                ' Checking the box runs cbChangedOnly_Checked, which turns on ChangedOnly, so auto
                ' mode shows only sections that differ.
                cbChangedOnly.IsChecked = True
            Else
                txtProfile.Text = "*** FILE NOT FOUND! ***"
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Private Sub cbChangedOnly_Checked(sender As Object, e As RoutedEventArgs) Handles cbChangedOnly.Checked, cbChangedOnly.Unchecked
        Try
            ' The setting is stored first, because ShowComparison reads clsSettings.ChangedOnly
            ' and not the checkbox.
            clsSettings.ChangedOnly = cbChangedOnly.IsChecked.Value

            If m_LocalRoot IsNot Nothing AndAlso m_OnlineRoot IsNot Nothing Then
                scroller.Visibility = Visibility.Hidden
                ' Tag 2 gives a single redraw pass. Only visibility changes here, not the width.
                m_ResizeTimer.Tag = 2
                m_ResizeTimer.Start()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A section is locked when Locks/Entire or Locks/&lt;SectionName&gt; reads true. So every
    ''' LockName must also be a child element of Locks; if one is missing, an error shows and the
    ''' section counts as unlocked.
    ''' </summary>
    Private Function IsSectionLocked(Root As XmlNode, SectionName As String) As Boolean
        Dim Locked As Boolean = False

        Try
            Dim LockedAll As Boolean = Root.SelectSingleNode("Locks/Entire").InnerText
            Dim LockedItem As Boolean = Root.SelectSingleNode(String.Format("Locks/{0}", SectionName)).InnerText
            ' Or is the non-short-circuit operator, but both values have already been read, so
            ' this only combines them.
            Locked = LockedAll Or LockedItem
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Locked
    End Function
    ''' <summary>
    ''' Makes one ucCompareSection per LockDef, in LockList order, with its group boxes collapsed
    ''' until a comparison shows them. The LockName shown on each checkbox is the key ShowComparison
    ''' later uses to match it.
    ''' </summary>
    Private Sub LoadClearSections()
        Try
            ' Both roots are cleared so no handler redraws stale data into the new, empty rows.
            m_LocalRoot = Nothing
            m_OnlineRoot = Nothing
            grdMain.Children.Clear()
            grdMain.RowDefinitions.Clear()
            For Each Lock As clsLocks.LockDef In clsLocks.LockList
                Dim New_ucCompareSection As New ucCompareSection
                With New_ucCompareSection
                    .cbSection.Content = Lock.LockName
                    .gbLocal.Visibility = Visibility.Collapsed
                    .gbOnline.Visibility = Visibility.Collapsed
                End With

                Dim RowDef As New RowDefinition
                RowDef.Height = GridLength.Auto
                grdMain.RowDefinitions.Add(RowDef)

                grdMain.Children.Add(New_ucCompareSection)
                ' The row index is the count after the add, minus one, so the first LockDef goes
                ' to row 0 and each one after it to the next row.
                Grid.SetRow(New_ucCompareSection, grdMain.RowDefinitions.Count - 1)
            Next
            ' Unchecking runs cbChangedOnly_Checked, which clears ChangedOnly, so the box and the
            ' setting stay alike and checking the box later raises Checked again.
            cbChangedOnly.IsChecked = False
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Private Sub mnuSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettings.Click
        Dim win As New winSettings
        win.ShowDialog()
    End Sub
    ''' <summary>
    ''' Runs on the worker thread and only writes m_LocalRoot, m_OnlineRoot and m_NotOnline. The UI
    ''' reads them in RunWorkerCompleted, after this has finished. ProcessPid clears both roots, so
    ''' on a non-200 answer the matching root stays Nothing.
    ''' </summary>
    Private Sub m_Bgw_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_Bgw.DoWork
        Try
            ' Both queries send the same pid, quoted, and the online one adds ol="true". For a pid
            ' of X the local query is ?cmd="xml"&pid="X"&pers="true".
            Dim Pid As String = CStr(e.Argument)
            Dim LocalCmd As String = String.Format("?cmd=""xml""&pid=""{0}""&pers=""true""", Pid)
            Dim OnlineCmd As String = String.Format("?cmd=""xml""&pid=""{0}""&ol=""true""&pers=""true""", Pid)

            'Launch Local query
            m_NotOnline = False
            Dim LocalResult As TCPResult = m_Jolie.GetResult(LocalCmd)

            ' HTTPResult is compared as the text "200". Any other status shows the description and
            ' leaves m_LocalRoot as Nothing.
            If LocalResult.HTTPResult = "200" Then
                Dim LocalDoc As New XmlDocument
                LocalDoc.LoadXml(LocalResult.RawData)
                m_LocalRoot = LocalDoc.DocumentElement
            Else
                clsError.ShowError(LocalResult.Description)
            End If

            'Launch Online query
            Dim OnlineResult As TCPResult = m_Jolie.GetResult(OnlineCmd)
            If OnlineResult.HTTPResult = "200" Then
                Dim OnlineDoc As New XmlDocument
                OnlineDoc.LoadXml(OnlineResult.RawData)
                m_OnlineRoot = OnlineDoc.DocumentElement
            Else
                ' Only this exact description counts as "not online". The grid is then hidden with
                ' a notice, not an error dialog.
                If OnlineResult.Description = "Profile not found." Then
                    m_NotOnline = True
                Else
                    clsError.ShowError(OnlineResult.Description)
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' BackgroundWorker raises this event on the thread that started it, here the UI thread, so the
    ''' controls can be touched directly.
    ''' </summary>
    Private Sub m_Bgw_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_Bgw.RunWorkerCompleted
        pbarWait.Visibility = Visibility.Collapsed
        pbarWait.IsIndeterminate = False
        scroller.Visibility = Visibility.Visible
        ' This caption serves the later redraws that hide the scroller; ProcessPid sets it to
        ' "Loading ..." for the fetch.
        txtResizing.Text = "Resizing ..."
        ShowComparison(m_NotOnline)
        dpBottom.IsEnabled = True
    End Sub
    ''' <summary>
    ''' After a resize, the first tick (50 ms) redraws, sets Tag to 2 and restarts. The second tick
    ''' (100 ms) redraws again and shows the scroller.
    ''' </summary>
    Private Sub m_ResizeTimer_Tick(sender As Object, e As EventArgs) Handles m_ResizeTimer.Tick
        '1 means initial, then higher number if more to come.
        m_ResizeTimer.Stop()
        ShowComparison(m_NotOnline)
        ' Tag is an Object, so the comparison with 1 is late-bound and works on the boxed Integer
        ' set by the callers.
        If m_ResizeTimer.Tag = 1 Then
            m_ResizeTimer.Tag = 2
            m_ResizeTimer.Start()
        Else
            scroller.Visibility = Visibility.Visible
        End If
    End Sub
    ''' <summary>
    ''' Puts the window in its loading state, then starts the fetch. Everything else happens in
    ''' DoWork and RunWorkerCompleted.
    ''' </summary>
    Private Sub ProcessPid(pid As String)
        Try
            ' dpBottom stays disabled until RunWorkerCompleted, so the user cannot start a second
            ' fetch while the worker is busy.
            dpBottom.IsEnabled = False
            pbarWait.Visibility = Visibility.Visible
            pbarWait.IsIndeterminate = True
            scroller.Visibility = Visibility.Hidden
            txtResizing.Text = "Loading ..."
            txtProfile.Text = String.Empty
            ' No earlier profile's root may stand in for one that this fetch fails to get.
            m_LocalRoot = Nothing
            m_OnlineRoot = Nothing
            m_Bgw.RunWorkerAsync(pid)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Private Sub scroller_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles scroller.PreviewMouseWheel
        Try
            Dim s As ScrollViewer = CType(sender, ScrollViewer)
            ' Wheel up gives a positive Delta, so the offset goes down and the view moves up; one
            ' notch (120) moves it 120 units. Marking the event handled stops the inner controls
            ' from taking the wheel.
            s.ScrollToVerticalOffset(s.VerticalOffset - e.Delta)
            e.Handled = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Private Sub SetWindowTitle(Filename As String)
        Try
            ' Only the bare file name is shown, so "lists\Weekly.lst" gives "<ProductName> -
            ' Weekly".
            Dim Flags As String = IO.Path.GetFileNameWithoutExtension(Filename)
            Me.Title = My.Application.Info.ProductName & " - " & Flags
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Draws the current pair: it writes the header, then for each section sets its checkbox in
    ''' auto mode, loads both sides when checked, sets widths, sets visibility from Compare and
    ''' ChangedOnly, and marks locked sections.
    ''' </summary>
    Private Sub ShowComparison(NotOnline As Boolean)
        Try
            ' A root that could not be fetched leaves nothing to show.
            If m_LocalRoot Is Nothing OrElse (m_OnlineRoot Is Nothing AndAlso Not NotOnline) Then
                grdMain.Visibility = Visibility.Hidden
                Exit Sub
            End If
            Dim l_Title As String = m_LocalRoot.SelectSingleNode("Title").InnerText
            Dim l_CollNo As String = m_LocalRoot.SelectSingleNode("CollectionNumber").InnerText
            Dim l_Boxset As String = String.Empty
            ' BoxSet/Contents must exist. Child nodes under it make this profile the parent of a
            ' box set.
            If m_LocalRoot.SelectSingleNode("BoxSet/Contents").HasChildNodes Then
                l_Boxset = "(Boxset parent)"
            End If

            ' Index 0 of a five-item list, with number 12 and title T, gives "1 of 5: #12 T " and
            ' then the box-set text.
            txtProfile.Text = String.Format("{0} of {1}: #{2} {3} {4}", m_PidIndex + 1, m_MaxIndex + 1, l_CollNo, l_Title, l_Boxset)

            If NotOnline Then
                grdMain.Visibility = Visibility.Hidden
                txtProfile.Text &= " - NOT FOUND ONLINE!"
            Else
                grdMain.Visibility = Visibility.Visible

                For Each grd_Item As ucCompareSection In grdMain.Children
                    Dim ItemName As String = CStr(grd_Item.cbSection.Content)
                    'Show both group boxes
                    grd_Item.gbLocal.Visibility = Visibility.Visible
                    grd_Item.gbOnline.Visibility = Visibility.Visible
                    ' NoWrap is reset on each pass, and only Cast and Crew set it back to True
                    ' below.
                    grd_Item.NoWrap = False

                    'Select sections to compare
                    If clsSettings.Autorun Then
                        ' Auto mode overrides the user's checkboxes for each profile. A locked
                        ' section is checked for Always or IfLocked, as DpUpdateCheck compares it.
                        ' An unlocked section is checked for Always or IfNotLocked; any other
                        ' status unchecks it.
                        Dim AutoStatus As clsLocks.eCompare = clsSettings.LockSettings(ItemName)
                        If IsSectionLocked(m_LocalRoot, ItemName) Then
                            If AutoStatus = clsLocks.eCompare.Always Or AutoStatus = clsLocks.eCompare.IfLocked Then
                                grd_Item.cbSection.IsChecked = True
                            Else
                                grd_Item.cbSection.IsChecked = False
                            End If
                        Else
                            If AutoStatus = clsLocks.eCompare.Always Or AutoStatus = clsLocks.eCompare.IfNotLocked Then
                                grd_Item.cbSection.IsChecked = True
                            Else
                                grd_Item.cbSection.IsChecked = False
                            End If
                        End If
                    End If

                    ' IsChecked is a Nullable(Of Boolean). In an If, Nothing counts as False, so
                    ' an indeterminate box hides the section.
                    If grd_Item.cbSection.IsChecked Then
                        grd_Item.grdSection.Visibility = Visibility.Visible
                    Else
                        grd_Item.grdSection.Visibility = Visibility.Collapsed
                    End If

                    Select Case ItemName
                        Case "AudioTracks" : If grd_Item.cbSection.IsChecked Then LoadAudioTracks(grd_Item)
                        Case "CaseType" : If grd_Item.cbSection.IsChecked Then LoadCaseType(grd_Item)
                        ' In a single-line If, every colon-separated statement belongs to the
                        ' Then, so NoWrap is set and LoadCast runs only when the section is
                        ' checked.
                        Case "Cast" : If grd_Item.cbSection.IsChecked Then grd_Item.NoWrap = True : LoadCast(grd_Item)
                        Case "Crew" : If grd_Item.cbSection.IsChecked Then grd_Item.NoWrap = True : LoadCrew(grd_Item)
                        Case "DiscInformation" : If grd_Item.cbSection.IsChecked Then LoadDiscInformation(grd_Item)
                        Case "EasterEggs" : If grd_Item.cbSection.IsChecked Then LoadEasterEggs(grd_Item)
                        Case "Features" : If grd_Item.cbSection.IsChecked Then LoadFeatures(grd_Item)
                        Case "Genres" : If grd_Item.cbSection.IsChecked Then LoadGenres(grd_Item)
                        Case "MediaType" : If grd_Item.cbSection.IsChecked Then LoadMediaType(grd_Item)
                        Case "Overview" : If grd_Item.cbSection.IsChecked Then LoadOverview(grd_Item)
                        Case "ProductionYear" : If grd_Item.cbSection.IsChecked Then LoadProductionYear(grd_Item)
                        Case "Rating" : If grd_Item.cbSection.IsChecked Then LoadRating(grd_Item)
                        Case "Regions" : If grd_Item.cbSection.IsChecked Then LoadRegions(grd_Item)
                        Case "ReleaseDate" : If grd_Item.cbSection.IsChecked Then LoadReleaseDate(grd_Item)
                        Case "RunningTime" : If grd_Item.cbSection.IsChecked Then LoadRunningTime(grd_Item)
                        Case "SRP" : If grd_Item.cbSection.IsChecked Then LoadSRP(grd_Item)
                        Case "Studios" : If grd_Item.cbSection.IsChecked Then LoadStudios(grd_Item)
                        Case "Subtitles" : If grd_Item.cbSection.IsChecked Then LoadSubtitles(grd_Item)
                        Case "Title" : If grd_Item.cbSection.IsChecked Then LoadTitle(grd_Item)
                        Case "VideoFormats" : If grd_Item.cbSection.IsChecked Then LoadVideoFormats(grd_Item)
                    End Select

                    ' The width is worked out again from the current window width on each pass,
                    ' which is why size changes queue redraws.
                    grd_Item.MaxWidth = Me.ActualWidth - 50
                    ' When Compare returns True, the section is hidden in changed-only mode. When
                    ' it returns False, the section always shows, checked or not.
                    If grd_Item.Compare(ItemName) Then
                        If clsSettings.ChangedOnly Then
                            grd_Item.Visibility = Visibility.Collapsed
                        Else
                            grd_Item.Visibility = Visibility.Visible
                        End If
                    Else
                        grd_Item.Visibility = Visibility.Visible
                    End If

                    ' The lock border is drawn whether or not Autorun is on. A red local box marks
                    ' a section locked in the local profile.
                    If IsSectionLocked(m_LocalRoot, CStr(grd_Item.cbSection.Content)) Then
                        grd_Item.gbLocal.BorderBrush = Media.Brushes.Red
                    Else
                        grd_Item.gbLocal.BorderBrush = Media.Brushes.LightGray
                    End If
                Next
                ' Each redraw starts at the top of the list, including the passes started by
                ' resizing or by the checkboxes.
                scroller.ScrollToHome()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
End Class
