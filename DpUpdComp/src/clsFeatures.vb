''' <summary>
''' The host's feature flags under Features, and the text shown for each, in the same order.
''' </summary>
Public Class clsFeatures
    ''' <summary>
    ''' Both arrays hold 24 entries, and index i here pairs with index i in FeatureDesc, so adding,
    ''' removing or moving a name needs the same change there.
    ''' </summary>
    Public Shared FeatureName() As String = {
        "SceneAccess", "Commentary", "Trailer", "PhotoGallery", "DeletedScenes", "MakingOf",
        "ProductionNotes", "Game", "DVDROMContent", "MultiAngle", "MusicVideos", "Interviews",
        "StoryboardComparisons", "Outtakes", "ClosedCaptioned", "THXCertified", "PIP", "BDLive",
        "BonusTrailers", "DigitalCopy", "DBOX", "CineChat", "PlayAll", "MovieIQ"
    }

    ''' <summary>
    ''' Entries are for display only; for example, index 16 pairs "PIP" with "Picture-in-Picture".
    ''' </summary>
    Public Shared FeatureDesc() As String = {
        "Scene Access", "Commentary", "Trailer", "Photo Gallery", "Deleted Scenes", "Making-Of",
        "Production Notes", "Game", "DVD-ROM Content", "Multi-angle", "Music Videos", "Interviews",
        "Storyboard Comparisons", "Outtakes", "Closed Captioned", "THX Certified", "Picture-in-Picture", "BD-Live",
        "Bonus Trailers", "Digital Copy", "D-Box", "CineChat", "Play All", "MovieIQ"
    }
End Class
