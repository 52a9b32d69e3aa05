' Builds a fixed-column grid group for a page. The column count is set once by the constructor,
' and the fluent setters store the gap, the padding and the item sizing mode. Add records non-null
' controls as entries stretched across their cell. BuildNode turns the entries into child nodes in
' insertion order and passes them, with the column count and the gap and padding scaled by the
' size profile, to the layout builder's Grid call. CollectControls walks the same entries, so the
' gathered controls follow the node order.
Imports System.ComponentModel

Imports Privarex.UI.Controls
Imports Privarex.UI.Layout

Namespace Application


Public NotInheritable Class DRAVOLIOApplicationLayoutGridBuilder

    Private ReadOnly _children As New List(Of DRAVOLIOApplicationLayoutControlEntry)()
    ''' <summary>
    ''' Always at least 1 because the constructor clamps it, and it cannot change after
    ''' construction.
    ''' </summary>
    Private ReadOnly _columns As Integer
    ''' <summary>
    ''' Gap between cells in base units, scaled only when BuildNode runs.
    ''' </summary>
    Private _gap As Single = 14.0F
    Private _padding As DRAVOLIOLayoutInset = DRAVOLIOLayoutInset.Empty
    Private _groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic

    '---------------------------------------------------------
    Friend Sub New(columns As Integer)

        ' Clamps the count, so Grid(0) and Grid(-3) both give one column while Grid(3) keeps 3.
        _columns = Math.Max(1, columns)

    End Sub

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Gap(value As Single) As DRAVOLIOApplicationLayoutGridBuilder

        ' SafeNonNegative turns invalid or negative values into 0.
        _gap = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(value)
        Return Me

    End Function

    Public Function Gap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutGridBuilder

        _gap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
        Return Me

    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Spacing(value As Single) As DRAVOLIOApplicationLayoutGridBuilder

        ' Both Spacing overloads forward to Gap, so spacing and gap are a single setting for a
        ' grid.
        Return Gap(value)

    End Function

    Public Function Spacing(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutGridBuilder

        Return Gap(value)

    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Padding(all As Single) As DRAVOLIOApplicationLayoutGridBuilder

        _padding = New DRAVOLIOLayoutInset(all)
        Return Me

    End Function

    Public Function Padding(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutGridBuilder

        _padding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
        Return Me

    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Padding(left As Single, top As Single, right As Single, bottom As Single) As DRAVOLIOApplicationLayoutGridBuilder

        _padding = New DRAVOLIOLayoutInset(left, top, right, bottom)
        Return Me

    End Function

    Public Function EqualItemWidth() As DRAVOLIOApplicationLayoutGridBuilder

        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualWidth
        Return Me

    End Function

    Public Function EqualItemSize() As DRAVOLIOApplicationLayoutGridBuilder

        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize
        Return Me

    End Function

    Public Function IntrinsicItemSize() As DRAVOLIOApplicationLayoutGridBuilder

        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic
        Return Me

    End Function

    Public Function Add(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationLayoutGridBuilder

        If control IsNot Nothing Then
            ' Each grid entry uses Stretch alignment, while flow entries use Start.
            _children.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Stretch))
        End If
        Return Me

    End Function

    Friend Function BuildNode(Optional sizeProfile As DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode

        ' The children are built before any scaling happens. The control entries' BuildNode takes
        ' no profile, so only the gap and the padding are scaled by the size profile here.
        Dim normalizedSizeProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
        Dim children As New List(Of DRAVOLIOLayoutNode)()
        For Each entry As DRAVOLIOApplicationLayoutControlEntry In _children
            children.Add(entry.BuildNode())
        Next

        ' The group cross alignment is fixed at Stretch, which matches the per-entry alignment set
        ' in Add.
        Return DRAVOLIOLayoutBuilder.Grid(
            children,
            _columns,
            DRAVOLIOLayoutSpacingResolver.ScaleLength(_gap, normalizedSizeProfile),
            DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, normalizedSizeProfile),
            DRAVOLIOLayoutCrossAlignment.Stretch,
            _groupSizingMode)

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
