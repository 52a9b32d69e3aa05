' Runs a host's composition pass: a layout tree, supplied directly or through a factory, is
' measured against the root host's logical viewport, arranged with offsets read from a scroll
' state, and handed to a layout applier that places the controls. Each attempt records a success
' flag and a snapshot of diagnostics, then raises Applied. Scroll changes, whether from pointer
' routing or from scroll requests returned by arrange, re-arrange the retained last tree without
' running the factory again. Clear and Dispose detach applied content through the same applier and
' drop the retained tree. The facade class at the end forwards builder calls to
' DRAVOLIOComposition and show, rebuild and clear calls to the runtime.
Option Strict On

Imports System.Globalization
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host
Imports Privarex.UI.Theming

Namespace Composition
    ''' <summary>
    ''' Host-scoped composition runtime.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCompositionHostRuntime
        Implements IDisposable

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _applier As DRAVOLIOLayoutApplier
        Private ReadOnly _layout As DRAVOLIOHostLayoutFacade
        Private ReadOnly _page As DRAVOLIOHostPageFacade
        Private ReadOnly _screen As DRAVOLIOHostScreenFacade
        ''' <summary>
        ''' Built once per instance from its hash code, for example "Host.1234.", and passed to
        ''' every scroll state call so that clearing, hit testing and rendering stay scoped to this
        ''' host.
        ''' </summary>
        Private ReadOnly _scrollKeyPrefix As String
        ''' <summary>
        ''' Receives RearrangeLastLayoutForScroll as a callback, so the scroll state can ask for a
        ''' re-arrange of the retained tree.
        ''' </summary>
        Private ReadOnly _scrollState As DRAVOLIOCompositionScrollState
        ''' <summary>
        ''' SetLayout wraps a fixed node in a lambda, so RebuildCurrent returns that same node
        ''' instance on every rebuild.
        ''' </summary>
        Private _layoutFactory As Func(Of IMASLayoutNode)
        ''' <summary>
        ''' Tree reused by scroll re-arranges; when it is Nothing, RearrangeLastLayoutForScroll
        ''' falls back to RebuildCurrent.
        ''' </summary>
        Private _lastLayout As IMASLayoutNode
        ''' <summary>
        ''' An upper bound of -1 creates a zero-length array, so LastDiagnostics returns an empty
        ''' array, not Nothing, before the first apply.
        ''' </summary>
        Private _lastDiagnostics() As DRAVOLIOLayoutDiagnostic = New DRAVOLIOLayoutDiagnostic(-1) {}
        Private _lastApplySucceeded As Boolean = True
        Private _disposed As Boolean

        Friend Event Applied As EventHandler(Of DRAVOLIOCompositionAppliedEventArgs)

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
            _scrollKeyPrefix = "Host." & GetHashCode().ToString(CultureInfo.InvariantCulture) & "."
            ' The callback reads _lastLayout, which starts as Nothing; a call before any layout is
            ' set goes to RebuildCurrent, which returns True while no factory exists.
            _scrollState = New DRAVOLIOCompositionScrollState(AddressOf RearrangeLastLayoutForScroll)
            _applier = New DRAVOLIOLayoutApplier()
            _layout = New DRAVOLIOHostLayoutFacade(Me)
            _page = New DRAVOLIOHostPageFacade(Me)
            _screen = New DRAVOLIOHostScreenFacade(Me)
        End Sub

        Friend ReadOnly Property Layout As DRAVOLIOHostLayoutFacade
            Get
                Return _layout
            End Get
        End Property

        Friend ReadOnly Property Page As DRAVOLIOHostPageFacade
            Get
                Return _page
            End Get
        End Property

        Friend ReadOnly Property Screen As DRAVOLIOHostScreenFacade
            Get
                Return _screen
            End Get
        End Property

        Friend ReadOnly Property LastDiagnostics As DRAVOLIOLayoutDiagnostic()
            Get
                ' Returns a shallow copy of the array, so callers and Applied handlers cannot
                ' replace entries in the stored snapshot.
                Return CType(_lastDiagnostics.Clone(), DRAVOLIOLayoutDiagnostic())
            End Get
        End Property

        Friend ReadOnly Property LastApplySucceeded As Boolean
            Get
                Return _lastApplySucceeded
            End Get
        End Property

        Friend ReadOnly Property ScrollKeyPrefix As String
            Get
                Return _scrollKeyPrefix
            End Get
        End Property

        Friend Function BuildScrollKey(scrollKey As String) As String
            ' A Nothing or whitespace key maps to "Page.Form"; otherwise the trimmed key is
            ' appended, so " List " becomes prefix & "List".
            Dim leaf As String = (If(scrollKey, String.Empty)).Trim()
            If leaf.Length = 0 Then leaf = "Page.Form"
            Return _scrollKeyPrefix & leaf
        End Function

        Friend ReadOnly Property HasLayoutFactory As Boolean
            Get
                Return _layoutFactory IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Passing Nothing removes the factory and clears applied content; any other node becomes a
        ''' constant factory and is applied immediately.
        ''' </summary>
        Friend Function SetLayout(layout As IMASLayoutNode) As Boolean
            If layout Is Nothing Then
                _layoutFactory = Nothing
                Return Clear()
            End If

            _layoutFactory = Function() layout
            Return RebuildCurrent()
        End Function

        Friend Function SetLayoutFactory(factory As Func(Of IMASLayoutNode), Optional applyImmediately As Boolean = True) As Boolean
            ' The factory is stored before the null check, so Nothing also erases the previous
            ' factory before Clear runs.
            _layoutFactory = factory
            If factory Is Nothing Then Return Clear()
            ' With deferred apply, returns True without measuring, and LastApplySucceeded and the
            ' diagnostics stay unchanged.
            If Not applyImmediately Then Return True
            Return RebuildCurrent()
        End Function

        Friend Function RebuildCurrent() As Boolean
            If _disposed Then Return False
            ' Having no factory counts as success; nothing is measured or applied and no Applied
            ' event is raised.
            If _layoutFactory Is Nothing Then Return True

            Dim builtLayout As IMASLayoutNode = Nothing
            Dim diagnostics As New DRAVOLIOLayoutDiagnosticBag()
            Try
                ' Begin and End bracket the factory call; the inner Finally runs End even when the
                ' factory throws, and the outer Catch turns any exception into a diagnostic.
                _page.BeginLayoutFactoryBuild()
                Try
                    builtLayout = _layoutFactory.Invoke()
                Finally
                    _page.EndLayoutFactoryBuild()
                End Try
            Catch ex As Exception
                diagnostics.AddError(
                "DRAVOLIOComposition.LayoutFactoryException",
                "The Composition layout factory threw an exception.",
                ex.GetType().Name & ": " & ex.Message)
                ' On a factory failure, _lastLayout still holds the previous tree, so later scroll
                ' re-arranges keep working on it.
                SetLastResult(False, diagnostics)
                Return False
            End Try

            _lastLayout = builtLayout
            Return Apply(builtLayout)
        End Function

        Friend Function Apply(layout As IMASLayoutNode) As Boolean
            ' Set before validation, so passing Nothing also discards the retained tree, and the
            ' next scroll re-arrange goes through RebuildCurrent.
            _lastLayout = layout
            Dim diagnostics As New DRAVOLIOLayoutDiagnosticBag()
            Return ApplyInternal(layout, diagnostics)
        End Function

        Friend Function Clear() As Boolean
            If _disposed Then Return False
            ' The factory and the retained tree are dropped before the apply, so even a failed
            ' clear leaves nothing for a later rebuild to restore.
            _layoutFactory = Nothing
            _lastLayout = Nothing

            Dim diagnostics As New DRAVOLIOLayoutDiagnosticBag()
            Try
                _rootHost.EnsureThemeContextForComposition()
                Dim target As DRAVOLIOLayoutApplyTarget = DRAVOLIOLayoutApplyTarget.FromRootHost(_rootHost, 0.0F)
                ' A newly constructed arrange result, not one produced by a layout, is what the
                ' applier receives here.
                Dim arrangeResult As New DRAVOLIOLayoutArrangeResult()
                ' Scroll state owned by this host's prefix is cleared before the applier runs.
                _scrollState.ClearOwner(_scrollKeyPrefix)
                Dim succeeded As Boolean = _applier.Apply(target, arrangeResult, diagnostics)
                ' The page facade's text recipe cache is cleared only after the applier has run.
                _page.ClearTextRecipeCache()
                SetLastResult(succeeded, diagnostics)
                Return succeeded
            Catch ex As Exception
                diagnostics.AddError(
                "DRAVOLIOComposition.ClearException",
                "Composition clear failed.",
                ex.GetType().Name & ": " & ex.Message)
                SetLastResult(False, diagnostics)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Measure, arrange, scroll resolution and an optional second arrange each check for
        ''' errors, so the applier is reached only when the bag holds none.
        ''' </summary>
        Private Function ApplyInternal(layout As IMASLayoutNode, diagnostics As DRAVOLIOLayoutDiagnosticBag) As Boolean
            If _disposed Then
                diagnostics.AddError("DRAVOLIOComposition.ApplyAfterDispose", "Composition apply was called after dispose.", "")
                SetLastResult(False, diagnostics)
                Return False
            End If
            If layout Is Nothing Then
                diagnostics.AddError("DRAVOLIOComposition.NullLayout", "Composition apply failed because the layout node is Nothing.", "")
                SetLastResult(False, diagnostics)
                Return False
            End If

            Try
                _rootHost.EnsureThemeContextForComposition()
                Dim target As DRAVOLIOLayoutApplyTarget = DRAVOLIOLayoutApplyTarget.FromRootHost(_rootHost, 0.0F)
                ' The same theme-derived size integration feeds both the measure and arrange
                ' contexts, so both passes use the same sizing rules.
                Dim integration = Privarex.UI.Layout.DRAVOLIOSizeLayoutIntegrationGateway.FromTheme(target.ThemeContext)
                Dim measureContext As New DRAVOLIOLayoutMeasureContext(
                New SkiaSharp.SKSize(target.ViewportLogical.Width, target.ViewportLogical.Height),
                integration,
                diagnostics)

                ' Measure reports problems only through the diagnostics bag, which is checked
                ' before any arrange.
                layout.Measure(measureContext)
                If diagnostics.HasErrors Then
                    SetLastResult(False, diagnostics)
                    Return False
                End If

                Dim arrangeContext As New DRAVOLIOLayoutArrangeContext(
                target.ViewportLogical,
                integration,
                diagnostics,
                AddressOf _scrollState.GetOffset)
                Dim arrangeResult As DRAVOLIOLayoutArrangeResult = layout.Arrange(arrangeContext)
                If ShouldBlockCompositionApply(arrangeResult, diagnostics, "DRAVOLIOComposition.ArrangeResultMissing") Then
                    SetLastResult(False, diagnostics)
                    Return False
                End If

                ' ApplyRequests returns True when offsets changed; the tree is then arranged once
                ' more so placements use the new offsets.
                Dim scrollChanged As Boolean = _scrollState.ApplyRequests(arrangeResult.ScrollRequests, _scrollKeyPrefix, target.ThemeContext)
                If scrollChanged Then
                    arrangeResult = layout.Arrange(arrangeContext)
                    If ShouldBlockCompositionApply(arrangeResult, diagnostics, "DRAVOLIOComposition.ArrangeResultMissingAfterScroll") Then
                        SetLastResult(False, diagnostics)
                        Return False
                    End If
                    ' The result of the second ApplyRequests is ignored, so at most two arranges
                    ' happen per apply, even if requests keep moving offsets.
                    _scrollState.ApplyRequests(arrangeResult.ScrollRequests, _scrollKeyPrefix, target.ThemeContext)
                End If
                ' Catches errors that ApplyRequests or the second arrange added to the bag.
                If diagnostics.HasErrors Then
                    SetLastResult(False, diagnostics)
                    Return False
                End If

                Dim succeeded As Boolean = _applier.Apply(target, arrangeResult, diagnostics)
                ' Success needs both the applier's result and a bag free of errors, since the
                ' applier may record errors while still returning True.
                SetLastResult(succeeded AndAlso Not diagnostics.HasErrors, diagnostics)
                If _lastApplySucceeded Then
                    ' A redraw is requested here only when scroll offsets changed during this
                    ' apply.
                    If scrollChanged Then _rootHost.RequestInvalidate()
                End If
                Return _lastApplySucceeded
            Catch ex As Exception
                diagnostics.AddError(
                "DRAVOLIOComposition.ApplyException",
                "Composition apply failed with an exception.",
                ex.GetType().Name & ": " & ex.Message)
                SetLastResult(False, diagnostics)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Reapplies the retained Composition tree after scroll state changes.
        ''' This method must preserve the current layout factory boundary; if no retained layout exists yet, rebuilding is the only
        ''' safe way to obtain a fresh root.
        ''' </summary>
        Private Function RearrangeLastLayoutForScroll() As Boolean
            ' Measure is not called, so arrange runs on the retained tree's existing measurement
            ' against the current viewport and offsets; the factory is not run.
            If _disposed Then Return False
            ' With no retained tree, the full factory path is the only way to get a root.
            If _lastLayout Is Nothing Then Return RebuildCurrent()

            Dim diagnostics As New DRAVOLIOLayoutDiagnosticBag()
            Try
                _rootHost.EnsureThemeContextForComposition()
                Dim target As DRAVOLIOLayoutApplyTarget = DRAVOLIOLayoutApplyTarget.FromRootHost(_rootHost, 0.0F)
                Dim integration = Privarex.UI.Layout.DRAVOLIOSizeLayoutIntegrationGateway.FromTheme(target.ThemeContext)
                Dim arrangeContext As New DRAVOLIOLayoutArrangeContext(
                target.ViewportLogical,
                integration,
                diagnostics,
                AddressOf _scrollState.GetOffset)

                Dim arrangeResult As DRAVOLIOLayoutArrangeResult = _lastLayout.Arrange(arrangeContext)
                If ShouldBlockCompositionApply(arrangeResult, diagnostics, "DRAVOLIOComposition.ScrollArrangeResultMissing") Then
                    SetLastResult(False, diagnostics)
                    Return False
                End If

                ' Same single extra arrange as in ApplyInternal: one re-arrange after an offset
                ' change, then the second request result is ignored.
                If _scrollState.ApplyRequests(arrangeResult.ScrollRequests, _scrollKeyPrefix, target.ThemeContext) Then
                    arrangeResult = _lastLayout.Arrange(arrangeContext)
                    If ShouldBlockCompositionApply(arrangeResult, diagnostics, "DRAVOLIOComposition.ScrollArrangeResultMissingAfterScroll") Then
                        SetLastResult(False, diagnostics)
                        Return False
                    End If
                    _scrollState.ApplyRequests(arrangeResult.ScrollRequests, _scrollKeyPrefix, target.ThemeContext)
                End If

                If diagnostics.HasErrors Then
                    SetLastResult(False, diagnostics)
                    Return False
                End If

                Dim succeeded As Boolean = _applier.Apply(target, arrangeResult, diagnostics)
                SetLastResult(succeeded AndAlso Not diagnostics.HasErrors, diagnostics)
                ' Unlike ApplyInternal, every successful re-arrange requests a redraw, since this
                ' path runs only because scroll state moved.
                If _lastApplySucceeded Then _rootHost.RequestInvalidate()
                Return _lastApplySucceeded
            Catch ex As Exception
                diagnostics.AddError(
                "DRAVOLIOComposition.ScrollRearrangeException",
                "Composition scroll rearrange failed and will require a full rebuild on the next host rebuild.",
                ex.GetType().Name & ": " & ex.Message)
                SetLastResult(False, diagnostics)
                Return False
            End Try
        End Function

        Private Shared Function ShouldBlockCompositionApply(
        arrangeResult As DRAVOLIOLayoutArrangeResult,
        diagnostics As DRAVOLIOLayoutDiagnosticBag,
        code As String) As Boolean
            ' Any existing error blocks the apply even when an arrange result exists, so earlier
            ' measure or arrange errors stop the applier.
            If diagnostics IsNot Nothing AndAlso diagnostics.HasErrors Then Return True
            If arrangeResult IsNot Nothing Then Return False

            If diagnostics IsNot Nothing Then
                ' A missing result records an error under the caller's code, or the default code
                ' when that is blank; with a Nothing bag it still returns True but records
                ' nothing.
                diagnostics.AddError(
                                If(String.IsNullOrWhiteSpace(code), "DRAVOLIOComposition.ArrangeResultMissing", code),
                                "Composition layout did not produce an arrange result.",
                                "Composition must fail before ControlsLayer mutation when Measure/Arrange cannot produce verified placements.")
            End If

            Return True
        End Function

        Private Sub SetLastResult(succeeded As Boolean, diagnostics As DRAVOLIOLayoutDiagnosticBag)
            _lastApplySucceeded = succeeded
            ' A Nothing bag is stored as an empty array, so LastDiagnostics never returns Nothing.
            _lastDiagnostics = If(diagnostics, New DRAVOLIOLayoutDiagnosticBag()).ToArray()
            ' Raised synchronously after each recorded outcome, failures included; handlers get a
            ' copy through LastDiagnostics, not the stored array.
            RaiseEvent Applied(Me, New DRAVOLIOCompositionAppliedEventArgs(_lastApplySucceeded, LastDiagnostics))
        End Sub

        ' ─────────────────────────────────────────────────────────
        '  ControlsLayer pointer routing
        ' ─────────────────────────────────────────────────────────

        Friend Function RoutePointerWheel(pointLogical As SkiaSharp.SKPoint, delta As Integer) As Boolean
            If _disposed Then Return False
            ' Returns False when the scroll state does not take the wheel, so the caller can route
            ' it elsewhere; after that, True is returned whatever the re-arrange's outcome, which
            ' shows only in LastApplySucceeded and Applied.
            If Not _scrollState.TryWheelAt(_scrollKeyPrefix, pointLogical, delta) Then Return False
            RearrangeLastLayoutForScroll()
            Return True
        End Function

        Friend Function RoutePointerDown(pointLogical As SkiaSharp.SKPoint) As Boolean
            If _disposed Then Return False
            ' A press taken by the scroll state re-arranges the tree just like a wheel step.
            If Not _scrollState.TryPointerDownAt(_scrollKeyPrefix, pointLogical) Then Return False
            RearrangeLastLayoutForScroll()
            Return True
        End Function

        Friend Function RoutePointerMove(pointLogical As SkiaSharp.SKPoint) As Boolean
            If _disposed Then Return False
            ' Moves taken by the scroll state re-arrange the retained tree, so content placement
            ' follows the new offsets.
            If Not _scrollState.TryPointerMoveAt(_scrollKeyPrefix, pointLogical) Then Return False
            RearrangeLastLayoutForScroll()
            Return True
        End Function

        Friend Function RoutePointerUp(pointLogical As SkiaSharp.SKPoint) As Boolean
            If _disposed Then Return False
            If Not _scrollState.TryPointerUpAt(_scrollKeyPrefix, pointLogical) Then Return False
            ' Release, leave and cancel only request a redraw; the tree is not re-arranged on
            ' these paths.
            _rootHost.RequestInvalidate()
            Return True
        End Function

        Friend Function RoutePointerLeave() As Boolean
            If _disposed Then Return False
            If Not _scrollState.PointerLeave(_scrollKeyPrefix) Then Return False
            _rootHost.RequestInvalidate()
            Return True
        End Function

        Friend Function RoutePointerCancel() As Boolean
            If _disposed Then Return False
            If Not _scrollState.CancelPointerCapture(_scrollKeyPrefix) Then Return False
            _rootHost.RequestInvalidate()
            Return True
        End Function

        Friend Sub RenderScrollIndicators(canvas As SkiaSharp.SKCanvas, ctx As DRAVOLIOThemeContext)
            If _disposed Then Return
            ' Draws this host's scroll indicators on the given canvas and theme context; nothing
            ' is drawn once disposed.
            _scrollState.RenderIndicators(_scrollKeyPrefix, canvas, ctx)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' A second Dispose returns at once; _disposed is set only at the end, so other methods
            ' still run during cleanup.
            If _disposed Then Return

            Dim diagnostics As New DRAVOLIOLayoutDiagnosticBag()
            Dim succeeded As Boolean = False
            Try
                _rootHost.EnsureThemeContextForComposition()
                ' Scroll state and the text recipe cache are cleared before the applier detaches
                ' the controls it owns from the target.
                _scrollState.ClearOwner(_scrollKeyPrefix)
                _page.ClearTextRecipeCache()
                Dim target As DRAVOLIOLayoutApplyTarget = DRAVOLIOLayoutApplyTarget.FromRootHost(_rootHost, 0.0F)
                succeeded = _applier.DisposeWithTarget(target, diagnostics)
                If Not succeeded Then
                    ' When the applier cannot detach through the target, it still releases
                    ' ownership through this fallback, with faults recorded in the same bag.
                    _applier.ReleaseOwnershipAfterRootShutdownDetachFault(diagnostics)
                End If
            Catch ex As Exception
                diagnostics.AddError(
                "DRAVOLIOComposition.DisposeCleanupException",
                "Composition dispose cleanup failed before owned controls were fully detached.",
                ex.GetType().Name & ": " & ex.Message)
                ' The exception is recorded and then swallowed, so Dispose never lets it escape.
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "Dispose")
            Finally
                ' Runs even if cleanup throws, so the factory closure and the retained tree are
                ' dropped on every path.
                ReleaseRetainedLayoutReferencesForDispose()
            End Try

            ' A clean dispose raises no Applied event; only a failure records a result and
            ' notifies handlers.
            If Not succeeded OrElse diagnostics.HasErrors Then
                SetLastResult(False, diagnostics)
            End If
            _disposed = True
        End Sub

        Private Sub ReleaseRetainedLayoutReferencesForDispose()
            _layoutFactory = Nothing
            _lastLayout = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Builder helpers forward to DRAVOLIOComposition, and Show, ShowFactory, Rebuild and Clear
    ''' forward to the runtime that owns this facade.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOHostLayoutFacade
        Private ReadOnly _runtime As DRAVOLIOCompositionHostRuntime

        Friend Sub New(runtime As DRAVOLIOCompositionHostRuntime)
            If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
            _runtime = runtime
        End Sub

        Friend Function Item(control As DRAVOLIOControlBase,
                         Optional width As DRAVOLIOSizePolicy = Nothing,
                         Optional height As DRAVOLIOSizePolicy = Nothing,
                         Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                         Optional margin As DRAVOLIOLayoutThickness = Nothing,
                         Optional key As String = "") As DRAVOLIOLayoutItem
            ' Items built here always pass Borrowed ownership, unlike the other builders, which
            ' pass no ownership argument.
            Return DRAVOLIOComposition.Item(control, width, height, alignment, margin, key, DRAVOLIOLayoutControlOwnership.Borrowed)
        End Function

        Friend Function NodeItem(node As IMASLayoutNode,
                             Optional width As DRAVOLIOSizePolicy = Nothing,
                             Optional height As DRAVOLIOSizePolicy = Nothing,
                             Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                             Optional margin As DRAVOLIOLayoutThickness = Nothing,
                             Optional key As String = "") As DRAVOLIOLayoutItem
            Return DRAVOLIOComposition.NodeItem(node, width, height, alignment, margin, key)
        End Function

        Friend Function Spacer(Optional preferredWidth As Single = 0.0F,
                           Optional preferredHeight As Single = 0.0F) As IMASLayoutNode
            Return DRAVOLIOComposition.Spacer(preferredWidth, preferredHeight)
        End Function

        Friend Function Vertical(children As IEnumerable(Of DRAVOLIOLayoutItem),
                             Optional spacing As Single = 0.0F,
                             Optional padding As DRAVOLIOLayoutThickness = Nothing,
                             Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch) As IMASLayoutNode
            Return DRAVOLIOComposition.Vertical(children, spacing, padding, alignment)
        End Function

        Friend Function Horizontal(children As IEnumerable(Of DRAVOLIOLayoutItem),
                               Optional spacing As Single = 0.0F,
                               Optional padding As DRAVOLIOLayoutThickness = Nothing,
                               Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch) As IMASLayoutNode
            Return DRAVOLIOComposition.Horizontal(children, spacing, padding, alignment)
        End Function

        Friend Function Dock(children As IEnumerable(Of DRAVOLIOLayoutItem),
                         Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Return DRAVOLIOComposition.Dock(children, padding)
        End Function

        Friend Function Show(layout As IMASLayoutNode) As Boolean
            ' Show(Nothing) clears the host and drops the factory, like Clear, through SetLayout.
            Return _runtime.SetLayout(layout)
        End Function

        Friend Function ShowFactory(factory As Func(Of IMASLayoutNode), Optional applyImmediately As Boolean = True) As Boolean
            ' With applyImmediately False the factory is only stored; a later Rebuild call applies
            ' it.
            Return _runtime.SetLayoutFactory(factory, applyImmediately)
        End Function

        Friend Function Rebuild() As Boolean
            Return _runtime.RebuildCurrent()
        End Function

        Friend Function Clear() As Boolean
            Return _runtime.Clear()
        End Function
    End Class

End Namespace
