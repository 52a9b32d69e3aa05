' Lays out a horizontal strip of media buttons and defines the value types passed between layout,
' palette and painting. Build picks a size profile through ResolveProfile, which tries
' progressively smaller profiles, each checked by Measure, until the strip's total width fits.
' Build then places the strip in the lane according to floating and right-to-left rules and walks
' the specs, adding a normal gap within a group and a larger gap where the group index changes.
' Profile sizes are design units multiplied by dpi and a chrome scale that is clamped to a fixed
' range.
Imports Privarex.UI.General
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components

    ''' <summary>
    ''' Input description of one button: its action, label, group and glyph. Consecutive specs with
    ''' equal GroupIndex are spaced as one group.
    ''' </summary>
    Friend Structure DRAVOLIOMediaButtonSpec

        Friend ActionId As Integer

        Friend Text As String

        Friend GroupIndex As Integer

        Friend GlyphKind As DRAVOLIOMediaButtonGlyphKind

        Friend Sub New(actionId As Integer, text As String, groupIndex As Integer, glyphKind As DRAVOLIOMediaButtonGlyphKind)

            Me.ActionId = actionId
            ' A null label is stored as an empty string so later text code need not check for
            ' Nothing.
            Me.Text = If(text, String.Empty)
            Me.GroupIndex = groupIndex
            Me.GlyphKind = glyphKind

        End Sub

    End Structure

    ''' <summary>
    ''' One size tier for the strip: button width and height, the gap inside a group, the gap
    ''' between groups, and whether buttons draw in compact style.
    ''' </summary>
    Friend Structure DRAVOLIOMediaButtonStripLayoutProfile

        Friend Width As Single

        Friend Height As Single

        Friend Gap As Single

        Friend GroupGap As Single

        Friend Compact As Boolean

        Friend Sub New(width As Single, height As Single, gap As Single, groupGap As Single, compact As Boolean)

            Me.Width = width
            Me.Height = height
            Me.Gap = gap
            Me.GroupGap = groupGap
            Me.Compact = compact

        End Sub

    End Structure

    ''' <summary>
    ''' Stateless helpers that choose a size tier and turn specs into positioned button models.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaButtonStripLayoutResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns an empty array instead of a partial strip when nothing can be laid out or the
        ''' chosen tier is still too wide. Otherwise the returned models keep the order of specs.
        ''' </summary>
        Friend Shared Function Build(specs As DRAVOLIOMediaButtonSpec(), laneRect As SKRect, hostRect As SKRect,
                                     dpi As Single, isRtl As Boolean, floating As Boolean,
                                     Optional nonCompactVerticalOffsetPx As Single = 0,
                                     Optional chromeScale As Single = 1.0F) As DRAVOLIOMediaButtonModel()

            Dim profile As DRAVOLIOMediaButtonStripLayoutProfile
            Dim totalWidth As Single
            Dim top As Single
            Dim cursorX As Single
            Dim buttons As List(Of DRAVOLIOMediaButtonModel)
            Dim previousGroupIndex As Integer
            Dim i As Integer

            If specs Is Nothing OrElse specs.Length = 0 Then Return System.Array.Empty(Of DRAVOLIOMediaButtonModel)()
            If laneRect.Width <= 1.0F OrElse laneRect.Height <= 1.0F Then Return System.Array.Empty(Of DRAVOLIOMediaButtonModel)()

            ' A degenerate host rectangle falls back to the lane, so vertical centring and
            ' floating centring still have a valid reference.
            If hostRect.Width <= 1.0F OrElse hostRect.Height <= 1.0F Then hostRect = laneRect
            dpi = PixelSnap.SafeDpi(dpi)
            ' Width fitting uses the lane width, but the tier choice uses the host height, because
            ' short hosts force compact tiers.
            profile = ResolveProfile(specs, laneRect.Width, hostRect.Height, dpi, floating, chromeScale)
            totalWidth = Measure(specs, profile)

            If totalWidth <= 1.0F Then Return System.Array.Empty(Of DRAVOLIOMediaButtonModel)()
            ' The micro tier is returned by ResolveProfile without measuring it. It may therefore
            ' still overflow, and this check rejects that case; 0.5 px of slack absorbs float
            ' rounding.
            If totalWidth > laneRect.Width + 0.5F Then Return System.Array.Empty(Of DRAVOLIOMediaButtonModel)()

            top = hostRect.MidY - profile.Height / 2.0F
            ' The extra downward offset applies only to docked full-size buttons. A negative value
            ' is treated as 0.
            If Not floating AndAlso Not profile.Compact Then
                top += Math.Max(0.0F, nonCompactVerticalOffsetPx)
            End If

            ' Floating strips centre on the host and are then clamped into the lane. A docked
            ' strip sits flush left in right-to-left layouts and flush right otherwise.
            If floating Then
                cursorX = hostRect.MidX - totalWidth / 2.0F
                If cursorX < laneRect.Left Then cursorX = laneRect.Left
                If cursorX + totalWidth > laneRect.Right Then cursorX = laneRect.Right - totalWidth
            ElseIf isRtl Then
                cursorX = laneRect.Left
            Else
                cursorX = laneRect.Right - totalWidth
            End If

            ' A strip wider than the lane would move past the left edge after the right-edge
            ' clamp. The left edge wins, and any overflow then falls on the right.
            If cursorX < laneRect.Left Then cursorX = laneRect.Left

            buttons = New List(Of DRAVOLIOMediaButtonModel)()
            ' The sentinel only matters when group indices are compared. The first button never
            ' gets a gap because of the i > 0 check.
            previousGroupIndex = Integer.MinValue

            For i = 0 To specs.Length - 1
                Dim spec As DRAVOLIOMediaButtonSpec = specs(i)
                Dim buttonRect As SKRect

                If i > 0 Then
                    cursorX += If(spec.GroupIndex = previousGroupIndex, profile.Gap, profile.GroupGap)
                End If

                buttonRect = New SKRect(cursorX, top, cursorX + profile.Width, top + profile.Height)
                ' Stops at the first button that overflows the lane, so later buttons are dropped
                ' instead of wrapped.
                If buttonRect.Right > laneRect.Right + 0.5F Then Exit For

                buttons.Add(New DRAVOLIOMediaButtonModel(spec.ActionId, spec.Text, buttonRect,
                                                   profile.Compact, spec.GroupIndex, spec.GlyphKind))
                cursorX = buttonRect.Right
                previousGroupIndex = spec.GroupIndex
            Next

            Return buttons.ToArray()

        End Function

        ''' <summary>
        ''' Tries tiers from largest to smallest and returns the first one whose measured width fits
        ''' availableWidth. The last tier is returned even if it does not fit.
        ''' </summary>
        Friend Shared Function ResolveProfile(specs As DRAVOLIOMediaButtonSpec(), availableWidth As Single, hostHeight As Single,
                                              dpi As Single, floating As Boolean,
                                              Optional chromeScale As Single = 1.0F) As DRAVOLIOMediaButtonStripLayoutProfile

            Dim unitPx As Single
            Dim commandProfile As DRAVOLIOMediaButtonStripLayoutProfile
            Dim compactProfile As DRAVOLIOMediaButtonStripLayoutProfile
            Dim tightProfile As DRAVOLIOMediaButtonStripLayoutProfile

            dpi = PixelSnap.SafeDpi(dpi)
            unitPx = ResolveChromeUnitPx(dpi, chromeScale)

            ' Floating strips, and hosts at most 58 units tall, skip the two full-size tiers.
            ' Example at dpi 1, scale 1, host 50: 50 <= 58, so sizing starts at the 40-unit
            ' compact tier.
            If floating OrElse hostHeight <= 58.0F * unitPx Then
                compactProfile = CreateCompactProfile(dpi, chromeScale)
                If Measure(specs, compactProfile) <= availableWidth Then Return compactProfile

                tightProfile = CreateTightCompactProfile(dpi, chromeScale)
                If Measure(specs, tightProfile) <= availableWidth Then Return tightProfile

                Return CreateMicroCompactProfile(dpi, chromeScale)
            End If

            ' Full-size tier. Example with five buttons in one group: 5*72 + 4*11 = 404 px at unit
            ' 1.
            commandProfile = New DRAVOLIOMediaButtonStripLayoutProfile(72.0F * unitPx, 76.0F * unitPx, 11.0F * unitPx, 15.5F * unitPx, False)
            If Measure(specs, commandProfile) <= availableWidth Then Return commandProfile

            Dim narrowProfile As DRAVOLIOMediaButtonStripLayoutProfile = New DRAVOLIOMediaButtonStripLayoutProfile(68.0F * unitPx, 72.0F * unitPx, 9.0F * unitPx, 13.0F * unitPx, False)
            If Measure(specs, narrowProfile) <= availableWidth Then Return narrowProfile

            compactProfile = CreateCompactProfile(dpi, chromeScale)
            If Measure(specs, compactProfile) <= availableWidth Then Return compactProfile

            tightProfile = CreateTightCompactProfile(dpi, chromeScale)
            If Measure(specs, tightProfile) <= availableWidth Then Return tightProfile

            Return CreateMicroCompactProfile(dpi, chromeScale)

        End Function

        ''' <summary>
        ''' Total width is each button width plus one gap between neighbours; the gap is the group
        ''' gap when the group index changes. Example with groups [0,0,1] in the compact tier:
        ''' 40+2+40+9+40 = 131. Returns 0 for null or empty input.
        ''' </summary>
        Friend Shared Function Measure(specs As DRAVOLIOMediaButtonSpec(), profile As DRAVOLIOMediaButtonStripLayoutProfile) As Single

            Dim total As Single
            Dim previousGroupIndex As Integer
            Dim i As Integer

            If specs Is Nothing OrElse specs.Length = 0 Then Return 0.0F

            previousGroupIndex = Integer.MinValue
            For i = 0 To specs.Length - 1
                If i > 0 Then total += If(specs(i).GroupIndex = previousGroupIndex, profile.Gap, profile.GroupGap)
                total += profile.Width
                previousGroupIndex = specs(i).GroupIndex
            Next

            Return total

        End Function

        ''' <summary>
        ''' Counts neighbouring pairs whose group indices differ, which is the number of group gaps
        ''' Measure adds. Example: [0,0,1,1,2] gives 2.
        ''' </summary>
        Friend Shared Function CountGroupBreaks(specs As DRAVOLIOMediaButtonSpec()) As Integer

            Dim count As Integer = 0
            Dim previousGroupIndex As Integer
            Dim i As Integer

            If specs Is Nothing OrElse specs.Length < 2 Then Return 0

            previousGroupIndex = specs(0).GroupIndex
            For i = 1 To specs.Length - 1
                If specs(i).GroupIndex <> previousGroupIndex Then count += 1
                previousGroupIndex = specs(i).GroupIndex
            Next

            Return count

        End Function

        ''' <summary>
        ''' Square 40-unit buttons with a 2-unit gap inside a group and a 9-unit gap between groups.
        ''' </summary>
        Friend Shared Function CreateCompactProfile(dpi As Single, Optional chromeScale As Single = 1.0F) As DRAVOLIOMediaButtonStripLayoutProfile
            dpi = PixelSnap.SafeDpi(dpi)
            Dim unitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Return New DRAVOLIOMediaButtonStripLayoutProfile(40.0F * unitPx, 40.0F * unitPx, 2.0F * unitPx, 9.0F * unitPx, True)
        End Function

        ''' <summary>
        ''' Answers whether Build would place the full strip: the same tier choice and the same 0.5
        ''' px tolerance, with no positioning. Empty specs or degenerate sizes give False.
        ''' </summary>
        Friend Shared Function CanFitAll(specs As DRAVOLIOMediaButtonSpec(), availableWidth As Single, hostHeight As Single,
                                         dpi As Single, floating As Boolean,
                                         Optional chromeScale As Single = 1.0F) As Boolean

            Dim profile As DRAVOLIOMediaButtonStripLayoutProfile
            Dim totalWidth As Single

            If specs Is Nothing OrElse specs.Length = 0 Then Return False
            If availableWidth <= 1.0F OrElse hostHeight <= 1.0F Then Return False

            profile = ResolveProfile(specs, availableWidth, hostHeight, dpi, floating, chromeScale)
            totalWidth = Measure(specs, profile)
            Return totalWidth <= availableWidth + 0.5F

        End Function

        ''' <summary>
        ''' Square 34-unit tier with 1-unit and 6-unit gaps.
        ''' </summary>
        Friend Shared Function CreateTightCompactProfile(dpi As Single, Optional chromeScale As Single = 1.0F) As DRAVOLIOMediaButtonStripLayoutProfile
            dpi = PixelSnap.SafeDpi(dpi)
            Dim unitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Return New DRAVOLIOMediaButtonStripLayoutProfile(34.0F * unitPx, 34.0F * unitPx, 1.0F * unitPx, 6.0F * unitPx, True)
        End Function

        ''' <summary>
        ''' Smallest tier, with 32-unit buttons. ResolveProfile returns it as the last resort
        ''' without measuring it.
        ''' </summary>
        Friend Shared Function CreateMicroCompactProfile(dpi As Single, Optional chromeScale As Single = 1.0F) As DRAVOLIOMediaButtonStripLayoutProfile
            dpi = PixelSnap.SafeDpi(dpi)
            Dim unitPx As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Return New DRAVOLIOMediaButtonStripLayoutProfile(32.0F * unitPx, 32.0F * unitPx, 1.0F * unitPx, 4.0F * unitPx, True)
        End Function

        ''' <summary>
        ''' One design unit in pixels: the sanitized dpi times the clamped chrome scale.
        ''' </summary>
        Private Shared Function ResolveChromeUnitPx(dpi As Single, chromeScale As Single) As Single
            Return PixelSnap.SafeDpi(dpi) * SanitizeChromeScale(chromeScale)
        End Function

        ''' <summary>
        ''' NaN, infinite or non-positive scales become 1. Other values are clamped to [0.72, 1.24],
        ''' so 2.0 becomes 1.24.
        ''' </summary>
        Private Shared Function SanitizeChromeScale(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Math.Min(1.24F, Math.Max(0.72F, value))
        End Function

    End Class

    ''' <summary>
    ''' A positioned button produced by Build. It carries the spec data, the final rectangle and the
    ''' compact flag of the chosen tier.
    ''' </summary>
    Friend Structure DRAVOLIOMediaButtonModel

        Friend ActionId As Integer

        Friend Text As String

        Friend Rect As SKRect

        Friend Compact As Boolean

        Friend GroupIndex As Integer

        Friend GlyphKind As DRAVOLIOMediaButtonGlyphKind

        Friend Sub New(actionId As Integer, text As String, rect As SKRect,
                       compact As Boolean, groupIndex As Integer, glyphKind As DRAVOLIOMediaButtonGlyphKind)

            Me.ActionId = actionId
            Me.Text = If(text, String.Empty)
            Me.Rect = rect
            Me.Compact = compact
            Me.GroupIndex = groupIndex
            Me.GlyphKind = glyphKind

        End Sub

    End Structure

    ''' <summary>
    ''' Interaction flags are independent; the palette resolver decides how combinations layer.
    ''' </summary>
    Friend Structure DRAVOLIOMediaButtonState

        Friend Enabled As Boolean

        Friend Hovered As Boolean

        Friend Pressed As Boolean

        Friend Selected As Boolean

        Friend Sub New(enabled As Boolean, hovered As Boolean, pressed As Boolean, selected As Boolean)

            Me.Enabled = enabled
            Me.Hovered = hovered
            Me.Pressed = pressed
            Me.Selected = selected

        End Sub

    End Structure

End Namespace
