' Builds the string cache key for an icon request. It is hidden from normal editor listings.
Imports System.ComponentModel

Namespace Icons

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASIconCacheKeyProvider

        Function BuildCacheKey(request As DRAVOLIOIconRequest) As String

    End Interface

End Namespace
