''' <summary>
''' Holds the fixed table that links each lock to the profile XML sections CompareSections compares
''' when that lock allows it, and the eCompare values a lock's setting can take.
''' </summary>
Public Class clsLocks

    ''' <summary>
    ''' LockName is the key into clsSettings.LockSettings and the child element read under Locks;
    ''' LockSections are element names under the profile root.
    ''' </summary>
    Public Structure LockDef
        Dim LockName As String
        Dim LockSections() As String
        Public Sub New(ByVal Name As String, ByVal Sections() As String)

            Me.LockName = Name
            Me.LockSections = Sections

        End Sub

    End Structure

    ''' <summary>
    ''' Undefined matches no Case in CompareSections, so it behaves like Never.
    ''' </summary>
    Public Enum eCompare
        Undefined
        Always
        IfNotLocked
        IfLocked
        Never
    End Enum

    ''' <summary>
    ''' Lists are compared in this order; the lock names "Cast" and "Crew" go through
    ''' CompareCastCrew, and the "Format" section has its disc flags blanked first.
    ''' </summary>
    Public Shared LockList() As LockDef = {
        New LockDef("AudioTracks", New String() {"Audio"}),
        New LockDef("CaseType", New String() {"CaseType", "CaseSlipCover"}),
        New LockDef("Cast", New String() {"Actors"}),
        New LockDef("Crew", New String() {"Credits"}),
        New LockDef("DiscInformation", New String() {"Discs"}),
        New LockDef("EasterEggs", New String() {"EasterEggs"}),
        New LockDef("Features", New String() {"Features"}),
        New LockDef("Genres", New String() {"Genres"}),
        New LockDef("MediaType", New String() {"MediaTypes"}),
        New LockDef("Overview", New String() {"Overview"}),
        New LockDef("ProductionYear", New String() {"ProductionYear"}),
        New LockDef("Rating", New String() {"Rating", "RatingVariant", "RatingDetails"}),
        New LockDef("Regions", New String() {"Regions"}),
        New LockDef("ReleaseDate", New String() {"Released"}),
        New LockDef("RunningTime", New String() {"RunningTime"}),
        New LockDef("SRP", New String() {"SRP"}),
        New LockDef("Studios", New String() {"Studios", "MediaCompanies"}),
        New LockDef("Subtitles", New String() {"Subtitles"}),
        New LockDef("Title", New String() {"Title", "DistTrait", "OriginalTitle"}),
        New LockDef("VideoFormats", New String() {"Format"})
    }

End Class
