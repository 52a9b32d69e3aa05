' Holds the mutable state of one tooltip. The timeline reads and writes it each frame for
' visibility, timing and anchor easing. The layout engine reads its text and anchor and caches
' placement and panel geometry on it. Pending show and hide requests carry start timestamps that
' the timeline compares with the current time.
Imports SkiaSharp

Namespace Controls
    Friend NotInheritable Class DRAVOLIOTooltipState
        Friend IsOpen As Boolean
        Friend Opacity As Single = 0S
        Friend TargetOpacity As Single = 0S
        Friend WantsVisible As Boolean

        ''' <summary>
        ''' AnchorClientPx is the target position; SmoothAnchorClientPx trails behind it and is the
        ''' position layout uses.
        ''' </summary>
        Friend AnchorClientPx As SKPoint
        Friend SmoothAnchorClientPx As SKPoint
        Friend HasAnchor As Boolean
        Friend LastPointerClientPx As SKPoint

        Friend HoverRectClientPx As SKRect = SKRect.Empty
        Friend HasHoverRect As Boolean
        Friend LastPanelRectPx As SKRect = SKRect.Empty
        ''' <summary>
        ''' Starts at Top and survives hiding, so the next opening first tries the side used last.
        ''' </summary>
        Friend LastPlacement As DRAVOLIOTooltip.TooltipPlacement = DRAVOLIOTooltip.TooltipPlacement.Top
        Friend LastTextMaxWidthPx As Single = 0S

        Friend PendingShow As Boolean
        Friend PendingShowText As String = String.Empty
        Friend PendingShowStartedUtc As DateTime = DateTime.MinValue
        Friend PendingHide As Boolean
        Friend PendingHideStartedUtc As DateTime = DateTime.MinValue

        Friend VisibleText As String = String.Empty

        Friend ViewportBoundsPx As SKRect = SKRect.Empty
        Friend HasViewportBoundsPx As Boolean

        ''' <summary>
        ''' Resets visibility, text, cached geometry and anchor points at once, without a fade. The
        ''' pending flags, the hover rect, the viewport and LastPlacement are left as they are.
        ''' </summary>
        Friend Sub CompleteHiddenState()
            IsOpen = False
            TargetOpacity = 0S
            Opacity = 0S
            VisibleText = String.Empty
            PendingShowText = String.Empty
            LastPanelRectPx = SKRect.Empty
            LastTextMaxWidthPx = 0S
            AnchorClientPx = SKPoint.Empty
            SmoothAnchorClientPx = SKPoint.Empty
            LastPointerClientPx = SKPoint.Empty
            HasAnchor = False
        End Sub

        Friend Sub ClearHoverRect()
            HasHoverRect = False
            HoverRectClientPx = SKRect.Empty
        End Sub

        ''' <summary>
        ''' Bounds of 1 px or less in either direction are treated as no viewport, which matches the
        ''' check layout applies before using them.
        ''' </summary>
        Friend Sub SetViewportBoundsPx(boundsPx As SKRect)
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1S OrElse boundsPx.Height <= 1S Then
                HasViewportBoundsPx = False
                ViewportBoundsPx = SKRect.Empty
                Return
            End If

            HasViewportBoundsPx = True
            ViewportBoundsPx = boundsPx
        End Sub

        Friend Sub ClearViewportBoundsPx()
            HasViewportBoundsPx = False
            ViewportBoundsPx = SKRect.Empty
        End Sub

        ''' <summary>
        ''' Text already shown takes precedence. While a show is pending, its text is returned so
        ''' the panel can be laid out before it appears.
        ''' </summary>
        Friend Function GetRenderedTooltipText() As String
            If Not String.IsNullOrWhiteSpace(VisibleText) Then Return VisibleText
            If PendingShow Then Return PendingShowText
            Return String.Empty
        End Function
    End Class
End Namespace
