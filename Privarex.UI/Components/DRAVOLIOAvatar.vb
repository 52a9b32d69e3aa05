' Draws a circular identity avatar and handles its input: a gradient disc with initials, an
' optional presence badge, state overlays and a keyboard focus ring. Display name, initials and
' presence text are normalized through DRAVOLIOAvatarIdentityPolicy when assigned. The accent
' follows the display name until a color is assigned explicitly. Render fits the largest circle
' into the snapped bounds and records it with the dpi, and the pointer handlers hit-test against
' that recorded circle, so hover, press and click follow the last painted frame. Clicked comes
' from a left press and release on the circle or from Enter or Space, and exceptions from event
' handlers go to the exception silencer.
Option Strict On
Option Infer On
Option Explicit On

Imports Privarex.UI.Architecture
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components

''' <summary>
''' Represents a reusable identity avatar within the Privarex.UI component system.
''' </summary>
Public NotInheritable Class DRAVOLIOAvatar
    Inherits DRAVOLIOControlBase
    Implements Privarex.UI.Composition.IMASLayoutParticipant
    Implements Privarex.UI.Layout.IMASIntrinsicSizeContract

    ''' <summary>
    ''' Resolved once for the type when it is first used. If resolution throws, the type cannot
    ''' initialize and every later use of DRAVOLIOAvatar fails.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOAvatar))

    ''' <summary>
    ''' Leaves every field at its default, so unlike Create no identity policy runs: initials stay
    ''' "?" and the accent stays the field default until DisplayName is assigned.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates a ready-to-use avatar component with normalized identity and a stable initials fallback.
    ''' </summary>
    Public Shared Function Create(Optional displayName As String = Nothing,
                                  Optional initials As String = Nothing) As DRAVOLIOAvatar
        ' Fields are written directly instead of through the property setters, so no layout
        ' refresh, invalidation or event happens on an avatar that has no host yet.
        Dim avatar As New DRAVOLIOAvatar()
        avatar._displayName = DRAVOLIOAvatarIdentityPolicy.NormalizeDisplayName(displayName)
        ' Initials are resolved from the already normalized name, so explicit initials and the
        ' name-derived fallback go through the same rule as the Initials setter.
        avatar._initials = DRAVOLIOAvatarIdentityPolicy.ResolveInitials(avatar._displayName, initials)
        ' The field default accent is passed as the fallback the policy may return when the name
        ' yields no accent of its own.
        avatar._accentColor = DRAVOLIOAvatarIdentityPolicy.ResolveDeterministicAccent(avatar._displayName, avatar._accentColor)
        avatar._usesDeterministicAccent = True
        Return avatar
    End Function

    Private _displayName As String = String.Empty
    ''' <summary>
    ''' "?" acts as the placeholder: the DisplayName setter replaces initials only while they are
    ''' blank or exactly "?", so explicitly set initials survive later name changes.
    ''' </summary>
    Private _initials As String = "?"
    Private _presenceText As String = String.Empty
    Private _accentColor As SKColor = New SKColor(54, 104, 224)
    ''' <summary>
    ''' Stays True until AccentColor is assigned; while True, every DisplayName change recomputes
    ''' _accentColor from the name.
    ''' </summary>
    Private _usesDeterministicAccent As Boolean = True
    Private _selected As Boolean
    Private _showPresence As Boolean
    Private _hovered As Boolean
    Private _pressed As Boolean
    ''' <summary>
    ''' Written only by Render and read by HitAvatarVisual. Until the first Render it is
    ''' SKRect.Empty, so pointer input arriving before any paint is tested against an empty
    ''' rectangle.
    ''' </summary>
    Private _lastAvatarRect As SKRect = SKRect.Empty
    Private _lastRenderDpi As Single = 1.0F
    ''' <summary>
    ''' Local guard so Dispose forwards to the base class only once, however many times it is
    ''' called.
    ''' </summary>
    Private _disposedLocal As Boolean

    ''' <summary>
    ''' Raised when the avatar activates in interactive mode.
    ''' </summary>
    Public Event Clicked As EventHandler

    ''' <summary>
    ''' Raised after the selected state changes.
    ''' </summary>
    Public Event SelectedChanged As EventHandler

    ''' <summary>
    ''' Gets or sets the avatar display name used for initials fallback and accent resolution.
    ''' </summary>
    Public Property DisplayName As String
        Get
            Return _displayName
        End Get
        Set(value As String)
            ' The comparison uses the normalized value, so assigning a name that normalizes to the
            ' current one returns early and triggers no layout or repaint.
            Dim normalized As String = NormalizeDisplayName(value)
            If String.Equals(_displayName, normalized, StringComparison.Ordinal) Then Exit Property

            _displayName = normalized
            If _usesDeterministicAccent Then
                _accentColor = DRAVOLIOAvatarIdentityPolicy.ResolveDeterministicAccent(_displayName, _accentColor)
            End If
            ' Initials derived from a name are not replaced by this check when the name changes;
            ' only blank or "?" initials are, so after Create with a name, later names only update
            ' the accent.
            If String.IsNullOrWhiteSpace(_initials) OrElse
               String.Equals(_initials, "?", StringComparison.Ordinal) Then
                _initials = DRAVOLIOAvatarIdentityPolicy.ResolveInitials(_displayName, Nothing)
            End If
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAvatar.DisplayName")
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the explicit initials rendered inside the avatar.
    ''' </summary>
    Public Property Initials As String
        Get
            Return _initials
        End Get
        Set(value As String)
            ' The current display name is passed along with the new value, so the stored initials
            ' come from the policy using both inputs rather than from the raw value.
            Dim normalized As String = DRAVOLIOAvatarIdentityPolicy.ResolveInitials(_displayName, value)
            If String.Equals(_initials, normalized, StringComparison.Ordinal) Then Exit Property

            _initials = normalized
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAvatar.Initials")
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the optional presence badge text.
    ''' </summary>
    Public Property PresenceText As String
        Get
            Return _presenceText
        End Get
        Set(value As String)
            Dim normalized As String = DRAVOLIOAvatarIdentityPolicy.NormalizePresence(value)
            If String.Equals(_presenceText, normalized, StringComparison.Ordinal) Then Exit Property

            _presenceText = normalized
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the avatar accent color. When set explicitly, it disables deterministic display-name-based accent preview.
    ''' </summary>
    Public Property AccentColor As SKColor
        Get
            Return _accentColor
        End Get
        Set(value As SKColor)
            ' The early exit needs both an equal color and explicit mode. Assigning the exact
            ' color the name produced still switches off deterministic mode, so later DisplayName
            ' changes no longer recolor the avatar.
            If _accentColor.Equals(value) AndAlso Not _usesDeterministicAccent Then Exit Property
            _accentColor = value
            _usesDeterministicAccent = False
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the selected visual state.
    ''' </summary>
    Public Property Selected As Boolean
        Get
            Return _selected
        End Get
        Set(value As Boolean)
            If _selected = value Then Exit Property
            ' The field is updated before the event fires, so SelectedChanged handlers read the
            ' new value. Exceptions from handlers are swallowed, so InvalidateVisual still runs.
            _selected = value
            RaiseSelectedChangedSafe()
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether the presence badge is displayed.
    ''' </summary>
    Public Property ShowPresence As Boolean
        Get
            Return _showPresence
        End Get
        Set(value As Boolean)
            If _showPresence = value Then Exit Property
            _showPresence = value
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' The fluent With methods go through the public setters, so normalization, early exits, events
    ''' and invalidation behave exactly as with direct property assignment.
    ''' </summary>
    Public Function WithDisplayName(value As String) As DRAVOLIOAvatar
        DisplayName = value
        Return Me
    End Function

    Public Function WithInitials(value As String) As DRAVOLIOAvatar
        Initials = value
        Return Me
    End Function

    ''' <summary>
    ''' Text is set before visibility; with the default visible argument, calling this also turns
    ''' the badge on.
    ''' </summary>
    Public Function WithPresence(value As String, Optional visible As Boolean = True) As DRAVOLIOAvatar
        PresenceText = value
        ShowPresence = visible
        Return Me
    End Function

    Public Function WithAccentColor(value As SKColor) As DRAVOLIOAvatar
        AccentColor = value
        Return Me
    End Function

    Public Function WithSelected(Optional value As Boolean = True) As DRAVOLIOAvatar
        Selected = value
        Return Me
    End Function

    ''' <summary>
    ''' Only this builder changes the size intent that both layout queries below pass to
    ''' MeasureIntrinsicSize.
    ''' </summary>
    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOAvatar
        SetSize(sizeIntent)
        Return Me
    End Function

    Friend Function GetPreferredLayoutSize(context As Privarex.UI.Composition.DRAVOLIOLayoutMeasureContext) As SKSize _
        Implements Privarex.UI.Composition.IMASLayoutParticipant.GetPreferredLayoutSize
        ' Preferred and minimum layout sizes come from the same measurement with the current
        ' SizeIntent, taking its DesiredSize and MinSize parts.
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As Privarex.UI.Composition.DRAVOLIOLayoutMeasureContext) As SKSize _
        Implements Privarex.UI.Composition.IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult _
        Implements Privarex.UI.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
        ' The measurement ignores display name, initials and presence; the avatar always offers a
        ' 44 by 44 preference within 32 to 56, and the resolver applies the intent and context to
        ' that range.
        Dim normalizedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim preferredSize As New SKSize(44.0F, 44.0F)
        Dim minSize As New SKSize(32.0F, 32.0F)
        Dim maxSize As New SKSize(56.0F, 56.0F)
        Return DRAVOLIOSizeResolver.FromMeasured(preferredSize,
                                           minSize,
                                           maxSize,
                                           intent,
                                           normalizedContext,
                                           False,
                                           False,
                                           DRAVOLIOLayoutInset.Empty,
                                           DRAVOLIOLayoutInset.Empty,
                                           DRAVOLIOLayoutInset.Empty,
                                           False)
    End Function

    Private Shared Function CreateSizeContext(context As Privarex.UI.Composition.DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        ' A missing layout context falls back to the default size context built by EnsureContext
        ' instead of failing.
        If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        Return context.ToSizeContext()
    End Function

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
        ' Bounds of 1 unit or less in either direction draw nothing and leave the cached avatar
        ' rectangle from the previous frame in place.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse
           pixelBounds.Width <= 1.0F OrElse
           pixelBounds.Height <= 1.0F Then
            Exit Sub
        End If

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim snappedBounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
        ' The circle diameter is the shorter side of the snapped bounds, clamped to at least 1.
        ' For example, snapped bounds 100 wide and 60 high give a diameter of 60 and a circle from
        ' MidX - 30 to MidX + 30, spanning the full height.
        Dim diameter As Single = Math.Max(1.0F, Math.Min(snappedBounds.Width, snappedBounds.Height))
        Dim avatarRect As New SKRect(snappedBounds.MidX - diameter / 2.0F,
                                     snappedBounds.MidY - diameter / 2.0F,
                                     snappedBounds.MidX + diameter / 2.0F,
                                     snappedBounds.MidY + diameter / 2.0F)

        ' Both values are cached for hit testing, so pointer events use the circle as last painted
        ' rather than the full control bounds.
        _lastRenderDpi = dpi
        _lastAvatarRect = avatarRect

        ' Draw order matters: surface first, then initials over it, then the badge over the lower
        ' part, and the focus ring last so it sits outside everything.
        DrawAvatarSurface(canvas, ctx, avatarRect, dpi, _selected, _hovered, _pressed)
        DrawInitials(canvas, ctx, avatarRect, dpi)
        If _showPresence Then
            DrawPresence(canvas, ctx, avatarRect, dpi)
        End If
        DrawFocusRing(canvas, ctx, avatarRect, dpi)
    End Sub

    ''' <summary>
    ''' Renders only the glyph content used by menu launchers and similar composites.
    ''' </summary>
    Friend Sub RenderAvatarGlyph(canvas As SKCanvas,
                                 ctx As DRAVOLIOThemeContext,
                                 bounds As SKRect,
                                 selected As Boolean,
                                 hovered As Boolean,
                                 pressed As Boolean)
        ' Unlike Render, this draws into the caller's bounds with the caller's interaction flags,
        ' leaves the cached hit rectangle and dpi alone, skips size checks and never draws the
        ' focus ring.
        If canvas Is Nothing OrElse ctx Is Nothing Then
            Exit Sub
        End If

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        DrawAvatarSurface(canvas, ctx, bounds, dpi, selected, hovered, pressed)
        DrawInitials(canvas, ctx, bounds, dpi)
        If _showPresence Then
            DrawPresence(canvas, ctx, bounds, dpi)
        End If
    End Sub

    Private Sub DrawAvatarSurface(canvas As SKCanvas,
                                  ctx As DRAVOLIOThemeContext,
                                  bounds As SKRect,
                                  dpi As Single,
                                  selected As Boolean,
                                  hovered As Boolean,
                                  pressed As Boolean)
        ' Snapping here also covers RenderAvatarGlyph callers whose bounds were not snapped; for
        ' Render the bounds are already snapped.
        Dim snappedBounds As SKRect = PixelSnap.SnapRect(bounds, dpi)
        ' A disabled avatar ignores its own accent and uses the theme's muted color, and both
        ' gradient stops drop to alpha 88 in that case.
        Dim baseAccent As SKColor = If(Enabled, _accentColor, ResolveMutedColor(ctx))

        ' The gradient runs top to bottom from a lighter stop, the accent mixed with white at
        ' 0.28, to a darker stop, the accent mixed with black at 0.18, clamped beyond the ends.
        Dim innerColor As SKColor = ColorMath.Mix(baseAccent, SKColors.White, 0.28F).WithAlpha(If(Enabled, CByte(235), CByte(88)))
        Dim outerColor As SKColor = ColorMath.Mix(baseAccent, SKColors.Black, 0.18F).WithAlpha(If(Enabled, CByte(215), CByte(88)))
        Using shader As SKShader = SKShader.CreateLinearGradient(New SKPoint(snappedBounds.Left, snappedBounds.Top),
                                                                 New SKPoint(snappedBounds.Left, snappedBounds.Bottom),
                                                                 New SKColor() {innerColor, outerColor},
                                                                 Nothing,
                                                                 SKShaderTileMode.Clamp)
            Using fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Shader = shader
            }
                canvas.DrawOval(snappedBounds, fillPaint)
            End Using
        End Using

        ' Precedence is pressed over hovered over selected: a pressed avatar gets alpha 64 even if
        ' selected, and a selected avatar gets alpha 96 only when neither hovered nor pressed.
        Dim overlayAlpha As Byte = 0
        If pressed Then
            overlayAlpha = 64
        ElseIf hovered Then
            overlayAlpha = 38
        ElseIf selected Then
            overlayAlpha = 96
        End If

        If overlayAlpha > 0 Then
            ' Only the plain selected state tints with a lightened own accent; hover and press use
            ' the theme accent so they look the same on every avatar.
            Dim overlay As SKColor = If(selected AndAlso Not hovered AndAlso Not pressed,
                                        ColorMath.Mix(baseAccent, SKColors.White, 0.2F),
                                        ResolveAccentColor(ctx))
            Using overlayPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = overlay.WithAlpha(overlayAlpha)
            }
                canvas.DrawOval(snappedBounds, overlayPaint)
            End Using
        End If

        ' A selected ring is pulled toward the avatar's own accent by mixing in the ring color at
        ' 0.35 and drawn at alpha 190; unselected uses the plain theme ring at alpha 128.
        Dim ringColor As SKColor = If(selected,
                                      ColorMath.Mix(baseAccent, ResolveRingColor(ctx), 0.35F),
                                      ResolveRingColor(ctx))
        Dim ringAlpha As Byte = If(selected, CByte(190), CByte(128))
        ' Stroke width scales with dpi but never drops below 1, so at dpi 2 the ring is 3 wide and
        ' at dpi 0.5 it is 1.
        Using ringPaint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 1.5F * dpi),
            .Color = ringColor.WithAlpha(ringAlpha)
        }
            canvas.DrawOval(snappedBounds, ringPaint)
        End Using
    End Sub

    Private Sub DrawInitials(canvas As SKCanvas,
                             ctx As DRAVOLIOThemeContext,
                             bounds As SKRect,
                             dpi As Single)
        ' Initials are re-resolved on every paint rather than read from _initials directly, and
        ' the text color follows the same enabled alpha of 235 or 88 as the surface.
        TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                    ctx,
                                                    ResolveRenderInitials(),
                                                    bounds,
                                                    dpi,
                                                    If(bounds.Width >= 56.0F * dpi,
                                                       DRAVOLIOTypography.DRAVOLIOTextStyle.SectionTitle,
                                                       DRAVOLIOTypography.DRAVOLIOTextStyle.Label),
                                                    ResolveTextColor(ctx).WithAlpha(If(Enabled, CByte(235), CByte(88))),
                                                    TypographyTextPrimitives.TextAlign.Center,
                                                    False,
                                                    Nothing,
                                                    0.6F,
                                                    CByte(18),
                                                    CByte(0),
                                                    0.75F,
                                                    Nothing,
                                                    Nothing)
    End Sub

    Private Sub DrawPresence(canvas As SKCanvas,
                             ctx As DRAVOLIOThemeContext,
                             bounds As SKRect,
                             dpi As Single)
        ' Badge size and position come from the policy; the right-to-left flag lets the policy
        ' mirror the badge position for the current culture.
        Dim presenceSize As Single = DRAVOLIOAvatarIdentityPolicy.ResolvePresenceDiameter(bounds, dpi)
        Dim center As SKPoint = DRAVOLIOAvatarIdentityPolicy.ResolvePresenceCenter(bounds, dpi, ResolveRightToLeft())

        ' Separation ring
        Using ringPaint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = ResolveSurfaceColor(ctx)
        }
            ' The surface-colored disc is 2 times dpi larger in radius than the badge and is drawn
            ' first, so the badge drawn next leaves a separating halo against the avatar.
            canvas.DrawCircle(center, presenceSize / 2.0F + 2.0F * dpi, ringPaint)
        End Using

        Using badgePaint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = ResolvePresenceColor(ctx)
        }
            canvas.DrawCircle(center, presenceSize / 2.0F, badgePaint)
        End Using
    End Sub

    Private Sub DrawFocusRing(canvas As SKCanvas,
                              ctx As DRAVOLIOThemeContext,
                              bounds As SKRect,
                              dpi As Single)
        ' Only keyboard focus shows the ring; pointer presses also request focus, but whether that
        ' shows the ring depends on HasKeyboardFocus.
        If Not HasKeyboardFocus Then Exit Sub

        Dim focusRect As SKRect = bounds
        ' Inflating by 2 times dpi on each side puts the ring outside the avatar circle, so it may
        ' paint beyond the avatar rectangle.
        focusRect.Inflate(2.0F * dpi, 2.0F * dpi)

        Using focusPaint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 1.6F * dpi),
            .Color = ResolveAccentColor(ctx).WithAlpha(CByte(176))
        }
            canvas.DrawOval(focusRect, focusPaint)
        End Using
    End Sub

    Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
        Dim hitAvatar As Boolean = HitAvatarVisual(ptPx)
        Dim changed As Boolean = _hovered <> hitAvatar
        _hovered = hitAvatar
        ' Sliding off the circle while pressed cancels the press, so a release outside the circle,
        ' or back inside after leaving, does not raise Clicked.
        If Not hitAvatar AndAlso _pressed Then
            _pressed = False
            changed = True
        End If
        ' Repaint happens only when hover or press state actually changed, avoiding an
        ' invalidation on every mouse move.
        If changed Then InvalidateVisual()
    End Sub

    Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext,
                                             ptPx As SKPoint,
                                             button As Integer) As Boolean
        If button <> MouseButtons.Left Then Return False
        ' Presses on the control outside the painted circle, such as corners of non-square bounds,
        ' are not claimed and fall through to other handlers.
        If Not HitAvatarVisual(ptPx) Then Return False

        ' Focus is requested before the pressed state is set, so a keyboard user who clicks can
        ' continue with Enter or Space.
        RequestFocus()
        _pressed = True
        _hovered = True
        InvalidateVisual()
        Return True
    End Function

    Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext,
                                           ptPx As SKPoint,
                                           button As Integer) As Boolean
        If button <> MouseButtons.Left Then Return False

        Dim wasPressed As Boolean = _pressed
        Dim hitAvatar As Boolean = HitAvatarVisual(ptPx)
        _pressed = False
        _hovered = hitAvatar
        ' A click needs both a press that began on the circle and a release on it; releasing
        ' elsewhere clears the press without raising Clicked.
        If wasPressed AndAlso hitAvatar Then
            RaiseClickedSafe()
        End If
        If wasPressed OrElse hitAvatar Then
            InvalidateVisual()
        End If
        ' The release is claimed when it ended a press or landed on the circle, so a stray release
        ' over the avatar is also reported as handled.
        Return wasPressed OrElse hitAvatar
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
        If _hovered OrElse _pressed Then
            _hovered = False
            _pressed = False
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Cancellation and host focus loss reset both flags and repaint unconditionally, so no stale
    ''' pressed look remains after capture is lost.
    ''' </summary>
    Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
        _hovered = False
        _pressed = False
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
        _hovered = False
        _pressed = False
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
        Select Case keyCode
            ' Enter and Space raise Clicked at once with no pressed visual and do not toggle
            ' Selected; any other key is left unhandled.
            Case Keys.Enter, Keys.Space
                RaiseClickedSafe()
                Return True
            Case Else
                Return False
        End Select
    End Function

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        ' A hidden or disabled avatar refuses keyboard focus, and pointer focus follows the same
        ' rule.
        Return Visible AndAlso Enabled
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return WantsKeyboardFocus()
    End Function

    ''' <summary>
    ''' Friend so composites that call RenderAvatarGlyph can read the same initials this control
    ''' paints.
    ''' </summary>
    Friend Function ResolveRenderInitials() As String
        Return DRAVOLIOAvatarIdentityPolicy.ResolveInitials(_displayName, _initials)
    End Function

    Private Function HitAvatarVisual(ptPx As SKPoint) As Boolean
        ' Tests against the circle cached by the last Render and its dpi, not the control bounds,
        ' so hit testing reflects what the user sees.
        Return DRAVOLIOAvatarIdentityPolicy.ContainsAvatarVisualPoint(_lastAvatarRect, ptPx, _lastRenderDpi)
    End Function

    Private Sub RaiseClickedSafe()
        Try
            ' An exception from a handler is passed to the silencer instead of reaching input
            ' dispatch; as with any multicast event, a throwing handler stops the handlers after
            ' it in the invocation list.
            RaiseEvent Clicked(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                      "DRAVOLIOAvatar.Clicked",
                                                      NameOf(RaiseClickedSafe))
        End Try
    End Sub

    Private Sub RaiseSelectedChangedSafe()
        Try
            RaiseEvent SelectedChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                      "DRAVOLIOAvatar.SelectedChanged",
                                                      NameOf(RaiseSelectedChangedSafe))
        End Try
    End Sub

    ''' <summary>
    ''' These shared helpers only forward to DRAVOLIOAvatarIdentityPolicy, so identity rules and
    ''' theme colors stay in one place.
    ''' </summary>
    Private Shared Function NormalizeDisplayName(value As String) As String
        Return DRAVOLIOAvatarIdentityPolicy.NormalizeDisplayName(value)
    End Function

    Private Shared Function NormalizePresence(value As String) As String
        Return DRAVOLIOAvatarIdentityPolicy.NormalizePresence(value)
    End Function

    Private Shared Function ResolveInitials(displayName As String, explicitInitials As String) As String
        Return DRAVOLIOAvatarIdentityPolicy.ResolveInitials(displayName, explicitInitials)
    End Function

    Private Shared Function BuildInitialsFromName(displayName As String) As String
        Return DRAVOLIOAvatarIdentityPolicy.ResolveInitials(displayName, Nothing)
    End Function

    Private Shared Function ResolveRightToLeft() As Boolean
        Return DRAVOLIOLocalization.IsCurrentRightToLeft()
    End Function

    Private Function ResolvePresenceColor(ctx As DRAVOLIOThemeContext) As SKColor
        Return DRAVOLIOAvatarIdentityPolicy.ResolvePresenceColor(ctx, _presenceText)
    End Function

    Private Shared Function ResolveSurfaceColor(ctx As DRAVOLIOThemeContext) As SKColor
        Return DRAVOLIOAvatarIdentityPolicy.ResolveSurfaceColor(ctx)
    End Function

    Private Shared Function ResolveTextColor(ctx As DRAVOLIOThemeContext) As SKColor
        Return DRAVOLIOAvatarIdentityPolicy.ResolveTextColor(ctx)
    End Function

    Private Shared Function ResolveMutedColor(ctx As DRAVOLIOThemeContext) As SKColor
        Return DRAVOLIOAvatarIdentityPolicy.ResolveMutedColor(ctx)
    End Function

    Private Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
        Return DRAVOLIOAvatarIdentityPolicy.ResolveAccentColor(ctx)
    End Function

    Private Shared Function ResolveRingColor(ctx As DRAVOLIOThemeContext) As SKColor
        Return DRAVOLIOAvatarIdentityPolicy.ResolveRingColor(ctx)
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The flag is set before calling the base class, so a repeated Dispose call returns at
        ' once instead of disposing the base again.
        If _disposedLocal Then Exit Sub
        _disposedLocal = True
        MyBase.Dispose(disposing)
    End Sub
End Class

End Namespace
