' Adds suggestions, recent searches and filter tokens to the search box, plus an optional link to
' a data grid and a suggestion popup shown through a float runtime. All of this data lives in
' `_advancedSearchState`. Most mutators repaint only when the state reports a change, and filter
' changes also push `EffectiveSearchText` to the bound grid. Text changes refilter the grid and,
' while focused, reopen the suggestions. `CommitSearch` records the text as recent, refilters,
' closes the popup and raises `SearchCommitted`. The popup goes through a `DropDownService` built
' in `InitializeAdvancedSearchBox`, whose delegates reach the float runtime from the services
' given to `BindControlRuntimeServices`; without those services no popup appears.
Imports Privarex.UI.Components.ListPopup
Imports Privarex.UI.Controls
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.General
Imports Privarex.UI.SearchBoxSystem
Imports Privarex.UI.Theming
Imports SkiaSharp
Imports System.Windows.Forms

Namespace Components
    Partial Public NotInheritable Class DRAVOLIOSearchTextBox

        ''' <summary>
        ''' Raised after the current search text has been committed to the bound DataGrid and
        ''' the recent-search state has been updated.
        ''' </summary>
        Public Event SearchCommitted As EventHandler

        ''' <summary>
        ''' Stored on the shared state object rather than on the control; the setter always
        ''' repaints, whatever range handling the state applies.
        ''' </summary>
        Public Property MaxRecentSearches As Integer
            Get
                Return _advancedSearchState.MaxRecentSearches
            End Get
            Set(value As Integer)
                _advancedSearchState.MaxRecentSearches = value
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property SuggestionCount As Integer
            Get
                Return _advancedSearchState.SuggestionCount
            End Get
        End Property

        Public ReadOnly Property RecentSearchCount As Integer
            Get
                Return _advancedSearchState.RecentSearchCount
            End Get
        End Property

        Public ReadOnly Property FilterTokenCount As Integer
            Get
                Return _advancedSearchState.FilterTokenCount
            End Get
        End Property

        Public ReadOnly Property EffectiveSearchText As String
            Get
                ' Built by the state object from the current `Text`. This same string goes to the
                ' bound grid as its filter and is recorded as a recent search by `CommitSearch`.
                Return _advancedSearchState.BuildEffectiveSearchText([Text])
            End Get
        End Property

        ''' <summary>
        ''' Always repaints, unlike the Add/Clear members below, which repaint only when the state
        ''' reports that something changed.
        ''' </summary>
        Public Function SetSuggestions(values As IEnumerable(Of String)) As DRAVOLIOSearchTextBox
            _advancedSearchState.SetSuggestions(values)
            InvalidateVisual()
            Return Me
        End Function

        Public Function AddSuggestion(value As String) As DRAVOLIOSearchTextBox
            If _advancedSearchState.AddSuggestion(value) Then
                InvalidateVisual()
            End If

            Return Me
        End Function

        ''' <summary>
        ''' The popup is closed even when the state reports no change, so a popup built from old
        ''' suggestions does not stay on screen.
        ''' </summary>
        Public Function ClearSuggestions() As DRAVOLIOSearchTextBox
            If _advancedSearchState.ClearSuggestions() Then
                InvalidateVisual()
            End If

            CloseAdvancedSuggestionPopup()
            Return Me
        End Function

        Public Function AddRecentSearch(value As String) As DRAVOLIOSearchTextBox
            If _advancedSearchState.AddRecentSearch(value) Then
                InvalidateVisual()
            End If

            Return Me
        End Function

        Public Function ClearRecentSearches() As DRAVOLIOSearchTextBox
            If _advancedSearchState.ClearRecentSearches() Then
                InvalidateVisual()
            End If

            Return Me
        End Function

        ''' <summary>
        ''' The grid is refiltered before the repaint because a new token changes
        ''' `EffectiveSearchText`; the same order holds for the other filter mutators.
        ''' </summary>
        Public Function AddFilterToken(columnKey As String, valueText As String) As DRAVOLIOSearchTextBox
            If _advancedSearchState.AddColumnFilter(columnKey, valueText) Then
                ApplyAdvancedDataGridFilter()
                InvalidateVisual()
            End If

            Return Me
        End Function

        Public Function AddFilterExpression(expressionText As String) As DRAVOLIOSearchTextBox
            If _advancedSearchState.AddFilterExpression(expressionText) Then
                ApplyAdvancedDataGridFilter()
                InvalidateVisual()
            End If

            Return Me
        End Function

        Public Function ClearFilterTokens() As DRAVOLIOSearchTextBox
            If _advancedSearchState.ClearFilterTokens() Then
                ApplyAdvancedDataGridFilter()
                InvalidateVisual()
            End If

            Return Me
        End Function

        ''' <summary>
        ''' Pushes the current effective text to the grid at once. Passing `Nothing` behaves like
        ''' unbinding, because `ApplyAdvancedDataGridFilter` returns early when no grid is bound.
        ''' </summary>
        Public Function BindToDataGrid(grid As DRAVOLIODataGrid) As DRAVOLIOSearchTextBox
            _advancedBoundDataGrid = grid
            ApplyAdvancedDataGridFilter()
            Return Me
        End Function

        ''' <summary>
        ''' Only drops the reference. The grid keeps whatever filter text it last received.
        ''' </summary>
        Public Function UnbindDataGrid() As DRAVOLIOSearchTextBox
            _advancedBoundDataGrid = Nothing
            Return Me
        End Function

        ''' <summary>
        ''' The order matters. The text is normalized before it is stored as recent, and the state
        ''' is updated before the event fires, so `SearchCommitted` handlers see the new recent list
        ''' and the refiltered grid. The popup is closed before the event fires.
        ''' </summary>
        Public Function CommitSearch() As DRAVOLIOSearchTextBox
            Dim searchText = DRAVOLIOSearchTextBoxPolicy.NormalizeSearchText(EffectiveSearchText)
            _advancedSearchState.AddRecentSearch(searchText)
            ApplyAdvancedDataGridFilter()
            CloseAdvancedSuggestionPopup()
            RaiseSearchCommittedSafe()
            InvalidateVisual()
            Return Me
        End Function

        Public Function AcceptSuggestion(index As Integer) As DRAVOLIOSearchTextBox
            ' The list is rebuilt with the maximum limit of 20, not the popup's 8, so `index`
            ' refers to this longer list. An out-of-range index is ignored without changing
            ' `Text`.
            Dim items = _advancedSearchState.BuildSuggestionPopupItems([Text], DRAVOLIOSearchTextBoxPolicy.NormalizeSuggestionPopupLimit(20))
            If index < 0 OrElse index >= items.Count Then
                Return Me
            End If

            Text = items(index)
            CommitSearch()
            Return Me
        End Function

        Friend Function CreateSearchTextBindingTarget(Optional targetName As String = "SearchText") As DRAVOLIOViewModelBindingTarget
            ' A `Nothing` name falls back to "SearchText". Values written through the binding are
            ' normalized, just like typed or pasted text.
            Return DRAVOLIOViewModelBindingTarget.Text(
                If(targetName, "SearchText"),
                Sub(value) [Text] = DRAVOLIOSearchTextBoxPolicy.NormalizeSearchText(value),
                Function() [Text])
        End Function

        Friend Function CreateAdvancedReadinessManifest() As DRAVOLIOSearchBoxAdvancedReadinessManifest
            Return _advancedSearchState.CreateReadinessManifest(True, True, True)
        End Function

        ''' <summary>
        ''' Runs once from the constructor. The three delegates are, in order: an is-open check, a
        ''' programmatic close, and the show routine. Each delegate resolves the runtime on every
        ''' call, so it picks up services bound later. A missing runtime, a missing handle or an
        ''' exception all yield `False`, so the popup service never sees a runtime failure.
        ''' </summary>
        Private Sub InitializeAdvancedSearchBox()
            _advancedDropDownService = New DropDownService(
                Function(handle) As Boolean
                    Dim runtime = ResolveAdvancedFloatRuntime()
                    If runtime Is Nothing OrElse handle Is Nothing Then
                        Return False
                    End If

                    Try
                        Return runtime.IsOpen(handle)
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSearchTextBox.Advanced.IsOpen")
                        Return False
                    End Try
                End Function,
                Function(handle) As Boolean
                    Dim runtime = ResolveAdvancedFloatRuntime()
                    If runtime Is Nothing OrElse handle Is Nothing Then
                        Return False
                    End If

                    Try
                        Return runtime.Close(handle, DRAVOLIOFloatCloseReason.Programmatic)
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSearchTextBox.Advanced.Close")
                        Return False
                    End Try
                End Function,
                AddressOf ShowAdvancedSuggestionFloat)

            AddHandler TextChanged, AddressOf OnAdvancedSearchTextChanged
        End Sub

        ''' <summary>
        ''' The popup is closed before the services are swapped, because the close delegate looks up
        ''' the runtime at call time. Closing afterwards would ask the new runtime to close a popup
        ''' owned by the old one. Passing the same instance again does nothing.
        ''' </summary>
        Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
            If Not ReferenceEquals(_advancedRuntimeServices, services) Then
                CloseAdvancedSuggestionPopup()
                _advancedRuntimeServices = services
            End If
        End Sub

        ''' <summary>
        ''' The grid is refiltered on every text change, focused or not. Suggestions open only while
        ''' the box has keyboard focus and a theme context exists.
        ''' </summary>
        Private Sub OnAdvancedSearchTextChanged(sender As Object, e As EventArgs)
            ApplyAdvancedDataGridFilter()
            Dim ctx = TryGetContext()
            If ctx IsNot Nothing AndAlso HasKeyboardFocus Then
                ShowAdvancedSuggestions(ctx)
            End If
        End Sub

        ''' <summary>
        ''' Grid errors are swallowed so that a failing filter cannot interrupt typing or
        ''' committing.
        ''' </summary>
        Private Sub ApplyAdvancedDataGridFilter()
            If _advancedBoundDataGrid Is Nothing Then
                Return
            End If

            Try
                _advancedBoundDataGrid.SetFilterText(EffectiveSearchText)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSearchTextBox.Advanced.DataGridFilter")
            End Try
        End Sub

        ''' <summary>
        ''' Handler exceptions are logged as diagnostic-only and not rethrown, so `CommitSearch`
        ''' still repaints after a faulty subscriber.
        ''' </summary>
        Private Sub RaiseSearchCommittedSafe()
            Try
                RaiseEvent SearchCommitted(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                    "DRAVOLIOSearchTextBox.SearchCommitted",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Private Sub ShowAdvancedSuggestions(ctx As DRAVOLIOThemeContext)
            ' Any missing context, service or runtime, or a disabled or hidden control, stops the
            ' popup before any layout work is done.
            If ctx Is Nothing OrElse _advancedDropDownService Is Nothing OrElse ResolveAdvancedFloatRuntime() Is Nothing OrElse Not Enabled OrElse Not Visible Then
                Return
            End If

            ' The limit 8 passes through `NormalizeSuggestionPopupLimit` unchanged. An empty
            ' result closes any open popup instead of showing an empty list.
            Dim items = _advancedSearchState.BuildSuggestionPopupItems([Text], DRAVOLIOSearchTextBoxPolicy.NormalizeSuggestionPopupLimit(8))
            If items.Count = 0 Then
                CloseAdvancedSuggestionPopup()
                Return
            End If

            Dim effectiveDpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim anchorBounds = ResolveAdvancedAnchorBoundsPx(effectiveDpi)
            ' A degenerate anchor returns without closing, unlike the empty-list case above.
            If anchorBounds.Width <= 1.0F OrElse anchorBounds.Height <= 1.0F Then
                Return
            End If

            Dim popupSize = CalculateAdvancedPopupSizePx(anchorBounds, items.Count, effectiveDpi)
            ' The gap below the anchor is 4 DIP scaled to pixels; at DPI 1.5 it is 6 px. The
            ' surface size is supplied lazily, with a fallback estimate when the runtime does not
            ' report one.
            Dim placement = DropDownPositionPolicy.Calculate(anchorBounds, popupSize, effectiveDpi, 4.0F * effectiveDpi, Function() ResolveAdvancedSurfaceSizePx(anchorBounds))

            ' The initial selected index is -1. The selection callback ignores negative indexes
            ' and otherwise normalizes the value and commits it. The open and close callbacks keep
            ' `_advancedSuggestionPopupOpen` in step with the popup's own lifetime.
            Dim content As IMASFloatContent = New DRAVOLIODropDownListFloatContent(
                items,
                -1,
                Sub(index, value)
                    If index >= 0 Then
                        [Text] = DRAVOLIOSearchTextBoxPolicy.NormalizeSearchText(value)
                        CommitSearch()
                    End If
                End Sub,
                Sub()
                    _advancedSuggestionPopupOpen = True
                    InvalidateVisual()
                End Sub,
                Sub()
                    _advancedSuggestionPopupOpen = False
                    InvalidateVisual()
                End Sub,
                Function(contract, width, height, popupDpi, totalItems) ListPopupLayout.Build(contract, width, height, popupDpi, totalItems),
                ctx,
                Function() If(Host Is Nothing, Nothing, Host.TryGetContext()))

            ' The flag is set only after `ShowOwned` returns, and it is reset if showing throws,
            ' so a failed show never leaves the control believing a popup is open.
            Try
                _advancedDropDownService.ShowOwned(Me, content, placement)
                _advancedSuggestionPopupOpen = True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSearchTextBox.Advanced.ShowSuggestions")
                _advancedSuggestionPopupOpen = False
            End Try
        End Sub

        Private Sub CloseAdvancedSuggestionPopup()
            ' The flag is cleared first, so the control reads as closed even when no drop-down
            ' service exists. `CloseIfOwnedBy` leaves popups of other owners alone.
            _advancedSuggestionPopupOpen = False

            If _advancedDropDownService IsNot Nothing Then
                _advancedDropDownService.CloseIfOwnedBy(Me)
            End If
        End Sub

        ''' <summary>
        ''' This is the show delegate passed to the drop-down service. It returns `Nothing` when
        ''' there is no runtime or no content. When no theme context exists, the anchor is computed
        ''' at DPI 1.0.
        ''' </summary>
        Private Function ShowAdvancedSuggestionFloat(ownerKey As String, content As IMASFloatContent, boundsPx As SKRect) As DRAVOLIOFloatHandle
            Dim runtime = ResolveAdvancedFloatRuntime()
            If runtime Is Nothing OrElse content Is Nothing Then
                Return Nothing
            End If

            ownerKey = DRAVOLIOSearchTextBoxPolicy.ResolveSuggestionOwnerKey(ownerKey)
            Dim anchorCtx = TryGetContext()
            Dim anchorDpi = If(anchorCtx Is Nothing, 1.0F, PixelSnap.SafeDpi(anchorCtx.Dpi))
            Dim request = New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.DropDownList",
                .OwnerKey = ownerKey,
                .Content = content,
                .RequestedSlot = DRAVOLIOFloatSlot.Popup,
                .RequestedScope = DRAVOLIOFloatScope.Owner,
                .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
                .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                .AnchorRectPx = ResolveAdvancedAnchorBoundsPx(anchorDpi),
                .InitialBoundsPx = boundsPx,
                .AvailableBoundsPx = New SKRect(0.0F, 0.0F, Math.Max(boundsPx.Right, boundsPx.Width), Math.Max(boundsPx.Bottom, boundsPx.Height)),
                .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.DropDownList()
            }

            Return runtime.Show(request)
        End Function

        Private Function ResolveAdvancedFloatRuntime() As DRAVOLIOFloatRuntime
            Return If(_advancedRuntimeServices Is Nothing, Nothing, _advancedRuntimeServices.TryGetFloatRuntime())
        End Function

        ''' <summary>
        ''' Layout bounds of 1 px or less in either dimension become `SKRect.Empty`, which
        ''' `ShowAdvancedSuggestions` treats as a reason not to show the popup.
        ''' </summary>
        Private Function ResolveAdvancedAnchorBoundsPx(dpi As Single) As SKRect
            Dim effectiveDpi = PixelSnap.SafeDpi(dpi)
            Dim layoutBounds = GetLayoutFloatAnchorBoundsPxInternal(effectiveDpi)
            If layoutBounds.Width > 1.0F AndAlso layoutBounds.Height > 1.0F Then
                Return layoutBounds
            End If

            Return SKRect.Empty
        End Function

        Private Function ResolveAdvancedSurfaceSizePx(anchorBoundsPx As SKRect) As SKSizeI
            If _advancedRuntimeServices IsNot Nothing Then
                Dim surfaceSizePx = _advancedRuntimeServices.TryGetSurfaceSizePx()
                If surfaceSizePx.Width > 1 AndAlso surfaceSizePx.Height > 1 Then
                    Return surfaceSizePx
                End If
            End If

            ' Fallback used when the runtime reports no usable surface. For an anchor with right
            ' edge 200 and bottom 60, this gives (320, 280): the width is floored at 320, and the
            ' height is the bottom plus 220.
            Return New SKSizeI(
                CInt(Math.Max(320.0F, anchorBoundsPx.Right + 48.0F)),
                CInt(Math.Max(240.0F, anchorBoundsPx.Bottom + 220.0F)))
        End Function

        ''' <summary>
        ''' Shows at most 6 rows of 36 DIP each, plus 14 DIP. For 10 items at DPI 1.25, the height
        ''' is (6 × 36 + 14) × 1.25 = 287.5 px, and the width is at least 275 px or the anchor
        ''' width, whichever is larger.
        ''' </summary>
        Private Shared Function CalculateAdvancedPopupSizePx(anchorBoundsPx As SKRect, itemCount As Integer, dpi As Single) As SKSize
            Dim effectiveDpi = PixelSnap.SafeDpi(dpi)
            Dim visibleRows = DRAVOLIOSearchTextBoxPolicy.ResolveVisibleSuggestionRows(itemCount)
            Dim width = Math.Max(anchorBoundsPx.Width, 220.0F * effectiveDpi)
            Dim height = ((visibleRows * 36.0F) + 14.0F) * effectiveDpi
            Return New SKSize(width, height)
        End Function

        ''' <summary>
        ''' These lifecycle overrides close the popup before the base handles the change, so no
        ''' popup outlives a disabled, hidden or detached box.
        ''' </summary>
        Protected Overrides Sub OnEnabledChanged()
            CloseAdvancedSuggestionPopup()
            MyBase.OnEnabledChanged()
        End Sub

        Protected Overrides Sub OnVisibleChanged()
            CloseAdvancedSuggestionPopup()
            MyBase.OnVisibleChanged()
        End Sub

        Protected Overrides Sub OnDetached()
            CloseAdvancedSuggestionPopup()
            MyBase.OnDetached()
        End Sub

    End Class
End Namespace
