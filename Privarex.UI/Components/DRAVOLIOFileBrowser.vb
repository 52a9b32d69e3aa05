' Provides a file browser control that wraps an embedded details-mode list view and shows either
' one folder's entries or, with no path, the provider's roots. Setting the provider, path, hidden
' flag or filter calls RefreshItems, which lists roots synchronously for an empty path and
' otherwise starts the background load; LoadRoots instead fills computer-level entries directly.
' Selection policy and multi-select changes trim a multi-path selection to one when needed, then
' reconcile and resync the list. Measurement delegates to the list and shared size metrics, and
' the fluent With* methods set a value and return the same instance.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FileSystem
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.Inputs
Imports Privarex.UI.Layout
Imports Privarex.UI.Performance
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components

    Partial Friend NotInheritable Class DRAVOLIOFileBrowser
        Inherits DRAVOLIOControlBase
        Implements IMASIntrinsicSizeContract
        Implements IMASScrollContentSizeContract
        Implements IMASLayoutParticipant
        Implements IMASControlRuntimeServicesConsumer

        ''' <summary>
        ''' Shared, so it is resolved once for the type rather than for each instance.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFileBrowser))

        Private ReadOnly _list As DRAVOLIOListView

        Private _provider As IFileSystemProvider
        Private _childrenLoader As FileSystemEntryChildrenLoader
        Private _computerRootBuilder As FileSystemComputerRootBuilder
        Private ReadOnly _items As New List(Of FileSystemEntry)

        Private _currentPath As String = String.Empty
        ''' <summary>
        ''' Selection is keyed by full path, case-insensitively, so reconciliation can carry it
        ''' across a reload that replaces the entry objects.
        ''' </summary>
        Private ReadOnly _selectedPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Caches behind SelectedPaths and the selection signature. Any change to _selectedPaths or
        ''' _selectedIndex must mark them dirty through MarkFileBrowserSelectionSnapshotDirty.
        ''' </summary>
        Private _selectedPathsSnapshotDirty As Boolean = True
        Private _selectedPathsSnapshot As IReadOnlyList(Of String) = New List(Of String)().AsReadOnly()
        Private _selectionSignatureDirty As Boolean = True
        Private _selectionSignatureSnapshot As String = String.Empty
        ''' <summary>
        ''' Primary selected position in _items, or -1; reconciliation recomputes it from the path
        ''' set.
        ''' </summary>
        Private _selectedIndex As Integer = -1

        Private _showHidden As Boolean = False
        ''' <summary>
        ''' Default filter; values assigned through the Filter property are stored after
        ''' NormalizeFilter.
        ''' </summary>
        Private _filter As String = "*.*"
        Private _selectionPolicy As DRAVOLIOFileBrowserSelectionPolicy = DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(False)
        ''' <summary>
        ''' Raised while the browser itself is writing the list's selected index.
        ''' </summary>
        Private _syncingListSelection As Boolean = False

        ''' <summary>
        ''' Lock for the load generation, the cancellation source and the loading flag.
        ''' </summary>
        Private ReadOnly _loadGate As New Object()
        Private _runtimeServices As DRAVOLIOControlRuntimeServices
        Private _loadCancellation As CancellationTokenSource = Nothing
        ''' <summary>
        ''' Incremented for each new load and each cancel; a completion carrying an older value is
        ''' ignored.
        ''' </summary>
        Private _loadGeneration As Integer = 0
        Private _isLoadingItems As Boolean = False
        Private _disposedLocal As Boolean = False

        Friend Event CurrentPathChanged As EventHandler
        Friend Event ItemsChanged As EventHandler
        Friend Event SelectionChanged As EventHandler
        Friend Event ItemActivated As EventHandler(Of FileSystemEntryEventArgs)
        Friend Event ItemContextMenuRequested As EventHandler(Of DRAVOLIOFilePickerItemContextMenuRequestedEventArgs)
        Friend Event EmptySpaceContextMenuRequested As EventHandler(Of DRAVOLIOFilePickerEmptySpaceContextMenuRequestedEventArgs)
        Friend Event InlineRenameCommitted As EventHandler(Of DRAVOLIOFilePickerInlineRenameCommittedEventArgs)

        ''' <summary>
        ''' Starts on the local file system with no path, so items stay empty until a path is
        ''' assigned or LoadRoots is called.
        ''' </summary>
        Friend Sub New()
            _provider = New LocalFileSystemProvider()
            _childrenLoader = New FileSystemEntryChildrenLoader(_provider)
            _computerRootBuilder = New FileSystemComputerRootBuilder(_provider)

            _list = New DRAVOLIOListView() With {
                .Name = "FileBrowserList",
                    .ViewMode = DRAVOLIOListViewMode.Details,
                    .ChromeMode = DRAVOLIOListViewChromeMode.Embedded
            }

            ConfigureList()

            RegisterChild(_list)
        End Sub

        ''' <summary>
        ''' Only a non-null path is assigned, and it goes through the CurrentPath setter, which
        ''' starts the load.
        ''' </summary>
        Friend Shared Function Create(Optional currentPath As String = Nothing) As DRAVOLIOFileBrowser
            Dim browser As New DRAVOLIOFileBrowser()

            If currentPath IsNot Nothing Then
                browser.CurrentPath = currentPath
            End If

            Return browser
        End Function

        Friend Sub SetBounds(bounds As SKRect)
            SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Sub

        ''' <summary>
        ''' Negative sizes are clamped to zero so right is never left of left; e.g. (10, 5, -3, 20)
        ''' becomes left 10, top 5, right 10, bottom 25.
        ''' </summary>
        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            SetLocalLayoutBoundsInternal(New SKRect(
            x,
            y,
            x + Math.Max(0F, width),
            y + Math.Max(0F, height)))
        End Sub

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOFileBrowser
            SetBounds(bounds)
            Return Me
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOFileBrowser
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Friend Function WithCurrentPath(value As String) As DRAVOLIOFileBrowser
            CurrentPath = value
            Return Me
        End Function

        Friend Function WithFilter(value As String) As DRAVOLIOFileBrowser
            Filter = value
            Return Me
        End Function

        Friend Function WithShowHidden(Optional value As Boolean = True) As DRAVOLIOFileBrowser
            ShowHidden = value
            Return Me
        End Function

        Friend Function WithMultiSelect(Optional value As Boolean = True) As DRAVOLIOFileBrowser
            AllowMultiSelect = value
            Return Me
        End Function

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Combines the list's own measurement with its scroll content size and the item count to
        ''' choose a desired size, then resolves it against a fixed minimum and an unbounded
        ''' maximum.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim normalizedIntent = DRAVOLIOSize.Normalize(intent)
            Dim listMeasure = _list.MeasureIntrinsicSize(resolvedContext, normalizedIntent)
            Dim scrollContent = GetDesiredScrollContentSize(resolvedContext, resolvedContext.AvailableSize)
            Dim desired = DRAVOLIOIntrinsicControlSizeMetrics.ResolveFileBrowserDesiredSize(
                listMeasure.DesiredSize,
                scrollContent,
                _items.Count,
                resolvedContext.AvailableSize)
            Dim minimum = DRAVOLIOIntrinsicControlSizeMetrics.ResolveFileBrowserMinimumSize()

            Return DRAVOLIOSizeResolver.FromMeasured(
                desired,
                minimum,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                normalizedIntent,
                resolvedContext,
                True,
                True,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateFileBrowserContentInset(),
                DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionVisualOverflowInset(6.0F),
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Friend Function GetDesiredScrollContentSize(context As DRAVOLIOSizeContext, viewportSize As SKSize) As SKSize Implements IMASScrollContentSizeContract.GetDesiredScrollContentSize
            If _list Is Nothing Then
                Return SKSize.Empty
            End If

            Return _list.GetDesiredScrollContentSize(DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context), viewportSize)
        End Function

        ''' <summary>
        ''' A missing layout context becomes an unconstrained one at default density and scale 1.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                DRAVOLIOControlDensity.Default,
                1F,
                Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        Friend Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOFileBrowser
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function WithDefaultSize() As DRAVOLIOFileBrowser
            SetSize(DRAVOLIOSize.Default)
            Return Me
        End Function

        Friend Function WithCompactSize() As DRAVOLIOFileBrowser
            SetSize(DRAVOLIOSize.Compact)
            Return Me
        End Function

        Friend Function WithLargeSize() As DRAVOLIOFileBrowser
            SetSize(DRAVOLIOSize.Large)
            Return Me
        End Function

        Friend Function WithFillWidthSize() As DRAVOLIOFileBrowser
            SetSize(DRAVOLIOSize.FillWidth)
            Return Me
        End Function

        Friend Function WithHugContentSize() As DRAVOLIOFileBrowser
            SetSize(DRAVOLIOSize.HugContent)
            Return Me
        End Function

        Friend Property Provider As IFileSystemProvider
            Get
                Return _provider
            End Get

            Set(value As IFileSystemProvider)
                ' Null or the same provider is ignored. Otherwise the pending load is cancelled
                ' before the loader and root builder are rebuilt on the new provider, so no
                ' old-provider result can land.
                If value Is Nothing OrElse ReferenceEquals(_provider, value) Then
                    Return
                End If

                CancelPendingItemLoad()
                _provider = value
                _childrenLoader = New FileSystemEntryChildrenLoader(_provider)
                _computerRootBuilder = New FileSystemComputerRootBuilder(_provider)
                ' Cleared without an event because the refresh that follows raises
                ' SelectionChanged.
                ClearSelectionInternal(False)
                RefreshItems()
                SafeInvalidate()
            End Set
        End Property

        Friend Property SelectionPolicy As DRAVOLIOFileBrowserSelectionPolicy
            Get
                Return _selectionPolicy
            End Get

            Set(value As DRAVOLIOFileBrowserSelectionPolicy)
                ' Null falls back to FilesOnly(False); its argument is the multi-select flag, as
                ' the AllowMultiSelect setter passes its value there.
                _selectionPolicy = If(value, DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(False))

                If Not _selectionPolicy.AllowMultiSelect AndAlso _selectedPaths.Count > 1 Then
                    Dim primaryPath As String = GetPrimarySelectedPath()
                    _selectedPaths.Clear()

                    If Not String.IsNullOrWhiteSpace(primaryPath) Then
                        _selectedPaths.Add(primaryPath)
                    End If

                    MarkFileBrowserSelectionSnapshotDirty()
                End If

                ' Reconciling with notification also drops paths the new policy refuses.
                ReconcileSelectionWithItems(True)
                SyncListSelectionFromSelectionState()
                SafeInvalidate()
            End Set
        End Property

        Friend Property CurrentPath As String
            Get
                Return _currentPath
            End Get

            Set(value As String)
                ' Normalized by the provider before comparing, so two spellings that normalize to
                ' the same path, ignoring case, do not trigger a reload.
                Dim normalized As String = If(value, String.Empty)

                If _provider IsNot Nothing Then
                    normalized = _provider.NormalizePath(normalized)
                End If

                If String.Equals(_currentPath, normalized, StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If

                _currentPath = normalized
                ' Selection is cleared without an event; the reload raises SelectionChanged when
                ' it applies.
                ClearSelectionInternal(False)
                RaiseEvent CurrentPathChanged(Me, EventArgs.Empty)
                RefreshItems()
                SafeInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' Returns the live list rather than a copy, so its contents change as loads complete.
        ''' </summary>
        Friend ReadOnly Property Items As IReadOnlyList(Of FileSystemEntry)
            Get
                Return _items
            End Get
        End Property

        Friend Property ShowHidden As Boolean
            Get
                Return _showHidden
            End Get

            Set(value As Boolean)
                If _showHidden = value Then
                    Return
                End If

                _showHidden = value
                RefreshItems()
                SafeInvalidate()
            End Set
        End Property

        Friend Property Filter As String
            Get
                Return _filter
            End Get

            Set(value As String)
                Dim normalized As String = NormalizeFilter(value)

                If String.Equals(_filter, normalized, StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If

                _filter = normalized
                RefreshItems()
                SafeInvalidate()
            End Set
        End Property

        Friend ReadOnly Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
        End Property

        Friend ReadOnly Property SelectedItem As FileSystemEntry
            Get
                If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then
                    Return Nothing
                End If

                Return _items(_selectedIndex)
            End Get
        End Property

        ''' <summary>
        ''' Built fresh on each call, in item order, matching entries by path rather than by
        ''' _selectedIndex.
        ''' </summary>
        Friend ReadOnly Property SelectedItems As IReadOnlyList(Of FileSystemEntry)
            Get
                Dim selected As New List(Of FileSystemEntry)()

                For Each item In _items
                    If item Is Nothing Then
                        Continue For
                    End If

                    If _selectedPaths.Contains(If(item.FullPath, String.Empty)) Then
                        selected.Add(item)
                    End If
                Next

                Return selected
            End Get
        End Property

        ''' <summary>
        ''' Repeated reads with no selection change return the same cached instance.
        ''' </summary>
        Friend ReadOnly Property SelectedPaths As IReadOnlyList(Of String)
            Get
                Return EnsureSelectedPathSnapshot()
            End Get
        End Property

        Friend Property AllowMultiSelect As Boolean
            Get
                Return _selectionPolicy IsNot Nothing AndAlso _selectionPolicy.AllowMultiSelect
            End Get

            Set(value As Boolean)
                ' The existing policy object is changed in place rather than replaced.
                If _selectionPolicy Is Nothing Then
                    _selectionPolicy = DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(value)
                End If

                If _selectionPolicy.AllowMultiSelect = value Then
                    Return
                End If

                _selectionPolicy.AllowMultiSelect = value

                If Not value AndAlso _selectedPaths.Count > 1 Then
                    Dim primaryPath As String = GetPrimarySelectedPath()
                    _selectedPaths.Clear()

                    If Not String.IsNullOrWhiteSpace(primaryPath) Then
                        _selectedPaths.Add(primaryPath)
                    End If

                    MarkFileBrowserSelectionSnapshotDirty()
                End If

                ReconcileSelectionWithItems(True)
                SyncListSelectionFromSelectionState()
                SafeInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' Lists the root builder's computer-level entries synchronously with an empty path and
        ''' raises the path, items and selection events unconditionally. RefreshItems with an empty
        ''' path lists _provider.GetRoots instead.
        ''' </summary>
        Friend Sub LoadRoots()
            CancelPendingItemLoad()
            _currentPath = String.Empty
            _isLoadingItems = False
            ClearSelectionInternal(False)
            _items.Clear()

            If _computerRootBuilder IsNot Nothing Then
                _items.AddRange(_computerRootBuilder.BuildChildren(True, True))
            End If

            PopulateListFromItems()
            RaiseEvent CurrentPathChanged(Me, EventArgs.Empty)
            RaiseEvent ItemsChanged(Me, EventArgs.Empty)
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Covers three cases. With no provider, everything is emptied. With an empty path, the
        ''' provider's roots are listed on the calling thread. Any other path starts the background
        ''' load.
        ''' </summary>
        Friend Sub RefreshItems()
            If _provider Is Nothing Then
                CancelPendingItemLoad()
                _isLoadingItems = False
                _items.Clear()
                ClearSelectionInternal(False)
                PopulateListFromItems()
                RaiseEvent ItemsChanged(Me, EventArgs.Empty)
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                SafeInvalidate()
                Return
            End If

            If String.IsNullOrWhiteSpace(_currentPath) Then
                CancelPendingItemLoad()
                _isLoadingItems = False
                _items.Clear()

                Dim cancellableProvider = TryCast(_provider, IFileSystemCancellableProvider)
                If cancellableProvider IsNot Nothing Then
                    ' CancellationToken.None means this synchronous call cannot be cut short.
                    _items.AddRange(cancellableProvider.GetRoots(CancellationToken.None))
                Else
                    _items.AddRange(_provider.GetRoots())
                End If

                ' Unlike the provider-less branch, the selection is reconciled rather than
                ' cleared, so selected roots that are still present stay selected.
                ReconcileSelectionWithItems(False)
                PopulateListFromItems()
                SyncListSelectionFromSelectionState()
                RaiseEvent ItemsChanged(Me, EventArgs.Empty)
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                SafeInvalidate()
                Return
            End If

            ' The hidden flag and filter are passed by value; changing either later triggers its
            ' own reload rather than altering this one.
            BeginAsyncItemLoad(_currentPath, _showHidden, _filter)
        End Sub

    End Class

End Namespace
