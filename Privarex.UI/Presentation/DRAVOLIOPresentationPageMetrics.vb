' Supplies the size each part of a presentation page is laid out with, as shared functions
' returning DRAVOLIOSize values. Most start from FillWidth and add a fixed height offset. Only
' BodySurfaceSize defers to the application layer: it maps the presentation surface kind onto
' DRAVOLIOApplicationControlSurfaceSizeKind and lets DRAVOLIOApplicationLayoutPolicy resolve the
' size.
Imports Privarex.UI.Layout

Namespace Presentation
    Friend NotInheritable Class DRAVOLIOPresentationPageMetrics
        ''' <summary>
        ''' The private constructor stops instances from being created outside the class, so every
        ''' member is reached through the type as Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function HeaderTitleSize() As DRAVOLIOSize
            ' At 44, this is the largest height offset among the FillWidth-based sizes here; the
            ' others are 12, 10 and 8.
            Return DRAVOLIOSize.FillWidth.OffsetHeight(44.0F)
        End Function

        Friend Shared Function HeaderDescriptionSize() As DRAVOLIOSize
            Return DRAVOLIOSize.FillWidth.OffsetHeight(12.0F)
        End Function

        Friend Shared Function SectionHeadingSize() As DRAVOLIOSize
            Return DRAVOLIOSize.FillWidth.OffsetHeight(8.0F)
        End Function

        Friend Shared Function SectionDescriptionSize() As DRAVOLIOSize
            Return DRAVOLIOSize.FillWidth.OffsetHeight(10.0F)
        End Function

        Friend Shared Function BodyFullWidthSize() As DRAVOLIOSize
            ' The only size here taken as plain FillWidth with no height offset.
            Return DRAVOLIOSize.FillWidth
        End Function

        Friend Shared Function NarrativePaneSize() As DRAVOLIOSize
            Return DRAVOLIOSize.FillWidth.OffsetHeight(8.0F)
        End Function

        ''' <summary>
        ''' The result is whatever the application policy returns for the mapped kind, so a
        ''' presentation surface and an application surface of the same kind get the same size.
        ''' </summary>
        Friend Shared Function BodySurfaceSize(ByVal kind As DRAVOLIOPresentationSurfaceKind) As DRAVOLIOSize
            Return Privarex.UI.Application.DRAVOLIOApplicationLayoutPolicy.ResolveControlSurfaceSize(ToApplicationSurfaceKind(kind))
        End Function

        Friend Shared Function SurfaceHeaderSize() As DRAVOLIOSize
            ' Starts from HugContent rather than FillWidth, then adds a 4-unit height offset.
            Return DRAVOLIOSize.HugContent.OffsetHeight(4.0F)
        End Function

        ''' <summary>
        ''' Maps by matching names, with Tree going to TreeSurface. Any kind without a case falls
        ''' back to Standard. VisualProof is never returned, so BodySurfaceSize never asks the
        ''' policy for it.
        ''' </summary>
        Private Shared Function ToApplicationSurfaceKind(ByVal kind As DRAVOLIOPresentationSurfaceKind) As Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind
            Select Case kind
                Case DRAVOLIOPresentationSurfaceKind.SelectionList
                    Return Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind.SelectionList
                Case DRAVOLIOPresentationSurfaceKind.CollectionPair
                    Return Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind.CollectionPair
                Case DRAVOLIOPresentationSurfaceKind.Tree
                    Return Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind.TreeSurface
                Case DRAVOLIOPresentationSurfaceKind.TileGallery
                    Return Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind.TileGallery
                Case DRAVOLIOPresentationSurfaceKind.DataGrid
                    Return Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind.DataGrid
                Case DRAVOLIOPresentationSurfaceKind.Document
                    Return Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind.Document
                Case DRAVOLIOPresentationSurfaceKind.Inspector
                    Return Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind.Inspector
                Case Else
                    Return Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind.Standard
            End Select
        End Function

        ''' <summary>
        ''' Starts from Large instead of a fill or hug size, with an 18-unit height offset.
        ''' </summary>
        Friend Shared Function FooterActionSize() As DRAVOLIOSize
            Return DRAVOLIOSize.Large.OffsetHeight(18.0F)
        End Function
    End Class
End Namespace
