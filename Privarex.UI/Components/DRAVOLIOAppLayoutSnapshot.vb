' Holds one immutable, versioned copy of an app layout's text and section visibility, used for
' capture and restore and as input to the host adoption probes. The constructor is the only place
' values enter. It passes every string through the DRAVOLIOAppLayoutPolicy normalizers and floors
' the version, and the read-only properties expose the results unchanged.
Namespace Components
    ''' <summary>
    ''' Stores publicly restorable app-layout shell content and visibility state.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOAppLayoutSnapshot

        ''' <summary>
        ''' Every text passes through DRAVOLIOAppLayoutPolicy normalization. A snapshot therefore always
        ''' holds trimmed, length-limited text, and empty input is replaced by the matching default,
        ''' so restoring one never puts blank sections back.
        ''' </summary>
        Public Sub New(
            version As Integer,
            title As String,
            navigationTitle As String,
            navigationText As String,
            contentTitle As String,
            contentText As String,
            detailTitle As String,
            detailText As String,
            statusText As String,
            showNavigation As Boolean,
            showDetails As Boolean,
            showStatusBar As Boolean
        )
            ' A version of zero or less is stored as 1, so every snapshot reports at least version
            ' 1.
            Me.Version = Math.Max(1, version)
            ' Limits follow the policy: 64 characters for the title, 56 for section titles, 140
            ' for section text and 110 for status text. Longer values end in "…".
            Me.Title = DRAVOLIOAppLayoutPolicy.NormalizeTitle(title)
            Me.NavigationTitle = DRAVOLIOAppLayoutPolicy.NormalizeSectionTitle(
                navigationTitle,
                AppLayoutTokens.DefaultNavigationTitle
            )
            Me.NavigationText = DRAVOLIOAppLayoutPolicy.NormalizeSectionText(
                navigationText,
                AppLayoutTokens.DefaultNavigationText
            )
            Me.ContentTitle = DRAVOLIOAppLayoutPolicy.NormalizeSectionTitle(
                contentTitle,
                AppLayoutTokens.DefaultContentTitle
            )
            Me.ContentText = DRAVOLIOAppLayoutPolicy.NormalizeSectionText(
                contentText,
                AppLayoutTokens.DefaultContentText
            )
            Me.DetailTitle = DRAVOLIOAppLayoutPolicy.NormalizeSectionTitle(
                detailTitle,
                AppLayoutTokens.DefaultDetailTitle
            )
            Me.DetailText = DRAVOLIOAppLayoutPolicy.NormalizeSectionText(
                detailText,
                AppLayoutTokens.DefaultDetailText
            )
            ' Blank status text becomes DefaultStatusText.
            Me.StatusText = DRAVOLIOAppLayoutPolicy.NormalizeStatusText(statusText)
            ' The flags are stored as given. The responsive hiding in
            ' DRAVOLIOAppLayoutLayoutPlan.Create is not applied here, so a snapshot keeps the
            ' requested visibility even when the current size would hide a section.
            Me.ShowNavigation = showNavigation
            Me.ShowDetails = showDetails
            Me.ShowStatusBar = showStatusBar
        End Sub

        Public ReadOnly Property Version As Integer

        Public ReadOnly Property Title As String

        Public ReadOnly Property NavigationTitle As String

        Public ReadOnly Property NavigationText As String

        Public ReadOnly Property ContentTitle As String

        Public ReadOnly Property ContentText As String

        Public ReadOnly Property DetailTitle As String

        Public ReadOnly Property DetailText As String

        Public ReadOnly Property StatusText As String

        Public ReadOnly Property ShowNavigation As Boolean

        Public ReadOnly Property ShowDetails As Boolean

        Public ReadOnly Property ShowStatusBar As Boolean

    End Class
End Namespace
