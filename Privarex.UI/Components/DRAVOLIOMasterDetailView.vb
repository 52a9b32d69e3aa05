' Root of the partial class. It declares the base control, the size and layout contracts, the
' private item and hit record types, the state every other part shares, and the two public events.
' _items is the model, _hits holds the row rectangles used for hit testing and the slide overlay,
' and the index fields tie the two together. The source, status and hosting fields serve the
' binding, status and slot parts respectively.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports SkiaSharp

Namespace Components


    Partial Public NotInheritable Class DRAVOLIOMasterDetailView
        Inherits DRAVOLIOControlBase
        Implements IMASIntrinsicSizeContract
        Implements Composition.IMASLayoutParticipant

        ''' <summary>
        ''' Per-item data. The key is fixed at creation, while the texts stay settable.
        ''' </summary>
        Private NotInheritable Class MasterDetailItemState

            Friend Sub New(key As String, title As String, subtitle As String, detailTitle As String, detailText As String, badgeText As String)
                _Key = key
                _Title = title
                _Subtitle = subtitle
                _DetailTitle = detailTitle
                _DetailText = detailText
                _BadgeText = badgeText
            End Sub

            Friend ReadOnly Property Key As String

            Friend Property Title As String

            Friend Property Subtitle As String

            Friend Property DetailTitle As String

            Friend Property DetailText As String

            Friend Property BadgeText As String

        End Class

        ''' <summary>
        ''' Pairs an item index with its row rectangle for hit testing and the slide overlay.
        ''' </summary>
        Private NotInheritable Class MasterDetailItemHit

            Friend Sub New(index As Integer, rect As SKRect)
                _Index = index
                _Rect = rect
            End Sub

            Friend ReadOnly Property Index As Integer

            Friend ReadOnly Property Rect As SKRect

        End Class


        Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter = New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Manual editing caps this list at 96 items, source projection at 5000.
        ''' </summary>
        Private ReadOnly _items As List(Of MasterDetailItemState) = New List(Of MasterDetailItemState)()
        Private ReadOnly _hits As List(Of MasterDetailItemHit) = New List(Of MasterDetailItemHit)()

        Private _title As String = "Master detail"
        ''' <summary>
        ''' Selection, hover and press use -1 for none. _topIndex is the first visible row.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1
        Private _topIndex As Integer
        ''' <summary>
        ''' Visible row count read by paging, wheel limits and EnsureVisibleIndex. It is 7 until
        ''' updated.
        ''' </summary>
        Private _lastVisibleCount As Integer = 7

        Private _contentRect As SKRect = SKRect.Empty
        Private _masterRect As SKRect = SKRect.Empty
        Private _detailRect As SKRect = SKRect.Empty
        Private _lastDpi As Single = 1.0F

        Private _selectionMotionRunner As DRAVOLIOMotionTimelineRunner
        Private _selectionMotionFromIndex As Integer = -1
        Private _selectionMotionToIndex As Integer = -1
        Private _selectionMotionProgress As Single = 1.0F
        Private _hasSelectionMotion As Boolean

        Private _masterDetailItemsSource As DataBinding.IMASItemsSource
        Private _masterDetailSourceDefinition As DataBinding.DRAVOLIOMasterDetailSourceDefinition
        ''' <summary>
        ''' -1 whenever no source is bound.
        ''' </summary>
        Private _masterDetailSourceRevision As Integer = -1
        ''' <summary>
        ''' True only while ReplaceMasterDetailProjection runs.
        ''' </summary>
        Private _isProjectingMasterDetailSource As Boolean

        ''' <summary>
        ''' A Faulted state survives source rebuilds that would otherwise set the empty message.
        ''' </summary>
        Private _masterDetailContentState As DRAVOLIOMasterDetailContentStateKind = DRAVOLIOMasterDetailContentStateKind.Normal
        Private _masterDetailContentMessage As String = String.Empty
        Private _masterDetailContentReason As String = String.Empty
        Private _masterDetailContentStateRevision As Integer

        ''' <summary>
        ''' The ordinal comparer matches the ordinal key comparisons used elsewhere in the view.
        ''' </summary>
        Private ReadOnly _hostedDetailContent As Dictionary(Of String, DRAVOLIOControlBase) = New Dictionary(Of String, DRAVOLIOControlBase)(StringComparer.Ordinal)
        ''' <summary>
        ''' Incremented on every hosting change and reported in hosted-content snapshots.
        ''' </summary>
        Private _hostedDetailLifecycleGeneration As Integer


        ''' <summary>
        ''' Raised after item list changes. SelectedItemChanged follows selection moves and every
        ''' projection or restore.
        ''' </summary>
        Public Event MasterDetailChanged As EventHandler
        Public Event SelectedItemChanged As EventHandler

    End Class

End Namespace
