' A composite file-explorer control made of a navigation bar, a folder tree and a file list split
' by a draggable splitter, drawn inside a panel-shell frame with an optional close button. The
' coordinator works on the tree and list and holds the current folder, history, selection, search
' and sort. This class forwards calls to the coordinator and, when it reports a change, raises
' CurrentFolderChanged and NavigationStateChanged and invalidates. Layout is computed during
' Render: the frame supplies a content rectangle, the layout calculator splits it into pixel
' rectangles, and child bounds are set from those divided by dpi. Pointer wheel, hit testing and
' splitter hits read the _layout from the latest render.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports SkiaSharp
Imports System.Linq
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Icons
Imports Privarex.UI.Layout
Imports Privarex.UI.Values
Imports Privarex.UI.Rendering
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports System.Windows.Forms
Imports Privarex.UI.Diagnostics

Namespace Components
Partial Public NotInheritable Class DRAVOLIOFileExplorerView
    Inherits DRAVOLIOControlBase
    Implements IMASPanelShellHostedContent
    Implements IMASIntrinsicSizeContract
    Implements IMASFloatSurfaceSizeContract
    Implements IMASLayoutParticipant
    Implements IMASControlRuntimeServicesConsumer

    ''' <summary>
    ''' Values used by Default(): the tree takes 0.28 of the width, and the split gap is 12.
    ''' </summary>
    Private Const DefaultTreeWidthRatioValue As Single = 0.28F
    Private Const DefaultSplitGapDipValue As Single = 12.0F
    ''' <summary>
    ''' Row, icon and header sizes applied to the tree and list in the constructor.
    ''' </summary>
    Private Const DefaultTreeRowHeightDip As Single = 38.0F
    Private Const DefaultListRowHeightDip As Single = 38.0F
    Private Const DefaultExplorerIconSizeDip As Single = 22.0F
    Private Const DefaultListHeaderHeightDip As Single = 30.0F

    Private ReadOnly _tree As DRAVOLIOTreeView
    Private ReadOnly _list As DRAVOLIOListView
    Private ReadOnly _commandBar As DRAVOLIOFileExplorerNavigationBar
    Private ReadOnly _coordinator As DRAVOLIOFileExplorerCoordinator
    Private ReadOnly _layoutCalculator As New DRAVOLIOFileExplorerLayoutCalculator()
    Private _runtimeServices As DRAVOLIOControlRuntimeServices
    Private ReadOnly _splitter As New DRAVOLIOFileExplorerSplitterController()
    Private ReadOnly _splitterControl As DRAVOLIOFileExplorerSplitterControl
    Private ReadOnly _focusController As DRAVOLIOFileExplorerFocusController

    ''' <summary>
    ''' Pixel rectangles from the latest Render. Render replaces it on every pass, and it is set to
    ''' Nothing by ClearExplorerItems and when the frame leaves no content area. Wheel, hit-test and
    ''' command-bar code read it.
    ''' </summary>
    Private _layout As DRAVOLIOFileExplorerLayout
    ''' <summary>
    ''' The frame result from the latest Render. The shell host reads it through
    ''' LastPanelShellResult.
    ''' </summary>
    Private _lastShellResult As DRAVOLIOPanelShellResult
    Private _showPanelShellCloseButton As Boolean = True
    ''' <summary>
    ''' Close-button hover and pressed flags. The shell host sets them through
    ''' SetPanelShellCloseButtonInteraction, Render passes them to the frame drawing, and
    ''' mouse-leave and close clear them.
    ''' </summary>
    Private _panelShellCloseHover As Boolean
    Private _panelShellClosePressed As Boolean
    ''' <summary>
    ''' Either 0 or 1, swapped with Interlocked on the item-activation path. It is an Integer
    ''' because Interlocked.Exchange has no Boolean overload.
    ''' </summary>
    Private _activationInProgress As Integer
    ''' <summary>
    ''' Commands, activation and several event handlers check this flag before doing any work.
    ''' </summary>
    Private _isDisposed As Boolean

    Public Event CurrentFolderChanged As EventHandler
    Public Event ExplorerItemActivated As EventHandler(Of DRAVOLIOFileExplorerItemActivatedEventArgs)
    Public Event SelectedItemChanged As EventHandler
    Public Event NavigationStateChanged As EventHandler

    ''' <summary>
    ''' ViewModeRequested lets a handler take over the View button by setting Handled. The
    ''' context-menu events pass on anchor geometry, and InlineRenameFailed reports refused renames.
    ''' </summary>
    Friend Event ViewModeRequested As EventHandler(Of DRAVOLIOFileExplorerViewModeRequestedEventArgs)
    Friend Event ItemContextMenuRequested As EventHandler(Of DRAVOLIOFileExplorerItemContextMenuRequestedEventArgs)
    Friend Event EmptySpaceContextMenuRequested As EventHandler(Of DRAVOLIOFileExplorerEmptySpaceContextMenuRequestedEventArgs)
    Friend Event InlineRenameFailed As EventHandler(Of DRAVOLIOFileExplorerInlineRenameFailedEventArgs)

    Public Event CloseRequested As EventHandler

    ''' <summary>
    ''' Builds the four children and gives the tree and list one shared icon resolver. The
    ''' coordinator is created over the tree and list themselves. Child events are wired to this
    ''' class's handlers.
    ''' </summary>
    Public Sub New()
        _tree = New DRAVOLIOTreeView() With {
            .Name = "ExplorerTree",
            .IconSizeMode = DRAVOLIOListTreeIconSizeMode.Medium,
            .RowHeightDip = DefaultTreeRowHeightDip,
            .NodeIconSizeDip = DefaultExplorerIconSizeDip
        }

        _list = New DRAVOLIOListView() With {
            .Name = "ExplorerList",
            .ViewMode = DRAVOLIOListViewMode.Details,
            .IconSizeMode = DRAVOLIOListTreeIconSizeMode.Medium,
            .RowHeightDip = DefaultListRowHeightDip,
            .ItemIconSizeDip = DefaultExplorerIconSizeDip,
            .HeaderHeightDip = DefaultListHeaderHeightDip
        }

        Dim iconResolver = DRAVOLIOIconResolverFactory.CreateDefault()

        _list.SetIconResolver(iconResolver, False)
        _tree.ShowNodeIcons = True
        _tree.SetIconResolver(iconResolver, True)

        _commandBar = New DRAVOLIOFileExplorerNavigationBar() With {
            .Name = "ExplorerCommandBar",
            .SearchPlaceholder = "Search in current folder..."
        }
        ' The coordinator's asynchronous load completion is relayed by
        ' OnCoordinatorFolderAsyncLoadCompleted.
        _coordinator = New DRAVOLIOFileExplorerCoordinator(_tree, _list)
        AddHandler _coordinator.FolderAsyncLoadCompleted, AddressOf OnCoordinatorFolderAsyncLoadCompleted

        _splitterControl = New DRAVOLIOFileExplorerSplitterControl(_splitter) With {
            .Name = "ExplorerSplitter"
        }
        ' The focus controller receives the three focusable children plus callbacks into the view:
        ' one that reports whether the view holds keyboard focus, one that moves focus, and one
        ' that repaints.
        _focusController = New DRAVOLIOFileExplorerFocusController(
            _commandBar,
            _tree,
            _list,
            Function() HasKeyboardFocus,
            Sub(control) RequestFocus(control),
            Sub() InvalidateVisual())

        RegisterChild(_tree)
        RegisterChild(_list)
        RegisterChild(_commandBar)
        RegisterChild(_splitterControl)

        AddHandler _tree.SelectedNodeChanged, AddressOf OnTreeSelectionChanged
        AddHandler _tree.NodeActivated, AddressOf OnTreeNodeActivated
        AddHandler _list.ItemActivated, AddressOf OnListItemActivated
        AddHandler _list.SelectedIndexChanged, AddressOf OnListSelectionChanged
        AddHandler _list.ColumnHeaderClicked, AddressOf OnListColumnHeaderClicked
        AddHandler _list.ItemContextMenuRequested, AddressOf OnListItemContextMenuRequested
        AddHandler _list.EmptySpaceContextMenuRequested, AddressOf OnListEmptySpaceContextMenuRequested
        AddHandler _list.InlineRenameCommitted, AddressOf OnListInlineRenameCommitted
        AddHandler _commandBar.BackRequested, AddressOf OnBackClick
        AddHandler _commandBar.ForwardRequested, AddressOf OnForwardClick
        AddHandler _commandBar.UpRequested, AddressOf OnUpClick
        AddHandler _commandBar.RefreshRequested, AddressOf OnRefreshClick
        AddHandler _commandBar.SearchTextChanged, AddressOf OnCommandBarSearchTextChanged
        AddHandler _commandBar.ViewRequested, AddressOf OnViewRequested
        AddHandler _commandBar.GotFocus, AddressOf OnCommandBarGotFocus
        AddHandler _tree.GotFocus, AddressOf OnTreeGotFocus
        AddHandler _list.GotFocus, AddressOf OnListGotFocus
    End Sub

    ''' <summary>
    ''' Binding the same services instance again does nothing. A different instance is stored and
    ''' passed on to the coordinator.
    ''' </summary>
    Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
        If ReferenceEquals(_runtimeServices, services) Then
            Return
        End If

        _runtimeServices = services
        If _coordinator IsNot Nothing Then
            _coordinator.BindRuntimeServices(services)
        End If
    End Sub

    ''' <summary>
    ''' Both layout-participant sizes come from the same intrinsic measurement using the current
    ''' SizeIntent. A null layout context becomes an infinite available size, with default density
    ''' and a scale of 1.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult _
            Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Return MeasureFileExplorerSurface(context, DRAVOLIOSize.Normalize(intent))
    End Function

    ''' <summary>
    ''' Uses the given context when there is one, and builds a context from availableSize only when
    ''' there is none.
    ''' </summary>
    Private Function MeasureFloatSurface(context As DRAVOLIOSizeContext, availableSize As SKSize, intent As DRAVOLIOSize) As DRAVOLIOSizeResult _
            Implements IMASFloatSurfaceSizeContract.MeasureFloatSurface
        Return MeasureFileExplorerSurface(EnsureSurfaceSizeContext(context, availableSize), DRAVOLIOSize.Normalize(intent))
    End Function

    ''' <summary>
    ''' All measuring ends in the standard FileExplorer surface resolver, so the measured size
    ''' depends on the context, the available size and the intent, and not on the children.
    ''' </summary>
    Private Shared Function MeasureFileExplorerSurface(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult
        Dim measurementContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Return DRAVOLIOFloatSurfaceSizeResolver.ResolveStandardSurface(
            DRAVOLIOFloatSurfaceKind.FileExplorer,
            measurementContext,
            measurementContext.AvailableSize,
            intent)
    End Function

    Private Shared Function EnsureSurfaceSizeContext(context As DRAVOLIOSizeContext, availableSize As SKSize) As DRAVOLIOSizeContext
        If context IsNot Nothing Then
            Return context
        End If

        Return New DRAVOLIOSizeContext(
            DRAVOLIOIntrinsicControlSizeMetrics.ResolveAvailableSize(Nothing, availableSize),
            DRAVOLIOControlDensity.[Default],
            1.0F,
            Nothing)
    End Function

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            Return New DRAVOLIOSizeContext(
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                DRAVOLIOControlDensity.[Default],
                1.0F,
                Nothing)
        End If

        Return context.ToSizeContext()
    End Function

    ''' <summary>
    ''' Hiding the close button also clears its hover and pressed flags, so showing it again does
    ''' not start in a highlighted state.
    ''' </summary>
    Public Property ShowCloseButton As Boolean
        Get
            Return _showPanelShellCloseButton
        End Get
        Set(value As Boolean)
            If _showPanelShellCloseButton = value Then
                Return
            End If

            _showPanelShellCloseButton = value
            If Not _showPanelShellCloseButton Then
                _panelShellCloseHover = False
                _panelShellClosePressed = False
            End If
            InvalidateVisual()
        End Set
    End Property


    ''' <summary>
    ''' Exposes the inner children themselves, so outside code can configure them directly.
    ''' </summary>
    Public ReadOnly Property TreeView As DRAVOLIOTreeView
        Get
            Return _tree
        End Get
    End Property

    Public ReadOnly Property ListView As DRAVOLIOListView
        Get
            Return _list
        End Get
    End Property

    Friend ReadOnly Property CommandBar As DRAVOLIOFileExplorerNavigationBar
        Get
            Return _commandBar
        End Get
    End Property

    ''' <summary>
    ''' The search box lives inside the command bar.
    ''' </summary>
    Public ReadOnly Property SearchBox As DRAVOLIOSearchTextBox
        Get
            Return _commandBar.SearchControl
        End Get
    End Property

    ''' <summary>
    ''' The change is measured against the value the splitter controller holds after the assignment,
    ''' not against the raw argument. A difference under 0.0001 counts as unchanged and skips the
    ''' layout refresh, so setting 0.28 twice refreshes only once.
    ''' </summary>
    Public Property TreeWidthRatio As Single
        Get
            Return _splitter.TreeWidthRatio
        End Get
        Set(value As Single)
            Dim oldValue = _splitter.TreeWidthRatio
            _splitter.TreeWidthRatio = value

            If Not (Math.Abs(oldValue - _splitter.TreeWidthRatio) < 0.0001F) Then
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOFileExplorerView) & "." & NameOf(TreeWidthRatio))
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the same change test as TreeWidthRatio.
    ''' </summary>
    Public Property SplitGapDip As Single
        Get
            Return _splitter.SplitGapDip
        End Get
        Set(value As Single)
            Dim oldValue = _splitter.SplitGapDip
            _splitter.SplitGapDip = value

            If Not (Math.Abs(oldValue - _splitter.SplitGapDip) < 0.0001F) Then
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOFileExplorerView) & "." & NameOf(SplitGapDip))
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only pass-throughs to the coordinator. They keep no state of their own.
    ''' </summary>
    Public ReadOnly Property CurrentFolder As DRAVOLIOFileExplorerItem
        Get
            Return _coordinator.CurrentFolder
        End Get
    End Property

    Public ReadOnly Property CurrentPath As String
        Get
            Return _coordinator.CurrentPath
        End Get
    End Property

    Public ReadOnly Property CurrentDisplayPath As String
        Get
            Return _coordinator.CurrentDisplayPath
        End Get
    End Property

    Public ReadOnly Property CanNavigateUp As Boolean
        Get
            Return _coordinator.CanNavigateUp
        End Get
    End Property

    Public ReadOnly Property CanGoBack As Boolean
        Get
            Return _coordinator.CanGoBack
        End Get
    End Property

    Public ReadOnly Property CanGoForward As Boolean
        Get
            Return _coordinator.CanGoForward
        End Get
    End Property

    Public ReadOnly Property SelectedItem As DRAVOLIOFileExplorerItem
        Get
            Return _coordinator.SelectedItem
        End Get
    End Property

    Public ReadOnly Property SelectedItems As IReadOnlyList(Of DRAVOLIOFileExplorerItem)
        Get
            Return _coordinator.SelectedItems
        End Get
    End Property

    ''' <summary>
    ''' Clears everything the view keeps alongside the model: splitter interaction, search text,
    ''' cached layout and focus state. It then announces the navigation change.
    ''' </summary>
    Public Sub ClearExplorerItems()
        _coordinator.ClearExplorerItems()
        _splitter.ResetInteraction()
        _commandBar.SearchText = String.Empty
        _layout = Nothing
        _focusController.Reset()
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    Public Function AddRootFolder(name As String) As DRAVOLIOFileExplorerItem
        Dim root = _coordinator.AddRootFolder(name)
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
        Return root
    End Function

    Public Sub AddRoot(root As DRAVOLIOFileExplorerItem)
        _coordinator.AddRoot(root)
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    Public Sub RebuildFromModel()
        _coordinator.RebuildFromModel()
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Unlike AddRoot and RebuildFromModel, this also raises CurrentFolderChanged.
    ''' </summary>
    Public Sub LoadDefaultComputerRoot()
        _coordinator.LoadDefaultComputerRoot()
        RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Events fire only when the coordinator reports that navigation happened. NavigateUp, GoBack,
    ''' GoForward and RefreshCurrentFolder below follow the same pattern and return that result.
    ''' </summary>
    Public Sub NavigateToFolder(folder As DRAVOLIOFileExplorerItem)
        If _coordinator.NavigateToFolder(folder) Then
            RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End If
    End Sub

    Public Function NavigateUp() As Boolean
        If Not _coordinator.NavigateUp() Then
            Return False
        End If

        RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
        Return True
    End Function

    Public Function GoBack() As Boolean
        If Not _coordinator.GoBack() Then
            Return False
        End If

        RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
        Return True
    End Function

    Public Function GoForward() As Boolean
        If Not _coordinator.GoForward() Then
            Return False
        End If

        RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
        Return True
    End Function

    Public Function RefreshCurrentFolder() As Boolean
        If Not _coordinator.RefreshCurrentFolder() Then
            Return False
        End If

        RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
        Return True
    End Function

