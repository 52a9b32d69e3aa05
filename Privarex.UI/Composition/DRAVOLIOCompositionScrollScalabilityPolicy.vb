' Judges whether a finite, non-virtualized scroll layout holds too many item placements, and
' formats diagnostic text for the result. ShouldBlock tests the higher thresholds and ShouldWarn
' tests the lower ones. ShouldWarn returns False whenever ShouldBlock is True, so at most one of
' them holds for a given input. Both require the content to actually overflow the viewport. The
' detail builders produce semicolon-separated key=value text, and the block detail extends the
' warning detail.
Imports System.Globalization

Namespace Composition
    Friend NotInheritable Class DRAVOLIOCompositionScrollScalabilityPolicy
        Friend Const NonVirtualizedScrollScalabilityWarningCode As String = "DRAVOLIOLayout.ScrollNonVirtualizedContent"
        Friend Const NonVirtualizedScrollScalabilityBlockCode As String = "DRAVOLIOLayout.ScrollNonVirtualizedContentBlocked"
        Friend Const RetainedScrollOwner As String = "DRAVOLIOVerticalScrollLayoutNode"
        Friend Const RetainedScrollPolicy As String = "RetainedFiniteCompositionScroll"
        Friend Const RequiredLargeContentOwner As String = "DataOrVirtualizationSurface"
        Friend Const RecommendedLargeContentRoute As String = "Use DRAVOLIODataGrid, DRAVOLIOListView, DRAVOLIOListBox, or another Privarex UI surface backed by DRAVOLIOVirtualizedItemsSystem for large repeated item sets."
        Friend Const DefaultPlacementWarningThreshold As Integer = 128
        Friend Const DefaultOffscreenWarningThreshold As Integer = 64
        Friend Const DefaultPlacementBlockThreshold As Integer = 1000
        Friend Const DefaultOffscreenBlockThreshold As Integer = 512

        ''' <summary>
        ''' The private constructor means the class is never instantiated; all its members are
        ''' shared.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function ShouldBlock(placementCount As Integer,
                                           offscreenPlacementCount As Integer,
                                           viewportHeight As Single,
                                           contentHeight As Single) As Boolean
            ' Either count reaching its threshold is enough: 1000 placements with 0 offscreen
            ' passes this gate, while 999 and 511 returns False.
            If placementCount < DefaultPlacementBlockThreshold AndAlso
                offscreenPlacementCount < DefaultOffscreenBlockThreshold Then
                Return False
            End If

            ' Counts alone never block; for example, 5000 placements in 400-high content with a
            ' 600-high viewport returns False.
            If Not IsOverflowing(viewportHeight, contentHeight) Then Return False

            Return True
        End Function

        Friend Shared Function ShouldWarn(placementCount As Integer,
                                          offscreenPlacementCount As Integer,
                                          viewportHeight As Single,
                                          contentHeight As Single) As Boolean
            ' Testing the block case first keeps warn and block exclusive: 1200 overflowing
            ' placements give a block but no warning.
            If ShouldBlock(placementCount, offscreenPlacementCount, viewportHeight, contentHeight) Then Return False

            ' For example, 128 placements or 64 offscreen placements can warn, but 127 and 63
            ' cannot.
            If placementCount < DefaultPlacementWarningThreshold AndAlso
                offscreenPlacementCount < DefaultOffscreenWarningThreshold Then
                Return False
            End If

            If Not IsOverflowing(viewportHeight, contentHeight) Then Return False

            Return True
        End Function

        Friend Shared Function BuildWarningDetail(placementCount As Integer,
                                                  offscreenPlacementCount As Integer,
                                                  viewportHeight As Single,
                                                  contentHeight As Single) As String
            ' Sizes use invariant culture with at most three decimals, so 812.34567 prints as
            ' "812.346" and 600 as "600"; NaN, infinite or negative sizes print as 0.
            Return "Placements=" & placementCount.ToString(CultureInfo.InvariantCulture) &
                "; OffscreenPlacements=" & offscreenPlacementCount.ToString(CultureInfo.InvariantCulture) &
                "; ViewportHeight=" & SafeSize(viewportHeight).ToString("0.###", CultureInfo.InvariantCulture) &
                "; ContentHeight=" & SafeSize(contentHeight).ToString("0.###", CultureInfo.InvariantCulture) &
                "; RetainedOwner=" & RetainedScrollOwner &
                "; Policy=" & RetainedScrollPolicy &
                "; VirtualizationOwner=" & RequiredLargeContentOwner &
                "; Recommendation=" & RecommendedLargeContentRoute
        End Function

        Friend Shared Function BuildBlockDetail(placementCount As Integer,
                                                offscreenPlacementCount As Integer,
                                                viewportHeight As Single,
                                                contentHeight As Single) As String
            ' The block text is the warning text plus two Action fields, so its leading fields
            ' match the warning format.
            Return BuildWarningDetail(placementCount,
                                      offscreenPlacementCount,
                                      viewportHeight,
                                      contentHeight) &
                "; Action=BlockedBeforeRetainedPlacementPublication" &
                "; ControlsLayerAction=BlockedBeforeControlsLayerMutation"
        End Function

        Private Shared Function IsOverflowing(viewportHeight As Single,
                                              contentHeight As Single) As Boolean
            ' A NaN, infinite, zero or negative size counts as no overflow, which makes both
            ' ShouldWarn and ShouldBlock return False.
            If Not IsFinitePositive(viewportHeight) Then Return False
            If Not IsFinitePositive(contentHeight) Then Return False

            ' The 0.5 margin absorbs rounding: 600.4 of content in a 600 viewport is not overflow,
            ' but 600.6 is.
            Return contentHeight > viewportHeight + 0.5F
        End Function

        Private Shared Function IsFinitePositive(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value) AndAlso value > 0.0F
        End Function

        Private Shared Function SafeSize(value As Single) As Single
            ' Clamping affects only the printed values, not the threshold decisions.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F

            Return value
        End Function
    End Class
End Namespace
