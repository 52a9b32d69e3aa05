' Builds a vertical or horizontal stack group for a page; the constructor chooses the direction
' and it cannot change afterwards. The fluent setters store the spacing, the padding, the cross
' alignment and the item sizing mode. Add records non-null controls as stretched entries in call
' order. BuildNode scales the spacing and padding by the size profile once, then picks
' StackHorizontal or StackVertical by orientation, both with Start main alignment. CollectControls
' walks the same entries to gather the controls in node order.
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout

Namespace Application


Public NotInheritable Class DRAVOLIOApplicationLayoutStackBuilder

    Private ReadOnly _children As New List(Of DRAVOLIOApplicationLayoutControlEntry)()
    ''' <summary>
    ''' Set only by the constructor. Horizontal selects StackHorizontal in BuildNode, and any other
    ''' value falls through to StackVertical.
    ''' </summary>
    Private ReadOnly _orientation As DRAVOLIOLayoutOrientation
    ''' <summary>
    ''' Defaults to 10 base units, which lies between the flow gap of 8 and the grid and page value
    ''' of 14.
    ''' </summary>
    Private _spacing As Single = 10.0F
    Private _padding As DRAVOLIOLayoutInset = DRAVOLIOLayoutInset.Empty
    ''' <summary>
    ''' Holds the group cross alignment, which Stretch and HugContent switch between Stretch and
    ''' Start; it starts as Stretch.
    ''' </summary>
    Private _alignment As DRAVOLIOLayoutCrossAlignment = DRAVOLIOLayoutCrossAlignment.Stretch
    Private _groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic

    '---------------------------------------------------------
    Friend Sub New(orientation As DRAVOLIOLayoutOrientation)

        _orientation = orientation

    End Sub

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Function Spacing(value As Single) As DRAVOLIOApplicationLayoutStackBuilder

        ' SafeNonNegative turns NaN, infinity and negatives into 0.
        _spacing = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(value)
        Return Me

    End Function

    Public Function Spacing(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutStackBuilder

        _spacing = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
        Return Me

    End Function

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Function Padding(all As Single) As DRAVOLIOApplicationLayoutStackBuilder

        _padding = New DRAVOLIOLayoutInset(all)
        Return Me

    End Function

    Public Function Padding(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutStackBuilder

        _padding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
        Return Me

    End Function

    Public Function Stretch() As DRAVOLIOApplicationLayoutStackBuilder

        _alignment = DRAVOLIOLayoutCrossAlignment.Stretch
        Return Me

    End Function

    Public Function HugContent() As DRAVOLIOApplicationLayoutStackBuilder

        ' Hugging content maps to Start cross alignment, since the group has no separate hug
        ' value.
        _alignment = DRAVOLIOLayoutCrossAlignment.Start
        Return Me

    End Function

    Public Function EqualItemWidth() As DRAVOLIOApplicationLayoutStackBuilder

        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualWidth
        Return Me

    End Function

    Public Function EqualItemSize() As DRAVOLIOApplicationLayoutStackBuilder

        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize
        Return Me

    End Function

    Public Function IntrinsicItemSize() As DRAVOLIOApplicationLayoutStackBuilder

        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic
        Return Me

    End Function

    Public Function Add(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationLayoutStackBuilder

        If control IsNot Nothing Then
            ' Each entry is stretched whatever group alignment Stretch or HugContent has chosen.
            _children.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Stretch))
        End If
        Return Me

    End Function

    Friend Function BuildNode(Optional sizeProfile As DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode

        Dim normalizedSizeProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
        Dim children As New List(Of DRAVOLIOLayoutNode)()
        For Each entry As DRAVOLIOApplicationLayoutControlEntry In _children
            children.Add(entry.BuildNode())
        Next

        ' Scaled once and shared by both orientation branches, so the two calls get identical
        ' values.
        Dim scaledSpacing As Single = DRAVOLIOLayoutSpacingResolver.ScaleLength(_spacing, normalizedSizeProfile)
        Dim scaledPadding As DRAVOLIOLayoutInset = DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, normalizedSizeProfile)
        If _orientation = DRAVOLIOLayoutOrientation.Horizontal Then
            Return DRAVOLIOLayoutBuilder.StackHorizontal(
                children,
                scaledSpacing,
                scaledPadding,
                _alignment,
                _groupSizingMode,
                DRAVOLIOLayoutMainAlignment.Start)
        End If

        ' Main alignment is Start in both directions.
        Return DRAVOLIOLayoutBuilder.StackVertical(
            children,
            scaledSpacing,
            scaledPadding,
            _alignment,
            _groupSizingMode,
            DRAVOLIOLayoutMainAlignment.Start)

    End Function

    Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))

        ' A null target is ignored.
        If target Is Nothing Then
            Return
        End If

        For Each entry As DRAVOLIOApplicationLayoutControlEntry In _children
            entry.CollectControls(target)
        Next

    End Sub

End Class

End Namespace
