''' <summary>
''' clsCompare's rules, on a sample profile that is identical online, changed in one place.
''' </summary>
Public Class ClsCompareTests
    Private Const cPid As String = "100000000001"
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test loads both sample profiles afresh and
    ''' its edits cannot leak into the next test.
    ''' </summary>
    Private ReadOnly m_Local As XElement = JolieStandIn.SampleProfile("local", cPid)
    Private ReadOnly m_Online As XElement = JolieStandIn.SampleProfile("online", cPid)

    ''' <summary>
    ''' clsSettings is shared by all tests, so every lock setting is reset to Always and IgnoreBy to
    ''' False; otherwise a theory's Overview setting would carry over into later tests.
    ''' </summary>
    Public Sub New()
        For Each LockDef In clsLocks.LockList
            clsSettings.LockSettings(LockDef.LockName) = clsLocks.eCompare.Always
        Next
        clsSettings.IgnoreBy = False
    End Sub

    Private Function Differs() As Boolean
        Return New clsCompare().CompareSections(m_Local, m_Online)
    End Function

    <Theory>
    <InlineData(clsLocks.eCompare.Always, False, False, True)>
    <InlineData(clsLocks.eCompare.Always, True, False, True)>
    <InlineData(clsLocks.eCompare.IfNotLocked, False, False, True)>
    <InlineData(clsLocks.eCompare.IfNotLocked, True, False, False)>
    <InlineData(clsLocks.eCompare.IfNotLocked, False, True, False)>
    <InlineData(clsLocks.eCompare.IfLocked, False, False, False)>
    <InlineData(clsLocks.eCompare.IfLocked, True, False, True)>
    <InlineData(clsLocks.eCompare.IfLocked, False, True, True)>
    <InlineData(clsLocks.eCompare.Never, False, False, False)>
    <InlineData(clsLocks.eCompare.Undefined, False, False, False)>
    Public Sub SectionSettingAndLockDecideWhetherAChangeCounts(Setting As clsLocks.eCompare, Locked As Boolean, EntireLocked As Boolean, Expected As Boolean)
        ' The rows give the rule: Always counts a change whatever the locks; IfNotLocked counts it
        ' only when neither the Overview lock nor the Entire lock is set; IfLocked counts it only
        ' when one of them is set; Never and Undefined never count it. For example, IfLocked with
        ' Overview unlocked but Entire locked gives True.
        clsSettings.LockSettings("Overview") = Setting
        m_Local.Element("Locks").Element("Overview").Value = If(Locked, "true", "false")
        m_Local.Element("Locks").Element("Entire").Value = If(EntireLocked, "true", "false")
        ' With both samples otherwise identical, this one edit is the only difference the
        ' comparison can find.
        m_Online.Element("Overview").Value = "Another overview."
        Assert.Equal(Expected, Differs())
    End Sub

    <Theory>
    <InlineData("Actors", "name split differently", False, False)>
    <InlineData("Actors", "changed person", False, True)>
    <InlineData("Actors", "changed order", False, True)>
    <InlineData("Credits", "CustomRole", False, False)>
    <InlineData("Credits", "birth year only local", False, True)>
    <InlineData("Credits", "birth year only local", True, False)>
    <InlineData("Credits", "birth year only online", True, True)>
    Public Sub CastAndCrewCompareNamesNotTheirSplit(Section As String, Change As String, IgnoreBy As Boolean, Expected As Boolean)
        clsSettings.IgnoreBy = IgnoreBy
        ' Divider elements are left out so that indexes 0 and 1 always refer to people, not to
        ' dividers.
        Dim LocalPeople As List(Of XElement) = m_Local.Element(Section).Elements.Where(Function(p) p.Name.LocalName <> "Divider").ToList
        Dim OnlinePeople As List(Of XElement) = m_Online.Element(Section).Elements.Where(Function(p) p.Name.LocalName <> "Divider").ToList
        ' The expectations: a name split across other fields is equal, a changed person or order
        ' differs, a CustomRole change is ignored, and a birth year only on the local side differs
        ' unless IgnoreBy is set, while one only online differs even with IgnoreBy.
        Select Case Change
            Case "name split differently"
                ' Local "Tom" "J." "Reed" against online "Tom J." "" "Reed"
                OnlinePeople(1).SetAttributeValue("FirstName", "Tom J.")
                OnlinePeople(1).SetAttributeValue("MiddleName", "")
            Case "changed person"
                OnlinePeople(1).SetAttributeValue("LastName", "Read")
            Case "changed order"
                OnlinePeople(0).ReplaceWith(New XElement(OnlinePeople(1)))
                ' The list still holds the original elements, so OnlinePeople(0) here is the first
                ' person after it left the tree, and this completes the swap.
                OnlinePeople(1).ReplaceWith(New XElement(OnlinePeople(0)))
            Case "CustomRole"
                OnlinePeople(0).SetAttributeValue("CustomRole", "Second unit")
            Case "birth year only local"
                LocalPeople(1).SetAttributeValue("BirthYear", "1971")
            Case "birth year only online"
                OnlinePeople(1).SetAttributeValue("BirthYear", "1971")
        End Select
        Assert.Equal(Expected, Differs())
    End Sub

    <Fact>
    Public Sub DualSidedAndDualLayeredFlagsNeverCount()
        ' Changing only the dual-sided and dual-layered flags must not count as a difference.
        m_Online.Element("Format").Element("FormatDualSided").Value = "true"
        m_Online.Element("Format").Element("FormatDualLayered").Value = "false"
        Assert.False(Differs())

        ' A change elsewhere in the same Format section still counts, so the section itself is
        ' still compared.
        m_Online.Element("Format").Element("FormatAspectRatio").Value = "1.78"
        Assert.True(Differs())
    End Sub

    <Fact>
    Public Sub NoOnlineRootGivesFalse()
        ' With no online root there is nothing to compare, and the result is False rather than
        ' flagged.
        Assert.False(New clsCompare().CompareSections(m_Local, Nothing))
    End Sub

    <Fact>
    Public Sub SectionMissingOnBothSidesIsEqual()
        ' Removing a section from both sides leaves them equal, so a section missing on both sides
        ' counts as equal.
        m_Local.Element("EasterEggs").Remove()
        m_Online.Element("EasterEggs").Remove()
        Assert.False(Differs())
    End Sub
End Class
