Option Strict On
Option Explicit On

Namespace Layout

    ''' <summary>
    ''' Immutable node of a DRAVOLIOLayout tree, built only by DRAVOLIOLayoutBuilder: either one
    ''' control (Kind Control) or a container that places its children. Lengths are logical pixels
    ''' already scaled for the size profile.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutNode

        Private Shared ReadOnly NoChildren As IReadOnlyList(Of DRAVOLIOLayoutNode) = Array.AsReadOnly(New DRAVOLIOLayoutNode() {})

        ''' <summary>
        ''' Nothing children are dropped; negative or non-finite lengths become 0.
        ''' </summary>
        Friend Sub New(kind As DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind,
                       children As IEnumerable(Of DRAVOLIOLayoutNode),
                       Optional orientation As DRAVOLIOLayoutOrientation = DRAVOLIOLayoutOrientation.Vertical,
                       Optional spacing As Single = 0.0F,
                       Optional padding As DRAVOLIOLayoutInset = Nothing,
                       Optional crossAlignment As DRAVOLIOLayoutCrossAlignment = DRAVOLIOLayoutCrossAlignment.Stretch,
                       Optional mainAlignment As DRAVOLIOLayoutMainAlignment = DRAVOLIOLayoutMainAlignment.Start,
                       Optional groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic,
                       Optional control As Controls.DRAVOLIOControlBase = Nothing,
                       Optional sizeIntent As DRAVOLIOSize = Nothing,
                       Optional columns As Integer = 1,
                       Optional maxColumns As Integer = 0,
                       Optional itemWidth As Single = 0.0F,
                       Optional itemHeight As Single = 0.0F,
                       Optional maxContentWidth As Single = 0.0F,
                       Optional minPrimaryLength As Single = 0.0F,
                       Optional maxPrimaryLength As Single = 0.0F)
            Me.Kind = kind
            If children Is Nothing Then
                Me.Children = NoChildren
            Else
                Me.Children = children.Where(Function(child) child IsNot Nothing).ToList().AsReadOnly()
            End If
            Me.Orientation = orientation
            Me.Spacing = DRAVOLIOLayoutSafeNumber.NonNegative(spacing)
            Me.Padding = New DRAVOLIOLayoutInset(DRAVOLIOLayoutSafeNumber.NonNegative(padding.Left),
                                                 DRAVOLIOLayoutSafeNumber.NonNegative(padding.Top),
                                                 DRAVOLIOLayoutSafeNumber.NonNegative(padding.Right),
                                                 DRAVOLIOLayoutSafeNumber.NonNegative(padding.Bottom))
            Me.CrossAlignment = crossAlignment
            Me.MainAlignment = mainAlignment
            Me.GroupSizingMode = groupSizingMode
            Me.Control = control
            Me.SizeIntent = sizeIntent
            Me.Columns = Math.Max(1, columns)
            Me.MaxColumns = Math.Max(0, maxColumns)
            Me.ItemWidth = DRAVOLIOLayoutSafeNumber.NonNegative(itemWidth)
            Me.ItemHeight = DRAVOLIOLayoutSafeNumber.NonNegative(itemHeight)
            Me.MaxContentWidth = DRAVOLIOLayoutSafeNumber.NonNegative(maxContentWidth)
            Me.MinPrimaryLength = DRAVOLIOLayoutSafeNumber.NonNegative(minPrimaryLength)
            Me.MaxPrimaryLength = Math.Max(Me.MinPrimaryLength, DRAVOLIOLayoutSafeNumber.NonNegative(maxPrimaryLength))
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind
        Friend ReadOnly Property Children As IReadOnlyList(Of DRAVOLIOLayoutNode)
        Friend ReadOnly Property Orientation As DRAVOLIOLayoutOrientation

        ''' <summary>
        ''' Gap between neighbouring children (rows and columns alike for Flow and grids).
        ''' </summary>
        Friend ReadOnly Property Spacing As Single

        ''' <summary>
        ''' Padding of a container; for a Control node the margin around the control.
        ''' </summary>
        Friend ReadOnly Property Padding As DRAVOLIOLayoutInset

        ''' <summary>
        ''' For a container, how children sit across the main axis; for a Control node, how the
        ''' control sits in the cell its parent gives it.
        ''' </summary>
        Friend ReadOnly Property CrossAlignment As DRAVOLIOLayoutCrossAlignment
        Friend ReadOnly Property MainAlignment As DRAVOLIOLayoutMainAlignment
        Friend ReadOnly Property GroupSizingMode As DRAVOLIOLayoutGroupSizingMode
        Friend ReadOnly Property Control As Controls.DRAVOLIOControlBase

        ''' <summary>
        ''' Nothing means the control's own SizeIntent.
        ''' </summary>
        Friend ReadOnly Property SizeIntent As DRAVOLIOSize

        ''' <summary>
        ''' Grid column count, or the minimum column count of a TileGrid (at least 1).
        ''' </summary>
        Friend ReadOnly Property Columns As Integer

        ''' <summary>
        ''' TileGrid maximum column count; 0 means no maximum.
        ''' </summary>
        Friend ReadOnly Property MaxColumns As Integer
        Friend ReadOnly Property ItemWidth As Single
        Friend ReadOnly Property ItemHeight As Single

        ''' <summary>
        ''' Page content width limit; 0 means none.
        ''' </summary>
        Friend ReadOnly Property MaxContentWidth As Single
        Friend ReadOnly Property MinPrimaryLength As Single
        Friend ReadOnly Property MaxPrimaryLength As Single

        Friend ReadOnly Property IsControl As Boolean
            Get
                Return Kind = DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Control
            End Get
        End Property

        Friend Function ResolveSizeIntent() As DRAVOLIOSize
            If SizeIntent IsNot Nothing Then Return SizeIntent
            If Control IsNot Nothing Then Return Control.SizeIntent
            Return DRAVOLIOSize.Default
        End Function

    End Class

End Namespace
