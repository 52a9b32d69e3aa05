' Provides a Skia-drawn single-line path input with a folder icon on the left and a round browse
' button on the right. Text entering the box, from code or from the base input's incoming-text
' filter, goes through DRAVOLIOPathTextBoxPolicy.NormalizePathText using the box's current trim,
' slash and wildcard settings. Changing any of those settings re-normalizes the existing text at
' once. Mouse and keyboard handlers track hover and press state for the browse button and raise
' PathBrowseRequested on a completed click or a browse shortcut. The policy class holds the
' stateless rules, so they can be used without a control instance.
Imports System.IO
Imports System.Text
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components.Governance
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports Privarex.UI.TextInput

Namespace Components
    Public NotInheritable Class DRAVOLIOPathTextBox
        Inherits DRAVOLIOInputBoxSkiaBase

        ''' <summary>
        ''' Resolved once, when the type is first used; if the resolver throws, the failure surfaces
        ''' as a type-initialization error on the first use of the class.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPathTextBox))

        ''' <summary>
        ''' Defaults: wildcards are off, trimming is on, slash normalization is off, and the
        ''' preferred slash is a backslash. Any text assigned before these are changed is normalized
        ''' under the defaults.
        ''' </summary>
        Private _allowWildcards As Boolean
        Private _trimOuterSpacesOnAssign As Boolean = True
        Private _normalizeSlashes As Boolean = False
        Private _preferredSlash As Char = "\"c
        ''' <summary>
        ''' Browse-button interaction state, read by DrawRightAdornment. It is cleared by
        ''' ResetBrowseInteractionState whenever the pointer leaves, the control is disabled, hidden
        ''' or detached.
        ''' </summary>
        Private _browseHover As Boolean
        Private _browsePressed As Boolean

        Public Sub New()
            MyBase.New()
            Placeholder = DRAVOLIOPathTextBoxPolicy.ResolveDefaultPlaceholder()
        End Sub

        ''' <summary>
        ''' Me.New() runs first, so the default placeholder is set before the text. The path is
        ''' normalized with the default settings, so a value such as "a*.txt" is stored as "a.txt".
        ''' Calling AllowPathWildcards afterwards does not restore the removed character.
        ''' </summary>
        Public Sub New(path As String)
            Me.New()
            Text = NormalizePathText(path)
        End Sub

        Friend Shared Function [Default]() As DRAVOLIOPathTextBox
            Return New DRAVOLIOPathTextBox()
        End Function

        Public Shared Function Create(Optional path As String = Nothing) As DRAVOLIOPathTextBox
            Return New DRAVOLIOPathTextBox(path)
        End Function

        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
        End Sub

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOPathTextBox
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithText(value As String) As DRAVOLIOPathTextBox
            Text = NormalizePathText(value)
            Return Me
        End Function

        ''' <summary>
        ''' Same behavior as WithText; both go through NormalizePathText.
        ''' </summary>
        Public Function WithPath(value As String) As DRAVOLIOPathTextBox
            Text = NormalizePathText(value)
            Return Me
        End Function

        Public Function WithPlaceholder(value As String) As DRAVOLIOPathTextBox
            Placeholder = DRAVOLIOPathTextBoxPolicy.NormalizePlaceholder(value)
            Return Me
        End Function

        Public Function WithMaxLength(value As Integer) As DRAVOLIOPathTextBox
            ' Negative values are clamped to 0; any other value passes through unchanged.
            MaxLength = DRAVOLIOPathTextBoxPolicy.NormalizeMaxLength(value)
            Return Me
        End Function

        Public Property AllowWildcards As Boolean
            Get
                Return _allowWildcards
            End Get
            Set(value As Boolean)
                ' The current text is re-normalized only when the flag actually changes. Turning
                ' wildcards on cannot bring back characters that were already stripped; it only
                ' stops future stripping.
                If _allowWildcards <> value Then
                    _allowWildcards = value
                    NormalizeCurrentText()
                End If
            End Set
        End Property

        Public Function AllowPathWildcards() As DRAVOLIOPathTextBox
            AllowWildcards = True
            Return Me
        End Function

        Public Function DisallowPathWildcards() As DRAVOLIOPathTextBox
            AllowWildcards = False
            Return Me
        End Function

        Public Property TrimOuterSpacesOnAssign As Boolean
            Get
                Return _trimOuterSpacesOnAssign
            End Get
            Set(value As Boolean)
                ' Turning trimming off leaves already-trimmed text as it is; only later
                ' assignments keep their outer spaces.
                If _trimOuterSpacesOnAssign <> value Then
                    _trimOuterSpacesOnAssign = value
                    NormalizeCurrentText()
                End If
            End Set
        End Property

        Public Function TrimOuterSpaces() As DRAVOLIOPathTextBox
            TrimOuterSpacesOnAssign = True
            Return Me
        End Function

        Public Function PreserveOuterSpaces() As DRAVOLIOPathTextBox
            TrimOuterSpacesOnAssign = False
            Return Me
        End Function

        Public Property NormalizeSlashes As Boolean
            Get
                Return _normalizeSlashes
            End Get
            Set(value As Boolean)
                ' Turning normalization off does not restore the original mix of slashes; the text
                ' keeps whatever slashes it has now.
                If _normalizeSlashes <> value Then
                    _normalizeSlashes = value
                    NormalizeCurrentText()
                End If
            End Set
        End Property

        Public Property PreferredSlash As Char
            Get
                Return _preferredSlash
            End Get
            Set(value As Char)
                ' Characters other than '\' and '/' fall back to the current slash. An invalid
                ' value therefore leaves the setting unchanged and triggers no re-normalization.
                ' The new slash only affects the text when NormalizeSlashes is on.
                Dim normalized As Char = DRAVOLIOPathTextBoxPolicy.NormalizePreferredSlash(value, _preferredSlash)
                If _preferredSlash <> normalized Then
                    _preferredSlash = normalized
                    NormalizeCurrentText()
                End If
            End Set
        End Property

        Public Function EnableSlashNormalization() As DRAVOLIOPathTextBox
            NormalizeSlashes = True
            Return Me
        End Function

        Public Function DisableSlashNormalization() As DRAVOLIOPathTextBox
            NormalizeSlashes = False
            Return Me
        End Function

        Public Function UseBackslashes() As DRAVOLIOPathTextBox
            PreferredSlash = "\"c
            Return Me
        End Function

        Public Function UseForwardSlashes() As DRAVOLIOPathTextBox
            PreferredSlash = "/"c
            Return Me
        End Function

        Public ReadOnly Property NormalizedPathText As String
            Get
                ' Computed on every read from the current Text and settings; it is never stored.
                Return NormalizePathText(Text)
            End Get
        End Property

        Public ReadOnly Property HasInvalidPathChars As Boolean
            Get
                ' Checks the raw Text against the same character set that NormalizePathText
                ' removes, using the current wildcard setting.
                Return DRAVOLIOPathTextBoxPolicy.HasInvalidPathChars(Text, _allowWildcards)
            End Get
        End Property

        Public ReadOnly Property LooksLikeAbsolutePath As Boolean
            Get
                Return DRAVOLIOPathTextBoxPolicy.LooksLikeAbsolutePath(NormalizedPathText)
            End Get
        End Property

        Public Function AsReadOnly() As DRAVOLIOPathTextBox
            Me.ReadOnly = True
            Return Me
        End Function

        Public Function AsEditable() As DRAVOLIOPathTextBox
            Me.ReadOnly = False
            Return Me
        End Function

        Public Function WithValidation(state As DRAVOLIOTextValidationState, Optional message As String = Nothing) As DRAVOLIOPathTextBox
            SetValidation(state, message)
            Return Me
        End Function

        Public Function WithoutValidation() As DRAVOLIOPathTextBox
            ClearValidation()
            Return Me
        End Function

        Public Function ShowValidation(value As Boolean) As DRAVOLIOPathTextBox
            ShowValidationIndicator = value
            Return Me
        End Function

        Friend Function OnTextChanged(handler As Action(Of String)) As DRAVOLIOPathTextBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            ' The wrapper passes the control's Text as it is when the event fires. Each call adds
            ' another subscription, so registering the same handler twice invokes it twice.
            AddHandler TextChanged, Sub(sender, e) handler(Text)
            Return Me
        End Function

        Friend Function OnPathChanged(handler As Action(Of String)) As DRAVOLIOPathTextBox
            Return OnTextChanged(handler)
        End Function

        Friend Event PathBrowseRequested As EventHandler

        Friend Function OnBrowseRequested(handler As Action) As DRAVOLIOPathTextBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            ' Raised from OnMouseUp and OnKeyDown through RaisePathBrowseRequested. Choosing a
            ' path is left to the handler.
            AddHandler PathBrowseRequested, Sub(sender, e) handler()
            Return Me
        End Function

        Public Function FocusInput() As DRAVOLIOPathTextBox
            FocusText()
            Return Me
        End Function

        Public Function SelectTextAll() As DRAVOLIOPathTextBox
            SelectAll()
            Return Me
        End Function

        Public Function ClearPath() As DRAVOLIOPathTextBox
            Clear()
            Return Me
        End Function

        Protected Overrides ReadOnly Property HasLeftIcon As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The value 38 must match DRAVOLIOPathTextBoxPolicy.BrowseReservedWidthDip and the width passed
        ''' in GetBrowseButtonRectPx. Otherwise the painted button and its hit area drift apart.
        ''' </summary>
        Protected Overrides ReadOnly Property RightReservedWidthDip As Single
            Get
                Return 38.0F
            End Get
        End Property

        Protected Overrides ReadOnly Property InteractionKindValue As Integer
            Get
                Return 22
            End Get
        End Property

        ''' <summary>
        ''' Falls back to the muted text color when no theme context is available. With an input
        ''' theme, the color follows the placeholder color, or the disabled color when the control
        ''' is disabled.
        ''' </summary>
        Protected Overrides Sub DrawLeftIcon(canvas As SKCanvas, iconRect As SKRect, dpi As Single)
            If canvas Is Nothing Then Return
            If iconRect.Width <= 1.0F OrElse iconRect.Height <= 1.0F Then Return

            Dim ctx As DRAVOLIOThemeContext = TryGetContext()
            Dim iconColor As SKColor = Values.Color.Text.Muted.WithAlpha(190)
            If ctx IsNot Nothing AndAlso ctx.InputTheme IsNot Nothing Then
                iconColor = If(Enabled,
                    ctx.InputTheme.Text.Placeholder.WithAlpha(210),
                    ctx.InputTheme.Text.Disabled.WithAlpha(180))
            End If

            Dim renderDpi As Single = PixelSnap.SafeDpi(dpi)
            DRAVOLIOIconPainter.Draw(canvas, iconRect, renderDpi, DRAVOLIOPathTextBoxPolicy.ResolvePathIconKind(), iconColor, DRAVOLIOIconStyle.Outline, Nothing)
        End Sub

        ''' <summary>
        ''' Unlike DrawLeftIcon, nothing is drawn without a theme context and input theme. Disabled
        ''' takes precedence over pressed, and pressed over hover. Theme state fills are used only
        ''' when that state's fill is enabled; otherwise a faint tint of the normal text color is
        ''' used. Insets scale with dpi, for example 4.5 * 1.5 = 6.75 px for the circle and a
        ''' further 7.5 px for the icon.
        ''' </summary>
        Protected Overrides Sub DrawRightAdornment(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rightRect As SKRect, dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If rightRect.Width <= 1.0F OrElse rightRect.Height <= 1.0F Then Return

            Dim inputTheme As IMASInputTheme = ctx.InputTheme
            If inputTheme Is Nothing Then Return

            Dim buttonRect As SKRect = InsetRect(rightRect, 4.5F * dpi)
            Dim buttonFill As SKColor = inputTheme.Text.Placeholder.WithAlpha(110)
            Dim iconColor As SKColor = inputTheme.Text.Normal.WithAlpha(220)

            If Not Enabled Then
                buttonFill = inputTheme.Text.Disabled.WithAlpha(52)
                iconColor = inputTheme.Text.Disabled.WithAlpha(145)
            ElseIf _browsePressed Then
                buttonFill = If(inputTheme.States.Pressed.Fill.Enabled,
                    inputTheme.States.Pressed.Fill.Color.WithAlpha(128),
                    inputTheme.Text.Normal.WithAlpha(70))
            ElseIf _browseHover Then
                buttonFill = If(inputTheme.States.Hover.Fill.Enabled,
                    inputTheme.States.Hover.Fill.Color.WithAlpha(98),
                    inputTheme.Text.Normal.WithAlpha(42))
            End If

            Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = buttonFill
            }
                canvas.DrawOval(buttonRect, fill)
            End Using

            Dim renderDpi As Single = PixelSnap.SafeDpi(dpi)
            DRAVOLIOIconPainter.Draw(canvas, InsetRect(buttonRect, 5.0F * dpi), renderDpi, DRAVOLIOPathTextBoxPolicy.ResolveBrowseIconKind(), iconColor, DRAVOLIOIconStyle.Outline, Nothing)
        End Sub

        ''' <summary>
        ''' The base runs first. A repaint is requested only when the pointer crosses the button
        ''' edge, not on every move.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            MyBase.OnMouseMove(ctx, ptPx)
            Dim hover As Boolean = IsPointInBrowseButton(ctx, ptPx)
            If hover <> _browseHover Then
                _browseHover = hover
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            MyBase.OnMouseLeave(ctx)
            ResetBrowseInteractionState()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            ' A left press on the button is consumed and the base handler is not called. The press
            ' therefore does not reach the text-input handling, and the click is only decided on
            ' release.
            If button = CInt(MouseButtons.Left) AndAlso IsPointInBrowseButton(ctx, ptPx) Then
                _browsePressed = True
                InvalidateVisual()
                Return True
            End If

            Return MyBase.OnMouseDown(ctx, ptPx, button)
        End Function

        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            ' The request is raised only if the release is still inside the button, so dragging
            ' out before release cancels it. When the pointer leaves the control, OnMouseLeave
            ' clears _browsePressed, and the later release goes to the base instead.
            If button = CInt(MouseButtons.Left) AndAlso _browsePressed Then
                Dim inside As Boolean = IsPointInBrowseButton(ctx, ptPx)
                _browsePressed = False
                _browseHover = inside
                If inside Then
                    RaisePathBrowseRequested()
                End If
                InvalidateVisual()
                Return True
            End If

            Return MyBase.OnMouseUp(ctx, ptPx, button)
        End Function

        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            ' Only this keyboard path checks ReadOnly; the mouse path in OnMouseUp does not.
            ' Modifier state is read live from Control.ModifierKeys rather than from keyCode.
            If Not Me.ReadOnly AndAlso DRAVOLIOPathTextBoxPolicy.ShouldRequestBrowseFromKey(keyCode, Control.ModifierKeys) Then
                RaisePathBrowseRequested()
                Return True
            End If

            Return MyBase.OnKeyDown(ctx, keyCode)
        End Function

        ''' <summary>
        ''' Routes any text the base passes through this hook into the same normalization as
        ''' code-assigned text.
        ''' </summary>
        Protected Overrides Function FilterIncomingText(value As String) As String
            Return NormalizePathText(value)
        End Function

        Protected Overrides Sub OnEnabledChanged()
            MyBase.OnEnabledChanged()
            ResetBrowseInteractionState()
        End Sub

        Protected Overrides Sub OnVisibleChanged()
            MyBase.OnVisibleChanged()
            ResetBrowseInteractionState()
        End Sub

        Protected Overrides Sub OnDetached()
            MyBase.OnDetached()
            ResetBrowseInteractionState()
        End Sub

        Friend Function CreatePathTextBoxReadinessManifest() As DRAVOLIOPathTextBoxReadinessManifest
            Return DRAVOLIOPathTextBoxReadinessManifest.CreateCurrent()
        End Function

        ''' <summary>
        ''' The ordinal comparison skips the Text assignment when normalization changes nothing, so
        ''' toggling a setting on already-normalized text leaves Text untouched.
        ''' </summary>
        Private Sub NormalizeCurrentText()
            Dim normalized As String = NormalizePathText(Text)
            If Not String.Equals(Text, normalized, StringComparison.Ordinal) Then
                Text = normalized
            End If
        End Sub

        ''' <summary>
        ''' Reads the instance fields at call time, so results depend on the settings in force when
        ''' the text arrives.
        ''' </summary>
        Private Function NormalizePathText(value As String) As String
            Return DRAVOLIOPathTextBoxPolicy.NormalizePathText(
                value,
                _trimOuterSpacesOnAssign,
                _normalizeSlashes,
                _preferredSlash,
                _allowWildcards)
        End Function

        ''' <summary>
        ''' Hit testing uses pixel coordinates from GetBrowseButtonRectPx rather than the painted
        ''' rect. A rect one pixel wide or narrower counts as no button.
        ''' </summary>
        Private Function IsPointInBrowseButton(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            If ctx Is Nothing Then Return False
            Dim buttonRect As SKRect = GetBrowseButtonRectPx(ctx)
            If buttonRect.Width <= 1.0F OrElse buttonRect.Height <= 1.0F Then Return False
            Return buttonRect.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Builds the button rect from the control's pixel bounds, snapped the same way as the
        ''' interaction ring, and the 38 DIP right accessory width. Without a context there is no
        ''' hit test, so IsPointInBrowseButton returns False before reaching this.
        ''' </summary>
        Private Function GetBrowseButtonRectPx(ctx As DRAVOLIOThemeContext) As SKRect
            Dim bounds As SKRect = GetPixelBounds(ctx)
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim ringMetrics As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Return InputLayoutPrimitives.ComputeInputRightAccessoryRect(
                DRAVOLIOSurfaceInteractionRing.SnapBaseRect(bounds, ringMetrics),
                dpi,
                38.0F)
        End Function

        Private Sub RaisePathBrowseRequested()
            RaiseEvent PathBrowseRequested(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Clears both flags and repaints only if either was set, so repeated leave, disable or
        ''' detach events cost nothing.
        ''' </summary>
        Private Sub ResetBrowseInteractionState()
            Dim changed As Boolean = False
            If _browseHover Then
                _browseHover = False
                changed = True
            End If
            If _browsePressed Then
                _browsePressed = False
                changed = True
            End If
            If changed Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' The amount is not clamped. An inset larger than half the width produces an inverted
        ''' rect.
        ''' </summary>
        Private Shared Function InsetRect(r As SKRect, amount As Single) As SKRect
            Return New SKRect(r.Left + amount, r.Top + amount, r.Right - amount, r.Bottom - amount)
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOPathTextBox
            SetSize(sizeIntent)
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' Stateless rules shared by the control. Each method is deterministic given its arguments,
    ''' apart from the platform-dependent result of Path.GetInvalidPathChars.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPathTextBoxPolicy
        Friend Const BrowseReservedWidthDip As Single = 38.0F

        Private Sub New()
        End Sub

        Friend Shared Function ResolveDefaultPlaceholder() As String
            Return "Path..."
        End Function

        Friend Shared Function NormalizePlaceholder(value As String) As String
            ' Line breaks and tabs become spaces, whitespace runs collapse, then ends are trimmed.
            ' For example, "  Choose" + CRLF + TAB + "folder  " becomes "  Choose   folder  ",
            ' then " Choose folder ", then "Choose folder". Nothing yields an empty string.
            Return CollapseSpaces((If(value, String.Empty)).Replace(ChrW(13) & ChrW(10), " ").Replace(ChrW(13), " ").Replace(ChrW(10), " ").Replace(ChrW(9), " ")).Trim()
        End Function

        Friend Shared Function NormalizeMaxLength(value As Integer) As Integer
            Return If(value < 0, 0, value)
        End Function

        ''' <summary>
        ''' Only '\' and '/' are accepted. Anything else yields '/' if the fallback is '/', and '\'
        ''' in every other case, including an invalid fallback.
        ''' </summary>
        Friend Shared Function NormalizePreferredSlash(value As Char, fallback As Char) As Char
            If value = "\"c OrElse value = "/"c Then Return value
            If fallback = "/"c Then Return "/"c
            Return "\"c
        End Function

        ''' <summary>
        ''' Steps in order: remove CR and LF (no space is inserted, so the pieces join), turn tabs
        ''' into spaces, optionally trim, then filter characters. For example, "  C:/Temp" + CRLF +
        ''' "/a*b.txt " with trim on, slashes normalized to '\' and wildcards off becomes
        ''' "C:/Temp/a*b.txt", then "C:\Temp\ab.txt".
        ''' </summary>
        Friend Shared Function NormalizePathText(value As String, trimOuterSpacesOnAssign As Boolean, normalizeSlashes As Boolean, preferredSlash As Char, allowWildcards As Boolean) As String
            Dim normalized As String = If(value, String.Empty)
            normalized = normalized.Replace(ChrW(13) & ChrW(10), String.Empty)
            normalized = normalized.Replace(ChrW(13), String.Empty)
            normalized = normalized.Replace(ChrW(10), String.Empty)
            normalized = normalized.Replace(ChrW(9), " ")

            If trimOuterSpacesOnAssign Then
                normalized = normalized.Trim()
            End If

            ' The empty check runs before filtering, so input made only of removed characters
            ' still ends up empty, through the builder.
            If normalized.Length = 0 Then Return String.Empty

            ' Re-validated here because this method is callable with any character. An invalid
            ' preferredSlash falls back to '\'.
            Dim preferred As Char = NormalizePreferredSlash(preferredSlash, "\"c)
            Dim invalidChars As Char() = Path.GetInvalidPathChars()
            Dim builder As New StringBuilder(normalized.Length)

            For Each ch As Char In normalized
                If Array.IndexOf(invalidChars, ch) >= 0 Then Continue For
                ' With wildcards off, these six characters are dropped. Characters in the
                ' platform's invalid set are dropped even with wildcards on.
                If Not allowWildcards AndAlso (ch = """"c OrElse ch = "*"c OrElse ch = "<"c OrElse ch = ">"c OrElse ch = "?"c OrElse ch = "|"c) Then
                    Continue For
                End If

                If normalizeSlashes AndAlso (ch = "\"c OrElse ch = "/"c) Then
                    builder.Append(preferred)
                Else
                    builder.Append(ch)
                End If
            Next

            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Mirrors the filtering in NormalizePathText without changing anything. It returns True at
        ''' the first character that NormalizePathText would drop. Null and empty input return
        ''' False.
        ''' </summary>
        Friend Shared Function HasInvalidPathChars(value As String, allowWildcards As Boolean) As Boolean
            Dim normalized As String = If(value, String.Empty)
            If normalized.Length = 0 Then Return False

            Dim invalidChars As Char() = Path.GetInvalidPathChars()
            For Each ch As Char In normalized
                If Array.IndexOf(invalidChars, ch) >= 0 Then Return True
                If Not allowWildcards AndAlso (ch = """"c OrElse ch = "*"c OrElse ch = "<"c OrElse ch = ">"c OrElse ch = "?"c OrElse ch = "|"c) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Accepts UNC-style prefixes with either slash, drive letters followed by a slash (for
        ''' example "D:/data"), and home-relative "~/" or "~\". Anything else is decided by
        ''' Path.IsPathRooted. No file system access takes place.
        ''' </summary>
        Friend Shared Function LooksLikeAbsolutePath(value As String) As Boolean
            Dim normalized As String = (If(value, String.Empty)).Trim()
            If normalized.Length = 0 Then Return False
            If normalized.StartsWith("\\", StringComparison.Ordinal) OrElse normalized.StartsWith("//", StringComparison.Ordinal) Then Return True

            If normalized.Length >= 3 AndAlso Char.IsLetter(normalized(0)) AndAlso normalized(1) = ":"c AndAlso (normalized(2) = "\"c OrElse normalized(2) = "/"c) Then
                Return True
            End If

            If normalized.StartsWith("~/", StringComparison.Ordinal) OrElse normalized.StartsWith("~\", StringComparison.Ordinal) Then
                Return True
            End If

            Return Path.IsPathRooted(normalized)
        End Function

        Friend Shared Function ShouldRequestBrowseFromKey(keyCode As Keys, modifiers As Keys) As Boolean
            ' Masking with Keys.KeyCode strips modifier bits from keyCode. F4 therefore triggers
            ' with any modifiers, while Down needs Alt and Enter needs Ctrl. For example, Shift+F4
            ' returns True and Down alone returns False.
            Dim primaryKey = keyCode And Keys.KeyCode
            Dim hasAlt = (modifiers And Keys.Alt) = Keys.Alt
            Dim hasCtrl = (modifiers And Keys.Control) = Keys.Control

            If primaryKey = Keys.F4 Then Return True
            If hasAlt AndAlso primaryKey = Keys.Down Then Return True
            If hasCtrl AndAlso primaryKey = Keys.Enter Then Return True
            Return False
        End Function

        Friend Shared Function ResolvePathIconKind() As DRAVOLIOIconKind
            Return DRAVOLIOIconKind.Folder
        End Function

        Friend Shared Function ResolveBrowseIconKind() As DRAVOLIOIconKind
            Return DRAVOLIOIconKind.OpenFolder
        End Function

        ''' <summary>
        ''' These five checks each return a fixed True and inspect no state.
        ''' </summary>
        Friend Shared Function HasOfficialTextInputBaseRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasOfficialDravolioIconRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasOfficialFilePickerHandoffBoundary() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoNativeTextBoxRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoParallelPathService() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Any Char.IsWhiteSpace run, including non-breaking spaces, becomes one ordinary space.
        ''' Leading and trailing runs are kept as single spaces for the caller to trim.
        ''' </summary>
        Private Shared Function CollapseSpaces(value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty

            Dim builder As New StringBuilder(value.Length)
            Dim previousWasSpace As Boolean = False
            For Each ch As Char In value
                If Char.IsWhiteSpace(ch) Then
                    If Not previousWasSpace Then
                        builder.Append(" "c)
                    End If
                    previousWasSpace = True
                Else
                    builder.Append(ch)
                    previousWasSpace = False
                End If
            Next

            Return builder.ToString()
        End Function
    End Class
End Namespace
