' Holds an immutable, normalized record of a split view's keyboard splitter state: which divider
' has focus, the two side-pane ratios, each side's collapsed flag, and the small and large step
' sizes. The constructor bounds every input once, and the read-only properties only return the
' stored values. Because nothing changes after construction, HasBoundedRatios and
' HasKeyboardSplitterContract give the same answer however often they are read. Ratio
' normalization goes through DRAVOLIOSplitViewPolicy in the same order the layout snapshot uses.
Imports Privarex.UI.Threading

Namespace Components
Friend NotInheritable Class DRAVOLIOSplitViewKeyboardSplitterSnapshot
    Private ReadOnly _Version As Integer
    Private ReadOnly _FocusedTarget As DRAVOLIOSplitViewKeyboardSplitterTarget
    Private ReadOnly _LeftPaneRatio As Single
    Private ReadOnly _RightPaneRatio As Single
    Private ReadOnly _LeftPaneCollapsed As Boolean
    Private ReadOnly _RightPaneCollapsed As Boolean
    Private ReadOnly _SmallStep As Single
    Private ReadOnly _LargeStep As Single

    Friend Sub New(version As Integer,
                   focusedTarget As DRAVOLIOSplitViewKeyboardSplitterTarget,
                   leftPaneRatio As Single,
                   rightPaneRatio As Single,
                   leftPaneCollapsed As Boolean,
                   rightPaneCollapsed As Boolean,
                   smallStep As Single,
                   largeStep As Single)
        ' A version of zero or below is raised to 1, so Version is always at least 1.
        _Version = Math.Max(1, version)
        _FocusedTarget = focusedTarget

        ' Same ratio normalization as DRAVOLIOSplitViewLayoutSnapshot, so both snapshots agree when
        ' given the same inputs.
        Dim normalizedLeft As Single = DRAVOLIOSplitViewPolicy.ClampRatio(leftPaneRatio)
        Dim normalizedRight As Single = DRAVOLIOSplitViewPolicy.ClampRatio(rightPaneRatio)
        DRAVOLIOSplitViewPolicy.NormalizeSideRatios(normalizedLeft, normalizedRight)

        _LeftPaneRatio = normalizedLeft
        _RightPaneRatio = normalizedRight
        _LeftPaneCollapsed = leftPaneCollapsed
        _RightPaneCollapsed = rightPaneCollapsed
        ' Steps are floored at 0.001, and the large step is raised to at least the small one. The
        ' next line reads the SmallStep property, so _SmallStep must be assigned first; otherwise
        ' the floor would be 0. Example: smallStep 0.0 and largeStep 0.0005 are stored as 0.001
        ' and 0.001.
        _SmallStep = Math.Max(0.001F, smallStep)
        _LargeStep = Math.Max(SmallStep, largeStep)
    End Sub

    Friend ReadOnly Property Version As Integer
        Get
            Return _Version
        End Get
    End Property

    Friend ReadOnly Property FocusedTarget As DRAVOLIOSplitViewKeyboardSplitterTarget
        Get
            Return _FocusedTarget
        End Get
    End Property

    Friend ReadOnly Property LeftPaneRatio As Single
        Get
            Return _LeftPaneRatio
        End Get
    End Property

    Friend ReadOnly Property RightPaneRatio As Single
        Get
            Return _RightPaneRatio
        End Get
    End Property

    Friend ReadOnly Property LeftPaneCollapsed As Boolean
        Get
            Return _LeftPaneCollapsed
        End Get
    End Property

    Friend ReadOnly Property RightPaneCollapsed As Boolean
        Get
            Return _RightPaneCollapsed
        End Get
    End Property

    Friend ReadOnly Property SmallStep As Single
        Get
            Return _SmallStep
        End Get
    End Property

    Friend ReadOnly Property LargeStep As Single
        Get
            Return _LargeStep
        End Get
    End Property

    ''' <summary>
    ''' For finite inputs the constructor already keeps each ratio between 0.14 and 0.42, with a sum
    ''' at or near 0.7. The 0.701 limit leaves room for single-precision rounding after the rescale
    ''' in NormalizeSideRatios. Example: 0.4 and 0.4 are rescaled to 0.35 each, summing to 0.70,
    ''' which passes.
    ''' </summary>
    Friend ReadOnly Property HasBoundedRatios As Boolean
        Get
            Return LeftPaneRatio >= 0.14F AndAlso
                   LeftPaneRatio <= 0.42F AndAlso
                   RightPaneRatio >= 0.14F AndAlso
                   RightPaneRatio <= 0.42F AndAlso
                   (LeftPaneRatio + RightPaneRatio) <= 0.701F
        End Get
    End Property

    ''' <summary>
    ''' Besides the ratio bounds, this requires a positive small step no larger than the large step,
    ''' and focus on one of the two dividers. Any other FocusedTarget value makes it False even when
    ''' every number is in range.
    ''' </summary>
    Friend ReadOnly Property HasKeyboardSplitterContract As Boolean
        Get
            Return HasBoundedRatios AndAlso
                   SmallStep > 0.0F AndAlso
                   LargeStep >= SmallStep AndAlso
                   (FocusedTarget = DRAVOLIOSplitViewKeyboardSplitterTarget.LeftDivider OrElse
                    FocusedTarget = DRAVOLIOSplitViewKeyboardSplitterTarget.RightDivider)
        End Get
    End Property
End Class
End Namespace
