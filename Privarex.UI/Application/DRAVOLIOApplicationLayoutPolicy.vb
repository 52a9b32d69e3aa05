' Computes application layout metrics from a size profile. These are the vertical offset where
' page content starts below the top bar and optional menu bar, fixed height offsets for control
' surfaces, and per-kind page padding, section spacing and maximum content width. Overloads that
' take a shell require it to be non-null, read the current runtime size profile and delegate to
' the profile overloads. Each profile overload normalizes its profile before resolving tokens, and
' ResolvePage builds on the chrome content top so page padding begins below the chrome.
Imports Privarex.UI.Layout

Namespace Application
''' <summary>
''' Provides internal application layout defaults shared by the first-class layout boundary.
''' </summary>
Friend NotInheritable Class DRAVOLIOApplicationLayoutPolicy
	Private Sub New()
	End Sub

	Friend Shared Function ResolveStandardTopBarContentTop(ByVal shell As DRAVOLIOApplicationWindowShell) As Single
		' A null shell throws ArgumentNullException. Otherwise the result depends only on the
		' current runtime size profile, not on the shell's menu bar state.
		If shell Is Nothing Then
			Throw New ArgumentNullException(NameOf(shell))
		End If
		Return ResolveStandardTopBarContentTop(DRAVOLIORuntimeSizeProfileService.Current)
	End Function

	Friend Shared Function ResolveStandardTopBarContentTop(ByVal profile As DRAVOLIOSizeProfile) As Single
		Dim activeProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
		' Content top is the top bar height plus the standard gap, with no menu bar term.
		Return DRAVOLIOComponentSizeContractTokens.ResolveApplicationTopBarHeight(activeProfile) + ResolveStandardTopBarContentGap(activeProfile)
	End Function

	Friend Shared Function ResolveStandardApplicationChromeContentTop(ByVal shell As DRAVOLIOApplicationWindowShell) As Single
		If shell Is Nothing Then
			Throw New ArgumentNullException(NameOf(shell))
		End If

		' Passing HasStandardMenuBar means the menu bar height is added only for shells that
		' report one.
		Return ResolveStandardApplicationChromeContentTop(DRAVOLIORuntimeSizeProfileService.Current, shell.HasStandardMenuBar)
	End Function

	Friend Shared Function ResolveStandardApplicationChromeContentTop(ByVal profile As DRAVOLIOSizeProfile, ByVal hasStandardMenuBar As Boolean) As Single
		Dim activeProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
		Dim contentTop As Single = DRAVOLIOComponentSizeContractTokens.ResolveApplicationTopBarHeight(activeProfile)
		' With a menu bar the result is top bar height plus menu bar height plus the standard gap.
		' Without one it matches ResolveStandardTopBarContentTop.
		If hasStandardMenuBar Then
			contentTop += DRAVOLIOComponentSizeContractTokens.ResolveApplicationMenuBarHeight(activeProfile)
		End If
		Return contentTop + ResolveStandardTopBarContentGap(activeProfile)
	End Function

	Friend Shared Function ResolveStandardTopBarContentGap(ByVal profile As DRAVOLIOSizeProfile) As Single
		Dim activeProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
		' The gap is the Spacious and Tight spacing steps, each resolved for the same profile,
		' added together, so it grows and shrinks with the profile.
		Return DRAVOLIOLayoutSpacingResolver.Resolve(DRAVOLIOLayoutSpacing.Spacious, activeProfile) + DRAVOLIOLayoutSpacingResolver.Resolve(DRAVOLIOLayoutSpacing.Tight, activeProfile)
	End Function

	Friend Shared Function ResolveControlSurfaceSize(ByVal kind As DRAVOLIOApplicationControlSurfaceSizeKind) As DRAVOLIOSize
		' Each case starts from DRAVOLIOSize.FillWidth and differs only in the height offset
		' passed to OffsetHeight. VisualProof passes a negative offset, and Standard or any
		' undefined kind returns FillWidth unchanged.
		Select Case NormalizeControlSurfaceSizeKind(kind)
			Case DRAVOLIOApplicationControlSurfaceSizeKind.SelectionList
				Return DRAVOLIOSize.FillWidth.OffsetHeight(67.200005F)
			Case DRAVOLIOApplicationControlSurfaceSizeKind.CollectionPair
				Return DRAVOLIOSize.FillWidth.OffsetHeight(92.4F)
			Case DRAVOLIOApplicationControlSurfaceSizeKind.TreeSurface
				Return DRAVOLIOSize.FillWidth.OffsetHeight(113.4F)
			Case DRAVOLIOApplicationControlSurfaceSizeKind.TileGallery
				Return DRAVOLIOSize.FillWidth.OffsetHeight(168.0F)
			Case DRAVOLIOApplicationControlSurfaceSizeKind.Document
				Return DRAVOLIOSize.FillWidth.OffsetHeight(168.0F)
			Case DRAVOLIOApplicationControlSurfaceSizeKind.Inspector
				Return DRAVOLIOSize.FillWidth.OffsetHeight(126.0F)
			Case DRAVOLIOApplicationControlSurfaceSizeKind.VisualProof
				Return DRAVOLIOSize.FillWidth.OffsetHeight(-210.0F)
			Case DRAVOLIOApplicationControlSurfaceSizeKind.DataGrid
				Return DRAVOLIOSize.FillWidth.OffsetHeight(63.0F)
			Case Else
				Return DRAVOLIOSize.FillWidth
		End Select
	End Function

	Friend Shared Function ResolvePage(ByVal kind As DRAVOLIOApplicationPageLayoutKind, ByVal shell As DRAVOLIOApplicationWindowShell) As DRAVOLIOApplicationPageLayoutProfile
		If shell Is Nothing Then
			Throw New ArgumentNullException(NameOf(shell))
		End If
		' The content top comes from the shell, including its menu bar, and spacing uses the
		' current runtime size profile.
		Return ResolvePage(kind, ResolveStandardApplicationChromeContentTop(shell), DRAVOLIORuntimeSizeProfileService.Current)
	End Function

	Friend Shared Function ResolvePage(ByVal kind As DRAVOLIOApplicationPageLayoutKind, ByVal contentTopLogical As Single, ByVal profile As DRAVOLIOSizeProfile) As DRAVOLIOApplicationPageLayoutProfile
		Dim activeProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
		Dim normalizedKind As DRAVOLIOApplicationPageLayoutKind = NormalizeKind(kind)
		' These defaults apply to Standard, to undefined kinds and to any setting a case below
		' does not override.
		Dim horizontalPadding As DRAVOLIOLayoutSpacing = DRAVOLIOLayoutSpacing.Spacious
		Dim topOffset As DRAVOLIOLayoutSpacing = DRAVOLIOLayoutSpacing.Large
		Dim bottomPadding As DRAVOLIOLayoutSpacing = DRAVOLIOLayoutSpacing.Spacious
		Dim sectionSpacing As DRAVOLIOLayoutSpacing = DRAVOLIOLayoutSpacing.Large
		Dim baseMaxContentWidth As Single = 780.0F
		Dim applyMaxContentWidth As Boolean = True

		Select Case normalizedKind
			Case DRAVOLIOApplicationPageLayoutKind.Dashboard
				baseMaxContentWidth = 936.0F
				topOffset = DRAVOLIOLayoutSpacing.Large
			Case DRAVOLIOApplicationPageLayoutKind.DenseData
				horizontalPadding = DRAVOLIOLayoutSpacing.Spacious
				topOffset = DRAVOLIOLayoutSpacing.Medium
				baseMaxContentWidth = 1080.0F
			Case DRAVOLIOApplicationPageLayoutKind.Editor
				horizontalPadding = DRAVOLIOLayoutSpacing.Spacious
				topOffset = DRAVOLIOLayoutSpacing.Medium
				baseMaxContentWidth = 980.0F
			Case DRAVOLIOApplicationPageLayoutKind.Surface
				' Surface uses smaller padding and section spacing and turns off the width cap, so
				' a zero width is passed with the flag false.
				horizontalPadding = DRAVOLIOLayoutSpacing.Large
				topOffset = DRAVOLIOLayoutSpacing.Medium
				bottomPadding = DRAVOLIOLayoutSpacing.Large
				sectionSpacing = DRAVOLIOLayoutSpacing.Medium
				baseMaxContentWidth = 0.0F
				applyMaxContentWidth = False
			Case Else
				baseMaxContentWidth = 780.0F
		End Select

		Dim horizontalInset As Single = DRAVOLIOLayoutSpacingResolver.Resolve(horizontalPadding, activeProfile)
		' A negative content top clamps to zero before the top offset is added. For example, -10
		' with a top offset resolving to 16 gives 16.
		Dim topInset As Single = Math.Max(0.0F, contentTopLogical) + DRAVOLIOLayoutSpacingResolver.Resolve(topOffset, activeProfile)
		Dim bottomInset As Single = DRAVOLIOLayoutSpacingResolver.Resolve(bottomPadding, activeProfile)
		Dim resolvedSpacing As Single = DRAVOLIOLayoutSpacingResolver.Resolve(sectionSpacing, activeProfile)
		Dim resolvedMaxContentWidth As Single = 0.0F
		If applyMaxContentWidth Then
			' Only the width cap goes through ScaleWidth. The insets and spacing are resolved
			' through Resolve instead.
			resolvedMaxContentWidth = DRAVOLIOLayoutSpacingResolver.ScaleWidth(baseMaxContentWidth, activeProfile)
		End If
		' Left and right receive the same horizontal inset.
		Return New DRAVOLIOApplicationPageLayoutProfile(New DRAVOLIOLayoutInset(horizontalInset, topInset, horizontalInset, bottomInset), resolvedSpacing, resolvedMaxContentWidth, applyMaxContentWidth)
	End Function

	Private Shared Function NormalizeControlSurfaceSizeKind(ByVal kind As DRAVOLIOApplicationControlSurfaceSizeKind) As DRAVOLIOApplicationControlSurfaceSizeKind
		If [Enum].IsDefined(GetType(DRAVOLIOApplicationControlSurfaceSizeKind), kind) Then
			Return kind
		End If
		Return DRAVOLIOApplicationControlSurfaceSizeKind.Standard
	End Function

	Private Shared Function NormalizeKind(ByVal kind As DRAVOLIOApplicationPageLayoutKind) As DRAVOLIOApplicationPageLayoutKind
		' Undefined kinds become Standard, which reaches Case Else and keeps the 780 base width.
		If [Enum].IsDefined(GetType(DRAVOLIOApplicationPageLayoutKind), kind) Then
			Return kind
		End If
		Return DRAVOLIOApplicationPageLayoutKind.Standard
	End Function
End Class
End Namespace
