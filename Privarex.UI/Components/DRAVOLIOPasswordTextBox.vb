' Implements a masked password input drawn with SkiaSharp on top of the shared Skia input base. A
' static policy class holds the pure rules: text cleanup, placeholder cleanup, length clamping,
' and which keys block clipboard export or hide the password. The control calls these rules from
' its fluent setters, its key handler and its incoming-text filter. Visibility is stored only in
' the base's UseSystemPasswordChar flag, and a round reveal button in the reserved right area
' flips it. Two private flags track hover and press on that button; they are cleared, and the
' password is masked again, when the control is disabled, hidden or detached.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components.Governance
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.Layout
Imports Privarex.UI.TextInput
Imports Privarex.UI.Theming

Namespace Components

    ''' <summary>
    ''' Contrato puro de política para <see cref="DRAVOLIOPasswordTextBox"/>.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPasswordTextBoxPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Drops every Char.IsControl character, including tab, CR and LF, and turns Nothing into
        ''' an empty string. Running it twice gives the same result as running it once.
        ''' </summary>
        Friend Shared Function NormalizePasswordText(value As String) As String
            Return RemoveUnsupportedControlCharacters(If(value, String.Empty))
        End Function

        ''' <summary>
        ''' Turns CRLF, CR, LF and tab into spaces before stripping control characters, so line
        ''' breaks separate words instead of joining them. Runs of whitespace then collapse to one
        ''' space and the ends are trimmed. For example, "  Enter" + CRLF + tab + "password " gives
        ''' "Enter password".
        ''' </summary>
        Friend Shared Function NormalizePlaceholder(value As String) As String
            Return CollapseSpaces(NormalizePasswordText(If(value, String.Empty).Replace(ChrW(13) & ChrW(10), " ").Replace(ChrW(13), " ").Replace(ChrW(10), " ").Replace(ChrW(9), " "))).Trim()
        End Function

        Friend Shared Function ResolveDefaultPlaceholder() As String
            Return "Password"
        End Function

        ''' <summary>
        ''' Clamps negative limits to zero, so -5 becomes 0; zero and positive values pass through
        ''' unchanged.
        ''' </summary>
        Friend Shared Function NormalizeMaxLength(value As Integer) As Integer
            Return If(value < 0, 0, value)
        End Function

        Friend Shared Function ResolveMaskedFromVisible(passwordVisible As Boolean) As Boolean
            Return Not passwordVisible
        End Function

        ''' <summary>
        ''' Escape hides the password only while it is shown; when it is already masked, Escape is
        ''' not claimed here.
        ''' </summary>
        Friend Shared Function ShouldHideRevealFromKey(keyCode As Keys, passwordVisible As Boolean) As Boolean
            Return passwordVisible AndAlso keyCode = Keys.Escape
        End Function

        ''' <summary>
        ''' Blocks Ctrl+C, Ctrl+X, Ctrl+Insert and Shift+Delete. Masking with Keys.KeyCode removes
        ''' modifier bits from keyCode, so only the modifiers argument decides Ctrl and Shift.
        ''' Ctrl+V is not in the list, so pasting is still allowed.
        ''' </summary>
        Friend Shared Function ShouldBlockClipboardExport(keyCode As Keys, modifiers As Keys) As Boolean
            Dim flag As Boolean = (modifiers And Keys.Control) = Keys.Control
            Dim shiftAsInsert As Boolean = (modifiers And Keys.Shift) = Keys.Shift
            Dim mainKey As Keys = keyCode And Keys.KeyCode

            If flag Then
                Select Case mainKey
                    Case Keys.C, Keys.X, Keys.Insert
                        Return True
                End Select
            End If

            Return shiftAsInsert AndAlso mainKey = Keys.Delete
        End Function

        Friend Shared Function ResolveRevealGlyphIsOpen(passwordVisible As Boolean) As Boolean
            Return passwordVisible
        End Function

        ''' <summary>
        ''' Maps the shown state to the Info icon and the masked state to the Security icon.
        ''' </summary>
        Friend Shared Function ResolveRevealIconKind(passwordVisible As Boolean) As DRAVOLIOIconKind
            Return If(passwordVisible, DRAVOLIOIconKind.Info, DRAVOLIOIconKind.Security)
        End Function

        ''' <summary>
        ''' These four route checks hold no logic and always return True.
        ''' </summary>
        Friend Shared Function HasOfficialTextInputBaseRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasOfficialDravolioIconRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoNativeTextBoxRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoParallelPasswordRoute() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Preallocates the builder to the input length, because the output can never be longer
        ''' than the input.
        ''' </summary>
        Private Shared Function RemoveUnsupportedControlCharacters(value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty
            Dim sb As New System.Text.StringBuilder(value.Length)
            For Each ch As Char In value
                If Not Char.IsControl(ch) Then sb.Append(ch)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Every whitespace character in a run, not only the space character, is replaced by a
        ''' single space. Leading and trailing whitespace is collapsed here but not removed.
        ''' </summary>
        Private Shared Function CollapseSpaces(value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty
            Dim sb As New System.Text.StringBuilder(value.Length)
            Dim prevWasSpace As Boolean
            For Each ch As Char In value
                If Char.IsWhiteSpace(ch) Then
                    If Not prevWasSpace Then sb.Append(" "c)
                    prevWasSpace = True
                    Continue For
                End If
                sb.Append(ch)
                prevWasSpace = False
            Next
            Return sb.ToString()
        End Function
    End Class

    ''' <summary>
    ''' Especialización pública de password sobre <see cref="DRAVOLIOInputBoxSkiaBase"/>.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOPasswordTextBox
        Inherits DRAVOLIOInputBoxSkiaBase

        ''' <summary>
        ''' Resolved once, when the type is first used, from the architecture runtime for this exact
        ''' type.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = _
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPasswordTextBox))
        ''' <summary>
        ''' Hover and press state of the reveal button only. They pick the button tint in
        ''' DrawRightAdornment and decide whether a mouse-up toggles visibility.
        ''' </summary>
        Private _toggleHover As Boolean
        Private _togglePressed As Boolean

        Public Event PasswordVisibilityChanged As EventHandler

        ''' <summary>
        ''' Starts masked with the default placeholder. PasswordVisible is derived from
        ''' UseSystemPasswordChar, so a new box always reports False.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.Placeholder = DRAVOLIOPasswordTextBoxPolicy.ResolveDefaultPlaceholder()
            Me.UseSystemPasswordChar = True
        End Sub

        Public Sub New(text As String)
            Me.New()
            Me.Text = DRAVOLIOPasswordTextBoxPolicy.NormalizePasswordText(text)
        End Sub

        Friend Shared Function [Default]() As DRAVOLIOPasswordTextBox
            Return New DRAVOLIOPasswordTextBox()
        End Function

        Public Shared Function Create(Optional text As String = Nothing) As DRAVOLIOPasswordTextBox
            ' The text is normalized here and again in the constructor; because normalization is
            ' idempotent, the second pass changes nothing.
            Return New DRAVOLIOPasswordTextBox(DRAVOLIOPasswordTextBoxPolicy.NormalizePasswordText(text))
        End Function

        ''' <summary>Define bounds explícitos para campos top-level sin contenedor nativo.</summary>
        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            ' Converts width and height into right and bottom edges. For example, x=10 and
            ' width=200 give a right edge of 210.
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
        End Sub

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOPasswordTextBox
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithText(value As String) As DRAVOLIOPasswordTextBox
            Me.Text = DRAVOLIOPasswordTextBoxPolicy.NormalizePasswordText(value)
            Return Me
        End Function

        Public Function WithPlaceholder(value As String) As DRAVOLIOPasswordTextBox
            Me.Placeholder = DRAVOLIOPasswordTextBoxPolicy.NormalizePlaceholder(value)
            Return Me
        End Function

        Public Function WithMaxLength(value As Integer) As DRAVOLIOPasswordTextBox
            Me.MaxLength = DRAVOLIOPasswordTextBoxPolicy.NormalizeMaxLength(value)
            Return Me
        End Function

        Public Function AsReadOnly() As DRAVOLIOPasswordTextBox
            Me.ReadOnly = True
            Return Me
        End Function

        Public Function AsEditable() As DRAVOLIOPasswordTextBox
            Me.ReadOnly = False
            Return Me
        End Function

        Public Function WithValidation(state As DRAVOLIOTextValidationState, Optional message As String = Nothing) As DRAVOLIOPasswordTextBox
            Me.SetValidation(state, message)
            Return Me
        End Function

        Public Function WithoutValidation() As DRAVOLIOPasswordTextBox
            Me.ClearValidation()
            Return Me
        End Function

        Public Function ShowValidation(value As Boolean) As DRAVOLIOPasswordTextBox
            Me.ShowValidationIndicator = value
            Return Me
        End Function

        ''' <summary>
        ''' Throws on a null handler. Each call adds another subscription that receives the current
        ''' Text after every change, and no way to remove it is given here.
        ''' </summary>
        Friend Function OnTextChanged(handler As Action(Of String)) As DRAVOLIOPasswordTextBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler Me.TextChanged, Sub(sender, e) handler.Invoke(Me.Text)
            Return Me
        End Function

        Friend Function OnPasswordChanged(handler As Action(Of String)) As DRAVOLIOPasswordTextBox
            Return Me.OnTextChanged(handler)
        End Function

        Friend Function OnVisibilityChanged(handler As Action(Of Boolean)) As DRAVOLIOPasswordTextBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            ' The event is raised after the flag has changed, so the handler receives the new
            ' visibility value.
            AddHandler Me.PasswordVisibilityChanged, Sub(sender, e) handler.Invoke(Me.PasswordVisible)
            Return Me
        End Function

        Public Function FocusInput() As DRAVOLIOPasswordTextBox
            Me.FocusText()
            Return Me
        End Function

        Public Function SelectTextAll() As DRAVOLIOPasswordTextBox
            Me.SelectAll()
            Return Me
        End Function

        Public Function ClearPassword() As DRAVOLIOPasswordTextBox
            Me.Clear()
            Return Me
        End Function

        ''' <summary>
        ''' Visible means the system password character is off. The setter does nothing when the
        ''' requested state already holds, so PasswordVisibilityChanged fires only on a real change.
        ''' The repaint comes after the event.
        ''' </summary>
        Public Property PasswordVisible As Boolean
            Get
                Return Not Me.UseSystemPasswordChar
            End Get
            Set(value As Boolean)
                Dim nextMasked As Boolean = DRAVOLIOPasswordTextBoxPolicy.ResolveMaskedFromVisible(value)
                If Me.UseSystemPasswordChar = nextMasked Then
                    Return
                End If

                Me.UseSystemPasswordChar = nextMasked
                RaiseEvent PasswordVisibilityChanged(Me, EventArgs.Empty)
                Me.InvalidateVisual()
            End Set
        End Property

        Public Function ShowPassword() As DRAVOLIOPasswordTextBox
            Me.PasswordVisible = True
            Return Me
        End Function

        Public Function HidePassword() As DRAVOLIOPasswordTextBox
            Me.PasswordVisible = False
            Return Me
        End Function

        Public Function TogglePasswordVisibility() As DRAVOLIOPasswordTextBox
            Me.PasswordVisible = Not Me.PasswordVisible
            Return Me
        End Function

        ''' <summary>
        ''' Returning False keeps the left side free of an icon, leaving all accessory space on the
        ''' right for the reveal button.
        ''' </summary>
        Protected Overrides ReadOnly Property HasLeftIcon As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The same 34 DIP width is passed to ComputeInputRightAccessoryRect in
        ''' GetToggleButtonRectPx. The two values should change together so that the drawn button
        ''' and its hit area stay aligned.
        ''' </summary>
        Protected Overrides ReadOnly Property RightReservedWidthDip As Single
            Get
                Return 34.0F
            End Get
        End Property

        Protected Overrides ReadOnly Property InteractionKindValue As Integer
            Get
                Return 16
            End Get
        End Property

        Protected Overrides Sub DrawRightAdornment(canvas As SKCanvas,
                                                   ctx As DRAVOLIOThemeContext,
                                                   rightRect As SKRect,
                                                   dpi As Single)
            ' Skips drawing when there is no canvas or theme, or when the right area is one pixel
            ' or less in either direction.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If rightRect.Width <= 1.0F OrElse rightRect.Height <= 1.0F Then Return

            Dim inputTheme As IMASInputTheme = ctx.InputTheme
            If inputTheme Is Nothing Then Return

            ' The circle is inset 4.5 × dpi on each side, and the glyph is inset a further 5 ×
            ' dpi. At dpi 1, a 34-wide area gives a 25-wide circle and a 15-wide glyph.
            Dim hitRect As SKRect = InsetRect(rightRect, 4.5F * dpi)
            Dim toneColor As SKColor = inputTheme.Text.Placeholder.WithAlpha(140)
            Dim iconColor As SKColor = inputTheme.Text.Normal.WithAlpha(220)

            ' Tint precedence is disabled, then pressed, then hover, then idle. Pressed and hover
            ' use the theme's state fill only when that fill is enabled; otherwise they fall back
            ' to the normal text color at low alpha.
            If Not Me.Enabled Then
                toneColor = inputTheme.Text.Disabled.WithAlpha(60)
                iconColor = inputTheme.Text.Disabled.WithAlpha(150)
            ElseIf Me._togglePressed Then
                toneColor = If(inputTheme.States.Pressed.Fill.Enabled,
                               inputTheme.States.Pressed.Fill.Color.WithAlpha(130),
                               inputTheme.Text.Normal.WithAlpha(70))
            ElseIf Me._toggleHover Then
                toneColor = If(inputTheme.States.Hover.Fill.Enabled,
                               inputTheme.States.Hover.Fill.Color.WithAlpha(100),
                               inputTheme.Text.Normal.WithAlpha(42))
            End If

            Using bg As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = toneColor}
                canvas.DrawOval(hitRect, bg)
            End Using

            Dim glyphRect As SKRect = InsetRect(hitRect, 5.0F * dpi)
            DRAVOLIOIconPainter.DrawPasswordVisibilityGlyph(canvas,
                                                       glyphRect,
                                                       PixelSnap.SafeDpi(dpi),
                                                       DRAVOLIOPasswordTextBoxPolicy.ResolveRevealGlyphIsOpen(Me.PasswordVisible),
                                                       iconColor)
        End Sub

        ''' <summary>
        ''' Repaints only when the pointer crosses the button edge, not on every move.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            MyBase.OnMouseMove(ctx, ptPx)
            Dim nextHover As Boolean = Me.IsPointInToggleButton(ctx, ptPx)
            If nextHover = Me._toggleHover Then Return
            Me._toggleHover = nextHover
            Me.InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Clearing the pressed flag here cancels a press that leaves the control, because
        ''' OnMouseUp toggles only while the flag is set.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            MyBase.OnMouseLeave(ctx)
            Dim changed As Boolean
            If Me._toggleHover Then
                Me._toggleHover = False
                changed = True
            End If
            If Me._togglePressed Then
                Me._togglePressed = False
                changed = True
            End If
            If changed Then Me.InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            ' A press with button code &H100000 inside the button is consumed and returns True, so
            ' the base never handles it as a text-area press. Any other press falls through to the
            ' base.
            If button = &H100000 AndAlso Me.IsPointInToggleButton(ctx, ptPx) Then
                Me._togglePressed = True
                Me.InvalidateVisual()
                Return True
            End If

            Return MyBase.OnMouseDown(ctx, ptPx, button)
        End Function

        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Visibility toggles on release only if the pointer is still inside the button, so
            ' pressing, dragging off and releasing does nothing. Hover is reset to match where the
            ' pointer was released.
            If button = &H100000 AndAlso Me._togglePressed Then
                Dim shouldToggle As Boolean = Me.IsPointInToggleButton(ctx, ptPx)
                Me._togglePressed = False
                Me._toggleHover = shouldToggle
                If shouldToggle Then Me.TogglePasswordVisibility()
                Me.InvalidateVisual()
                Return True
            End If

            Return MyBase.OnMouseUp(ctx, ptPx, button)
        End Function

        ''' <summary>
        ''' Focus is requested before any filtering. The current modifiers come from
        ''' Control.ModifierKeys at the moment of the key, not from keyCode. Blocked clipboard keys
        ''' and Escape-to-hide are consumed and never reach the base.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            Me.RequestFocus()
            If DRAVOLIOPasswordTextBoxPolicy.ShouldBlockClipboardExport(keyCode, Control.ModifierKeys) Then
                Return True
            End If

            If DRAVOLIOPasswordTextBoxPolicy.ShouldHideRevealFromKey(keyCode, Me.PasswordVisible) Then
                Me.HidePassword()
                Return True
            End If

            Return MyBase.OnKeyDown(ctx, keyCode)
        End Function

        ''' <summary>
        ''' Strips control characters from text entering the field, so pasted "abc" followed by CRLF
        ''' becomes "abc".
        ''' </summary>
        Protected Overrides Function FilterIncomingText(value As String) As String
            Return DRAVOLIOPasswordTextBoxPolicy.NormalizePasswordText(value)
        End Function

        ''' <summary>
        ''' Disabling, hiding or detaching the control clears button state and masks the password
        ''' again.
        ''' </summary>
        Protected Overrides Sub OnEnabledChanged()
            MyBase.OnEnabledChanged()
            Me.ResetRevealInteractionState(True)
        End Sub

        Protected Overrides Sub OnVisibleChanged()
            MyBase.OnVisibleChanged()
            Me.ResetRevealInteractionState(True)
        End Sub

        Protected Overrides Sub OnDetached()
            MyBase.OnDetached()
            Me.ResetRevealInteractionState(True)
        End Sub

        Friend Function CreatePasswordTextBoxReadinessManifest() As DRAVOLIOPasswordTextBoxReadinessManifest
            Return DRAVOLIOPasswordTextBoxReadinessManifest.CreateCurrent()
        End Function

        ''' <summary>
        ''' Returns False when there is no theme context, or when the computed button rectangle is
        ''' one pixel or less in either direction.
        ''' </summary>
        Private Function IsPointInToggleButton(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            If ctx Is Nothing Then Return False
            Dim toggleRect As SKRect = Me.GetToggleButtonRectPx(ctx)
            If toggleRect.Width <= 1.0F OrElse toggleRect.Height <= 1.0F Then Return False
            Return toggleRect.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Snaps the pixel bounds with interaction-ring metrics before placing the 34 DIP accessory
        ''' rectangle. This means the hit test works in the same snapped pixel space as the rendered
        ''' field.
        ''' </summary>
        Private Function GetToggleButtonRectPx(ctx As DRAVOLIOThemeContext) As SKRect
            Dim baseRectPx As SKRect = Me.GetPixelBounds(ctx)
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim ringMetrics As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim snappedBaseRect As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(baseRectPx, ringMetrics)
            Return InputLayoutPrimitives.ComputeInputRightAccessoryRect(snappedBaseRect, dpi, 34.0F)
        End Function

        ''' <summary>
        ''' Hiding the password through the PasswordVisible setter already repaints. In that case
        ''' changed is reset to False so the control is not invalidated a second time.
        ''' </summary>
        Private Sub ResetRevealInteractionState(hidePassword As Boolean)
            Dim changed As Boolean
            If Me._toggleHover Then
                Me._toggleHover = False
                changed = True
            End If

            If Me._togglePressed Then
                Me._togglePressed = False
                changed = True
            End If

            If hidePassword AndAlso Me.PasswordVisible Then
                Me.PasswordVisible = False
                changed = False
            End If

            If changed Then Me.InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Moves every edge inward by the same amount, so width and height each shrink by twice
        ''' that amount.
        ''' </summary>
        Private Shared Function InsetRect(r As SKRect, amount As Single) As SKRect
            Return New SKRect(r.Left + amount, r.Top + amount, r.Right - amount, r.Bottom - amount)
        End Function

        ''' <summary>
        ''' Shadows the base WithSize so that chained calls keep returning DRAVOLIOPasswordTextBox.
        ''' </summary>
        Public Shadows Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOPasswordTextBox
            SetSize(sizeIntent)
            Return Me
        End Function

    End Class

End Namespace
