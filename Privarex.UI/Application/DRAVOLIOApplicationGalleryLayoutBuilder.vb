Imports System.ComponentModel
Imports SkiaSharp
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout

Namespace Application
''' <summary>
''' Authors equal-size visual grids while owning tile default sizes and responsive columns.
''' </summary>
Public NotInheritable Class DRAVOLIOApplicationGalleryLayoutBuilder
	''' <summary>
	''' Gallery tiles keep insertion order in both BuildNode and CollectControls.
	''' </summary>
	Private ReadOnly _children As New List(Of DRAVOLIOApplicationLayoutControlEntry)()
	Private _gap As Single = DRAVOLIOLayoutSpacingResolver.ResolveBase(DRAVOLIOLayoutSpacing.Small)
	Private _padding As DRAVOLIOLayoutInset = DRAVOLIOLayoutInset.Empty
	Private _tileSize As DRAVOLIOApplicationGalleryTileSize = DRAVOLIOApplicationGalleryTileSize.Default
	''' <summary>
	''' A custom width and height of 0 mean the semantic _tileSize is used. The custom size applies
	''' only when both are positive (see ResolveTileSize).
	''' </summary>
	Private _customTileWidth As Single
	Private _customTileHeight As Single
	''' <summary>
	''' _minColumns is always at least 1.
	''' </summary>
	Private _minColumns As Integer = 1
	''' <summary>
	''' A _maxColumns of 0 is the state Wrap sets and means no explicit maximum. When it is
	''' positive, it is never below _minColumns.
	''' </summary>
	Private _maxColumns As Integer
	Private _alignment As DRAVOLIOApplicationGalleryAlignment = DRAVOLIOApplicationGalleryAlignment.Start

	Friend Sub New()
	End Sub

	''' <summary>
	''' Selects the semantic default gallery tile size.
	''' </summary>
	Public Function TileSize(ByVal value As DRAVOLIOApplicationGalleryTileSize) As DRAVOLIOApplicationGalleryLayoutBuilder
		' Choosing a semantic size clears any raw custom size, so whichever TileSize overload is
		' called last wins.
		_tileSize = NormalizeTileSize(value)
		_customTileWidth = 0.0F
		_customTileHeight = 0.0F
		Return Me
	End Function

	''' <summary>
	''' Uses a compact gallery tile size.
	''' </summary>
	Public Function CompactTiles() As DRAVOLIOApplicationGalleryLayoutBuilder
		Return TileSize(DRAVOLIOApplicationGalleryTileSize.Compact)
	End Function

	''' <summary>
	''' Uses the standard gallery tile size.
	''' </summary>
	Public Function DefaultTiles() As DRAVOLIOApplicationGalleryLayoutBuilder
		Return TileSize(DRAVOLIOApplicationGalleryTileSize.Default)
	End Function

	''' <summary>
	''' Uses a large gallery tile size.
	''' </summary>
	Public Function LargeTiles() As DRAVOLIOApplicationGalleryLayoutBuilder
		Return TileSize(DRAVOLIOApplicationGalleryTileSize.Large)
	End Function

	''' <summary>
	''' Uses a specialized preview-card gallery tile size.
	''' </summary>
	Public Function PreviewTiles() As DRAVOLIOApplicationGalleryLayoutBuilder
		Return TileSize(DRAVOLIOApplicationGalleryTileSize.Preview)
	End Function

	''' <summary>
	''' Uses a specialized hero-card gallery tile size.
	''' </summary>
	Public Function HeroTiles() As DRAVOLIOApplicationGalleryLayoutBuilder
		Return TileSize(DRAVOLIOApplicationGalleryTileSize.Hero)
	End Function

	''' <summary>
	''' Overrides the semantic tile size with raw tile dimensions before profile scaling.
	''' </summary>
	<EditorBrowsable(EditorBrowsableState.Advanced)>
	Friend Function TileSize(ByVal width As Single, ByVal height As Single) As DRAVOLIOApplicationGalleryLayoutBuilder
		' Each dimension is made non-negative independently. If either ends up 0, ResolveTileSize
		' ignores both and uses the semantic size.
		_customTileWidth = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(width)
		_customTileHeight = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(height)
		Return Me
	End Function

	''' <summary>
	''' Uses a semantic gap between tiles.
	''' </summary>
	Public Function Gap(ByVal value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationGalleryLayoutBuilder
		_gap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
		Return Me
	End Function

	''' <summary>
	''' Uses a semantic gap between tiles.
	''' </summary>
	Public Function Spacing(ByVal value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationGalleryLayoutBuilder
		Return Gap(value)
	End Function

	''' <summary>
	''' Sets the gap using a raw base length before runtime size-profile scaling.
	''' </summary>
	<EditorBrowsable(EditorBrowsableState.Advanced)>
	Friend Function Gap(ByVal value As Single) As DRAVOLIOApplicationGalleryLayoutBuilder
		_gap = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(value)
		Return Me
	End Function

	<EditorBrowsable(EditorBrowsableState.Advanced)>
	Friend Function Spacing(ByVal value As Single) As DRAVOLIOApplicationGalleryLayoutBuilder
		Return Gap(value)
	End Function

	''' <summary>
	''' Applies equal semantic inset padding around the gallery.
	''' </summary>
	Public Function Padding(ByVal value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationGalleryLayoutBuilder
		_padding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
		Return Me
	End Function

	''' <summary>
	''' Applies equal inset padding around the gallery using a raw base length.
	''' </summary>
	<EditorBrowsable(EditorBrowsableState.Advanced)>
	Friend Function Padding(ByVal all As Single) As DRAVOLIOApplicationGalleryLayoutBuilder
		_padding = New DRAVOLIOLayoutInset(all)
		Return Me
	End Function

	<EditorBrowsable(EditorBrowsableState.Advanced)>
	Friend Function Padding(ByVal left As Single, ByVal top As Single, ByVal right As Single, ByVal bottom As Single) As DRAVOLIOApplicationGalleryLayoutBuilder
		_padding = New DRAVOLIOLayoutInset(left, top, right, bottom)
		Return Me
	End Function

	''' <summary>
	''' Sets the smallest column count considered by the responsive grid.
	''' </summary>
	Public Function MinColumns(ByVal value As Integer) As DRAVOLIOApplicationGalleryLayoutBuilder
		' Raising the minimum pulls a positive maximum up with it. For example, MaxColumns(3)
		' followed by MinColumns(5) leaves both at 5, and so does the reverse order.
		_minColumns = Math.Max(1, value)
		If _maxColumns > 0 AndAlso _maxColumns < _minColumns Then
			_maxColumns = _minColumns
		End If
		Return Me
	End Function

	''' <summary>
	''' Sets the largest column count considered by the responsive grid.
	''' </summary>
	Public Function MaxColumns(ByVal value As Integer) As DRAVOLIOApplicationGalleryLayoutBuilder
		' A negative value clamps to 0, which means the same as Wrap. A positive value below the
		' minimum is raised to the minimum.
		_maxColumns = Math.Max(0, value)
		If _maxColumns > 0 AndAlso _maxColumns < _minColumns Then
			_maxColumns = _minColumns
		End If
		Return Me
	End Function

	''' <summary>
	''' Sets one fixed column count for small small windows.
	''' </summary>
	Public Function Columns(ByVal value As Integer) As DRAVOLIOApplicationGalleryLayoutBuilder
		' Values below 1 give one fixed column. Minimum and maximum are set together, so the count
		' is not responsive.
		Dim columnCount As Integer = Math.Max(1, value)
		_minColumns = columnCount
		_maxColumns = columnCount
		Return Me
	End Function

	''' <summary>
	''' Allows the gallery to wrap into additional columns when width allows.
	''' </summary>
	Public Function Wrap() As DRAVOLIOApplicationGalleryLayoutBuilder
		' Only the maximum is cleared. A minimum set earlier by MinColumns or Columns stays in
		' force.
		_maxColumns = 0
		Return Me
	End Function

	''' <summary>
	''' Packs gallery tile groups toward the surface start.
	''' </summary>
	Public Function AlignStart() As DRAVOLIOApplicationGalleryLayoutBuilder
		_alignment = DRAVOLIOApplicationGalleryAlignment.Start
		Return Me
	End Function

	''' <summary>
	''' Centers complete gallery tile groups within the surface.
	''' </summary>
	Public Function AlignCenter() As DRAVOLIOApplicationGalleryLayoutBuilder
		_alignment = DRAVOLIOApplicationGalleryAlignment.Center
		Return Me
	End Function

	''' <summary>
	''' Packs gallery tile groups toward the surface end.
	''' </summary>
	Public Function AlignEnd() As DRAVOLIOApplicationGalleryLayoutBuilder
		_alignment = DRAVOLIOApplicationGalleryAlignment.End
		Return Me
	End Function

	''' <summary>
	''' Sets gallery alignment from a semantic builder enum.
	''' </summary>
	Public Function Align(ByVal value As DRAVOLIOApplicationGalleryAlignment) As DRAVOLIOApplicationGalleryLayoutBuilder
		_alignment = NormalizeAlignment(value)
		Return Me
	End Function

	''' <summary>
	''' Adds a gallery tile child.
	''' </summary>
	Public Function Add(ByVal control As DRAVOLIOControlBase, Optional ByVal sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationGalleryLayoutBuilder
		If control IsNot Nothing Then
			' Gallery children register Stretch cross alignment, while form-row children register
			' Center.
			_children.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Stretch))
		End If
		Return Me
	End Function

	''' <summary>
	''' Adds multiple gallery tile children.
	''' </summary>
	Public Function AddRange(ByVal ParamArray controls() As DRAVOLIOControlBase) As DRAVOLIOApplicationGalleryLayoutBuilder
		' The array itself can be Nothing when a caller passes Nothing explicitly. Nothing
		' elements inside it are skipped by Add, and every element gets the default size intent.
		If controls IsNot Nothing Then
			For Each control As DRAVOLIOControlBase In controls
				Add(control)
			Next
		End If
		Return Me
	End Function

	Friend Function BuildNode(Optional ByVal sizeProfile As DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode
		Dim profile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
		Dim children As New List(Of DRAVOLIOLayoutNode)()
		For Each child As DRAVOLIOApplicationLayoutControlEntry In _children
			children.Add(child.BuildNode())
		Next

		' Width and height are scaled separately with ScaleWidth and ScaleHeight, not with the
		' length scaling used for the gap.
		Dim resolvedTileSize As SKSize = ResolveTileSize(profile)
		Return DRAVOLIOLayoutBuilder.TileGrid(
				children,
				_minColumns,
				_maxColumns,
				resolvedTileSize.Width,
				resolvedTileSize.Height,
			DRAVOLIOLayoutSpacingResolver.ScaleLength(_gap, profile),
			DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, profile),
			ResolveMainAlignment(_alignment),
			DRAVOLIOLayoutGroupSizingMode.EqualSize)
	End Function

	Friend Sub CollectControls(ByVal target As IList(Of DRAVOLIOControlBase))
		If target Is Nothing Then
			Return
		End If

		For Each child As DRAVOLIOApplicationLayoutControlEntry In _children
			child.CollectControls(target)
		Next
	End Sub

	Private Function ResolveTileSize(ByVal profile As DRAVOLIOSizeProfile) As SKSize
		' The custom size takes precedence only when both dimensions are positive.
		If _customTileWidth > 0.0F AndAlso _customTileHeight > 0.0F Then
			Return New SKSize(DRAVOLIOLayoutSpacingResolver.ScaleWidth(_customTileWidth, profile), DRAVOLIOLayoutSpacingResolver.ScaleHeight(_customTileHeight, profile))
		End If

		Dim baseSize As SKSize = DRAVOLIOApplicationGalleryTileSizeResolver.ResolveBase(_tileSize)
		Return New SKSize(DRAVOLIOLayoutSpacingResolver.ScaleWidth(baseSize.Width, profile), DRAVOLIOLayoutSpacingResolver.ScaleHeight(baseSize.Height, profile))
	End Function

	Private Shared Function NormalizeTileSize(ByVal value As DRAVOLIOApplicationGalleryTileSize) As DRAVOLIOApplicationGalleryTileSize
		' Undefined values, such as an integer cast to the enum, fall back to Default.
		If [Enum].IsDefined(GetType(DRAVOLIOApplicationGalleryTileSize), value) Then
			Return value
		End If
		Return DRAVOLIOApplicationGalleryTileSize.Default
	End Function

	Private Shared Function NormalizeAlignment(ByVal value As DRAVOLIOApplicationGalleryAlignment) As DRAVOLIOApplicationGalleryAlignment
		If [Enum].IsDefined(GetType(DRAVOLIOApplicationGalleryAlignment), value) Then
			Return value
		End If
		Return DRAVOLIOApplicationGalleryAlignment.Start
	End Function

	Private Shared Function ResolveMainAlignment(ByVal value As DRAVOLIOApplicationGalleryAlignment) As DRAVOLIOLayoutMainAlignment
		' The value is normalized again here because AlignStart, AlignCenter and AlignEnd assign
		' the field directly without going through Align.
		Select Case NormalizeAlignment(value)
			Case DRAVOLIOApplicationGalleryAlignment.Center
				Return DRAVOLIOLayoutMainAlignment.Center
			Case DRAVOLIOApplicationGalleryAlignment.End
				Return DRAVOLIOLayoutMainAlignment.End
			Case Else
				Return DRAVOLIOLayoutMainAlignment.Start
		End Select
	End Function
End Class
End Namespace
