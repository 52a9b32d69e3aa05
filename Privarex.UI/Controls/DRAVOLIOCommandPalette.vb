' Draws a searchable command list on a SkiaSharp canvas and runs the chosen command through a
' command registry. That registry is either a private one filled by AddCommand or one attached
' with an optional set of allowed ids. Reads of the list go through BuildEntries, which filters
' the active registry, and BuildRows, which matches, ranks and caps the entries; counts, selection
' and execution rebuild rows on demand instead of caching them. Render stores snapped bounds and
' the layout plan, which hit-testing, wheel scrolling and row counts use between paints. Selection
' changes start a timeline that slides a highlight from the old row to the new one.
Imports System.Globalization
Imports Privarex.UI.CommandActions
Imports Privarex.UI.Values.Color
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports SkiaSharp
Imports System.Windows.Forms

Namespace Controls

    ' Desktop command palette that separates query state, ranking, viewport
    ' selection, and status rendering so later shell and overlay layers can own
    ' placement and focus orchestration without reimplementing palette behavior.
    Public NotInheritable Class DRAVOLIOCommandPalette
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by every instance; DrawSurface reads it for the
        ''' shell radius and the layered shadow.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCommandPalette))
        ''' <summary>
        ''' Private catalog that AddCommand, RemoveCommand and ClearCommands edit; it stays alive
        ''' while an attached registry is active, so AddCommand can switch back to it.
        ''' </summary>
        Private ReadOnly _ownedRegistry As DRAVOLIOCommandRegistry = DRAVOLIOCommandRegistry.Create()
        Private ReadOnly _shadowPainter As DRAVOLIOShadowPainter = New DRAVOLIOShadowPainter()
        ''' <summary>
        ''' Registry that BuildEntries reads and ExecuteSelectedCommand runs against; it starts as
        ''' the owned catalog and is replaced by AttachCommandRegistryInternal.
        ''' </summary>
        Private _activeRegistry As DRAVOLIOCommandRegistry = _ownedRegistry
        ''' <summary>
        ''' Compared ignoring case. An empty set means no filter on the active registry, unless
        ''' _boundFilterEmptied is set.
        ''' </summary>
        Private ReadOnly _boundCommandIds As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Set when a restricting bound set on an attached registry has been emptied, so nothing is
        ''' shown instead of everything.
        ''' </summary>
        Private _boundFilterEmptied As Boolean
        ''' <summary>
        ''' Most recently executed ids first, one entry per id compared ignoring case, capped at
        ''' eight by RecordRecentCommand; position drives the blank-query ordering and the star
        ''' prefix.
        ''' </summary>
        Private ReadOnly _recentCommandIds As List(Of String) = New List(Of String)()
        ''' <summary>
        ''' Rows laid out by the last paint, each carrying its rank index and pixel bounds; mouse
        ''' hit-testing reads these rather than rebuilding, so clicks follow what was actually
        ''' drawn.
        ''' </summary>
        Private _lastRows As PaletteRow() = New PaletteRow() {}
        ''' <summary>
        ''' Bounds, dpi and plan from the last Render; until the first paint the bounds are empty,
        ''' which makes ResolveVisibleRowCount report 48 rows.
        ''' </summary>
        Private _lastBoundsPx As SKRect = SKRect.Empty
        Private _lastDpi As Single = 1.0!
        Private _lastLayoutPlan As DRAVOLIOCommandPaletteLayoutPlan = DRAVOLIOCommandPaletteLayoutPlan.Create(Nothing)
        ''' <summary>
        ''' Rank index of the first row drawn, not a pixel offset; wheel scrolling moves it one row
        ''' at a time and BuildRows starts laying out rows from it.
        ''' </summary>
        Private _topRowIndex As Integer
        ''' <summary>
        ''' Visible row count of the last paint; 0 before the first paint.
        ''' </summary>
        Private _lastVisibleRowCount As Integer
        ''' <summary>
        ''' The defaults are repeated as NormalizeText fallbacks in the setters, so assigning null
        ''' or blank text restores these values.
        ''' </summary>
        Private _title As String = "Command Palette"
        Private _placeholderText As String = "Type a command or action name"
        Private _emptyText As String = "No matching commands"
        ''' <summary>
        ''' Kept with leading whitespace removed but trailing whitespace intact, so a space typed
        ''' between words survives until the next character arrives.
        ''' </summary>
        Private _query As String = String.Empty
        ''' <summary>
        ''' Rank index into the ranked rows (0 is the best match), or -1 when nothing is selected;
        ''' hover uses the same indexing.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        Private _hoverIndex As Integer = -1
        Private _disposedLocal As Boolean
        ''' <summary>
        ''' State for the sliding highlight: the from and to fields are rank indices and progress
        ''' runs from 0 to 1. Progress 1 with the flag cleared means no slide is in progress.
        ''' </summary>
        Private _paletteSelectionRunner As DRAVOLIOMotionTimelineRunner
        Private _paletteSelectionFromIndex As Integer = -1
        Private _paletteSelectionToIndex As Integer = -1
        Private _paletteSelectionProgress As Single = 1.0!
        Private _hasPaletteSelectionMotion As Boolean

        ' Fires whenever the highlighted command row changes.
        Public Event SelectionChanged As EventHandler

        ' Fires after a command is successfully executed through the palette.
        Public Event CommandExecuted As EventHandler

        ' Fires when the attached or owned command catalog changes.
        Public Event CommandsChanged As EventHandler

        ''' <summary>
        ''' Runs while the owned catalog is still empty, so the selection settles at -1; it also
        ''' normalizes the viewport before any paint.
        ''' </summary>
        Public Sub New()
            RefreshSelectionAfterCommandsChanged()
        End Sub

        ' Creates a command palette with an embedded command catalog.
        Public Shared Function Create(Optional ByVal title As String = Nothing) As DRAVOLIOCommandPalette
            ' The object initializer runs after the constructor and writes the field directly, so
            ' no text-changed or layout notifications fire during creation.
            Return New DRAVOLIOCommandPalette() With {
                ._title = NormalizeText(title, "Command Palette")
            }
        End Function

        ' Gets or sets the palette header title.
        Public Property Title As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                ' Blank or null input falls back to the default title; an unchanged value returns
                ' early, so no event or layout request fires.
                Dim normalized As String = NormalizeText(value, "Command Palette")
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                _title = normalized
                RaiseTextChanged()
                ' Title is the only text property that requests a size-layout refresh; the
                ' placeholder and empty-state text only repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOCommandPalette.Title")
                InvalidateVisual()
            End Set
        End Property

        ' Gets or sets the empty-query search prompt.
        Public Property PlaceholderText As String
            Get
                Return _placeholderText
            End Get
            Set(ByVal value As String)
                Dim normalized As String = NormalizeText(value, "Type a command or action name")
                If String.Equals(_placeholderText, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                _placeholderText = normalized
                RaiseTextChanged()
                InvalidateVisual()
            End Set
        End Property

        ' Gets or sets the visible zero-results label.
        Public Property EmptyText As String
            Get
                Return _emptyText
            End Get
            Set(ByVal value As String)
                Dim normalized As String = NormalizeText(value, "No matching commands")
                If String.Equals(_emptyText, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                _emptyText = normalized
                RaiseTextChanged()
                InvalidateVisual()
            End Set
        End Property

        ' Gets or sets the active filter text.
        Public Property Query As String
            Get
                Return _query
            End Get
            Set(ByVal value As String)
                ' Only leading whitespace is trimmed, so 'open ' and 'open' are different queries
                ' here, but both rank the same because scoring trims the query.
                Dim normalized As String = NormalizeQuery(value)
                If String.Equals(_query, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                ' Any query change resets scrolling and moves the highlight to the best match.
                ' previousIndex lets the highlight slide from the old row: with selection 5 and a
                ' new query that has results, the selection becomes 0 and the motion runs from 5
                ' to 0.
                Dim previousIndex As Integer = _selectedIndex
                _query = normalized
                _topRowIndex = 0
                _selectedIndex = ResolveFirstSelectableIndex(BuildRows(SKRect.Empty, Nothing, False))
                StartCommandPaletteSelectionMotion(previousIndex, _selectedIndex)
                RaiseTextChanged()
                RaiseSelectionChangedSafe()
                InvalidateVisual()
            End Set
        End Property

        ' Gets the total number of commands available to the palette, regardless
        ' of the current query.
        Public ReadOnly Property CommandCount As Integer
            Get
                ' Counts the filtered catalog before query matching and before the 48-row cap, so
                ' the header can read '48 results / 60' when 60 commands are available and the
                ' query is empty.
                Return BuildEntries().Length
            End Get
        End Property

        ' Gets the number of palette rows visible after query filtering and
        ' ranking.
        Public ReadOnly Property ResultCount As Integer
            Get
                ' Builds rows without bounds, so the count is every match up to the 48-row cap
                ' rather than the rows that fit on screen.
                Return BuildRows(SKRect.Empty, Nothing, False).Length
            End Get
        End Property

        ' Gets the current palette-row selection index.
        Public ReadOnly Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
        End Property

        ' Gets the selected command id when the palette currently highlights a
        ' valid row.
        Public ReadOnly Property SelectedCommandId As String
            Get
                ' Rebuilds the ranked rows on each read, so the id reflects the current query and
                ' catalog. An out-of-range or -1 selection yields an empty string, which
                ' ExecuteSelectedCommand treats as nothing to run.
                Dim rows As PaletteRow() = BuildRows(SKRect.Empty, Nothing, False)
                If _selectedIndex < 0 OrElse _selectedIndex >= rows.Length OrElse rows(_selectedIndex) Is Nothing OrElse rows(_selectedIndex).Entry Is Nothing Then
                    Return String.Empty
                End If

                Return rows(_selectedIndex).Entry.CommandId
            End Get
        End Property

        ' Adds a command to the palette-owned fallback catalog and exposes it
        ' immediately through the palette binding surface.
        Public Function AddCommand(ByVal commandId As String,
                                   ByVal text As String,
                                   ByVal execute As Action,
                                   Optional ByVal canExecute As Func(Of Boolean) = Nothing,
                                   Optional ByVal category As String = Nothing,
                                   Optional ByVal description As String = Nothing) As DRAVOLIOCommandPalette
            ' The registry normalizes the id before validation, so an id that normalizes to empty
            ' is rejected, not just a null one.
            Dim normalizedCommandId As String = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
            If normalizedCommandId.Length = 0 Then
                Throw New ArgumentException("A command id is required.", NameOf(commandId))
            End If

            If execute Is Nothing Then
                Throw New ArgumentNullException(NameOf(execute))
            End If

            ' The palette-facing delegates take no arguments, so both are wrapped to accept the
            ' execution context; with no canExecute, Nothing is passed on to the registry.
            Dim executionHandler As Func(Of DRAVOLIOCommandExecutionContext, Boolean) = Nothing
            If canExecute IsNot Nothing Then
                executionHandler = Function(context As DRAVOLIOCommandExecutionContext) canExecute.Invoke()
            End If

            ' Adding always switches back to the owned catalog and clears the emptied-filter flag.
            ' A palette that was showing an attached registry therefore shows only its own
            ' commands afterwards.
            _activeRegistry = _ownedRegistry
            _boundFilterEmptied = False
            _ownedRegistry.Register(normalizedCommandId,
                                    NormalizeText(text, normalizedCommandId),
                                    Sub(context As DRAVOLIOCommandExecutionContext) execute.Invoke(),
                                    executionHandler,
                                    Nothing,
                                    NormalizeText(category, String.Empty),
                                    NormalizeText(description, String.Empty))
            ' Binds the palette to every id now in the owned catalog, read from a fresh snapshot
            ' so the just-registered command is included.
            _ownedRegistry.BindCommandPalette(Me, Name, _ownedRegistry.CreateSnapshot().Commands.Select(Function(entry As DRAVOLIOCommandCatalogEntry) entry.CommandId).ToArray())

            ' Selection returns to the first ranked row after every add, then the layout request
            ' and CommandsChanged follow.
            RefreshSelectionAfterCommandsChanged()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOCommandPalette.AddCommand")
            InvalidateVisual()
            RaiseCommandsChangedSafe()
            Return Me
        End Function

        ' Removes a command from the palette-owned fallback catalog.
        Public Function RemoveCommand(ByVal commandId As String) As DRAVOLIOCommandPalette
            Dim normalizedCommandId As String = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
            If normalizedCommandId.Length = 0 Then
                Return Me
            End If

            ' On the owned catalog the command is released from the registry; on an attached
            ' registry nothing is unregistered and only the bound id set shrinks. Removing the
            ' last bound id sets the emptied flag, so the palette shows nothing instead of every
            ' command. With an empty bound set on an attached registry, the call changes nothing
            ' visible.
            If ReferenceEquals(_activeRegistry, _ownedRegistry) Then
                _ownedRegistry.ReleaseRegisteredCommand(normalizedCommandId)
            ElseIf _boundCommandIds.Count = 1 AndAlso _boundCommandIds.Contains(normalizedCommandId) Then
                _boundFilterEmptied = True
            End If
            _boundCommandIds.Remove(normalizedCommandId)

            RefreshSelectionAfterCommandsChanged()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOCommandPalette.RemoveCommand")
            InvalidateVisual()
            RaiseCommandsChangedSafe()
            Return Me
        End Function

        ' Clears the current registered command catalog so the palette can be
        ' reloaded from the current project state without leaking stale ids.
        Public Function ClearCommands() As DRAVOLIOCommandPalette
            ' As with RemoveCommand, an attached registry keeps its commands and only the bound
            ' set is cleared; if that set restricted the list, nothing is shown afterwards.
            If ReferenceEquals(_activeRegistry, _ownedRegistry) Then
                ' Iterates a snapshot, so releasing entries does not alter the collection being
                ' enumerated; null entries are skipped.
                For Each catalogEntry As DRAVOLIOCommandCatalogEntry In _ownedRegistry.CreateSnapshot().Commands
                    If catalogEntry IsNot Nothing Then
                        _ownedRegistry.ReleaseRegisteredCommand(catalogEntry.CommandId)
                    End If
                Next
            ElseIf _boundCommandIds.Count > 0 Then
                _boundFilterEmptied = True
            End If

            _boundCommandIds.Clear()
            ' Motion is reset and the selection cleared directly rather than recomputed.
            ' SelectionChanged fires even when the selection was already -1, and the next paint
            ' selects row 0 again if any rows remain.
            StopCommandPaletteSelectionMotion(resetState:=True)
            _selectedIndex = -1
            _hoverIndex = -1
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOCommandPalette.ClearCommands")
            InvalidateVisual()
            RaiseSelectionChangedSafe()
            RaiseCommandsChangedSafe()
            Return Me
        End Function

        ' Executes the currently selected command through the registry and
        ' records a bounded local MRU list so blank states can still surface the
        ' commands the user has chosen recently.
        Public Function ExecuteSelectedCommand() As Boolean
            ' The id is resolved against freshly ranked rows, so the command that runs is the one
            ' currently under the highlight.
            Dim commandId As String = SelectedCommandId
            If commandId.Length = 0 OrElse _activeRegistry Is Nothing Then
                Return False
            End If

            Dim invocationResult As DRAVOLIOCommandInvocationResult =
                _activeRegistry.TryExecute(commandId,
                                           DRAVOLIOCommandBindingSurfaceKind.CommandPalette,
                                           ResolveSourceName(),
                                           Me)
            ' Only an executed result records the id as recent and raises CommandExecuted; a null
            ' or not-executed result returns False with no state change.
            If invocationResult IsNot Nothing AndAlso invocationResult.Executed Then
                RecordRecentCommand(commandId)
                RaiseCommandExecutedSafe()
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        ' Moves selection to the next command row.
        Public Function SelectNext() As DRAVOLIOCommandPalette
            ' Clamped at the last row with no wrap-around; MoveSelection does the clamping.
            MoveSelection(1)
            Return Me
        End Function

        ' Moves selection to the previous command row.
        Public Function SelectPrevious() As DRAVOLIOCommandPalette
            MoveSelection(-1)
            Return Me
        End Function

        ' Applies a palette title and returns this instance for fluent setup.
        Public Function WithTitle(ByVal value As String) As DRAVOLIOCommandPalette
            Title = value
            Return Me
        End Function

        ' Applies a query string and returns this instance for fluent setup.
        Public Function WithQuery(ByVal value As String) As DRAVOLIOCommandPalette
            Query = value
            Return Me
        End Function

        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOCommandPalette
            ' Sets the size intent through the base class; MeasureIntrinsicSize and the layout
            ' plan read it back as SizeIntent.
            SetSize(sizeIntent)
            Return DirectCast(Me, DRAVOLIOCommandPalette)
        End Function

        Friend Sub AttachCommandRegistryInternal(ByVal registry As DRAVOLIOCommandRegistry,
                                                 ByVal sourceName As String,
                                                 ByVal commandIds As IEnumerable(Of String))
            ' A null registry is ignored, leaving the current registry, bound set and name
            ' untouched.
            If registry Is Nothing Then
                Return
            End If

            _activeRegistry = registry
            ' The bound set is rebuilt from scratch and the emptied flag cleared. Passing no ids,
            ' or only ids that normalize to empty, therefore attaches with no filter and lists
            ' every command in the registry.
            _boundCommandIds.Clear()
            _boundFilterEmptied = False

            If commandIds IsNot Nothing Then
                For Each rawId As String In commandIds
                    Dim normalizedCommandId As String = DRAVOLIOCommandRegistry.NormalizeCommandId(rawId)
                    If normalizedCommandId.Length > 0 Then
                        _boundCommandIds.Add(normalizedCommandId)
                    End If
                Next
            End If

            ' The trimmed source name becomes the control Name, which ResolveSourceName then
            ' passes to the registry on execute and can-execute checks.
            If Not String.IsNullOrWhiteSpace(sourceName) Then
                Name = sourceName.Trim()
            End If

            ' The selection returns to the first row of the new catalog before the layout request
            ' and CommandsChanged.
            RefreshSelectionAfterCommandsChanged()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOCommandPalette.AttachCommandRegistryInternal")
            InvalidateVisual()
            RaiseCommandsChangedSafe()
        End Sub

        Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize
            ' Both layout queries go through MeasureIntrinsicSize and differ only in which part of
            ' the result they return.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Private Function IMASLayoutParticipant_GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function IMASLayoutParticipant_GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult
            ' The measured sizes are fixed: 520 by 420 intrinsic and 360 by 260 minimum, with 16
            ' padding on each side and an unbounded maximum. They do not depend on the command
            ' count or text; the resolver combines them with the intent and context.
            Dim normalizedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim intrinsicSize As SKSize = New SKSize(520.0!, 420.0!)
            Dim minimumSize As SKSize = New SKSize(360.0!, 260.0!)
            Dim defaultPadding As DRAVOLIOLayoutInset = New DRAVOLIOLayoutInset(16.0!, 16.0!, 16.0!, 16.0!)

            Return DRAVOLIOSizeResolver.FromMeasured(intrinsicSize, minimumSize, New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), intent, normalizedContext, True, True, defaultPadding, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, False)
        End Function

        Private Function IMASIntrinsicSizeContract_MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Return MeasureIntrinsicSize(context, intent)
        End Function

        Protected Overrides Sub Render(ByVal canvas As SKCanvas,
                                       ByVal ctx As DRAVOLIOThemeContext,
                                       ByVal pixelBounds As SKRect)
            ' Bounds of one pixel or less in either direction draw nothing and leave the cached
            ' geometry from the previous paint in place.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0! OrElse pixelBounds.Height <= 1.0! Then
                Return
            End If

            ' The snapped bounds and plan are cached before drawing. Hit-testing, wheel handling
            ' and ResolveVisibleRowCount read these cached values instead of parameters.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim snappedBounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            Dim layoutPlan As DRAVOLIOCommandPaletteLayoutPlan = DRAVOLIOCommandPaletteLayoutPlan.Create(ctx, snappedBounds, SizeIntent)
            _lastDpi = dpi
            _lastLayoutPlan = layoutPlan
            _lastBoundsPx = snappedBounds

            ' Painted back to front: surface, header, search field, then rows, so each later layer
            ' sits over the shell.
            DrawSurface(canvas, ctx, snappedBounds, layoutPlan)
            DrawHeader(canvas, ctx, snappedBounds, layoutPlan)
            DrawSearch(canvas, ctx, snappedBounds, layoutPlan)
            DrawRows(canvas, ctx, snappedBounds, layoutPlan)
        End Sub

        Private Sub DrawSurface(ByVal canvas As SKCanvas,
                                ByVal ctx As DRAVOLIOThemeContext,
                                ByVal bounds As SKRect,
                                ByVal plan As DRAVOLIOCommandPaletteLayoutPlan)
            Dim dpi As Single = plan.Dpi
            ' Takes the larger of the plan's radius and the contract's surface radius, so the
            ' gateway surface and the fallback fill share one corner size.
            Dim shellRadius As Single = System.Math.Max(plan.CornerRadiusPx, DRAVOLIOVisualPrimitivesPainter.ResolveSurfaceRadiusPx(_contract, bounds, dpi))

            ' The shadow is drawn before the surface so the surface covers its inner part.
            _shadowPainter.DrawLayeredShadow(canvas, bounds, _contract, dpi, ctx.SurfaceTheme)

            ' When the popup-surface gateway reports it did not draw, the control paints its own
            ' panel-colored fill and a faint accent outline with the same radius.
            If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawPopupSurface(canvas, ctx, bounds, "auto", dpi, shellRadius, 1.0!, 5, 4, DRAVOLIOSurfaceFrameStrength.Level4) Then
                Using paint As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = ResolvePanelColor(ctx).WithAlpha(CByte(244))
                }
                    canvas.DrawRoundRect(bounds, shellRadius, shellRadius, paint)
                End Using

                Using paint As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = plan.StrokePx,
                    .Color = ResolveAccentColor(ctx).WithAlpha(CByte(74))
                }
                    canvas.DrawRoundRect(bounds, shellRadius, shellRadius, paint)
                End Using
            End If
        End Sub

        Private Sub DrawHeader(ByVal canvas As SKCanvas,
                               ByVal ctx As DRAVOLIOThemeContext,
                               ByVal bounds As SKRect,
                               ByVal plan As DRAVOLIOCommandPaletteLayoutPlan)
            If plan Is Nothing OrElse Not plan.ShowHeader Then
                Return
            End If

            Dim metricDpi As Single = plan.MetricDpi
            Dim headerRect As SKRect = plan.ResolveHeaderRect(bounds)
            If headerRect.Width <= 1.0! OrElse headerRect.Height <= 1.0! Then
                Return
            End If

            ' With metadata shown, the header splits at its midpoint: the count label takes the
            ' right half, and the title takes the left half minus an 8-unit gap scaled by metric
            ' dpi. Otherwise the title uses the whole header.
            Dim metaRect As SKRect = If(plan.ShowMetadata, New SKRect(headerRect.MidX, headerRect.Top, headerRect.Right, headerRect.Bottom), SKRect.Empty)
            Dim titleRect As SKRect = If(plan.ShowMetadata, New SKRect(headerRect.Left, headerRect.Top, metaRect.Left - 8.0! * metricDpi, headerRect.Bottom), headerRect)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, titleRect, metricDpi, DRAVOLIOTextStyle.Caption, ResolveTitleColor(ctx).WithAlpha(CByte(245)), TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6!, CByte(18), CByte(0), 0.75!, Nothing, Nothing)

            If plan.ShowMetadata Then
                ' ResultCount and CommandCount each rebuild the filtered list during paint; the
                ' label reads as matches shown over commands available.
                Dim metaText As String = $"{ResultCount.ToString(CultureInfo.CurrentCulture)} results / {CommandCount.ToString(CultureInfo.CurrentCulture)}"
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, metaText, metaRect, metricDpi, DRAVOLIOTextStyle.Micro, ResolveMutedColor(ctx).WithAlpha(CByte(166)), TypographyTextPrimitives.TextAlign.Right, False, Nothing, 0.6!, CByte(18), CByte(0), 0.75!, Nothing, Nothing)
            End If
        End Sub

        Private Sub DrawSearch(ByVal canvas As SKCanvas,
                               ByVal ctx As DRAVOLIOThemeContext,
                               ByVal bounds As SKRect,
                               ByVal plan As DRAVOLIOCommandPaletteLayoutPlan)
            Dim dpi As Single = plan.MetricDpi
            Dim searchRect As SKRect = ResolveSearchRect(bounds, plan)
            Dim searchRadius As Single = plan.SearchRadiusPx

            Using paint As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveInputColor(ctx).WithAlpha(CByte(82))
            }
                canvas.DrawRoundRect(searchRect, searchRadius, searchRadius, paint)
            End Using

            ' Keyboard focus switches the outline to the plan's focus stroke and a stronger alpha;
            ' without focus it matches the shell's faint accent.
            Using paint As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = If(HasKeyboardFocusVisual(), plan.FocusStrokePx, plan.StrokePx),
                .Color = ResolveAccentColor(ctx).WithAlpha(If(HasKeyboardFocusVisual(), CByte(190), CByte(74)))
            }
                canvas.DrawRoundRect(searchRect, searchRadius, searchRadius, paint)
            End Using

            Dim textRect As SKRect = New SKRect(searchRect.Left + plan.RowPaddingHorizontalPx, searchRect.Top, searchRect.Right - plan.RowPaddingHorizontalPx, searchRect.Bottom)
            ' An empty query shows the placeholder in the muted color; any other query shows the
            ' query text in the title color.
            Dim hasQuery As Boolean = _query.Length > 0
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                               ctx,
                               If(hasQuery, _query, _placeholderText),
                               textRect,
                               dpi,
                               DRAVOLIOTextStyle.Body,
                               If(hasQuery, ResolveTitleColor(ctx).WithAlpha(CByte(222)), ResolveMutedColor(ctx).WithAlpha(CByte(166))),
                               TypographyTextPrimitives.TextAlign.Left,
                               False,
                               Nothing,
                               0.6!,
                               CByte(18),
                               CByte(0),
                               0.75!,
                               Nothing,
                               Nothing)
        End Sub

        Private Sub DrawRows(ByVal canvas As SKCanvas,
                             ByVal ctx As DRAVOLIOThemeContext,
                             ByVal bounds As SKRect,
                             ByVal plan As DRAVOLIOCommandPaletteLayoutPlan)
            ' The wheel offset is saved first because NormalizeViewportState scrolls to keep the
            ' selection visible, which would undo a wheel scroll away from the selected row.
            Dim scrolledTopRowIndex As Integer = _topRowIndex
            NormalizeViewportState(False)
            ' A new visible row count keeps the selected row in view; otherwise the wheel scroll
            ' offset is restored.
            Dim visibleRowCount As Integer = ResolveVisibleRowCount()
            If visibleRowCount = _lastVisibleRowCount Then
                ' Clamped so a list that shrank since the scroll cannot leave the top row past the
                ' last full page; for example, 20 rows with 4 visible allow a top index of at most
                ' 16.
                _topRowIndex = System.Math.Min(scrolledTopRowIndex, ResolveMaxTopRowIndex())
            End If
            _lastVisibleRowCount = visibleRowCount
            ' Rows are laid out from the settled top index and cached for hit-testing, so clicks
            ' map to what this paint shows.
            Dim rows As PaletteRow() = BuildRows(bounds, plan, True)
            _lastRows = rows

            If rows.Length = 0 Then
                DrawEmpty(canvas, ctx, bounds, plan)
                Return
            End If

            ' The sliding highlight is drawn before the rows so row text paints over it.
            DrawCommandPaletteSelectionMotionOverlay(canvas, ctx, rows, plan)

            For index As Integer = 0 To rows.Length - 1
                DrawRow(canvas, ctx, rows(index), plan)
            Next
        End Sub

        Private Sub DrawEmpty(ByVal canvas As SKCanvas,
                              ByVal ctx As DRAVOLIOThemeContext,
                              ByVal bounds As SKRect,
                              ByVal plan As DRAVOLIOCommandPaletteLayoutPlan)
            Dim metricDpi As Single = plan.MetricDpi
            Dim resultsRect As SKRect = ResolveResultsRect(bounds, plan)
            ' The empty state stacks a headline, guidance and a key hint, centered a little above
            ' the results midpoint, with each band offset in metric-dpi-scaled units.
            Dim emptyCenterY As Single = resultsRect.MidY - 18.0! * metricDpi
            Dim headlineRect As SKRect = New SKRect(resultsRect.Left, emptyCenterY - 16.0! * metricDpi, resultsRect.Right, emptyCenterY + 8.0! * metricDpi)
            Dim detailRect As SKRect = New SKRect(resultsRect.Left, headlineRect.Bottom + 4.0! * metricDpi, resultsRect.Right, headlineRect.Bottom + 26.0! * metricDpi)
            Dim footerRect As SKRect = New SKRect(resultsRect.Left, detailRect.Bottom + 4.0! * metricDpi, resultsRect.Right, detailRect.Bottom + 24.0! * metricDpi)
            ' The guidance differs between a query with no matches and an empty query over an
            ' empty list.
            Dim guidance As String = If(_query.Length > 0, "Try a shorter phrase, category, or command id.", "Start typing to filter commands.")

            TypographyTextPrimitives.DrawSingleLineText(canvas,
                               ctx,
                               _emptyText,
                               headlineRect,
                               metricDpi,
                               DRAVOLIOTextStyle.Body,
                               ResolveMutedColor(ctx).WithAlpha(CByte(176)),
                               TypographyTextPrimitives.TextAlign.Center,
                               False,
                               Nothing,
                               0.6!,
                               CByte(18),
                               CByte(0),
                               0.75!,
                               Nothing,
                               Nothing)
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                               ctx,
                               guidance,
                               detailRect,
                               metricDpi,
                               DRAVOLIOTextStyle.Overline,
                               ResolveMutedColor(ctx).WithAlpha(CByte(166)),
                               TypographyTextPrimitives.TextAlign.Center,
                               False,
                               Nothing,
                               0.6!,
                               CByte(18),
                               CByte(0),
                               0.75!,
                               Nothing,
                               Nothing)
            ' The hint names Up/Down, Enter and Esc, all handled in OnKeyDown; PageUp/PageDown,
            ' Home, End and Delete are handled there too.
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                               ctx,
                               "↑ ↓ navigate  •  Enter execute  •  Esc clears query",
                               footerRect,
                               metricDpi,
                               DRAVOLIOTextStyle.Micro,
                               ResolveMutedColor(ctx).WithAlpha(CByte(104)),
                               TypographyTextPrimitives.TextAlign.Center,
                               False,
                               Nothing,
                               0.6!,
                               CByte(18),
                               CByte(0),
                               0.75!,
                               Nothing,
                               Nothing)
        End Sub

        Private Sub DrawRow(ByVal canvas As SKCanvas,
                            ByVal ctx As DRAVOLIOThemeContext,
                            ByVal row As PaletteRow,
                            ByVal plan As DRAVOLIOCommandPaletteLayoutPlan)
            ' Rows without an entry, or clipped to one pixel or less, are skipped; BuildRows can
            ' shorten the last row to the bottom of the results area.
            If row Is Nothing OrElse row.Entry Is Nothing Then
                Return
            End If

            Dim metricDpi As Single = plan.MetricDpi
            Dim rowRect As SKRect = row.BoundsPx
            If rowRect.Width <= 1.0! OrElse rowRect.Height <= 1.0! Then
                Return
            End If

            ' Selection and hover compare rank indices, not positions in the rows array, because
            ' the painted rows start at the scrolled top index.
            Dim isSelected As Boolean = row.Index = _selectedIndex
            Dim isHovered As Boolean = row.Index = _hoverIndex
            ' While the highlight is sliding toward this row, its own fill and accent bar are
            ' withheld, so the moving overlay is the only highlight.
            If isSelected AndAlso ShouldSuppressCommandPaletteSelectionFill(row.Index) Then
                isSelected = False
            End If

            ' Selected rows get a stronger accent fill than hovered ones; a row that is both
            ' hovered and selected uses the selected strength.
            If isSelected OrElse isHovered Then
                Using paint As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = ResolveAccentColor(ctx).WithAlpha(If(isSelected, CByte(48), CByte(28)))
                }
                    canvas.DrawRoundRect(rowRect, plan.RowRadiusPx, plan.RowRadiusPx, paint)
                End Using
            End If

            If isSelected Then
                Using paint As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = ResolveAccentColor(ctx).WithAlpha(CByte(190))
                }
                    Dim accentRect As SKRect = New SKRect(rowRect.Left, rowRect.Top + 8.0! * metricDpi, rowRect.Left + 3.0! * metricDpi, rowRect.Bottom - 8.0! * metricDpi)
                    canvas.DrawRoundRect(accentRect, 1.5! * metricDpi, 1.5! * metricDpi, paint)
                End Using
            End If

            ' The category badge sits at the left, capped at 26% of the row width, and the
            ' shortcut or score sits at the right, capped at 18%. Main text fills the space
            ' between with 8-unit gaps. If the gaps invert the main column, it extends to the
            ' right padding edge and may overlap the shortcut column. For example, a 300-pixel row
            ' with plan widths of 120 and 80 gives a 78-pixel badge column and a 54-pixel shortcut
            ' column.
            Dim contentLeft As Single = rowRect.Left + plan.RowPaddingHorizontalPx
            Dim contentRight As Single = rowRect.Right - plan.RowPaddingHorizontalPx
            Dim categoryWidth As Single = If(plan.ShowCategory, System.Math.Min(plan.CategoryWidthPx, rowRect.Width * 0.26!), 0.0!)
            Dim shortcutWidth As Single = If(plan.ShowShortcut, System.Math.Min(plan.ShortcutWidthPx, rowRect.Width * 0.18!), 0.0!)
            Dim categoryRect As SKRect = New SKRect(contentLeft, rowRect.Top, contentLeft + categoryWidth, rowRect.Bottom)
            Dim shortcutRect As SKRect = New SKRect(contentRight - shortcutWidth, rowRect.Top, contentRight, rowRect.Bottom)
            Dim mainLeft As Single = If(plan.ShowCategory, categoryRect.Right + 8.0! * metricDpi, contentLeft)
            Dim mainRight As Single = If(plan.ShowShortcut, shortcutRect.Left - 8.0! * metricDpi, contentRight)
            If mainRight < mainLeft Then mainRight = contentRight
            ' With a description shown, the title takes a fixed 20-unit band and the subtitle
            ' takes the rest; without one, the title fills the padded row height.
            Dim titleHeight As Single = If(plan.ShowDescription, 20.0! * metricDpi, rowRect.Height - plan.RowPaddingVerticalPx * 2.0!)
            Dim titleRect As SKRect = New SKRect(mainLeft, rowRect.Top + plan.RowPaddingVerticalPx, mainRight, rowRect.Top + plan.RowPaddingVerticalPx + titleHeight)
            Dim subtitleRect As SKRect = New SKRect(titleRect.Left, titleRect.Bottom + 2.0! * metricDpi, titleRect.Right, rowRect.Bottom - plan.RowPaddingVerticalPx)

            ' Rows the registry's CanExecute rejects during layout are muted but stay selectable;
            ' ExecuteSelectedCommand leaves the final decision to the registry.
            Dim titleColor As SKColor = If(row.Enabled, ResolveTitleColor(ctx).WithAlpha(CByte(222)), ResolveMutedColor(ctx).WithAlpha(CByte(104)))
            Dim bodyColor As SKColor = ResolveMutedColor(ctx).WithAlpha(If(row.Enabled, CByte(166), CByte(104)))

            If plan.ShowCategory AndAlso categoryRect.Width > 8.0! * metricDpi Then
                Dim category As String = If(row.Entry.Category, String.Empty)
                ' Commands without a category show a 'Command' badge; recent commands get a
                ' slightly stronger badge fill.
                If category.Length = 0 Then
                    category = "Command"
                End If

                Dim badgeRect As SKRect = PixelSnap.SnapRect(New SKRect(categoryRect.Left, categoryRect.MidY - 10.0! * metricDpi, categoryRect.Right - 4.0! * metricDpi, categoryRect.MidY + 10.0! * metricDpi), metricDpi)
                Using badgePaint As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = ResolveAccentColor(ctx).WithAlpha(If(row.IsRecent, CByte(38), CByte(24)))
                }
                    canvas.DrawRoundRect(badgeRect, 10.0! * metricDpi, 10.0! * metricDpi, badgePaint)
                End Using

                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, category, InsetHorizontal(badgeRect, 8.0! * metricDpi), metricDpi, DRAVOLIOTextStyle.Micro, bodyColor, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6!, CByte(18), CByte(0), 0.75!, Nothing, Nothing)
            End If

            ' The star marks recent commands only while the query is empty, the same state in
            ' which recent commands are sorted first.
            Dim titleText As String = If(row.IsRecent AndAlso _query.Length = 0, "★ " & row.Entry.Text, row.Entry.Text)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, titleText, titleRect, metricDpi, DRAVOLIOTextStyle.Body, titleColor, TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6!, CByte(18), CByte(0), 0.75!, Nothing, Nothing)

            If plan.ShowDescription AndAlso subtitleRect.Height > 8.0! * metricDpi Then
                Dim description As String = If(row.Entry.Description, String.Empty)
                ' Falls back to the command id so the subtitle line is never blank.
                If description.Length = 0 Then
                    description = row.Entry.CommandId
                End If
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, description, subtitleRect, metricDpi, DRAVOLIOTextStyle.Overline, bodyColor, TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6!, CByte(18), CByte(0), 0.75!, Nothing, Nothing)
            End If

            If plan.ShowShortcut AndAlso shortcutRect.Width > 8.0! * metricDpi Then
                Dim shortcut As String = If(row.Entry.ShortcutText, String.Empty)
                ' With no shortcut text and an active query, the match score is shown instead,
                ' such as 'score 115' for a title containing the query at character 5. With an
                ' empty query every score is 1000 and nothing is shown.
                If shortcut.Length = 0 AndAlso row.Score > 0 AndAlso _query.Length > 0 Then
                    shortcut = "score " & row.Score.ToString(CultureInfo.InvariantCulture)
                End If
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, shortcut, shortcutRect, metricDpi, DRAVOLIOTextStyle.Micro, bodyColor, TypographyTextPrimitives.TextAlign.Right, False, Nothing, 0.6!, CByte(18), CByte(0), 0.75!, Nothing, Nothing)
            End If
        End Sub

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            ' Always asks for keyboard focus so OnKeyDown and OnTextInput receive typing.
            Return True
        End Function

        Protected Overrides Function OnMouseDown(ByVal ctx As DRAVOLIOThemeContext,
                                                 ByVal ptPx As SKPoint,
                                                 ByVal button As Integer) As Boolean
            ' Only the left button is handled; other buttons are reported as unhandled.
            If button <> CInt(MouseButtons.Left) Then
                Return False
            End If

            ' Pressing on a row selects it and claims the press; pressing outside the rows falls
            ' back to the base hit test.
            Dim index As Integer = ResolveRowIndexAt(ptPx)
            If index >= 0 Then
                SelectIndex(index)
                Return True
            End If

            Return HitTest(ctx, ptPx)
        End Function

        Protected Overrides Function OnMouseUp(ByVal ctx As DRAVOLIOThemeContext,
                                               ByVal ptPx As SKPoint,
                                               ByVal button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then
                Return False
            End If

            ' A release executes only when it lands on the selected row. Because OnMouseDown
            ' selected the pressed row, pressing and releasing on the same row runs it, while
            ' releasing over another row does not.
            Dim index As Integer = ResolveRowIndexAt(ptPx)
            If index >= 0 AndAlso index = _selectedIndex Then
                ExecuteSelectedCommand()
                Return True
            End If

            Return False
        End Function

        Protected Overrides Sub OnMouseMove(ByVal ctx As DRAVOLIOThemeContext,
                                            ByVal ptPx As SKPoint)
            ' Hover comes from the last painted rows and only triggers a repaint when it changes;
            ' it is -1 when the pointer is over no row.
            Dim hoverIndex As Integer = ResolveRowIndexAt(ptPx)
            If _hoverIndex <> hoverIndex Then
                _hoverIndex = hoverIndex
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Sub OnMouseLeave(ByVal ctx As DRAVOLIOThemeContext)
            If _hoverIndex < 0 Then
                Return
            End If

            _hoverIndex = -1
            InvalidateVisual()
        End Sub

        Friend Overrides Function WantsPointerWheel(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint) As Boolean
            If Not Visible OrElse Not Enabled Then
                Return False
            End If

            ' Uses the cached bounds and plan of the last paint; the wheel is claimed only over
            ' the results area and only when more rows match than fit.
            Return ResolveResultsRect(_lastBoundsPx, _lastLayoutPlan).Contains(ptPx.X, ptPx.Y) AndAlso HasScrollableRows()
        End Function

        Friend Overrides Function CanHandlePointerWheel(ByVal ctx As DRAVOLIOThemeContext,
                                                        ByVal delta As Integer,
                                                        ByVal ptPx As SKPoint) As Boolean
            If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then
                Return False
            End If

            ' Reports whether this delta can still move the list: scrolling down needs room below,
            ' and scrolling up needs a top index above 0.
            Return CanScrollRows(delta)
        End Function

        Protected Overrides Sub OnMouseWheel(ByVal ctx As DRAVOLIOThemeContext,
                                             ByVal delta As Integer,
                                             ByVal ptPx As SKPoint)
            If Not CanScrollRows(delta) Then
                Return
            End If

            ' Each wheel event moves one row whatever the delta size, and negative deltas scroll
            ' toward later rows. The selection does not move, and DrawRows keeps this offset
            ' unless the visible row count changes.
            If delta < 0 Then
                _topRowIndex = System.Math.Min(ResolveMaxTopRowIndex(), _topRowIndex + 1)
            ElseIf delta > 0 Then
                _topRowIndex = System.Math.Max(0, _topRowIndex - 1)
            End If

            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ByVal ctx As DRAVOLIOThemeContext,
                                               ByVal keyCode As Keys) As Boolean
            Select Case keyCode
                Case Keys.Up
                    MoveSelection(-1)
                    Return True
                Case Keys.Down
                    MoveSelection(1)
                    Return True
                Case Keys.PageUp
                    ' Page keys move by one full visible page, at least one row, and MoveSelection
                    ' clamps at the ends.
                    MoveSelection(-System.Math.Max(1, ResolveVisibleRowCount()))
                    Return True
                Case Keys.PageDown
                    MoveSelection(System.Math.Max(1, ResolveVisibleRowCount()))
                    Return True
                Case Keys.Home
                    SelectIndex(0)
                    Return True
                Case Keys.[End]
                    ' End selects the last ranked row, which is at most the 48th; with no rows
                    ' this passes -1.
                    SelectIndex(Me.BuildRows(SKRect.Empty, Nothing, False).Length - 1)
                    Return True
                Case Keys.Enter
                    Return ExecuteSelectedCommand()
                Case Keys.Back
                    ' Backspace removes one character through the Query setter, which resets
                    ' scroll and selection; with an empty query the key falls through and is
                    ' reported unhandled.
                    If _query.Length > 0 Then
                        Query = _query.Substring(0, _query.Length - 1)
                        Return True
                    End If
                ' Escape and Delete both clear the whole query; when it is already empty they are
                ' reported unhandled.
                Case Keys.Escape, Keys.[Delete]
                    If _query.Length > 0 Then
                        Query = String.Empty
                        Return True
                    End If
            End Select

            Return False
        End Function

        Protected Overrides Function OnTextInput(ByVal ctx As DRAVOLIOThemeContext,
                                                 ByVal text As String) As Boolean
            If String.IsNullOrEmpty(text) Then
                Return False
            End If

            Dim changed As Boolean = False
            ' Characters are appended straight to the field with control characters dropped. Only
            ' when something was appended are the Query setter's steps repeated here.
            For Each ch As Char In text
                If Not Char.IsControl(ch) Then
                    _query &= ch
                    changed = True
                End If
            Next

            If changed Then
                Dim previousIndex As Integer = _selectedIndex
                ' TrimStart after appending discards leading spaces typed into an empty query but
                ' keeps a trailing space between words.
                _query = NormalizeQuery(_query)
                _topRowIndex = 0
                _selectedIndex = ResolveFirstSelectableIndex(BuildRows(SKRect.Empty, Nothing, False))
                StartCommandPaletteSelectionMotion(previousIndex, _selectedIndex)
                RaiseTextChanged()
                RaiseSelectionChangedSafe()
                InvalidateVisual()
            End If

            Return changed
        End Function

        ''' <summary>
        ''' Takes a snapshot of the active registry, skipping null entries. An empty bound-id set
        ''' means no filter, so every registered command appears, unless _boundFilterEmptied is set,
        ''' in which case none appear. A non-empty set limits the list to those ids, compared
        ''' ignoring case.
        ''' </summary>
        Private Function BuildEntries() As DRAVOLIOCommandCatalogEntry()
            If _activeRegistry Is Nothing Then
                Return New DRAVOLIOCommandCatalogEntry() {}
            End If

            Dim entries As IEnumerable(Of DRAVOLIOCommandCatalogEntry) = _activeRegistry.CreateSnapshot().Commands.Where(Function(entry As DRAVOLIOCommandCatalogEntry) entry IsNot Nothing)
            ' When the emptied flag is set the filter runs with an empty set, so Contains is false
            ' for every entry.
            If _boundCommandIds.Count > 0 OrElse _boundFilterEmptied Then
                entries = entries.Where(Function(entry As DRAVOLIOCommandCatalogEntry) _boundCommandIds.Contains(entry.CommandId))
            End If
            Return entries.ToArray()
        End Function

        Private Function BuildRows(ByVal boundsPx As SKRect,
                                   ByVal plan As DRAVOLIOCommandPaletteLayoutPlan,
                                   ByVal withBounds As Boolean) As PaletteRow()
            Dim entries As DRAVOLIOCommandCatalogEntry() = BuildEntries()
            ' The query is captured once, so the filter, the sort and the per-row scores all use
            ' the same text.
            Dim activeQuery As String = _query

            If activeQuery.Length > 0 Then
                ' With a query, only entries scoring above zero are kept, best score first, with
                ' ties ordered by category and then text. Without one, recent commands come first,
                ' most recent highest, then category and text. LINQ ordering is stable, so any
                ' remaining ties keep registry order.
                entries = entries.Where(Function(entry As DRAVOLIOCommandCatalogEntry) MatchesQuery(entry, activeQuery)).OrderByDescending(Function(entry As DRAVOLIOCommandCatalogEntry) CalculateQueryScore(entry, activeQuery)).ThenBy(Function(entry As DRAVOLIOCommandCatalogEntry) If(entry.Category, String.Empty)).ThenBy(Function(entry As DRAVOLIOCommandCatalogEntry) If(entry.Text, String.Empty)).ToArray()
            Else
                entries = entries.OrderByDescending(Function(entry As DRAVOLIOCommandCatalogEntry) ResolveRecentWeight(entry.CommandId)).ThenBy(Function(entry As DRAVOLIOCommandCatalogEntry) If(entry.Category, String.Empty)).ThenBy(Function(entry As DRAVOLIOCommandCatalogEntry) If(entry.Text, String.Empty)).ToArray()
            End If

            ' The ranked list is capped at 48 before layout; CommandCount has no cap, so commands
            ' past the 48th are reachable only once the query narrows the list.
            Dim limitedEntries As DRAVOLIOCommandCatalogEntry() = entries.Take(48).ToArray()
            Dim rows As List(Of PaletteRow) = New List(Of PaletteRow)()
            ' Without a plan argument the last painted plan is used, so row height and gap match
            ' the previous paint.
            Dim effectivePlan As DRAVOLIOCommandPaletteLayoutPlan = If(plan, _lastLayoutPlan)
            If effectivePlan Is Nothing Then
                effectivePlan = DRAVOLIOCommandPaletteLayoutPlan.Create(Nothing)
            End If

            Dim resultsRect As SKRect = If(withBounds, ResolveResultsRect(boundsPx, effectivePlan), SKRect.Empty)
            Dim currentTop As Single = resultsRect.Top
            Dim rowHeight As Single = effectivePlan.RowHeightPx
            Dim rowGap As Single = effectivePlan.RowGapPx
            ' Without bounds, rows start at 0 so indices cover the whole capped list; with bounds,
            ' they start at the scroll offset, clamped to the last entry.
            Dim startIndex As Integer = If(withBounds, System.Math.Max(0, System.Math.Min(_topRowIndex, System.Math.Max(0, limitedEntries.Length - 1))), 0)

            For index As Integer = startIndex To limitedEntries.Length - 1
                Dim entry As DRAVOLIOCommandCatalogEntry = limitedEntries(index)
                Dim isEnabled As Boolean = True
                If withBounds Then
                    ' CanExecute is asked only when laying out for paint; rows built for counting
                    ' or selection are marked enabled without querying the registry.
                    isEnabled = _activeRegistry IsNot Nothing AndAlso _activeRegistry.CanExecute(entry.CommandId, DRAVOLIOCommandBindingSurfaceKind.CommandPalette, ResolveSourceName(), Me)
                End If
                ' Each row's bottom is clamped to the results rectangle, so the last row can be
                ' shortened rather than dropped. For example, a 200-pixel results area with
                ' 44-pixel rows and 4-pixel gaps places tops at 0, 48, 96, 144 and 192. The fifth
                ' row is 8 pixels tall, and the loop then ends because the next top, 240, is past
                ' the bottom.
                Dim rowBounds As SKRect = If(withBounds, New SKRect(resultsRect.Left, currentTop, resultsRect.Right, System.Math.Min(currentTop + rowHeight, resultsRect.Bottom)), SKRect.Empty)
                If Not withBounds OrElse rowBounds.Bottom <= resultsRect.Bottom Then
                    ' Row indices are ranks in the capped list, so they match _selectedIndex and
                    ' _hoverIndex wherever painting starts.
                    rows.Add(New PaletteRow(index, entry, isEnabled, rowBounds, CalculateQueryScore(entry, activeQuery), IsRecentCommand(entry.CommandId)))
                End If
                currentTop += rowHeight + rowGap
                If withBounds AndAlso currentTop > resultsRect.Bottom Then
                    Exit For
                End If
            Next

            Return rows.ToArray()
        End Function

        ''' <summary>
        ''' Keeps _selectedIndex within the ranked rows and scrolls just enough to keep it visible.
        ''' When any rows exist, a -1 selection becomes 0, so after a paint a non-empty list always
        ''' has a selection. DrawRows runs this before every paint but then, unless the visible row
        ''' count changed, restores the wheel scroll offset, clamped to the scrollable range.
        ''' </summary>
        Private Sub NormalizeViewportState(ByVal raiseSelectionChanged As Boolean)
            Dim rows As PaletteRow() = BuildRows(SKRect.Empty, Nothing, False)
            ' With no rows the selection resets to -1 and scrolling returns to the top.
            If rows.Length = 0 Then
                Dim selectionChanged As Boolean = _selectedIndex <> -1
                _selectedIndex = -1
                _topRowIndex = 0
                If selectionChanged AndAlso raiseSelectionChanged Then
                    RaiseSelectionChangedSafe()
                End If
                Return
            End If

            Dim normalizedSelection As Integer = _selectedIndex
            If normalizedSelection < 0 Then
                normalizedSelection = 0
            End If
            If normalizedSelection >= rows.Length Then
                normalizedSelection = rows.Length - 1
            End If

            Dim selectionMoved As Boolean = normalizedSelection <> _selectedIndex
            _selectedIndex = normalizedSelection
            ' Only the top index moves, and only as far as needed to bring the selection into the
            ' window.
            _topRowIndex = EnsureVisibleIndex(_selectedIndex, _topRowIndex, rows.Length, ResolveVisibleRowCount())
            If selectionMoved AndAlso raiseSelectionChanged Then
                RaiseSelectionChangedSafe()
            End If
        End Sub

        Private Function HasScrollableRows() As Boolean
            ' True when more rows match than fit in the last painted results area; before the
            ' first paint the fit count is 48, so it is false then.
            Return BuildRows(SKRect.Empty, Nothing, False).Length > ResolveVisibleRowCount()
        End Function

        Private Function ResolveVisibleRowCount() As Integer
            ' Before the first paint there is no geometry, so the 48-row cap is returned and every
            ' row counts as visible.
            If _lastBoundsPx.IsEmpty Then
                Return 48
            End If

            Dim plan As DRAVOLIOCommandPaletteLayoutPlan = If(_lastLayoutPlan, DRAVOLIOCommandPaletteLayoutPlan.Create(Nothing))
            Dim resultsRect As SKRect = ResolveResultsRect(_lastBoundsPx, plan)
            If resultsRect.Height <= 1.0! Then
                Return 1
            End If

            Dim rowHeight As Single = plan.RowHeightPx
            Dim rowGap As Single = plan.RowGapPx
            ' Counts rows whose full height fits with gaps between them. With a 200-pixel area,
            ' 44-pixel rows and 4-pixel gaps, (200 + 4) / 48 = 4.25 floors to 4. The result stays
            ' between 1 and 48, and the divisor is at least 1, so zero-sized rows cannot divide by
            ' zero.
            Return System.Math.Max(1, System.Math.Min(48, CInt(System.Math.Floor((resultsRect.Height + rowGap) / System.Math.Max(1.0!, rowHeight + rowGap)))))
        End Function

        Private Function ResolveMaxTopRowIndex() As Integer
            Dim totalRows As Integer = BuildRows(SKRect.Empty, Nothing, False).Length
            ' Largest top index that still fills the viewport; 20 rows with 4 visible give 16, and
            ' the result is 0 when everything fits.
            Return System.Math.Max(0, totalRows - ResolveVisibleRowCount())
        End Function

        Private Function CanScrollRows(ByVal delta As Integer) As Boolean
            ' Scrolling down (negative delta) needs room below the current top index; scrolling up
            ' needs a top index above zero.
            If delta = 0 OrElse Not HasScrollableRows() Then
                Return False
            End If

            Dim maxTopRowIndex As Integer = ResolveMaxTopRowIndex()
            If delta < 0 Then
                Return _topRowIndex < maxTopRowIndex
            End If

            If delta > 0 Then
                Return _topRowIndex > 0
            End If

            Return False
        End Function

        ''' <summary>
        ''' Returns the smallest change to firstIndex that brings index into a window of
        ''' visibleCount rows, clamped so the window never runs past the end. For example, index 9,
        ''' first 2, count 20 and 4 visible: 9 is at or past 2 + 4, so first becomes 9 - 4 + 1 = 6,
        ''' within the maximum of 16.
        ''' </summary>
        Private Shared Function EnsureVisibleIndex(ByVal index As Integer,
                                                   ByVal firstIndex As Integer,
                                                   ByVal count As Integer,
                                                   ByVal visibleCount As Integer) As Integer
            If count <= 0 OrElse visibleCount <= 0 Then
                Return 0
            End If

            ' The index is clamped into range first, so a selection past the end scrolls to the
            ' last row.
            Dim targetIndex As Integer = System.Math.Max(0, System.Math.Min(index, count - 1))
            Dim targetFirstIndex As Integer = System.Math.Max(0, firstIndex)
            Dim maxFirstIndex As Integer = System.Math.Max(0, count - visibleCount)

            If targetIndex < targetFirstIndex Then
                targetFirstIndex = targetIndex
            End If

            If targetIndex >= targetFirstIndex + visibleCount Then
                targetFirstIndex = targetIndex - visibleCount + 1
            End If

            If targetFirstIndex > maxFirstIndex Then
                targetFirstIndex = maxFirstIndex
            End If

            Return System.Math.Max(0, targetFirstIndex)
        End Function

        ''' <summary>
        ''' A blank query matches every entry; otherwise an entry matches when any of its scored
        ''' fields gives a positive score.
        ''' </summary>
        Private Shared Function MatchesQuery(ByVal entry As DRAVOLIOCommandCatalogEntry,
                                            ByVal query As String) As Boolean
            If entry Is Nothing Then
                Return False
            End If

            Dim normalizedQuery As String = (If(query, String.Empty)).Trim()
            If normalizedQuery.Length = 0 Then
                Return True
            End If

            Return CalculateQueryScore(entry, normalizedQuery) > 0
        End Function

        Private Shared Function ContainsIgnoreCase(ByVal value As String, ByVal query As String) As Boolean
            Return (If(value, String.Empty)).IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        ''' <summary>
        ''' Takes the best of four field scores, weighted so that at the same match position the
        ''' text beats the id, the id beats the category and the category beats the description. A
        ''' blank query returns 1000 for every entry.
        ''' </summary>
        Private Shared Function CalculateQueryScore(ByVal entry As DRAVOLIOCommandCatalogEntry,
                                                    ByVal query As String) As Integer
            If entry Is Nothing Then
                Return 0
            End If

            Dim normalizedQuery As String = (If(query, String.Empty)).Trim()
            If normalizedQuery.Length = 0 Then
                Return 1000
            End If

            Return System.Math.Max(
                System.Math.Max(
                    System.Math.Max(
                        System.Math.Max(0, ScoreText(entry.Text, normalizedQuery, 120)),
                        ScoreText(entry.CommandId, normalizedQuery, 95)),
                    ScoreText(entry.Category, normalizedQuery, 72)),
                ScoreText(entry.Description, normalizedQuery, 56))
        End Function

        ''' <summary>
        ''' Scores in two tiers. A case-insensitive substring match scores the base minus its start
        ''' position, at least 1. Failing that, an in-order subsequence match scores half the base
        ''' minus the position of its first matched character, at least 1. Anything else scores 0.
        ''' </summary>
        Private Shared Function ScoreText(ByVal value As String,
                                          ByVal query As String,
                                          ByVal baseScore As Integer) As Integer
            Dim normalizedValue As String = (If(value, String.Empty)).Trim()
            Dim normalizedQuery As String = (If(query, String.Empty)).Trim()
            If normalizedValue.Length = 0 OrElse normalizedQuery.Length = 0 Then
                Return 0
            End If

            ' For example, the text 'Open File' and the query 'file' match at position 5, giving
            ' 120 - 5 = 115.
            Dim containsIndex As Integer = normalizedValue.IndexOf(normalizedQuery, StringComparison.OrdinalIgnoreCase)
            If containsIndex >= 0 Then
                Return System.Math.Max(1, baseScore - containsIndex)
            End If

            ' Greedy scan: each value character equal to the next query character, both
            ' upper-cased with invariant rules, advances the query position. For example, 'opf'
            ' against 'Open File' matches O, p and F at positions 0, 1 and 5, scoring 120 \ 2 - 0
            ' = 60.
            Dim tokenIndex As Integer = 0
            Dim firstMatchIndex As Integer = -1
            For valueIndex As Integer = 0 To normalizedValue.Length - 1
                If Char.ToUpperInvariant(normalizedValue(valueIndex)) <> Char.ToUpperInvariant(normalizedQuery(tokenIndex)) Then
                    Continue For
                End If

                If firstMatchIndex < 0 Then
                    firstMatchIndex = valueIndex
                End If

                tokenIndex += 1
                ' Stopping once every query character has matched keeps tokenIndex from indexing
                ' past the end of the query.
                If tokenIndex >= normalizedQuery.Length Then
                    Exit For
                End If
            Next

            If tokenIndex < normalizedQuery.Length Then
                Return 0
            End If

            ' Halving the base makes a subsequence match score below a substring match that starts
            ' at the same position.
            Return System.Math.Max(1, (baseScore \ 2) - System.Math.Max(0, firstMatchIndex))
        End Function

        Private Sub RecordRecentCommand(ByVal commandId As String)
            Dim normalizedCommandId As String = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
            If normalizedCommandId.Length = 0 Then
                Return
            End If

            ' Removing any earlier occurrence first keeps one entry per id, compared ignoring
            ' case, before the id moves to the front.
            _recentCommandIds.RemoveAll(Function(value As String) String.Equals(value, normalizedCommandId, StringComparison.OrdinalIgnoreCase))
            _recentCommandIds.Insert(0, normalizedCommandId)
            ' Only the eight most recent ids are kept.
            If _recentCommandIds.Count > 8 Then
                _recentCommandIds.RemoveRange(8, _recentCommandIds.Count - 8)
            End If
        End Sub

        Private Function IsRecentCommand(ByVal commandId As String) As Boolean
            Return ResolveRecentWeight(commandId) > 0
        End Function

        ''' <summary>
        ''' The weight is the list length minus the position, so with three recent ids the newest
        ''' weighs 3 and the oldest 1; ids not in the list weigh 0.
        ''' </summary>
        Private Function ResolveRecentWeight(ByVal commandId As String) As Integer
            Dim normalizedCommandId As String = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
            If normalizedCommandId.Length = 0 Then
                Return 0
            End If

            For index As Integer = 0 To _recentCommandIds.Count - 1
                If String.Equals(_recentCommandIds(index), normalizedCommandId, StringComparison.OrdinalIgnoreCase) Then
                    Return _recentCommandIds.Count - index
                End If
            Next

            Return 0
        End Function

        ''' <summary>
        ''' Resets the selection to the first ranked row whenever the catalog changes, then
        ''' normalizes the viewport. SelectionChanged fires here only when the index number changes,
        ''' so a different command landing at the same index raises nothing.
        ''' </summary>
        Private Sub RefreshSelectionAfterCommandsChanged()
            Dim rows As PaletteRow() = BuildRows(SKRect.Empty, Nothing, False)
            Dim previousSelectionIndex As Integer = _selectedIndex
            Dim updatedSelectionIndex As Integer = ResolveFirstSelectableIndex(rows)
            Dim selectionChanged As Boolean = previousSelectionIndex <> updatedSelectionIndex
            _selectedIndex = updatedSelectionIndex
            NormalizeViewportState(False)
            If selectionChanged Then
                RaiseSelectionChangedSafe()
            End If
        End Sub

        ''' <summary>
        ''' Returns 0 whenever any row exists, whether or not that row is enabled.
        ''' </summary>
        Private Shared Function ResolveFirstSelectableIndex(ByVal rows As PaletteRow()) As Integer
            If rows Is Nothing OrElse rows.Length = 0 Then
                Return -1
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Moves by delta with no wrap-around, and a -1 selection jumps to row 0 whatever the
        ''' delta. For example, with 10 rows and selection 8, a delta of 4 stops at 9.
        ''' </summary>
        Private Sub MoveSelection(ByVal delta As Integer)
            Dim rows As PaletteRow() = BuildRows(SKRect.Empty, Nothing, False)
            If rows.Length = 0 Then
                SelectIndex(-1)
                Return
            End If

            Dim targetIndex As Integer
            If _selectedIndex < 0 Then
                targetIndex = 0
            Else
                targetIndex = _selectedIndex + delta
            End If

            If targetIndex < 0 Then
                targetIndex = 0
            End If

            If targetIndex >= rows.Length Then
                targetIndex = rows.Length - 1
            End If

            SelectIndex(targetIndex)
        End Sub

        ''' <summary>
        ''' Clamps the requested index to the range -1 through the last row, and to -1 when there
        ''' are no rows. An unchanged index does nothing. Otherwise the viewport scrolls to show the
        ''' new row before the slide starts, so the slide's target is among the rows of the next
        ''' paint.
        ''' </summary>
        Private Sub SelectIndex(ByVal index As Integer)
            Dim rows As PaletteRow() = BuildRows(SKRect.Empty, Nothing, False)
            Dim nextIndex As Integer = index
            If rows.Length = 0 Then
                nextIndex = -1
            End If
            If nextIndex < -1 Then
                nextIndex = -1
            End If
            If nextIndex >= rows.Length Then
                nextIndex = rows.Length - 1
            End If

            If _selectedIndex <> nextIndex Then
                Dim previousIndex As Integer = _selectedIndex
                _selectedIndex = nextIndex
                NormalizeViewportState(False)
                StartCommandPaletteSelectionMotion(previousIndex, _selectedIndex)
                InvalidateVisual()
                RaiseSelectionChangedSafe()
            End If
        End Sub

        ''' <summary>
        ''' Returns the rank index of the last-painted row under the point, or -1; before the first
        ''' paint there are no rows, so every point misses.
        ''' </summary>
        Private Function ResolveRowIndexAt(ByVal ptPx As SKPoint) As Integer
            If _lastRows Is Nothing Then
                Return -1
            End If

            For index As Integer = 0 To _lastRows.Length - 1
                Dim row As PaletteRow = _lastRows(index)
                If row Is Nothing Then
                    Continue For
                End If

                ' Rows are checked in painted order and the first one containing the point wins; a
                ' shortened last row can still be hit.
                If row.BoundsPx.Contains(ptPx.X, ptPx.Y) Then
                    Return row.Index
                End If
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Both helpers fall back to a default plan when none is given, such as before the first
        ''' paint.
        ''' </summary>
        Private Shared Function ResolveSearchRect(ByVal bounds As SKRect, ByVal plan As DRAVOLIOCommandPaletteLayoutPlan) As SKRect
            Return (If(plan, DRAVOLIOCommandPaletteLayoutPlan.Create(Nothing))).ResolveSearchRect(bounds)
        End Function

        Private Shared Function ResolveResultsRect(ByVal bounds As SKRect, ByVal plan As DRAVOLIOCommandPaletteLayoutPlan) As SKRect
            Return (If(plan, DRAVOLIOCommandPaletteLayoutPlan.Create(Nothing))).ResolveResultsRect(bounds)
        End Function

        ''' <summary>
        ''' The trimmed control name identifies the source to the registry, falling back to the
        ''' class name when the name is blank.
        ''' </summary>
        Private Function ResolveSourceName() As String
            If Not String.IsNullOrWhiteSpace(Name) Then
                Return Name.Trim()
            End If

            Return NameOf(DRAVOLIOCommandPalette)
        End Function

        ''' <summary>
        ''' Focus only decides the search-field outline in DrawSearch.
        ''' </summary>
        Private Function HasKeyboardFocusVisual() As Boolean
            Return HasKeyboardFocus
        End Function

        ''' <summary>
        ''' Trims both ends; an empty or null value returns the fallback, and a null fallback
        ''' becomes an empty string.
        ''' </summary>
        Private Shared Function NormalizeText(ByVal value As String, ByVal fallback As String) As String
            Dim normalized As String = (If(value, String.Empty)).Trim()
            If normalized.Length = 0 Then
                Return If(fallback, String.Empty)
            End If

            Return normalized
        End Function

        ''' <summary>
        ''' Only leading whitespace is removed, so a trailing space typed between words is kept
        ''' while the user types.
        ''' </summary>
        Private Shared Function NormalizeQuery(ByVal value As String) As String
            Return (If(value, String.Empty)).TrimStart()
        End Function

        ''' <summary>
        ''' A null layout context still yields a size context through EnsureContext.
        ''' </summary>
        Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Shrinks the rectangle by the amount on both the left and the right; the category badge
        ''' uses it to pad its text.
        ''' </summary>
        Private Shared Function InsetHorizontal(ByVal rect As SKRect, ByVal amountPx As Single) As SKRect
            Return New SKRect(rect.Left + amountPx, rect.Top, rect.Right - amountPx, rect.Bottom)
        End Function

        ''' <summary>
        ''' Each color helper checks theme sections in order and ends at a fixed color, so painting
        ''' proceeds with a partial or missing theme context.
        ''' </summary>
        Private Shared Function ResolvePanelColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.CardsTheme IsNot Nothing Then
                Return ctx.CardsTheme.Visuals.DefaultPalette.SurfaceMid
            End If

            If ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing Then
                Return ctx.SurfaceTheme.SurfaceMid
            End If

            Return SKColors.White
        End Function

        Private Shared Function ResolveInputColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.InputTheme IsNot Nothing Then
                Return ctx.InputTheme.Surface.Mid
            End If

            Return SKColors.White
        End Function

        Private Shared Function ResolveTitleColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText
            End If

            Return Privarex.UI.Values.Color.Text.Primary
        End Function

        Private Shared Function ResolveMutedColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText
            End If

            Return Privarex.UI.Values.Color.Text.Secondary
        End Function

        Private Shared Function ResolveAccentColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            Return SKColors.RoyalBlue
        End Function

        ''' <summary>
        ''' Subscriber exceptions go to DRAVOLIOExceptionSilencer instead of propagating, so a failing
        ''' handler cannot abort the selection, execution or catalog update that raised the event.
        ''' </summary>
        Private Sub RaiseSelectionChangedSafe()
            Try
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOCommandPalette.SelectionChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "RaiseSelectionChangedSafe")
            End Try
        End Sub

        ''' <summary>
        ''' Handler exceptions are routed to the silencer in the same way as for SelectionChanged.
        ''' </summary>
        Private Sub RaiseCommandExecutedSafe()
            Try
                RaiseEvent CommandExecuted(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOCommandPalette.CommandExecuted", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "RaiseCommandExecutedSafe")
            End Try
        End Sub

        Private Sub RaiseCommandsChangedSafe()
            Try
                RaiseEvent CommandsChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOCommandPalette.CommandsChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "RaiseCommandsChangedSafe")
            End Try
        End Sub

        ''' <summary>
        ''' The local flag makes repeated Dispose calls return early. The motion runner and shadow
        ''' painter are released only when disposing is true, before the base Dispose runs.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If _disposedLocal Then
                Return
            End If

            _disposedLocal = True
            If disposing Then
                StopCommandPaletteSelectionMotion(resetState:=True)
                _shadowPainter.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Any running slide is stopped without a reset and then replaced. No slide runs when
        ''' either end is -1 or both ends match, which covers a first selection and clearing.
        ''' </summary>
        Private Sub StartCommandPaletteSelectionMotion(ByVal previousIndex As Integer, ByVal nextIndex As Integer)
            StopCommandPaletteSelectionMotion(resetState:=False)
            If previousIndex < 0 OrElse nextIndex < 0 OrElse previousIndex = nextIndex Then
                _hasPaletteSelectionMotion = False
                _paletteSelectionProgress = 1.0!
                Return
            End If

            _paletteSelectionFromIndex = previousIndex
            _paletteSelectionToIndex = nextIndex
            _paletteSelectionProgress = 0.0!
            _hasPaletteSelectionMotion = True

            Dim transitionPlan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.RowSelectionMove,
                                                                                                  0.0!,
                                                                                                  1.0!)
            ' When the motion system declines to animate, completion runs at once and resets the
            ' state, so the selection appears at its new row without a slide.
            If Not transitionPlan.ShouldAnimate Then
                CompleteCommandPaletteSelectionMotionFrame(Nothing)
                Return
            End If

            ' The runner invalidates on each tick, feeds frame values into the progress field, and
            ' resets all slide state on completion.
            _paletteSelectionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me,
                                                                          "DRAVOLIOCommandPalette.Selection",
                                                                          transitionPlan,
                                                                          Sub() InvalidateVisual(),
                                                                          Sub(frame As DRAVOLIOMotionFrame) ApplyCommandPaletteSelectionMotionFrame(frame),
                                                                          Sub(frame As DRAVOLIOMotionFrame) CompleteCommandPaletteSelectionMotionFrame(frame),
                                                                          Nothing)
            _paletteSelectionRunner.Start()
            InvalidateVisual()
        End Sub

        Private Sub ApplyCommandPaletteSelectionMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then
                Return
            End If

            ' Progress is clamped to the 0 to 1 range before the overlay interpolates with it.
            _paletteSelectionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            _hasPaletteSelectionMotion = True
            InvalidateVisual()
        End Sub

        Private Sub CompleteCommandPaletteSelectionMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            ' Disposes the runner and resets the indices, so
            ' ShouldSuppressCommandPaletteSelectionFill stops hiding the target row's own fill.
            StopCommandPaletteSelectionMotion(resetState:=True)
            InvalidateVisual()
        End Sub

        Private Sub StopCommandPaletteSelectionMotion(ByVal resetState As Boolean)
            If _paletteSelectionRunner IsNot Nothing Then
                _paletteSelectionRunner.Dispose()
                _paletteSelectionRunner = Nothing
            End If

            If resetState Then
                _paletteSelectionFromIndex = -1
                _paletteSelectionToIndex = -1
                _paletteSelectionProgress = 1.0!
                _hasPaletteSelectionMotion = False
            End If
        End Sub

        Private Function IsCommandPaletteSelectionMotionActive() As Boolean
            ' Requires both the flag and a runner that is still running; a stopped or disposed
            ' runner ends the slide even if the flag remains set.
            Return _hasPaletteSelectionMotion AndAlso _paletteSelectionRunner IsNot Nothing AndAlso _paletteSelectionRunner.IsRunning
        End Function

        Private Function ShouldSuppressCommandPaletteSelectionFill(ByVal index As Integer) As Boolean
            Return IsCommandPaletteSelectionMotionActive() AndAlso index = _paletteSelectionToIndex
        End Function

        Private Sub DrawCommandPaletteSelectionMotionOverlay(ByVal canvas As SKCanvas,
                                                            ByVal ctx As DRAVOLIOThemeContext,
                                                            ByVal rows As PaletteRow(),
                                                            ByVal plan As DRAVOLIOCommandPaletteLayoutPlan)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse plan Is Nothing OrElse rows Is Nothing OrElse Not IsCommandPaletteSelectionMotionActive() Then
                Return
            End If

            ' Row rectangles come from the rows being painted, so the overlay is drawn only when
            ' both the old and the new row are on screen; otherwise it is skipped for this frame.
            Dim fromRect As SKRect = ResolveCommandPaletteMotionRowRect(rows, _paletteSelectionFromIndex)
            Dim toRect As SKRect = ResolveCommandPaletteMotionRowRect(rows, _paletteSelectionToIndex)
            If fromRect.Width <= 1.0! OrElse fromRect.Height <= 1.0! OrElse toRect.Width <= 1.0! OrElse toRect.Height <= 1.0! Then
                Return
            End If

            Dim progress As Single = DRAVOLIOMotionSystem.ClampProgress(_paletteSelectionProgress)
            ' Interpolates linearly between the two row rectangles and snaps to pixels with dpi no
            ' lower than 0.64; the corner radius is at least 4 units.
            Dim overlayRect As SKRect = LerpRect(fromRect, toRect, progress)
            overlayRect = PixelSnap.SnapRect(overlayRect, System.Math.Max(0.64!, plan.Dpi))
            Dim overlayRadius As Single = System.Math.Max(4.0! * plan.Dpi, plan.RowRadiusPx)

            Using paint As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveAccentColor(ctx).WithAlpha(CByte(48)),
                .BlendMode = SKBlendMode.SrcOver
            }
                canvas.DrawRoundRect(overlayRect, overlayRadius, overlayRadius, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Looks rows up by rank index rather than array position and returns an empty rectangle
        ''' when the row is not painted.
        ''' </summary>
        Private Shared Function ResolveCommandPaletteMotionRowRect(ByVal rows As PaletteRow(), ByVal index As Integer) As SKRect
            If rows Is Nothing OrElse index < 0 Then
                Return SKRect.Empty
            End If

            For rowIndex As Integer = 0 To rows.Length - 1
                Dim row As PaletteRow = rows(rowIndex)
                If row IsNot Nothing AndAlso row.Index = index Then
                    Return row.BoundsPx
                End If
            Next

            Return SKRect.Empty
        End Function

        ''' <summary>
        ''' Interpolates each edge linearly: with tops of 100 and 148 and progress 0.25, the top is
        ''' 100 + 48 * 0.25 = 112.
        ''' </summary>
        Private Shared Function LerpRect(ByVal fromRect As SKRect,
                                         ByVal toRect As SKRect,
                                         ByVal progress As Single) As SKRect
            Dim clampedProgress As Single = DRAVOLIOMotionSystem.ClampProgress(progress)
            Return New SKRect(fromRect.Left + (toRect.Left - fromRect.Left) * clampedProgress,
                              fromRect.Top + (toRect.Top - fromRect.Top) * clampedProgress,
                              fromRect.Right + (toRect.Right - fromRect.Right) * clampedProgress,
                              fromRect.Bottom + (toRect.Bottom - fromRect.Bottom) * clampedProgress)
        End Function

        ''' <summary>
        ''' One ranked command as laid out by BuildRows. Index is its rank in the capped list,
        ''' BoundsPx is empty for rows built without bounds, and Score is the query score, which is
        ''' 1000 when the query is empty.
        ''' </summary>
        Private NotInheritable Class PaletteRow
            Friend Sub New(ByVal rowIndex As Integer,
                           ByVal rowEntry As DRAVOLIOCommandCatalogEntry,
                           ByVal rowEnabled As Boolean,
                           ByVal rowBoundsPx As SKRect,
                           ByVal rowScore As Integer,
                           ByVal rowIsRecent As Boolean)
                Me.Index = rowIndex
                Me.Entry = rowEntry
                Me.Enabled = rowEnabled
                Me.BoundsPx = rowBoundsPx
                Me.Score = rowScore
                Me.IsRecent = rowIsRecent
            End Sub

            Friend ReadOnly Property Index As Integer
            Friend ReadOnly Property Entry As DRAVOLIOCommandCatalogEntry
            Friend ReadOnly Property Enabled As Boolean
            Friend ReadOnly Property Score As Integer
            Friend ReadOnly Property IsRecent As Boolean
            ''' <summary>
            ''' The only settable member; the others are fixed at construction.
            ''' </summary>
            Friend Property BoundsPx As SKRect
        End Class
    End Class

End Namespace
