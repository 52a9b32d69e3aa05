' Wraps one virtualized-items controller for a single scroll axis and remembers the options it was
' built with, so callers can run Configure on every pass and pay for a rebuild only when an option
' actually changes. Configure must run before the other instance members do real work; until then
' they fall back to an empty plan, zero extent, -1, a zero scroll request or a no-op. After that,
' UpdateViewport produces and caches realization plans, and the hit-test and scroll helpers
' translate between pixels and indices through the controller. EvaluateEnvironment passes
' environment stamps to an auto-invalidation coordinator that is reset whenever the controller is
' replaced. The two shared helpers build those stamps and size revisions without touching instance
' state.
Option Strict On
Option Explicit On

Imports System
Imports System.Linq

Imports SkiaSharp

Imports Privarex.UI.RuntimeEnvironment
Imports Privarex.UI.Theming

Namespace Virtualization

    ''' <summary>
    ''' Shared virtualization consumer state for a single linearly windowed axis.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLinearVirtualizationConsumerCoordinator

        ''' <summary>
        ''' Auto-invalidation state; Configure resets it every time it replaces the controller, so
        ''' it starts fresh with each new controller.
        ''' </summary>
        Private ReadOnly _autoInvalidation As New DRAVOLIOVirtualizationAutoInvalidationCoordinator()
        Private _controller As DRAVOLIOVirtualizedItemsController = Nothing
        ''' <summary>
        ''' -1 placeholders for the last applied options; the unchanged check in Configure also
        ''' requires a controller, so the first Configure always builds one.
        ''' </summary>
        Private _itemCount As Integer = -1
        Private _estimatedItemExtentPx As Single = -1.0F
        Private _overscanItemCount As Integer = -1
        Private _axis As DRAVOLIOVirtualizationAxis = DRAVOLIOVirtualizationAxis.Vertical
        Private _extentStrategy As DRAVOLIOVirtualizationExtentStrategy = DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides
        ''' <summary>
        ''' Starts as an empty plan with zero extent, so LastPlan has a value before any Configure
        ''' or update.
        ''' </summary>
        Private _lastPlan As New DRAVOLIOVirtualizationRealizationPlan(
            DRAVOLIOVirtualizationRange.Empty,
            Array.Empty(Of DRAVOLIOVirtualizationItemRequest)(),
            0.0F,
            0,
            0,
            0)

        Friend ReadOnly Property LastPlan() As DRAVOLIOVirtualizationRealizationPlan
            Get
                Return _lastPlan
            End Get
        End Property

        Friend ReadOnly Property DiagnosticsSnapshot() As DRAVOLIOVirtualizationDiagnosticsSnapshot
            Get
                ' Nothing until Configure has created a controller.
                Return If(_controller IsNot Nothing, _controller.DiagnosticsSnapshot, Nothing)
            End Get
        End Property

        Friend ReadOnly Property HasController() As Boolean
            Get
                Return _controller IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Normalizes inputs before comparing them: negative counts become 0, the extent is made
        ''' non-negative and then at least 1 px, and undefined enum values fall back to Vertical and
        ''' EstimatedWithMeasuredOverrides. For example, Configure(-5, 0.4) is stored as 0 items of
        ''' 1 px with an overscan of 2.
        ''' </summary>
        Friend Sub Configure(
            itemCount As Integer,
            estimatedItemExtentPx As Single,
            Optional overscanItemCount As Integer = 2,
            Optional axis As DRAVOLIOVirtualizationAxis = DRAVOLIOVirtualizationAxis.Vertical,
            Optional extentStrategy As DRAVOLIOVirtualizationExtentStrategy =
                DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides
        )
            Dim normalizedItemCount As Integer = Math.Max(0, itemCount)
            Dim normalizedExtent As Single = Math.Max(1.0F, DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(estimatedItemExtentPx))
            Dim normalizedOverscan As Integer = Math.Max(0, overscanItemCount)
            Dim normalizedAxis As DRAVOLIOVirtualizationAxis =
                CType(If([Enum].IsDefined(GetType(DRAVOLIOVirtualizationAxis), axis), CInt(axis), CInt(DRAVOLIOVirtualizationAxis.Vertical)),
                      DRAVOLIOVirtualizationAxis)
            Dim normalizedExtentStrategy As DRAVOLIOVirtualizationExtentStrategy =
                CType(If([Enum].IsDefined(GetType(DRAVOLIOVirtualizationExtentStrategy), extentStrategy),
                         CInt(extentStrategy),
                         CInt(DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)),
                      DRAVOLIOVirtualizationExtentStrategy)

            ' Unchanged options, with the extent within 0.001 px, keep the existing controller
            ' together with whatever it has recorded and its auto-invalidation state.
            If _controller IsNot Nothing AndAlso
               _itemCount = normalizedItemCount AndAlso
               Math.Abs(_estimatedItemExtentPx - normalizedExtent) < 0.001F AndAlso
               _overscanItemCount = normalizedOverscan AndAlso
               _axis = normalizedAxis AndAlso
               _extentStrategy = normalizedExtentStrategy Then
                Return
            End If

            _itemCount = normalizedItemCount
            _estimatedItemExtentPx = normalizedExtent
            _overscanItemCount = normalizedOverscan
            _axis = normalizedAxis
            _extentStrategy = normalizedExtentStrategy

            ' Any change replaces the controller outright, which leaves behind extents recorded
            ' through the old one, and auto-invalidation is reset to match.
            _controller = New DRAVOLIOVirtualizedItemsController(
                New DRAVOLIOVirtualizationOptions(_itemCount, _estimatedItemExtentPx, _overscanItemCount, _axis, _extentStrategy))
            _autoInvalidation.Reset()
            ' The cached plan becomes empty but carries the new controller's total extent, so
            ' LastPlan reports the right total before the next UpdateViewport.
            _lastPlan = New DRAVOLIOVirtualizationRealizationPlan(
                DRAVOLIOVirtualizationRange.Empty,
                Array.Empty(Of DRAVOLIOVirtualizationItemRequest)(),
                ResolveTotalExtent(),
                0,
                0,
                0)
        End Sub

        Friend Function EvaluateEnvironment(
            stamp As DRAVOLIOVirtualizationEnvironmentStamp
        ) As DRAVOLIOVirtualizationInvalidationDecision
            ' Without a controller nothing is invalidated; a null stamp is replaced by the empty
            ' stamp so the decision still carries one.
            If _controller Is Nothing Then
                Return New DRAVOLIOVirtualizationInvalidationDecision(
                    False,
                    DRAVOLIOVirtualizationInvalidationReason.None,
                    Nothing,
                    If(stamp, DRAVOLIOVirtualizationEnvironmentStamp.Empty))
            End If

            Return _autoInvalidation.Evaluate(stamp, _controller)
        End Function

        Friend Function UpdateViewport(
            offsetPx As Single,
            viewportExtentPx As Single
        ) As DRAVOLIOVirtualizationRealizationPlan
            ' Unlike the plan Configure leaves behind, this fallback reports zero total extent.
            If _controller Is Nothing Then
                _lastPlan = New DRAVOLIOVirtualizationRealizationPlan(
                    DRAVOLIOVirtualizationRange.Empty,
                    Array.Empty(Of DRAVOLIOVirtualizationItemRequest)(),
                    0.0F,
                    0,
                    0,
                    0)
                Return _lastPlan
            End If

            ' Each call replaces LastPlan with the controller's result for this viewport.
            _lastPlan = _controller.Update(
                New DRAVOLIOVirtualizationViewport(offsetPx, viewportExtentPx))
            Return _lastPlan
        End Function

        Friend Function ResolveTotalExtent() As Single
            Return If(_controller IsNot Nothing, _controller.TotalExtentPx(), 0.0F)
        End Function

        ''' <summary>
        ''' Maps a y coordinate to an item index, or -1. The point must be finite and lie within
        ''' contentTop..contentBottom, both ends inclusive. It is turned into a content offset by
        ''' adding the scroll offset: contentTop 40, pointY 100 and viewport offset 500 give 560.
        ''' The controller's answer is then checked against that item's own offset and extent, so an
        ''' offset the returned item does not actually span yields -1.
        ''' </summary>
        Friend Function ResolveIndexAtPointY(
            pointY As Single,
            contentTopPx As Single,
            contentBottomPx As Single,
            viewportOffsetPx As Single
        ) As Integer
            If _controller Is Nothing Then
                Return -1
            End If

            If Not DRAVOLIOVirtualizationNumericGuard.IsFinite(pointY) Then
                Return -1
            End If

            If pointY < contentTopPx OrElse pointY > contentBottomPx Then
                Return -1
            End If

            Dim contentOffsetPx As Single =
                viewportOffsetPx + Math.Max(0.0F, pointY - contentTopPx)
            Dim totalExtentPx As Single = _controller.TotalExtentPx()
            If totalExtentPx <= 0.0F OrElse contentOffsetPx < 0.0F OrElse contentOffsetPx >= totalExtentPx Then
                Return -1
            End If

            Dim itemIndex As Integer = _controller.ResolveIndexAtOffset(contentOffsetPx)
            ' _itemCount is the normalized count from Configure and bounds any index the
            ' controller returns.
            If itemIndex < 0 OrElse itemIndex >= _itemCount Then
                Return -1
            End If

            Dim itemOffsetPx As Single = _controller.ResolveOffsetForIndex(itemIndex)
            Dim itemEndPx As Single = itemOffsetPx + _controller.ResolveExtentForIndex(itemIndex)
            If contentOffsetPx < itemOffsetPx OrElse contentOffsetPx >= itemEndPx Then
                Return -1
            End If

            Return itemIndex
        End Function

        Friend Function CreateScrollToIndexRequest(
            index As Integer,
            viewportOffsetPx As Single,
            viewportExtentPx As Single,
            Optional alignment As DRAVOLIOVirtualizationAlignment = DRAVOLIOVirtualizationAlignment.Nearest
        ) As DRAVOLIOVirtualizationScrollRequest
            If _controller Is Nothing Then
                ' Without a controller a zero request is returned that keeps the caller's
                ' alignment.
                Return New DRAVOLIOVirtualizationScrollRequest(0, 0.0F, alignment, 0.0F)
            End If

            Return _controller.CreateScrollToIndexRequest(
                index,
                New DRAVOLIOVirtualizationViewport(viewportOffsetPx, viewportExtentPx),
                alignment)
        End Function

        ''' <summary>
        ''' Ignored until Configure has run; measurements go to the current controller only, so a
        ''' later rebuild does not carry them over.
        ''' </summary>
        Friend Sub RecordMeasuredExtent(index As Integer, extentPx As Single)
            If _controller Is Nothing Then
                Return
            End If

            _controller.RecordMeasuredExtent(index, extentPx)
        End Sub

        Friend Function TryGetMeasuredExtent(index As Integer, ByRef extentPx As Single) As Boolean
            ' Cleared first so the no-controller path reports 0.
            extentPx = 0.0F

            If _controller Is Nothing Then
                Return False
            End If

            Return _controller.TryGetMeasuredExtent(index, extentPx)
        End Function

        Friend Sub InvalidateMeasurements(reason As DRAVOLIOVirtualizationInvalidationReason)
            If _controller Is Nothing Then
                Return
            End If

            _controller.InvalidateMeasurements(reason)
        End Sub

        ''' <summary>
        ''' Shared helper: builds an environment stamp from the theme context plus the caller's
        ''' revisions and viewport extent, for use with EvaluateEnvironment.
        ''' </summary>
        Friend Shared Function CreateEnvironmentStamp(
            ctx As DRAVOLIOThemeContext,
            itemCollectionRevision As Integer,
            controlSizeRevision As Integer,
            viewportExtentPx As Single
        ) As DRAVOLIOVirtualizationEnvironmentStamp
            Return DRAVOLIORuntimeEnvironmentStampBuilder.FromThemeContext(ctx).Build().ToVirtualizationStamp(
                itemCollectionRevision,
                controlSizeRevision,
                viewportExtentPx)
        End Function

        ''' <summary>
        ''' Folds the control's width and height into one integer, so a size change appears as a
        ''' revision change in the stamp.
        ''' </summary>
        Friend Shared Function ResolveControlSizeRevision(widthPx As Single, heightPx As Single) As Integer
            Return DRAVOLIOVirtualizationSizeRevision.Encode(widthPx, heightPx)
        End Function

    End Class

End Namespace
