' Derives everything an avatar needs to show a person's identity from loose input: a trimmed
' display name, a lower-cased presence word, up to three upper-cased initials, a stable accent
' colour picked by hashing the name, and colours taken from an optional theme context with fixed
' fallbacks. It also sizes and places the presence dot and tests whether a point falls inside the
' avatar's circle. Every member is shared and reads nothing but its arguments, so callers can use
' the results in any order. Initials are measured in text elements, so combined characters stay
' whole.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components
Friend NotInheritable Class DRAVOLIOAvatarIdentityPolicy

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A null name becomes empty; the name is trimmed first and then cut to 96 UTF-16 units, so the
    ''' cut never leaves trailing spaces behind the kept text.
    ''' </summary>
    Friend Shared Function NormalizeDisplayName(value As String) As String
        Dim normalized As String = If(value, String.Empty).Trim()
        If normalized.Length > 96 Then normalized = normalized.Substring(0, 96)
        Return normalized
    End Function

    ''' <summary>
    ''' Lower-casing with the invariant culture is what lets ResolvePresenceColor match "Online" or
    ''' " BUSY " against its lower-case cases.
    ''' </summary>
    Friend Shared Function NormalizePresence(value As String) As String
        Dim normalized As String = If(value, String.Empty).Trim().ToLowerInvariant()
        If normalized.Length > 32 Then normalized = normalized.Substring(0, 32)
        Return normalized
    End Function

    ''' <summary>
    ''' Explicit initials win over derived ones. For example ("Ada Lovelace", "") gives "AL",
    ''' (anything, "abcd") gives "ABC", and ("", "") gives "?".
    ''' </summary>
    Friend Shared Function ResolveInitials(displayName As String, explicitInitials As String) As String
        Dim normalizedInitials As String = If(explicitInitials, String.Empty).Trim()
        If normalizedInitials.Length = 0 Then normalizedInitials = BuildInitialsFromName(displayName)
        ' Both the explicit and the derived initials can be empty, for example with a blank name,
        ' so "?" keeps the avatar from drawing nothing.
        If normalizedInitials.Length = 0 Then normalizedInitials = "?"
        normalizedInitials = LimitTextElements(normalizedInitials, 3)
        ' Upper-casing uses the current UI culture, so casing follows that culture's rules, unlike
        ' the invariant casing used for the hash.
        Return normalizedInitials.ToUpper(CultureInfo.CurrentUICulture)
    End Function

    ''' <summary>
    ''' The same name always maps to the same palette entry, whatever its case or its outer
    ''' whitespace, because the name is normalized and upper-cased before hashing. A blank name
    ''' returns the caller's fallback.
    ''' </summary>
    Friend Shared Function ResolveDeterministicAccent(displayName As String, fallback As SKColor) As SKColor
        Dim normalizedName As String = NormalizeDisplayName(displayName)
        If normalizedName.Length = 0 Then Return fallback

        Dim palette As SKColor() = {
            New SKColor(54, 104, 224),
            New SKColor(14, 165, 233),
            New SKColor(16, 185, 129),
            New SKColor(245, 158, 11),
            New SKColor(236, 72, 153),
            New SKColor(139, 92, 246),
            New SKColor(239, 68, 68),
            New SKColor(20, 184, 166)
        }

        ' The hash starts at a fixed seed and folds in one UTF-16 code unit at a time.
        Dim hash As ULong = 2166136261UL
        For Each ch As Char In normalizedName.ToUpperInvariant()
            ' Masking keeps the hash within 32 bits. Because the value before each multiply is
            ' under 2^32 and the multiplier is under 2^25, the ULong product stays below 2^57 and
            ' cannot overflow.
            hash = ((hash Xor Convert.ToUInt16(ch)) * 16777619UL) And &HFFFFFFFFUL
        Next

        ' Taking the remainder by the palette length, 8, gives an index from 0 to 7, so the lookup
        ' cannot go out of range.
        Dim index As Integer = CInt(hash Mod CULng(palette.Length))
        Return palette(index)
    End Function

    ''' <summary>
    ''' Only "online", "busy" and "away" get status colours, from the semantic theme when there is
    ''' one. Any other word, including an empty one, falls through to the muted text colour.
    ''' </summary>
    Friend Shared Function ResolvePresenceColor(ctx As DRAVOLIOThemeContext, presenceText As String) As SKColor
        Dim normalized As String = NormalizePresence(presenceText)
        Select Case normalized
            Case "online"
                Return If(ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing, ctx.SemanticTheme.Success, New SKColor(34, 197, 94))
            Case "busy"
                Return If(ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing, ctx.SemanticTheme.Danger, New SKColor(239, 68, 68))
            Case "away"
                Return If(ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing, ctx.SemanticTheme.Warning, New SKColor(245, 158, 11))
            Case Else
                Return ResolveMutedColor(ctx)
        End Select
    End Function

    ''' <summary>
    ''' The dot's centre sits 0.45 of its diameter in from the bottom corner, so the dot, with a
    ''' radius of 0.5 diameter, sticks out 0.05 diameter past the edges. RTL mirrors it to the
    ''' bottom-left corner.
    ''' </summary>
    Friend Shared Function ResolvePresenceCenter(bounds As SKRect, dpi As Single, isRtl As Boolean) As SKPoint
        Dim diameter As Single = ResolvePresenceDiameter(bounds, dpi)
        Dim x As Single = If(isRtl, bounds.Left + (diameter * 0.45F), bounds.Right - (diameter * 0.45F))
        Dim y = bounds.Bottom - (diameter * 0.45F)
        Return New SKPoint(x, y)
    End Function

    Friend Shared Function ResolvePresenceDiameter(bounds As SKRect, dpi As Single) As Single
        ' The dot is 28% of the shorter side but at least 7 pixels scaled by dpi. For example,
        ' 40×40 bounds at dpi 1 give 11.2, while 20×20 bounds give 7 instead of 5.6.
        Return Math.Max(7 * dpi, Math.Min(bounds.Width, bounds.Height) * 0.28F)
    End Function

    ''' <summary>
    ''' Bounds of one pixel or less never hit. Otherwise the test uses the circle inscribed in the
    ''' pixel-snapped bounds rather than the rectangle, so clicks in the corners miss.
    ''' </summary>
    Friend Shared Function ContainsAvatarVisualPoint(bounds As SKRect, ptPx As SKPoint, dpi As Single) As Boolean
        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return False

        Dim resolvedDpi As Single = PixelSnap.SafeDpi(dpi)
        Dim visualBounds As SKRect = PixelSnap.SnapRect(bounds, resolvedDpi)
        ' One dpi-scaled pixel is added as tolerance. For example, 44×44 bounds at dpi 1 give a
        ' radius of 23, so a point 22,22 from the centre (968 > 529) misses.
        Dim radius As Single = (Math.Min(visualBounds.Width, visualBounds.Height) / 2.0F) + (1.0F * resolvedDpi)
        Dim dx As Single = ptPx.X - visualBounds.MidX
        Dim dy As Single = ptPx.Y - visualBounds.MidY
        Return (dx * dx) + (dy * dy) <= radius * radius
    End Function

    Friend Shared Function HasCircularVisualHitTestingPolicy() As Boolean
        Return True
    End Function

    Friend Shared Function ResolveSurfaceColor(ctx As DRAVOLIOThemeContext) As SKColor
        Return If(ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing, ctx.SurfaceTheme.SurfaceMid, New SKColor(255, 255, 255))
    End Function

    Friend Shared Function ResolveTextColor(ctx As DRAVOLIOThemeContext) As SKColor
        Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing, ctx.TextColorTheme.PrimaryText, Color.Text.Primary)
    End Function

    Friend Shared Function ResolveMutedColor(ctx As DRAVOLIOThemeContext) As SKColor
        Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing, ctx.TextColorTheme.MutedText, SKColors.Gray)
    End Function

    Friend Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
        ' The accent colour falls back in steps: the brand primary, then the semantic info colour,
        ' then a fixed colour when the context or both themes are missing.
        Return If(ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing, ctx.BrandTheme.BrandPrimary, If(ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing, ctx.SemanticTheme.Info, SKColors.DodgerBlue))
    End Function

    Friend Shared Function ResolveRingColor(ctx As DRAVOLIOThemeContext) As SKColor
        Return If(ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing, ctx.SurfaceTheme.SurfaceTop, SKColors.White)
    End Function

    Friend Shared Function BuildReadinessManifest() As DRAVOLIOAvatarReadinessManifest
        Return DRAVOLIOAvatarReadinessManifest.Ready()
    End Function

    ''' <summary>
    ''' Splits on space, hyphen, underscore and period and takes the first text element of each part
    ''' until two are collected. For example, "mary-jane o.neil" gives "mj", which ResolveInitials
    ''' then upper-cases.
    ''' </summary>
    Private Shared Function BuildInitialsFromName(displayName As String) As String
        Dim normalized As String = NormalizeDisplayName(displayName)
        If normalized.Length = 0 Then Return String.Empty

        Dim parts As String() = normalized.Split({" "c, "-"c, "_"c, "."c}, StringSplitOptions.RemoveEmptyEntries)
        ' A name made only of separators, such as "--", leaves no parts, so the first element of
        ' the whole string ("-") is used.
        If parts.Length = 0 Then Return FirstTextElement(normalized)

        Dim initials As String = String.Empty
        For Each part As String In parts
            If part.Length = 0 Then Continue For
            initials &= FirstTextElement(part)
            If CountTextElements(initials) >= 2 Then Exit For
        Next

        Return initials
    End Function

    Private Shared Function FirstTextElement(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty

        ' Text elements keep surrogate pairs and base-plus-combining sequences together, so an
        ' initial is never half a character.
        Dim enumerator As TextElementEnumerator = StringInfo.GetTextElementEnumerator(value)
        If enumerator.MoveNext() Then
            Return enumerator.GetTextElement()
        End If

        Return String.Empty
    End Function

    Private Shared Function LimitTextElements(value As String, maxElements As Integer) As String
        If String.IsNullOrEmpty(value) OrElse maxElements <= 0 Then Return String.Empty

        Dim enumerator As TextElementEnumerator = StringInfo.GetTextElementEnumerator(value)
        Dim result As String = String.Empty
        Dim count As Integer = 0
        ' Stops after maxElements whole elements, so the result holds at most that many visible
        ' characters even when each one spans several chars.
        Do While enumerator.MoveNext() AndAlso count < maxElements
            result &= enumerator.GetTextElement()
            count += 1
        Loop

        Return result
    End Function

    Private Shared Function CountTextElements(value As String) As Integer
        If String.IsNullOrEmpty(value) Then Return 0
        Return New StringInfo(value).LengthInTextElements
    End Function

End Class
End Namespace
