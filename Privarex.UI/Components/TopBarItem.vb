Imports SkiaSharp

Namespace Components
    ''' <summary>
    ''' Data container for a single top bar instance.
    ''' All coordinates are stored in device pixels (Px).
    ''' The top bar height is set via <see cref="ThemeController.TopBarHeight"/> and
    ''' does NOT accumulate into the surrounding layout, so multiple instances can overlay each other.
    ''' </summary>
    Friend NotInheritable Class TopBarItem

        ''' <summary>Window title text.</summary>
        Friend Property Title As String = "Privarex UI"

        ''' <summary>Geometry: full bar rectangle in device pixels.</summary>
        Friend Property BarRectPx As SKRect = SKRect.Empty

        ''' <summary>Geometry: drag grip rectangle in device pixels.</summary>
        Friend Property DragRectPx As SKRect = SKRect.Empty

        ''' <summary>Geometry: centred title text rectangle in device pixels.</summary>
        Friend Property TitleRectPx As SKRect = SKRect.Empty

        ''' <summary>
        ''' When false, the drag grip is inactive and title text is dimmed.
        ''' This is an interaction-capability flag, orthogonal to hover state.
        ''' </summary>
        Friend Property Enabled As Boolean = True

        ''' <summary>
        ''' True when the cursor is inside <see cref="DragRectPx"/>.
        ''' Interaction state — drives the <c>highlight</c> visual state along with <c>pressed</c>
        ''' and <c>disabled</c>.
        ''' </summary>
        Friend Property IsHoveringDragZone As Boolean = False

        ''' <summary>Geometry: logo icon rectangle in device pixels.</summary>
        Friend Property LogoRectPx As SKRect = SKRect.Empty

        ''' <summary>When true the service logo icon is drawn at the left of the bar.</summary>
        Friend Property ShowLogo As Boolean = False

        ''' <summary>
        ''' Optional per-bar material key override.
        ''' "auto" means the Manager resolves the effective material via priority chain
        ''' in <see cref="TopBarManager.GetEffectiveMaterialKey(TopBarItem)"/>.
        ''' Any other value is treated as an explicit participant key and takes immediate priority.
        ''' </summary>
        Friend Property SurfaceMaterialKey As String = "auto"

        ''' <summary>
        ''' Returns True when <paramref name="ptPx"/> falls within <see cref="DragRectPx"/>.
        ''' </summary>
        Friend Function HitTestDragZone(ptPx As SKPoint) As Boolean
            ' A bar whose geometry has not been laid out yet keeps DragRectPx at SKRect.Empty, so
            ' it never reports a hit and no drag can start before layout. The IsEmpty test also
            ' rejects rectangles of zero width or height, whatever their position.
            Return Not DragRectPx.IsEmpty AndAlso DragRectPx.Contains(ptPx.X, ptPx.Y)
        End Function
    End Class

End Namespace
