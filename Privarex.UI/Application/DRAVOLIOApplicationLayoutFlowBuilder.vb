' Collects controls for a flow group on a page and turns them into one layout node when the page
' is built. The fluent setters store the gap, the padding and the item sizing mode. Add records
' each non-null control as an entry aligned at Start. BuildNode converts the entries in insertion
' order and scales the stored gap and padding by the size profile, and CollectControls walks the
' same entries to gather the controls. Settings are read only in BuildNode, so they can be changed
' in any order until the page is built.
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout

Namespace Application


Public NotInheritable Class DRAVOLIOApplicationLayoutFlowBuilder

    ''' <summary>
    ''' Holds entries in the order Add received them; BuildNode and CollectControls both walk this
    ''' list, so node order and control order match.
    ''' </summary>
    Private ReadOnly _children As New List(Of DRAVOLIOApplicationLayoutControlEntry)()
    ''' <summary>
    ''' Gap in base units; the default of 8 is smaller than the 14 used by the grid and page
    ''' builders, and it is scaled only when BuildNode runs.
    ''' </summary>
    Private _gap As Single = 8.0F
    Private _padding As DRAVOLIOLayoutInset = DRAVOLIOLayoutInset.Empty
    Private _groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic

    '---------------------------------------------------------
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Function Gap(value As Single) As DRAVOLIOApplicationLayoutFlowBuilder

        ' SafeNonNegative turns negative, NaN or infinite values into 0, so -4 stores 0 while 12.5
        ' stores 12.5.
        _gap = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(value)
        Return Me

    End Function

    Public Function Gap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutFlowBuilder

        _gap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
        Return Me

    End Function

    Public Function Spacing(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutFlowBuilder

        ' Delegates to the token overload of Gap, so both names write the same field.
        Return Gap(value)

    End Function

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Function Padding(all As Single) As DRAVOLIOApplicationLayoutFlowBuilder

        _padding = New DRAVOLIOLayoutInset(all)
        Return Me

    End Function

    Public Function Padding(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutFlowBuilder

        _padding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
        Return Me

    End Function

    Public Function EqualItemWidth() As DRAVOLIOApplicationLayoutFlowBuilder

        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualWidth
        Return Me

    End Function

    Public Function EqualItemSize() As DRAVOLIOApplicationLayoutFlowBuilder

        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize
        Return Me

    End Function

    Public Function IntrinsicItemSize() As DRAVOLIOApplicationLayoutFlowBuilder

        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic
        Return Me

    End Function

    Public Function Add(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationLayoutFlowBuilder

        If control IsNot Nothing Then
            ' Null controls are ignored and the chain continues; each flow child keeps its own
            ' cross alignment at Start.
            _children.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Start))
        End If
        Return Me

    End Function

    Friend Function BuildNode(Optional sizeProfile As DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode

        ' The profile is normalized once, so a call without a profile still scales the gap and the
        ' padding through the same value.
        Dim normalizedSizeProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
        Dim children As New List(Of DRAVOLIOLayoutNode)()
        For Each entry As DRAVOLIOApplicationLayoutControlEntry In _children
            children.Add(entry.BuildNode())
        Next

        ' The group cross alignment is fixed at Start here; only the gap, the padding and the
        ' sizing mode come from the setters.
        Return DRAVOLIOLayoutBuilder.Flow(
            children,
            DRAVOLIOLayoutSpacingResolver.ScaleLength(_gap, normalizedSizeProfile),
            DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, normalizedSizeProfile),
            DRAVOLIOLayoutCrossAlignment.Start,
            _groupSizingMode)

    End Function

    Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))

        ' A null target makes this a no-op rather than an error.
        If target Is Nothing Then
            Return
        End If

        For Each entry As DRAVOLIOApplicationLayoutControlEntry In _children
            entry.CollectControls(target)
        Next

    End Sub

End Class

End Namespace
