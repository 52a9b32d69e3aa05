' Answers layout queries with a size computed from constant measurements rather than from the
' items or the title. The preferred and minimum layout sizes both call MeasureIntrinsicSize with
' the view's SizeIntent, then take its DesiredSize or its MinSize.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Layout
Imports Privarex.UI.Composition
Imports SkiaSharp

Namespace Components
    Partial Public NotInheritable Class DRAVOLIOMasterDetailView

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function


        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                ' A missing measure context still produces a usable size context through
                ' EnsureContext.
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizingContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' The sizes are constants: 820x520, 260x200, and 1280 wide with unbounded height, plus
            ' a uniform 16 inset. Only the intent and the context vary between calls, so the
            ' result never depends on item count or text length.
            Return DRAVOLIOSizeResolver.FromMeasured(
                New SKSize(820.0F, 520.0F),
                New SKSize(260.0F, 200.0F),
                New SKSize(1280.0F, Single.PositiveInfinity),
                intent,
                sizingContext,
                True,
                True,
                New DRAVOLIOLayoutInset(16.0F, 16.0F, 16.0F, 16.0F),
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

    End Class
End Namespace