#Region "Factory & Fluent Configuration"

    Public Shared Function Create() As DRAVOLIOFileExplorerView
        Return New DRAVOLIOFileExplorerView()
    End Function

    ''' <summary>
    ''' A ready-made instance with the default computer root loaded, the tree at 0.28 of the width
    ''' and a split gap of 12.
    ''' </summary>
    Friend Shared Function [Default]() As DRAVOLIOFileExplorerView
        Return Create() _
            .WithDefaultComputerRoot() _
            .WithTreeWidthRatio(DefaultTreeWidthRatioValue) _
            .WithSplitGap(DefaultSplitGapDipValue)
    End Function

    Friend Function SetBounds(bounds As SKRect) As DRAVOLIOFileExplorerView
        SetLocalLayoutBoundsInternal(bounds)
        Return Me
    End Function

    Friend Function WithBounds(bounds As SKRect) As DRAVOLIOFileExplorerView
        Return SetBounds(bounds)
    End Function

    ''' <summary>
    ''' Negative sizes are clamped to zero. WithBounds(10, 20, -5, 30) gives a rectangle from (10,
    ''' 20) to (10, 50).
    ''' </summary>
    Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOFileExplorerView
        SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0F, width), y + Math.Max(0F, height)))
        Return Me
    End Function

    ''' <summary>
    ''' Moves the view while keeping its current width and height.
    ''' </summary>
    Public Function WithLocation(x As Single, y As Single) As DRAVOLIOFileExplorerView
        Dim currentBounds = BoundsLogical
        Dim width = Math.Max(0F, currentBounds.Width)
        Dim height = Math.Max(0F, currentBounds.Height)
        SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
        Return Me
    End Function

    ''' <summary>
    ''' Resizes from the current top-left corner and clamps negative sizes to zero.
    ''' </summary>
    Public Function WithSize(width As Single, height As Single) As DRAVOLIOFileExplorerView
        Dim currentBounds = BoundsLogical
        SetLocalLayoutBoundsInternal(New SKRect(
            currentBounds.Left,
            currentBounds.Top,
            currentBounds.Left + Math.Max(0F, width),
            currentBounds.Top + Math.Max(0F, height)))
        Return Me
    End Function

    Public Function WithSize(intent As DRAVOLIOSize) As DRAVOLIOFileExplorerView
        SetSize(intent)
        Return Me
    End Function

    Public Function WithDefaultComputerRoot() As DRAVOLIOFileExplorerView
        LoadDefaultComputerRoot()
        Return Me
    End Function

    Public Function WithComputerRoot() As DRAVOLIOFileExplorerView
        Return WithDefaultComputerRoot()
    End Function

    ''' <summary>
    ''' A root of Nothing is ignored. Otherwise the root is added and the model is rebuilt, so it
    ''' shows at once. WithRootFolder below does the same.
    ''' </summary>
    Public Function WithRoot(root As DRAVOLIOFileExplorerItem) As DRAVOLIOFileExplorerView
        If root IsNot Nothing Then
            AddRoot(root)
            RebuildFromModel()
        End If
        Return Me
    End Function

    Public Function WithRootFolder(name As String) As DRAVOLIOFileExplorerView
        AddRootFolder(name)
        RebuildFromModel()
        Return Me
    End Function

    Public Function WithTreeWidthRatio(value As Single) As DRAVOLIOFileExplorerView
        TreeWidthRatio = value
        Return Me
    End Function

    Public Function WithSplitGap(valueDip As Single) As DRAVOLIOFileExplorerView
        SplitGapDip = valueDip
        Return Me
    End Function

    Public Function WithCloseButton(Optional visible As Boolean = True) As DRAVOLIOFileExplorerView
        ShowCloseButton = visible
        Return Me
    End Function

    Public Function WithoutCloseButton() As DRAVOLIOFileExplorerView
        ShowCloseButton = False
        Return Me
    End Function

    Public Function WithSearchPlaceholder(text As String) As DRAVOLIOFileExplorerView
        _commandBar.SearchPlaceholder = If(text, String.Empty)
        InvalidateVisual()
        Return Me
    End Function

    ''' <summary>
    ''' Pushes the query straight to the coordinator instead of relying on the command bar's event,
    ''' and raises no NavigationStateChanged itself.
    ''' </summary>
    Public Function WithSearchText(text As String) As DRAVOLIOFileExplorerView
        Dim searchText = If(text, String.Empty)
        _commandBar.SearchText = searchText
        _coordinator.SetSearchQuery(searchText)
        InvalidateVisual()
        Return Me
    End Function

    Public Function ClearSearch() As DRAVOLIOFileExplorerView
        _commandBar.SearchText = String.Empty
        _coordinator.SetSearchQuery(String.Empty)
        InvalidateVisual()
        Return Me
    End Function

    Public Function WithViewMode(mode As DRAVOLIOListViewMode) As DRAVOLIOFileExplorerView
        SetViewMode(mode)
        Return Me
    End Function

    Public Function WithDetailsView() As DRAVOLIOFileExplorerView
        Return WithViewMode(DRAVOLIOListViewMode.Details)
    End Function

    Public Function WithListView() As DRAVOLIOFileExplorerView
        Return WithViewMode(DRAVOLIOListViewMode.List)
    End Function

    Public Function WithTilesView() As DRAVOLIOFileExplorerView
        Return WithViewMode(DRAVOLIOListViewMode.Tiles)
    End Function

    Public Function WithLargeIconsView() As DRAVOLIOFileExplorerView
        Return WithViewMode(DRAVOLIOListViewMode.LargeIcon)
    End Function

    ''' <summary>
    ''' A folder of Nothing is ignored. The navigation result is discarded, and the view is returned
    ''' either way.
    ''' </summary>
    Public Function NavigateTo(folder As DRAVOLIOFileExplorerItem) As DRAVOLIOFileExplorerView
        If folder IsNot Nothing Then
            NavigateToFolder(folder)
        End If
        Return Me
    End Function

    Public Function RefreshExplorer() As DRAVOLIOFileExplorerView
        RefreshCurrentFolder()
        Return Me
    End Function

    Public Function Reload() As DRAVOLIOFileExplorerView
        RebuildFromModel()
        Return Me
    End Function

    Public Function ClearExplorer() As DRAVOLIOFileExplorerView
        ClearExplorerItems()
        Return Me
    End Function

    ''' <summary>
    ''' These fluent wrappers discard the Boolean results of GoBack, GoForward and NavigateUp.
    ''' </summary>
    Public Function GoBackFluent() As DRAVOLIOFileExplorerView
        GoBack()
        Return Me
    End Function

    Public Function GoForwardFluent() As DRAVOLIOFileExplorerView
        GoForward()
        Return Me
    End Function

    Public Function NavigateUpFluent() As DRAVOLIOFileExplorerView
        NavigateUp()
        Return Me
    End Function

    Public Function FocusExplorer() As DRAVOLIOFileExplorerView
        RequestFocus(Me)
        Return Me
    End Function

    Public Function FocusTree() As DRAVOLIOFileExplorerView
        RequestFocus(_tree)
        Return Me
    End Function

    Public Function FocusList() As DRAVOLIOFileExplorerView
        RequestFocus(_list)
        Return Me
    End Function

    Public Function FocusSearch() As DRAVOLIOFileExplorerView
        RequestFocus(_commandBar.SearchControl)
        Return Me
    End Function

    ''' <summary>
    ''' The registration helpers ignore a handler or action of Nothing.
    ''' </summary>
    Friend Function OnCurrentFolderChanged(handler As EventHandler) As DRAVOLIOFileExplorerView
        If handler IsNot Nothing Then
            AddHandler CurrentFolderChanged, handler
        End If
        Return Me
    End Function

    Friend Function OnSelectionChanged(handler As EventHandler) As DRAVOLIOFileExplorerView
        If handler IsNot Nothing Then
            AddHandler SelectedItemChanged, handler
        End If
        Return Me
    End Function

    Friend Function OnItemActivated(handler As EventHandler(Of DRAVOLIOFileExplorerItemActivatedEventArgs)) As DRAVOLIOFileExplorerView
        If handler IsNot Nothing Then
            AddHandler ExplorerItemActivated, handler
        End If
        Return Me
    End Function

    Friend Function OnNavigationStateChanged(handler As EventHandler) As DRAVOLIOFileExplorerView
        If handler IsNot Nothing Then
            AddHandler NavigationStateChanged, handler
        End If
        Return Me
    End Function

    Friend Function OnCloseRequested(handler As EventHandler) As DRAVOLIOFileExplorerView
        If handler IsNot Nothing Then
            AddHandler CloseRequested, handler
        End If
        Return Me
    End Function

    ''' <summary>
    ''' The wrapping lambda reads CurrentFolder when the event fires, not when the handler is
    ''' registered.
    ''' </summary>
    Friend Function OnCurrentFolderChanged(action As Action(Of DRAVOLIOFileExplorerView, DRAVOLIOFileExplorerItem)) As DRAVOLIOFileExplorerView
        If action Is Nothing Then
            Return Me
        End If
        AddHandler CurrentFolderChanged, Sub(sender, e) action(Me, CurrentFolder)
        Return Me
    End Function

    Friend Function OnSelectionChanged(action As Action(Of DRAVOLIOFileExplorerView, DRAVOLIOFileExplorerItem)) As DRAVOLIOFileExplorerView
        If action Is Nothing Then
            Return Me
        End If
        AddHandler SelectedItemChanged, Sub(sender, e) action(Me, SelectedItem)
        Return Me
    End Function

    ''' <summary>
    ''' Passes the item carried by the event args, and falls back to the current selection when the
    ''' args are Nothing.
    ''' </summary>
    Friend Function OnItemActivated(action As Action(Of DRAVOLIOFileExplorerView, DRAVOLIOFileExplorerItem)) As DRAVOLIOFileExplorerView
        If action Is Nothing Then
            Return Me
        End If
        AddHandler ExplorerItemActivated, Sub(sender, e)
                                               If e IsNot Nothing Then
                                                   action(Me, e.Item)
                                               Else
                                                   action(Me, SelectedItem)
                                               End If
                                           End Sub
        Return Me
    End Function

    Friend Function OnCloseRequested(action As Action(Of DRAVOLIOFileExplorerView)) As DRAVOLIOFileExplorerView
        If action Is Nothing Then
            Return Me
        End If
        AddHandler CloseRequested, Sub(sender, e) action(Me)
        Return Me
    End Function

