' Defines the tree control's public surface and shared state. Roots live in a private list exposed
' through a collection wrapper built over that same list. Selection, hover and press, scrollbar
' interaction, virtualization and double-click tracking each sit in their own helper object.
' Sizing properties are clamped through collection tokens and only repaint, while the selection
' setter runs motion, scroll-into-view and the change event in that order. Fluent methods wrap the
' same setters, so chained setup follows the same rules.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components.ListPopup
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.Input
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Performance
Imports Privarex.UI.Scroll
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Virtualization

Namespace Components

    ''' <summary>
    ''' Sealed tree surface. Public extension of the hierarchy is prevented.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOTreeView
        Inherits DRAVOLIOControlBase
        Implements IMASIntrinsicSizeContract, IMASScrollContentSizeContract, IMASLayoutParticipant, IMASControlRuntimeServicesConsumer

        ' ── Events ───────────────────────────────────────────────────────────

        Public Event SelectedNodeChanged As EventHandler
        ''' <summary>
        ''' Raised on an expander click, keyboard expansion or an expansion notification; the
        ''' arguments are empty.
        ''' </summary>
        Public Event NodeExpandedChanged As EventHandler
        ''' <summary>
        ''' Raised on a double click on the same row or by keyboard activation; handlers read
        ''' SelectedNode because the arguments are empty.
        ''' </summary>
        Public Event NodeActivated As EventHandler

        ' ── Backing ──────────────────────────────────────────────────────────

        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTreeView))

        ''' <summary>
        ''' Resolved per instance in the constructor and used for the renderer, row metrics and
        ''' corner radius.
        ''' </summary>
        Private ReadOnly _rowContract As DRAVOLIOResolvedComponentContract

        ''' <summary>
        ''' The same list instance is wrapped by _nodeCollection, so both always see the same roots.
        ''' </summary>
        Private ReadOnly _nodes As New List(Of DRAVOLIOTreeNode)()
        Private ReadOnly _nodeCollection As DRAVOLIOTreeNodeCollection
        Private ReadOnly _layout As New DRAVOLIOTreeLayoutEngine()
        Private ReadOnly _selection As New DRAVOLIOTreeSelectionState()
        Private ReadOnly _interaction As New DRAVOLIOTreeInteractionController()
        Private ReadOnly _scrollInteraction As New DRAVOLIOScrollInteractionController()
        Private ReadOnly _treeVirtualization As New DRAVOLIOTreeViewVirtualizationCoordinator()
        Private ReadOnly _doubleClick As New DRAVOLIODoubleClickTracker(Of DRAVOLIOTreeNode)()

        Private _renderer As DRAVOLIOTreeRenderer = Nothing
        ''' <summary>
        ''' Created in EnsureRuntime, so paths that can run before it check for Nothing.
        ''' </summary>
        Private _scroll As SkiaScrollAdapter = Nothing

        ''' <summary>
        ''' Cached projection of visible nodes. It is valid only while _flattenedProjectionRevision
        ''' equals _treeProjectionRevision.
        ''' </summary>
        Private _flattened As List(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry) = New List(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry)
        ''' <summary>
        ''' -1 never equals the tree revision, which starts at 0 and wraps to 1, so the first access
        ''' flattens.
        ''' </summary>
        Private _flattenedProjectionRevision As Integer = -1
        ''' <summary>
        ''' Hit geometry of the rows realized in the last render, shared by painting, hit testing
        ''' and selection motion.
        ''' </summary>
        Private _lastRows As List(Of DRAVOLIOTreeHitTestService.TreeRowHitInfo) = New List(Of DRAVOLIOTreeHitTestService.TreeRowHitInfo)
        ''' <summary>
        ''' Incremented on every structure or expansion change, wrapping to 1.
        ''' </summary>
        Private _treeProjectionRevision As Integer = 0

        Private _lastHostRectPx As SKRect = SKRect.Empty
        Private _lastContentRectPx As SKRect = SKRect.Empty
        Private _lastRailRectPx As SKRect = SKRect.Empty
        ''' <summary>
        ''' The last plan from Render; until the first render, the helpers use DIP fallbacks.
        ''' </summary>
        Private _lastLayoutPlan As DRAVOLIOTreeViewLayoutPlan = Nothing

        Private _iconResolver As IMASIconResolver = Nothing
        Private _iconInvalidationSource As IMASIconInvalidationSource = Nothing
        Private _runtimeServices As DRAVOLIOControlRuntimeServices = Nothing
        ''' <summary>
        ''' Set only through SetIconResolver; decides whether the resolver is disposed.
        ''' </summary>
        Private _ownsIconResolver As Boolean = False
        ''' <summary>
        ''' Set by icon change events and cleared when the posted repaint runs.
        ''' </summary>
        Private _pendingIconInvalidation As Boolean = False
        Private _showNodeIcons As Boolean = False

        Private _lastTypography As DRAVOLIOTypography = Nothing

        Private _selectionMotionRunner As DRAVOLIOMotionTimelineRunner = Nothing
        Private _selectionMotionFromNode As DRAVOLIOTreeNode = Nothing
        Private _selectionMotionToNode As DRAVOLIOTreeNode = Nothing
        ''' <summary>
        ''' 1 means no slide is in progress; the value runs from 0 to 1 during a motion.
        ''' </summary>
        Private _selectionMotionProgress As Single = 1.0F
        Private _hasSelectionMotion As Boolean = False
        Private _iconSizeMode As DRAVOLIOListTreeIconSizeMode = DRAVOLIOListTreeIconSizeMode.Medium
        ''' <summary>
        ''' The defaults match the Medium mode tokens, consistent with _iconSizeMode.
        ''' </summary>
        Private _rowHeightDip As Single = CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Medium)
        Private _nodeIconSizeDip As Single = CollectionTokens.IconSizeDip(DRAVOLIOListTreeIconSizeMode.Medium)

        ' --- Constructors ---------------------------------------------------------------------------------

        Public Sub New()
            _nodeCollection = New DRAVOLIOTreeNodeCollection(Me, _nodes)
            ' Resolves the row contract here, so construction throws if the contract cannot be
            ' resolved.
            _rowContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(ListRendering.DRAVOLIOTreeRowContract))
        End Sub

        ' --- Nodes ----------------------------------------------------------------------------------------

        Public ReadOnly Property Nodes As DRAVOLIOTreeNodeCollection
            Get
                Return _nodeCollection
            End Get
        End Property

        ' --- Selection -----------------------------------------------------------------------------------

        Public Property SelectedNode As DRAVOLIOTreeNode
            Get
                Return _selection.SelectedNode
            End Get
            Set(value As DRAVOLIOTreeNode)
                ' A node not reachable from the roots is treated as Nothing, so assigning it
                ' clears the selection.
                Dim newValue As DRAVOLIOTreeNode = value
                If newValue IsNot Nothing AndAlso Not ContainsNodeInTree(newValue) Then
                    newValue = Nothing
                End If

                Dim previousNode = _selection.SelectedNode
                ' SetSingle reports whether the selection changed, so assigning the same node
                ' again does nothing. Motion starts from the previous node, and the new node is
                ' scrolled into view before handlers run.
                If _selection.SetSingle(newValue) Then
                    StartSelectionMotion(previousNode, _selection.SelectedNode)
                    EnsureSelectedVisible()
                    RaiseEvent SelectedNodeChanged(Me, EventArgs.Empty)
                    InvalidateVisual()
                End If
            End Set
        End Property

        ' --- Visual sizing ------------------------------------------------------------------------------

        Public Property IconSizeMode As DRAVOLIOListTreeIconSizeMode
            Get
                Return _iconSizeMode
            End Get
            Set(value As DRAVOLIOListTreeIconSizeMode)
                ' The mode is normalized first. Changing it resets row height and icon size to the
                ' mode's token defaults, replacing custom values.
                Dim requested = CollectionTokens.NormalizeMode(value)
                If _iconSizeMode = requested Then Return
                _iconSizeMode = requested
                _rowHeightDip = CollectionTokens.RowHeightDip(requested)
                _nodeIconSizeDip = CollectionTokens.IconSizeDip(requested)
                InvalidateVisual()
            End Set
        End Property

        Public Property RowHeightDip As Single
            Get
                Return _rowHeightDip
            End Get
            Set(value As Single)
                ' Clamped to the mode's range with a 28 DIP floor. Changes under 0.0001 are
                ' ignored so float noise causes no repaint.
                Dim clamped = CollectionTokens.ClampRowHeightDip(value, _iconSizeMode, 28.0F)
                If Math.Abs(_rowHeightDip - clamped) < 0.0001F Then Return
                _rowHeightDip = clamped
                InvalidateVisual()
            End Set
        End Property

        Public Property NodeIconSizeDip As Single
            Get
                ' The getter clamps on read, so it always reports a size valid for the current
                ' mode.
                Return CollectionTokens.ClampIconSizeDip(_nodeIconSizeDip, _iconSizeMode)
            End Get
            Set(value As Single)
                Dim clamped = CollectionTokens.ClampIconSizeDip(value, _iconSizeMode)
                If Math.Abs(_nodeIconSizeDip - clamped) < 0.0001F Then Return
                _nodeIconSizeDip = clamped
                InvalidateVisual()
            End Set
        End Property

        ' --- Node icons -----------------------------------------------------------------------------------

        Public Property ShowNodeIcons As Boolean
            Get
                Return _showNodeIcons
            End Get
            Set(value As Boolean)
                If _showNodeIcons = value Then Return
                _showNodeIcons = value
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Setting through this property never transfers ownership; SetIconResolver with
        ''' ownsResolver True makes the tree dispose the resolver.
        ''' </summary>
        Public Property IconResolver As IMASIconResolver
            Get
                Return _iconResolver
            End Get
            Set(value As IMASIconResolver)
                SetIconResolver(value, ownsResolver:=False)
            End Set
        End Property

        ''' <summary>
        ''' The previous resolver is detached and, if owned, disposed before the new one and its
        ''' ownership flag are stored and subscribed.
        ''' </summary>
        Public Sub SetIconResolver(resolver As IMASIconResolver, ownsResolver As Boolean)
            DisposeOwnedIconResolver()
            _iconResolver = resolver
            _ownsIconResolver = ownsResolver
            AttachIconResolverEvents()
            InvalidateVisual()
        End Sub

        Public Sub ClearNodes()
            ClearNodesInternal()
        End Sub

        Public Function AddRoot(text As String) As DRAVOLIOTreeNode
            Return _nodeCollection.Add(text)
        End Function

        Public Sub AddRoot(node As DRAVOLIOTreeNode)
            _nodeCollection.Add(node)
        End Sub

        Public Function RemoveRoot(node As DRAVOLIOTreeNode) As Boolean
            Return _nodeCollection.Remove(node)
        End Function

        Public Shared Function Create() As DRAVOLIOTreeView
            Return New DRAVOLIOTreeView()
        End Function

        ''' <summary>
        ''' Medium icon size mode with node icons hidden.
        ''' </summary>
        Friend Shared Function [Default]() As DRAVOLIOTreeView
            Return Create().
                WithIconSizeMode(DRAVOLIOListTreeIconSizeMode.Medium).
                WithNodeIcons(False)
        End Function

        ''' <summary>
        ''' Sets local layout bounds and returns the same instance for chaining.
        ''' </summary>
        Friend Function SetBounds(bounds As SKRect) As DRAVOLIOTreeView
            SetLocalLayoutBoundsInternal(bounds)
            Return Me
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOTreeView
            Return SetBounds(bounds)
        End Function

        ''' <summary>
        ''' Negative width or height is clamped to 0, so the rect never inverts.
        ''' </summary>
        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOTreeView
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
            Return Me
        End Function

        Public Function WithIconSizeMode(mode As DRAVOLIOListTreeIconSizeMode) As DRAVOLIOTreeView
            IconSizeMode = mode
            Return Me
        End Function

        Public Function WithRowHeight(valueDip As Single) As DRAVOLIOTreeView
            RowHeightDip = valueDip
            Return Me
        End Function

        Public Function WithNodeIconSize(valueDip As Single) As DRAVOLIOTreeView
            NodeIconSizeDip = valueDip
            Return Me
        End Function

        Public Function WithNodeIcons(Optional visible As Boolean = True) As DRAVOLIOTreeView
            ShowNodeIcons = visible
            Return Me
        End Function

        Public Function WithoutNodeIcons() As DRAVOLIOTreeView
            ShowNodeIcons = False
            Return Me
        End Function

        Public Function WithIconResolver(resolver As IMASIconResolver, Optional ownsResolver As Boolean = False) As DRAVOLIOTreeView
            SetIconResolver(resolver, ownsResolver)
            Return Me
        End Function

        ''' <summary>
        ''' Clears all roots first, which raises SelectedNodeChanged if something was selected, then
        ''' adds each node in order. A null sequence leaves the tree empty.
        ''' </summary>
        Public Function WithRoots(nodes As IEnumerable(Of DRAVOLIOTreeNode)) As DRAVOLIOTreeView
            ClearNodes()

            If nodes IsNot Nothing Then
                For Each root In nodes
                    AddRoot(root)
                Next
            End If

            Return Me
        End Function

        Public Function AddRootFluent(text As String) As DRAVOLIOTreeView
            AddRoot(text)
            Return Me
        End Function

        Public Function AddRootFluent(node As DRAVOLIOTreeNode) As DRAVOLIOTreeView
            AddRoot(node)
            Return Me
        End Function

        Public Function Clear() As DRAVOLIOTreeView
            ClearNodes()
            Return Me
        End Function

        Public Function SelectNode(node As DRAVOLIOTreeNode) As DRAVOLIOTreeView
            SelectedNode = node
            Return Me
        End Function

        Public Function ClearSelection() As DRAVOLIOTreeView
            SelectedNode = Nothing
            Return Me
        End Function

        Friend Function OnSelectedNodeChanged(handler As EventHandler) As DRAVOLIOTreeView
            If handler IsNot Nothing Then AddHandler SelectedNodeChanged, handler
            Return Me
        End Function

        Friend Function OnSelectedNodeChanged(action As Action(Of DRAVOLIOTreeView, DRAVOLIOTreeNode)) As DRAVOLIOTreeView
            If action Is Nothing Then Return Me
            ' The action receives this tree and its SelectedNode as read when the event fires,
            ' which is Nothing after the selection is cleared.
            AddHandler SelectedNodeChanged, Sub(sender, e) action(Me, SelectedNode)
            Return Me
        End Function

        Friend Function OnNodeExpandedChanged(handler As EventHandler) As DRAVOLIOTreeView
            If handler IsNot Nothing Then AddHandler NodeExpandedChanged, handler
            Return Me
        End Function

        Friend Function OnNodeActivated(handler As EventHandler) As DRAVOLIOTreeView
            If handler IsNot Nothing Then AddHandler NodeActivated, handler
            Return Me
        End Function

        Friend Function OnNodeActivated(action As Action(Of DRAVOLIOTreeView, DRAVOLIOTreeNode)) As DRAVOLIOTreeView
            If action Is Nothing Then Return Me
            ' The node passed is the current selection at the time of activation.
            AddHandler NodeActivated, Sub(sender, e) action(Me, SelectedNode)
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOTreeView
            SetSize(sizeIntent)
            Return Me
        End Function

    End Class

End Namespace
