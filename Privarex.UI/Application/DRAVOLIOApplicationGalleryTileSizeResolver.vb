' Maps a gallery tile size choice to base tile dimensions from the shared size tokens. Profile
' scaling is not applied here and is left to the caller.
Imports SkiaSharp
Imports Privarex.UI.Layout

Namespace Application
Friend NotInheritable Class DRAVOLIOApplicationGalleryTileSizeResolver
	Private Sub New()
	End Sub

	Friend Shared Function ResolveBase(ByVal size As DRAVOLIOApplicationGalleryTileSize) As SKSize
		' Values that are not enum members are normalized to Default first, so they reach Case
		' Else and get the default tile size, just as Default itself does.
		Select Case Normalize(size)
			Case DRAVOLIOApplicationGalleryTileSize.Compact
				Return DRAVOLIOApplicationLayoutSizeTokens.GalleryCompactTileSize()
			Case DRAVOLIOApplicationGalleryTileSize.Large
				Return DRAVOLIOApplicationLayoutSizeTokens.GalleryLargeTileSize()
			Case DRAVOLIOApplicationGalleryTileSize.Preview
				Return DRAVOLIOApplicationLayoutSizeTokens.GalleryPreviewTileSize()
			Case DRAVOLIOApplicationGalleryTileSize.Hero
				Return DRAVOLIOApplicationLayoutSizeTokens.GalleryHeroTileSize()
			Case Else
				Return DRAVOLIOApplicationLayoutSizeTokens.GalleryDefaultTileSize()
		End Select
	End Function

	Private Shared Function Normalize(ByVal size As DRAVOLIOApplicationGalleryTileSize) As DRAVOLIOApplicationGalleryTileSize
		' Enum.IsDefined rejects integers cast to the enum that match no declared member.
		If [Enum].IsDefined(GetType(DRAVOLIOApplicationGalleryTileSize), size) Then
			Return size
		End If
		Return DRAVOLIOApplicationGalleryTileSize.Default
	End Function
End Class
End Namespace
