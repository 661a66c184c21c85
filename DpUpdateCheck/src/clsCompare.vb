''' <summary>
''' Decides whether an online profile differs from a local one, section by section, as far as each
''' lock's setting allows. CompareSections walks clsLocks.LockList, combines each lock's eCompare
''' setting with the local lock flag (or the Entire lock) to decide whether that lock's sections are
''' compared, then compares each section either as whitespace-stripped XML text through GetValue or,
''' for Cast and Crew, entry by entry through CompareCastCrew. FixDiscInfoInFormat and
''' CompareCastCrew change the passed XElements in place, so a comparison alters the caller's local
''' and online trees. Exceptions go to clsError.ShowError and the result found so far is returned.
''' </summary>
Public Class clsCompare

    Private debugData As String = String.Empty

    ''' <summary>
    ''' Normalizes both lists in place, then compares them position by position; any difference in
    ''' count or in an entry's serialized XML gives False.
    ''' </summary>
    Private Function CompareCastCrew(ByVal OnlineNode As Xml.Linq.XElement, ByVal LocalNode As Xml.Linq.XElement) As Boolean

        Dim Matching As Boolean = True
        Try

            Dim onlineEntries As New List(Of XElement)
            Dim localEntries As New List(Of XElement)

            For Each onlineC As XElement In OnlineNode.Elements

                ' Divider elements are left as they are but still added, so they take part in the
                ' positional comparison.
                If onlineC.Name.LocalName <> "Divider" Then

                    Dim fn As String = onlineC.Attribute("FirstName").Value.ToLower.Trim
                    Dim mn As String = onlineC.Attribute("MiddleName").Value.ToLower.Trim
                    Dim ln As String = onlineC.Attribute("LastName").Value.ToLower.Trim

                    ' Example: first "", middle "" and last "Smith" give "  smith", Replace turns
                    ' it into " smith" and Trim into "smith".
                    Dim combined As String = $"{fn} {mn} {ln}".Replace("  ", " ").Trim

                    ' Putting the whole name into FirstName makes the split irrelevant: ("John
                    ' Paul", "", "Smith") and ("John", "Paul", "Smith") both end as FirstName
                    ' "john paul smith".
                    onlineC.Attribute("FirstName").Value = combined
                    onlineC.Attribute("MiddleName").Value = String.Empty
                    onlineC.Attribute("LastName").Value = String.Empty

                    ' CustomRole is dropped from Credit entries so a difference in it never counts
                    ' as a change.
                    If onlineC.Name.LocalName = "Credit" Then
                        If onlineC.Attribute("CustomRole") IsNot Nothing Then
                            onlineC.Attribute("CustomRole").Remove()
                        End If
                    End If

                End If

                onlineEntries.Add(onlineC)

            Next

            For Each localC As XElement In LocalNode.Elements

                If localC.Name.LocalName <> "Divider" Then

                    Dim fn As String = localC.Attribute("FirstName").Value.ToLower.Trim
                    Dim mn As String = localC.Attribute("MiddleName").Value.ToLower.Trim
                    Dim ln As String = localC.Attribute("LastName").Value.ToLower.Trim

                    Dim combined As String = $"{fn} {mn} {ln}".Replace("  ", " ").Trim

                    localC.Attribute("FirstName").Value = combined
                    localC.Attribute("MiddleName").Value = String.Empty
                    localC.Attribute("LastName").Value = String.Empty

                    If localC.Name.LocalName = "Credit" Then
                        If localC.Attribute("CustomRole") IsNot Nothing Then
                            localC.Attribute("CustomRole").Remove()
                        End If
                    End If

                End If

                localEntries.Add(localC)
            Next

            ' Lists of different length count as changed without comparing any entry.
            If onlineEntries.Count = localEntries.Count Then

                For i = 0 To onlineEntries.Count - 1

                    Dim localEntry As XElement = localEntries(i)
                    Dim onlineEntry As XElement = onlineEntries(i)

                    ' The BirthYear rule applies only when neither entry at this position is a
                    ' Divider.
                    If localEntry.Name.LocalName <> "Divider" AndAlso onlineEntry.Name.LocalName <> "Divider" Then

                        Dim localYear = localEntry.Attribute("BirthYear").Value
                        Dim onlineYear = onlineEntry.Attribute("BirthYear").Value

                        ' With IgnoreBy set, local 1962 against online 0 resets the local year to
                        ' "0", so a missing online year is not a change; local 0 against online
                        ' 1962 still differs.
                        If clsSettings.IgnoreBy AndAlso localYear <> "0" AndAlso onlineYear = "0" Then
                            localEntry.Attribute("BirthYear").Value = "0"
                        End If

                    End If

                    ' Serialized XML covers element name, attributes and child content, so any
                    ' leftover difference there makes the lists differ.
                    If localEntry.ToString.Trim <> onlineEntry.ToString.Trim Then
                        Matching = False
                    End If

                Next

            Else
                Matching = False
            End If

        Catch ex As Exception
            ' The exception is reported and Matching is returned as it stood when the exception
            ' occurred.
            clsError.ShowError(ex)
        End Try

        Return Matching

    End Function

    ''' <summary>
    ''' Returns True when at least one compared section differs; with no online root nothing is
    ''' compared and False is returned.
    ''' </summary>
    Public Function CompareSections(ByVal LocalRoot As Xml.Linq.XElement, ByVal OnlineRoot As Xml.Linq.XElement) As Boolean

        Dim FoundChanges As Boolean = False

        Try
            If OnlineRoot IsNot Nothing Then

                ' The text of Locks/Entire is converted to Boolean; when set, every lock counts as
                ' checked.
                Dim EntireLocked As Boolean = LocalRoot.Element("Locks").Element("Entire").Value
                debugData = $"#{LocalRoot.Element("CollectionNumber").Value} {LocalRoot.Element("Title").Value}"

                For Each LockDef In clsLocks.LockList

                    Dim setting As clsLocks.eCompare = clsSettings.LockSettings.Item(LockDef.LockName)

                    Dim lockChecked As Boolean
                    If EntireLocked Then
                        lockChecked = True
                    Else
                        lockChecked = LocalRoot.Element("Locks").Element(LockDef.LockName).Value
                    End If

                    Dim lockEnabled As Boolean = False

                    ' Always compares regardless of the lock, IfNotLocked only unlocked sections,
                    ' IfLocked only locked ones; Never, and Undefined which has no Case, leave
                    ' lockEnabled False.
                    Select Case setting
                        Case clsLocks.eCompare.Always
                            lockEnabled = True
                        Case clsLocks.eCompare.IfNotLocked
                            lockEnabled = Not lockChecked
                        Case clsLocks.eCompare.IfLocked
                            lockEnabled = lockChecked
                        Case clsLocks.eCompare.Never
                            lockEnabled = False
                    End Select

                    If lockEnabled Then

                        ' Every section is compared even after a change is found; there is no
                        ' early exit.
                        For Each LockSection In LockDef.LockSections

                            Dim LocalNode As XElement = LocalRoot.Element(LockSection)
                            Dim OnlineNode As XElement = OnlineRoot.Element(LockSection)

                            ' The dual-sided and dual-layered values are blanked on both sides
                            ' before GetValue, so they never count as a difference.
                            If LockSection = "Format" Then
                                FixDiscInfoInFormat(LocalNode, OnlineNode)
                            End If

                            Dim LocalValue As String = GetValue(LocalNode)
                            Dim OnlineValue As String = GetValue(OnlineNode)

                            Select Case LockDef.LockName

                                Case "Cast", "Crew"
                                    ' CompareCastCrew rewrites the name, CustomRole and BirthYear
                                    ' attributes in both trees.
                                    If Not CompareCastCrew(OnlineNode, LocalNode) Then
                                        FoundChanges = True
                                    End If

                                Case Else
                                    ' A section missing on one side yields an empty string against
                                    ' text and counts as changed; missing on both sides counts as
                                    ' equal.
                                    If LocalValue <> OnlineValue Then
                                        FoundChanges = True
                                    End If

                            End Select

                        Next

                    End If

                Next

            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return FoundChanges

    End Function

    ''' <summary>
    ''' If either node or one of these child elements is missing, the exception is reported and the
    ''' remaining assignments are skipped.
    ''' </summary>
    Private Sub FixDiscInfoInFormat(ByVal localNode As Xml.Linq.XElement, ByVal onlineNode As Xml.Linq.XElement)

        Try
            localNode.Element("FormatDualSided").Value = String.Empty
            localNode.Element("FormatDualLayered").Value = String.Empty
            onlineNode.Element("FormatDualSided").Value = String.Empty
            onlineNode.Element("FormatDualLayered").Value = String.Empty

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Removes every space and line feed from the serialized element, so layout and spaces inside
    ''' values do not count: "&lt;Title&gt;The Matrix&lt;/Title&gt;" becomes
    ''' "&lt;Title&gt;TheMatrix&lt;/Title&gt;". A Nothing node gives an empty string.
    ''' </summary>
    Private Function GetValue(ByVal Node As Xml.Linq.XElement) As String

        Dim ResultString As String = String.Empty
        Try
            If Node IsNot Nothing Then
                ResultString = Node.ToString.Replace(" ", "").Replace(vbCrLf, "").Replace(vbLf, "").Trim
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return ResultString

    End Function

End Class
