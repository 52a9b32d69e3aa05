' Carries the public, immutable description of a three-pane split view: an overall title, a title
' and body text for the left, content and right panes, the two side-pane ratios and each side's
' collapsed flag. The constructor passes all text and ratios through DRAVOLIOSplitViewPolicy.
' Blank text gets a default string, long text is shortened with an ellipsis, and ratios end up in
' the same bounded range as in the keyboard splitter snapshot. The properties only return the
' stored values.
Imports Privarex.UI.Threading

Namespace Components
Public NotInheritable Class DRAVOLIOSplitViewLayoutSnapshot
    Private ReadOnly _Version As Integer
    Private ReadOnly _Title As String

    Private ReadOnly _LeftPaneTitle As String
    Private ReadOnly _ContentPaneTitle As String
    Private ReadOnly _RightPaneTitle As String

    Private ReadOnly _LeftPaneText As String
    Private ReadOnly _ContentPaneText As String
    Private ReadOnly _RightPaneText As String

    Private ReadOnly _LeftPaneRatio As Single
    Private ReadOnly _RightPaneRatio As Single

    Private ReadOnly _LeftPaneCollapsed As Boolean
    Private ReadOnly _RightPaneCollapsed As Boolean

    ''' <summary>
    ''' Nothing, blank strings and non-finite ratios are replaced by defaults rather than rejected.
    ''' </summary>
    Public Sub New(version As Integer,
                   title As String,
                   leftPaneTitle As String,
                   contentPaneTitle As String,
                   rightPaneTitle As String,
                   leftPaneText As String,
                   contentPaneText As String,
                   rightPaneText As String,
                   leftPaneRatio As Single,
                   rightPaneRatio As Single,
                   leftPaneCollapsed As Boolean,
                   rightPaneCollapsed As Boolean)
        _Version = Math.Max(1, version)
        ' Titles are trimmed and runs of spaces collapsed before the length check, so "  Orders
        ' view " becomes "Orders view". A blank title becomes "Split view", and a longer one is
        ' cut to 64 characters.
        _Title = DRAVOLIOSplitViewPolicy.NormalizeTitle(title)

        ' Pane titles are capped at 48 characters, so a 60-character title keeps its first 47
        ' characters plus an ellipsis. A blank one takes the fallback given here, which is stored
        ' without the cap.
        _LeftPaneTitle = DRAVOLIOSplitViewPolicy.NormalizePaneTitle(leftPaneTitle, "Navigation")
        _ContentPaneTitle = DRAVOLIOSplitViewPolicy.NormalizePaneTitle(contentPaneTitle, "Content")
        _RightPaneTitle = DRAVOLIOSplitViewPolicy.NormalizePaneTitle(rightPaneTitle, "Details")

        ' Body text is capped at 130 characters in the same way. The fallback sentences are used
        ' only when the given text is Nothing or whitespace.
        _LeftPaneText = DRAVOLIOSplitViewPolicy.NormalizePaneText(leftPaneText, "Use this pane for filters, sections, or navigation context.")
        _ContentPaneText = DRAVOLIOSplitViewPolicy.NormalizePaneText(contentPaneText, "Primary workspace content belongs here.")
        _RightPaneText = DRAVOLIOSplitViewPolicy.NormalizePaneText(rightPaneText, "Use this pane for preview, properties, or supporting detail.")

        ' Example: ratios 0.5 and NaN become 0.42 and 0.26; their sum of 0.68 is within 0.7, so
        ' they are stored as they are.
        Dim normalizedLeft As Single = DRAVOLIOSplitViewPolicy.ClampRatio(leftPaneRatio)
        Dim normalizedRight As Single = DRAVOLIOSplitViewPolicy.ClampRatio(rightPaneRatio)
        DRAVOLIOSplitViewPolicy.NormalizeSideRatios(normalizedLeft, normalizedRight)

        _LeftPaneRatio = normalizedLeft
        _RightPaneRatio = normalizedRight
        ' Collapsed flags are stored as given and do not alter the stored ratios, so a collapsed
        ' side keeps its ratio.
        _LeftPaneCollapsed = leftPaneCollapsed
        _RightPaneCollapsed = rightPaneCollapsed
    End Sub

    Public ReadOnly Property Version As Integer
        Get
            Return _Version
        End Get
    End Property

    Public ReadOnly Property Title As String
        Get
            Return _Title
        End Get
    End Property

    Public ReadOnly Property LeftPaneTitle As String
        Get
            Return _LeftPaneTitle
        End Get
    End Property

    Public ReadOnly Property ContentPaneTitle As String
        Get
            Return _ContentPaneTitle
        End Get
    End Property

    Public ReadOnly Property RightPaneTitle As String
        Get
            Return _RightPaneTitle
        End Get
    End Property

    Public ReadOnly Property LeftPaneText As String
        Get
            Return _LeftPaneText
        End Get
    End Property

    Public ReadOnly Property ContentPaneText As String
        Get
            Return _ContentPaneText
        End Get
    End Property

    Public ReadOnly Property RightPaneText As String
        Get
            Return _RightPaneText
        End Get
    End Property

    Public ReadOnly Property LeftPaneRatio As Single
        Get
            Return _LeftPaneRatio
        End Get
    End Property

    Public ReadOnly Property RightPaneRatio As Single
        Get
            Return _RightPaneRatio
        End Get
    End Property

    Public ReadOnly Property LeftPaneCollapsed As Boolean
        Get
            Return _LeftPaneCollapsed
        End Get
    End Property

    Public ReadOnly Property RightPaneCollapsed As Boolean
        Get
            Return _RightPaneCollapsed
        End Get
    End Property

End Class
End Namespace
