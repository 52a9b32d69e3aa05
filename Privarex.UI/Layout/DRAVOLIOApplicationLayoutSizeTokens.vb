Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Unscaled (dip) paddings and gallery tile sizes of application pages and surfaces. Callers
    ''' apply the size profile.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationLayoutSizeTokens

        ''' <summary>
        ''' The private constructor keeps this holder of shared token functions from being
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each token is a function that builds a new value on every call, so a caller that changes
        ''' the inset it receives does not affect later callers.
        ''' </summary>
        Friend Shared Function PagePadding() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(16.0F)
        End Function

        Friend Shared Function ApplicationSurfaceOuterPaddingInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(12.0F)
        End Function

        Friend Shared Function ApplicationSurfaceCommandBackgroundPaddingInset() As DRAVOLIOLayoutInset
            ' This is the only inset here built from four arguments: 8 and 6 alternate across the
            ' positions.
            Return New DRAVOLIOLayoutInset(8.0F, 6.0F, 8.0F, 6.0F)
        End Function

        Friend Shared Function ApplicationSurfaceRegionBackgroundPaddingInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(10.0F)
        End Function

        ''' <summary>
        ''' Tile sizes grow in both width and height from compact (160 x 120) through default, large
        ''' and preview to hero (480 x 280). Hero is the only one wider than 1.5 times its height.
        ''' </summary>
        Friend Shared Function GalleryCompactTileSize() As SKSize
            Return New SKSize(160.0F, 120.0F)
        End Function

        Friend Shared Function GalleryDefaultTileSize() As SKSize
            Return New SKSize(220.0F, 160.0F)
        End Function

        Friend Shared Function GalleryLargeTileSize() As SKSize
            Return New SKSize(280.0F, 200.0F)
        End Function

        Friend Shared Function GalleryPreviewTileSize() As SKSize
            Return New SKSize(320.0F, 240.0F)
        End Function

        Friend Shared Function GalleryHeroTileSize() As SKSize
            Return New SKSize(480.0F, 280.0F)
        End Function

    End Class

End Namespace
