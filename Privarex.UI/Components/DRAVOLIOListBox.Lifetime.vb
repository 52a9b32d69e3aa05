' Holds the list box's shared state: the item list and its read-only view, render and scroll
' helpers created on first use, and hover, pressed and selected indices where -1 means none. It
' also holds the selection slide state and the geometry and plans that the last render cached for
' hit-testing and scrolling.
Option Strict On
Option Explicit On

Imports System
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Motion
Imports Privarex.UI.Performance
Imports Privarex.UI.Rendering
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.Theming
Imports Privarex.UI.Virtualization
Imports SkiaSharp

Namespace Components

Partial Public NotInheritable Class DRAVOLIOListBox
    Inherits DRAVOLIOControlBase
    Implements IMASControlRuntimeServicesConsumer

    Private ReadOnly _items As New List(Of String)
    ''' <summary>
    ''' Set once in the constructor as a wrapper over _items, so it shows later changes without
    ''' copying.
    ''' </summary>
    Private ReadOnly _itemsView As IReadOnlyList(Of String)

    Private _frameSurface As DRAVOLIOSurfaceFramePainter
    Private _rowPainter As ListPopup.ListRowPainter
    Private _scroll As SkiaScrollAdapter
    Private _runtimeServices As DRAVOLIOControlRuntimeServices

    Private ReadOnly _shadowPainter As New DRAVOLIOShadowPainter()
    Private ReadOnly _virtualization As New DRAVOLIOLinearVirtualizationConsumerCoordinator()

    Private _hoverIndex As Integer = -1
    Private _pressedIndex As Integer = -1
    Private _selectedIndex As Integer = -1

    Private _selectionMotionRunner As DRAVOLIOMotionTimelineRunner
    Private _selectionMotionFromIndex As Integer = -1
    Private _selectionMotionToIndex As Integer = -1

    Private _selectionMotionProgress As Single = 1.0F
    Private _hasSelectionMotion As Boolean
    ''' <summary>
    ''' Used for hit-testing and scrolling until the first render replaces it with the layout plan's
    ''' row height.
    ''' </summary>
    Private _lastRowH As Single = 42

    Private _isOverScrollbar As Boolean = False
    Private _lastHost As SKRect = SKRect.Empty
    Private _lastContent As SKRect = SKRect.Empty
    Private _lastLayoutPlan As DRAVOLIOListBoxLayoutPlan = Nothing
    Private _lastVirtualizationPlan As DRAVOLIOVirtualizationRealizationPlan = Nothing
    ''' <summary>
    ''' Goes up on each add or remove so the virtualization environment stamp sees that the item set
    ''' changed.
    ''' </summary>
    Private _itemCollectionRevision As Integer = 0

End Class

End Namespace