#End Region

#Region "Rendering and Layout"

    ''' <summary>
    ''' Bounds of 1 pixel or less draw nothing and leave the child bounds untouched. The frame is
    ''' drawn first because its content rectangle is the area the explorer lays out in.
    ''' </summary>
    Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
            Return
        End If

        Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)

        Dim shellOptions = DRAVOLIOPanelShellDialogOptions.FileExplorer("File Explorer")
        shellOptions.ShowCloseButton = _showPanelShellCloseButton
        Dim shellResult = DRAVOLIOPanelShellDialogHost.Draw(
            canvas,
            ctx,
            dpi,
            pixelBounds,
            shellOptions,
            _panelShellCloseHover,
            _panelShellClosePressed)

        _lastShellResult = shellResult
        ' Without a content area, the cached layout is cleared and the children are still placed
        ' from it. ApplyChildLogicalBounds turns empty rectangles into empty bounds.
        If shellResult Is Nothing OrElse shellResult.ContentRectPx.IsEmpty Then
            _layout = Nothing
            ApplyChildBounds(dpi, 1.0F)
            Return
        End If

        ' The responsive plan supplies the scale used when sizing the toolbar and panes.
        Dim responsivePlan = DRAVOLIOFileExplorerResponsiveLayoutPlan.Create(ctx, shellResult.ContentRectPx, SizeIntent)

        _layout = _layoutCalculator.CreateBaseLayout(shellResult.ContentRectPx, dpi)
        _layout = _layoutCalculator.ApplyToolbarLayout(_layout, dpi, responsivePlan.LayoutScale)

        ' When the toolbar leaves no room, the pane layout is skipped and the children are placed
        ' from the toolbar-only layout.
        If _layout.ContentRectPx.Width <= 1.0F OrElse _layout.ContentRectPx.Height <= 1.0F Then
            ApplyChildBounds(dpi, responsivePlan.LayoutScale)
            Return
        End If

        _layout = _layoutCalculator.CalculatePaneLayout(
            _layout,
            dpi,
            _splitter.TreeWidthRatio,
            _splitter.SplitGapDip,
            responsivePlan.LayoutScale)

        ' Command-bar state and the path-column width are synced before the children receive their
        ' bounds.
        SyncCommandBarState()
        SyncCommandBarZones(dpi)
        ApplyChildBounds(dpi, responsivePlan.LayoutScale)
    End Sub

    ''' <summary>
    ''' Back, Forward and Up follow the coordinator's state. Refresh is enabled whenever a current
    ''' folder exists.
    ''' </summary>
    Private Sub SyncCommandBarState()
        _commandBar.CanGoBack = _coordinator.CanGoBack
        _commandBar.CanGoForward = _coordinator.CanGoForward
        _commandBar.CanGoUp = _coordinator.CanNavigateUp
        _commandBar.CanRefresh = _coordinator.CurrentFolder IsNot Nothing
        _commandBar.PathText = _coordinator.CurrentDisplayPath
    End Sub

    Private Sub ApplyChildBounds(dpi As Single, layoutScale As Single)
        dpi = PixelSnap.SafeDpi(dpi)

        ApplyChildLogicalBounds(_commandBar, _layout.ToolbarRectPx, dpi)
        ApplyChildLogicalBounds(_tree, _layout.TreeRectPx, dpi)
        ApplyChildLogicalBounds(_list, _layout.ListRectPx, dpi)
        _splitterControl.UpdateLayout(_layout.UsableRectPx, _layout.SplitterRectPx, _layout.SplitterCenterXPx, dpi, layoutScale)
    End Sub

    ''' <summary>
    ''' Converts pixel rectangles to logical units by dividing by dpi. At dpi 1.5, a pixel span from
    ''' 300 to 600 becomes 200 to 400. A rectangle of 1 pixel or less in either dimension becomes
    ''' empty bounds.
    ''' </summary>
    Private Sub ApplyChildLogicalBounds(ctrl As DRAVOLIOControlBase, rectPx As SKRect, dpi As Single)
        If ctrl Is Nothing Then
            Return
        End If

        dpi = PixelSnap.SafeDpi(dpi)

        If rectPx.IsEmpty OrElse rectPx.Width <= 1.0F OrElse rectPx.Height <= 1.0F Then
            ctrl.SetLocalLayoutBoundsInternal(SKRect.Empty)
            Return
        End If

        ctrl.SetLocalLayoutBoundsInternal(New SKRect(
            rectPx.Left / dpi,
            rectPx.Top / dpi,
            rectPx.Right / dpi,
            rectPx.Bottom / dpi))
    End Sub

    ''' <summary>
    ''' Sizes the spacer after the leading buttons so the path column ends at the list's left edge.
    ''' Example: toolbar left 0, list left 300, padding 8 and gap 4 give reserved = 8 + 28×5 + 4×6 =
    ''' 172, so the spacer is 300 − 172 = 128. Any result below 6 is raised to 6.
    ''' </summary>
    Private Sub SyncCommandBarZones(dpi As Single)
        dpi = PixelSnap.SafeDpi(dpi)

        If _layout.ToolbarRectPx.IsEmpty OrElse _layout.ListRectPx.IsEmpty Then
            Return
        End If

        Dim toolbarLeft = _layout.ToolbarRectPx.Left / dpi
        Dim pathColumnWidth = (_layout.ListRectPx.Left / dpi) - toolbarLeft

        Dim horizontalPadding = _commandBar.HorizontalPaddingDip
        Dim nav28Primitive = 28.0F
        Dim gap = _commandBar.GapDip
        Dim leadingControlsCount = 5.0F ' Back, Forward, Up, Refresh, View

        Dim reservedLeadingWidth = horizontalPadding + (nav28Primitive * leadingControlsCount) + (gap * (leadingControlsCount + 1.0F))
        Dim pathPlaceholderWidthDip = pathColumnWidth - reservedLeadingWidth
        If pathPlaceholderWidthDip < 6.0F Then
            pathPlaceholderWidthDip = 6.0F
        End If

        _commandBar.SetItemWidth("NavigationToPathGap", pathPlaceholderWidthDip)
    End Sub

    ''' <summary>
    ''' A ViewModeRequested handler can show its own chooser at the View button and set Handled.
    ''' Otherwise the view steps to the next mode.
    ''' </summary>
    Private Sub OnViewRequested(sender As Object, e As EventArgs)
        Dim anchorRectPx = ResolveViewButtonAnchorRectPx()
        Dim requestArgs = New DRAVOLIOFileExplorerViewModeRequestedEventArgs(anchorRectPx, _list.ViewMode)
        RaiseEvent ViewModeRequested(Me, requestArgs)
        If requestArgs.Handled Then
            Return
        End If

        CycleViewMode()
    End Sub

    ''' <summary>
    ''' Returns False and raises nothing when the requested mode is already current.
    ''' </summary>
    Public Function SetViewMode(mode As DRAVOLIOListViewMode) As Boolean
        If _list.ViewMode = mode Then
            Return False
        End If

        _list.ViewMode = mode
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
        Return True
    End Function

    ''' <summary>
    ''' Cycles Details → List → Tiles → LargeIcon → Details. Any other mode also moves to Details.
    ''' </summary>
    Private Sub CycleViewMode()
        Dim nextMode As DRAVOLIOListViewMode

        Select Case _list.ViewMode
            Case DRAVOLIOListViewMode.Details
                nextMode = DRAVOLIOListViewMode.List
            Case DRAVOLIOListViewMode.List
                nextMode = DRAVOLIOListViewMode.Tiles
            Case DRAVOLIOListViewMode.Tiles
                nextMode = DRAVOLIOListViewMode.LargeIcon
            Case Else
                nextMode = DRAVOLIOListViewMode.Details
        End Select

        SetViewMode(nextMode)
    End Sub

    ''' <summary>
    ''' Converts the View button's logical bounds to pixels using the host's dpi, or a dpi of 1
    ''' without a host. Returns empty when the command bar cannot supply the bounds.
    ''' </summary>
    Private Function ResolveViewButtonAnchorRectPx() As SKRect
        Dim ctx As DRAVOLIOThemeContext = Nothing
        If Host IsNot Nothing Then ctx = Host.Context

        Dim dpi = 1.0F
        If ctx IsNot Nothing Then
            dpi = PixelSnap.SafeDpi(ctx.Dpi)
        End If

        Dim logicalRect = SKRect.Empty
        If Not _commandBar.TryGetViewButtonBoundsLogical(logicalRect) Then
            Return SKRect.Empty
        End If

        Return New SKRect(
            logicalRect.Left * dpi,
            logicalRect.Top * dpi,
            logicalRect.Right * dpi,
            logicalRect.Bottom * dpi)
    End Function

    ''' <summary>
    ''' The coordinator applies the sort, and events fire only when it reports a change.
    ''' </summary>
    Private Sub OnListColumnHeaderClicked(sender As Object, e As DRAVOLIOListViewColumnClickEventArgs)
        If e Is Nothing Then
            Return
        End If

        If _coordinator.SetSort(e.ColumnIndex, e.Direction) Then
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Leaving the view clears the close-button highlight and the splitter hover, but a splitter
    ''' drag in progress is left untouched. It repaints only when something changed.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
        If ctx Is Nothing OrElse Not Enabled Then
            Return
        End If

        Dim repaintRequired = False
        If _panelShellCloseHover OrElse _panelShellClosePressed Then
            _panelShellCloseHover = False
            _panelShellClosePressed = False
            repaintRequired = True
        End If

        If _splitter.IsHover AndAlso Not _splitter.IsDragging Then
            _splitter.ResetInteraction()
            repaintRequired = True
        End If

        If repaintRequired Then
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' A cancelled pointer sequence ends any splitter interaction and repaints.
    ''' </summary>
    Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
        If ctx Is Nothing Then
            Return
        End If

        _splitter.CancelInteraction()

        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Losing host focus ends any splitter interaction and tells the focus controller that the
    ''' owner lost focus.
    ''' </summary>
    Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
        If ctx Is Nothing Then
            Return
        End If

        _splitter.CancelInteraction()
        _focusController.OnOwnerLostKeyboardFocus()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' The view claims wheel input only over the tree or list rectangles of the latest layout. The
    ''' toolbar and splitter areas do not take it.
    ''' </summary>
    Friend Overrides Function WantsPointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
        If ctx Is Nothing OrElse Not Enabled Then
            Return False
        End If

        Return _layout.TreeRectPx.Contains(ptPx.X, ptPx.Y) OrElse _layout.ListRectPx.Contains(ptPx.X, ptPx.Y)
    End Function

    ''' <summary>
    ''' The tree rectangle is checked before the list rectangle, and the child under the pointer
    ''' decides whether it can scroll.
    ''' </summary>
    Friend Overrides Function CanHandlePointerWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint) As Boolean
        If Not WantsPointerWheel(ctx, ptPx) Then
            Return False
        End If

        If _layout.TreeRectPx.Contains(ptPx.X, ptPx.Y) Then
            Return _tree IsNot Nothing AndAlso _tree.CanHandlePointerWheel(ctx, delta, ptPx)
        End If
        If _layout.ListRectPx.Contains(ptPx.X, ptPx.Y) Then
            Return _list IsNot Nothing AndAlso _list.CanHandlePointerWheel(ctx, delta, ptPx)
        End If

        Return False
    End Function

    ''' <summary>
    ''' The pane under the pointer receives focus before it scrolls, so later keys go to the pane
    ''' the user scrolled.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint)
        If ctx Is Nothing OrElse Not Enabled Then
            Return
        End If

        If _layout.TreeRectPx.Contains(ptPx.X, ptPx.Y) Then
            RequestFocus(_tree)

            If _tree IsNot Nothing AndAlso _tree.MouseWheelInternal(ctx, delta, ptPx) Then
                InvalidateVisual()
            End If
            Return
        End If

        If _layout.ListRectPx.Contains(ptPx.X, ptPx.Y) Then
            RequestFocus(_list)

            If _list IsNot Nothing AndAlso _list.MouseWheelInternal(ctx, delta, ptPx) Then
                InvalidateVisual()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The view accepts keyboard focus itself, and the focus controller then routes keys among the
    ''' command bar, tree and list.
    ''' </summary>
    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return True
    End Function

    Protected Overrides Sub OnGotKeyboardFocus()
        MyBase.OnGotKeyboardFocus()
        _focusController.OnOwnerGotKeyboardFocus()
    End Sub

    Protected Overrides Sub OnLostKeyboardFocus()
        MyBase.OnLostKeyboardFocus()
        _focusController.OnOwnerLostKeyboardFocus()
    End Sub

    ''' <summary>
    ''' View shortcuts are tried first: Backspace goes up, the browser Back and Forward keys move
    ''' through history, and F5 refreshes. A key whose action is unavailable, such as Backspace at
    ''' the top level, falls through to the focus controller instead of being consumed.
    ''' </summary>
    Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
        If ctx Is Nothing OrElse Not Enabled Then
            Return False
        End If

        Select Case keyCode
            Case Keys.Back
                If NavigateUp() Then Return True
            Case Keys.BrowserBack
                If GoBack() Then Return True
            Case Keys.BrowserForward
                If GoForward() Then Return True
            Case Keys.F5
                If RefreshCurrentFolder() Then Return True
        End Select

        Return _focusController.HandleKeyDown(keyCode)
    End Function

    ''' <summary>
    ''' The splitter rectangle counts as a hit even where the base test does not, so pointer input
    ''' over the gap reaches this control.
    ''' </summary>
    Protected Overrides Function HitTest(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
        If Not Enabled Then
            Return False
        End If

        If MyBase.HitTest(ctx, ptPx) Then
            Return True
        End If

        If _layout.SplitterRectPx.Contains(ptPx.X, ptPx.Y) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The enabled state is pushed to every child. Disabling also cancels splitter interaction and
    ''' clears focus state.
    ''' </summary>
    Protected Overrides Sub OnEnabledChanged()
        MyBase.OnEnabledChanged()

        _tree.Enabled = Enabled
        _list.Enabled = Enabled
        _commandBar.Enabled = Enabled
        _splitterControl.Enabled = Enabled

        If Not Enabled Then
            _splitter.CancelInteraction()
            _focusController.OnOwnerLostKeyboardFocus()
        End If
        InvalidateVisual()
    End Sub

#End Region

#Region "Panel Shell Hosting"

    Friend ReadOnly Property LastPanelShellResult As DRAVOLIOPanelShellResult Implements IMASPanelShellHostedContent.LastPanelShellResult
        Get
            Return _lastShellResult
        End Get
    End Property

    ''' <summary>
    ''' The frame can be dragged whatever the view's state, and closing follows ShowCloseButton.
    ''' </summary>
    Friend ReadOnly Property PanelShellDragEnabled As Boolean Implements IMASPanelShellHostedContent.PanelShellDragEnabled
        Get
            Return True
        End Get
    End Property

    Friend ReadOnly Property PanelShellCloseEnabled As Boolean Implements IMASPanelShellHostedContent.PanelShellCloseEnabled
        Get
            Return _showPanelShellCloseButton
        End Get
    End Property

    ''' <summary>
    ''' Hover and press reported by the host are forced to False while the button is hidden or the
    ''' view is disabled. It repaints only when a flag changes.
    ''' </summary>
    Private Sub SetPanelShellCloseButtonInteraction(isHover As Boolean, isPressed As Boolean) _
            Implements IMASPanelShellHostedContent.SetPanelShellCloseButtonInteraction
        If Not _showPanelShellCloseButton OrElse Not Enabled Then
            isHover = False
            isPressed = False
        End If

        If _panelShellCloseHover <> isHover OrElse _panelShellClosePressed <> isPressed Then
            _panelShellCloseHover = isHover
            _panelShellClosePressed = isPressed
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Clears the button highlight and raises CloseRequested. It returns True unconditionally and
    ''' leaves the actual close to the event's handlers.
    ''' </summary>
    Private Function RequestPanelShellClose() As Boolean Implements IMASPanelShellHostedContent.RequestPanelShellClose
        _panelShellCloseHover = False
        _panelShellClosePressed = False
        RaiseEvent CloseRequested(Me, EventArgs.Empty)
        Return True
    End Function

#End Region

End Class
End Namespace
