' Draws a WinForms button with a custom look and opens a drop-down menu, hosted by a
' DRAVOLIOSkiaRootHost, when the button is clicked or a key opens it. The policy class turns the
' control's flags and bounds into a visual state, colors and layout rectangles, and OnPaint
' applies them in order: fill, wash, border, focus ring, text, then chevron. The menu needs a root
' host and a MenuBuilder: setting the host rebuilds a DropDownMenuPopupService, and ShowMenu
' passes the current builder and command handler to it. Each Show call anchors the popup to the
' button's rectangle in the host's client pixels. Disabling, hiding, detaching or destroying the
' control closes any open menu.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Host
Imports Privarex.UI.Theming

Namespace WinForms
    ''' <summary>
    ''' Shared, stateless rules for the state, colors and layout of DRAVOLIOMenuButton. The control
    ''' passes in its flags and bounds.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMenuButtonChromePolicy
        ''' <summary>
        ''' The private constructor means the class is never instantiated; every member is Shared
        ''' and works only on its arguments.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Turns a null string into an empty one so that text assignment and text drawing never
        ''' receive Nothing.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String) As String
            Return If(value, String.Empty)
        End Function

        ''' <summary>
        ''' States are checked in a fixed priority: Disabled, then Pressed, Hover, Focused and
        ''' Normal. For example, a focused button under the mouse resolves to Hover, and a disabled
        ''' button resolves to Disabled even while pressed.
        ''' </summary>
        Friend Shared Function ResolveState(isEnabled As Boolean, isHovering As Boolean, isPressing As Boolean, isFocused As Boolean) As DRAVOLIOMenuButtonChromeState
            If Not isEnabled Then
                Return DRAVOLIOMenuButtonChromeState.Disabled
            End If

            If isPressing Then
                Return DRAVOLIOMenuButtonChromeState.Pressed
            End If

            If isHovering Then
                Return DRAVOLIOMenuButtonChromeState.Hover
            End If

            If isFocused Then
                Return DRAVOLIOMenuButtonChromeState.Focused
            End If

            Return DRAVOLIOMenuButtonChromeState.Normal
        End Function

        ''' <summary>
        ''' The menu can open only if every condition holds: the control is not in design mode, it
        ''' is enabled, a root host is set and a menu builder is set. If any one fails, the result
        ''' is False.
        ''' </summary>
        Friend Shared Function CanShowMenu(isDesignMode As Boolean, isEnabled As Boolean, hasRootHost As Boolean, hasMenuBuilder As Boolean) As Boolean
            If isDesignMode OrElse Not isEnabled OrElse Not hasRootHost OrElse Not hasMenuBuilder Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Enter, Space, F4 and Down open the menu with or without modifiers. Every other key
        ''' returns False.
        ''' </summary>
        Friend Shared Function ShouldOpenFromKey(keyCode As Keys, altPressed As Boolean) As Boolean
            Select Case keyCode
                Case Keys.Enter, Keys.Space, Keys.F4, Keys.Down
                    Return True
                Case Else
                    Return altPressed AndAlso keyCode = Keys.Down
            End Select
        End Function

        Friend Shared Function ShouldCloseFromKey(keyCode As Keys) As Boolean
            Return keyCode = Keys.Escape
        End Function

        ''' <summary>
        ''' Every state starts from the Normal palette, and only the channels listed under each case
        ''' change. Hover and Focused share one palette, because the focus ring is drawn separately
        ''' in OnPaint. The focus ring color is the same in every state.
        ''' </summary>
        Friend Shared Function ResolveChrome(state As DRAVOLIOMenuButtonChromeState) As DRAVOLIOMenuButtonChrome
            Dim fillTop = Color.FromArgb(255, 250, 252, 255)
            Dim fillBottom = Color.FromArgb(255, 232, 238, 248)
            Dim border = Color.FromArgb(150, 135, 148, 170)
            Dim text = Color.FromArgb(255, 34, 42, 56)
            Dim glyph = Color.FromArgb(220, 64, 76, 96)
            ' The wash has zero alpha, so in Normal and Disabled the wash fill in OnPaint adds
            ' nothing.
            Dim wash = Color.FromArgb(0, 255, 255, 255)
            Dim focusRing = Color.FromArgb(168, 72, 130, 220)

            Select Case state
                Case DRAVOLIOMenuButtonChromeState.Disabled
                    fillTop = Blend(fillTop, Color.FromArgb(245, 245, 245), 0.62F)
                    fillBottom = Blend(fillBottom, Color.FromArgb(232, 232, 232), 0.7F)
                    ' Color.FromArgb(alpha, color) keeps the RGB of the base color and replaces
                    ' only its alpha, which fades the border, text and glyph.
                    border = Color.FromArgb(92, border)
                    text = Color.FromArgb(145, text)
                    glyph = Color.FromArgb(122, glyph)
                Case DRAVOLIOMenuButtonChromeState.Pressed
                    fillTop = Blend(fillTop, Color.FromArgb(210, 222, 242), 0.36F)
                    fillBottom = Blend(fillBottom, Color.FromArgb(190, 208, 236), 0.34F)
                    border = Color.FromArgb(186, 82, 116, 176)
                    wash = Color.FromArgb(22, 70, 110, 190)
                ' Hover and Focused lighten the fill toward white and pale blue and add a faint
                ' blue wash. Pressed blends toward a deeper blue and uses a stronger wash.
                Case DRAVOLIOMenuButtonChromeState.Hover, DRAVOLIOMenuButtonChromeState.Focused
                    fillTop = Blend(fillTop, Color.White, 0.2F)
                    fillBottom = Blend(fillBottom, Color.FromArgb(214, 228, 250), 0.22F)
                    border = Color.FromArgb(176, 92, 128, 190)
                    wash = Color.FromArgb(16, 85, 132, 210)
            End Select

            Return New DRAVOLIOMenuButtonChrome(fillTop, fillBottom, border, wash, text, glyph, focusRing)
        End Function

        ''' <summary>
        ''' The radius is 28% of the height, clamped to between 5 and 10. A height of 29 gives 8.12,
        ''' a height of 10 gives 2.8 and so 5, and a height of 50 gives 14 and so 10.
        ''' </summary>
        Friend Shared Function ResolveCornerRadius(bounds As RectangleF) As Single
            Return Math.Max(5.0F, Math.Min(10.0F, bounds.Height * 0.28F))
        End Function

        ''' <summary>
        ''' The width is 45% of the height, capped at 24, rounded up and never below 18. A height of
        ''' 30 gives 13.5, then 14, then 18. A height of 50 gives 22.5, then 23. A height of 60
        ''' gives 27, then 24.
        ''' </summary>
        Friend Shared Function ResolveGlyphWidth(bounds As Rectangle) As Integer
            If bounds.Height <= 1 Then
                Return 18
            End If

            Return Math.Max(18, CInt(Math.Ceiling(Math.Min(24.0F, bounds.Height * 0.45F))))
        End Function

        ''' <summary>
        ''' The glyph strip is kept free on the side where the chevron is drawn. For bounds
        ''' (0,0,120,30), padding of 8 on the left and right, and a glyph width of 18, the
        ''' left-to-right result is x=8, width=86. The right-to-left result is x=26, width=86. The
        ''' width never drops below 1.
        ''' </summary>
        Friend Shared Function ResolveTextRect(bounds As Rectangle, padding As Padding, glyphWidth As Integer, rightToLeft As RightToLeft) As Rectangle
            Dim effectiveGlyphWidth = Math.Max(18, glyphWidth)
            Dim leftPadding = Math.Max(0, padding.Left)
            Dim rightPadding = Math.Max(0, padding.Right)

            ' In right-to-left layout the chevron sits on the left, so the text starts after both
            ' the left padding and the glyph width.
            If rightToLeft = RightToLeft.Yes Then
                Return New Rectangle(bounds.Left + leftPadding + effectiveGlyphWidth, bounds.Top, Math.Max(1, bounds.Width - leftPadding - rightPadding - effectiveGlyphWidth), bounds.Height)
            End If

            Return New Rectangle(bounds.Left + leftPadding, bounds.Top, Math.Max(1, bounds.Width - leftPadding - rightPadding - effectiveGlyphWidth), bounds.Height)
        End Function

        ''' <summary>
        ''' Both directions use a single line, vertical centering and an ellipsis at the end.
        ''' Right-to-left adds right alignment and reading order. TextFormatFlags.Default is zero,
        ''' so the left-to-right branch adds nothing to the base flags.
        ''' </summary>
        Friend Shared Function ResolveTextFlags(rightToLeft As RightToLeft) As TextFormatFlags
            Dim flags = TextFormatFlags.EndEllipsis Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter
            If rightToLeft = RightToLeft.Yes Then
                Return flags Or TextFormatFlags.RightToLeft Or TextFormatFlags.Right
            End If

            Return flags Or TextFormatFlags.Default
        End Function

        ''' <summary>
        ''' The chevron center is inset from the glyph-side edge by the larger of 12 and that side's
        ''' padding plus 7. With a width of 120 and Padding.Right of 8, it sits at 105. With zero
        ''' padding, it sits at 108.
        ''' </summary>
        Friend Shared Function ResolveChevronCenterX(bounds As Rectangle, padding As Padding, rightToLeft As RightToLeft) As Single
            If rightToLeft = RightToLeft.Yes Then
                Return bounds.Left + Math.Max(12.0F, Math.Max(0, padding.Left) + 7.0F)
            End If

            Return bounds.Right - Math.Max(12.0F, Math.Max(0, padding.Right) + 7.0F)
        End Function

        ''' <summary>
        ''' The half-width of the chevron is 18% of the height, clamped to between 4 and 6. Heights
        ''' of 20, 30 and 40 give 4, 5.4 and 6.
        ''' </summary>
        Friend Shared Function ResolveChevronSize(bounds As Rectangle) As Single
            Return Math.Max(4.0F, Math.Min(6.0F, bounds.Height * 0.18F))
        End Function

        ''' <summary>
        ''' Interpolates each ARGB channel linearly from a to b.
        ''' </summary>
        Private Shared Function Blend(a As Color, b As Color, amount As Single) As Color
            ' Clamping the amount to the range 0 to 1 keeps each channel inside 0 to 255, so
            ' Color.FromArgb receives only valid values.
            Dim t = Math.Max(0.0F, Math.Min(1.0F, amount))
            Dim inv = 1.0F - t
            ' CInt rounds to the nearest integer. For example, red 250 toward 245 at t=0.62 gives
            ' 250*0.38 + 245*0.62 = 246.9, which becomes 247.
            Return Color.FromArgb(CInt(a.A * inv + b.A * t), CInt(a.R * inv + b.R * t), CInt(a.G * inv + b.G * t), CInt(a.B * inv + b.B * t))
        End Function
    End Class

    <ToolboxItem(True)>
    <DesignerCategory("Code")>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public Class DRAVOLIOMenuButton
        Inherits Button
        Implements IMASMenuTrigger

        ''' <summary>
        ''' The host supplies the popup service, converts screen points to its client pixels and is
        ''' asked to repaint after the menu opens or closes.
        ''' </summary>
        Private _rootHost As DRAVOLIOSkiaRootHost
        ''' <summary>
        ''' Rebuilt whenever the host changes. It stays Nothing while no host is set.
        ''' </summary>
        Private _menuService As DropDownMenuPopupService
        Private _menuBuilder As Action(Of DRAVOLIODropDownMenuBuilder)
        Private _commandHandler As Action(Of String)
        ''' <summary>
        ''' These transient pointer flags feed ResolveState. They are reset on leave, enable changes
        ''' and, for pressing, on mouse up and loss of focus.
        ''' </summary>
        Private _isHovering As Boolean
        Private _isPressing As Boolean

        ''' <summary>
        ''' Reads the default size, minimum size and content inset from the layout metrics and
        ''' rounds each value up to whole pixels.
        ''' </summary>
        Public Sub New()
            Dim sizeIntent = Privarex.UI.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveMenuButtonDefaultSize()
            Dim minimumSize = Privarex.UI.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveMenuButtonMinimumSize()
            Dim contentInset = Privarex.UI.Layout.DRAVOLIOIntrinsicControlSizeMetrics.CreateMenuButtonContentInset()

            Text = "Menu"
            AutoSize = False
            Width = ToWinFormsPixels(sizeIntent.Width)
            Height = ToWinFormsPixels(sizeIntent.Height)
            Me.MinimumSize = New Size(ToWinFormsPixels(minimumSize.Width), ToWinFormsPixels(minimumSize.Height))
            Padding = New Padding(ToWinFormsPixels(contentInset.Left), ToWinFormsPixels(contentInset.Top), ToWinFormsPixels(contentInset.Right), ToWinFormsPixels(contentInset.Bottom))
            TextAlign = ContentAlignment.MiddleCenter
            UseVisualStyleBackColor = False
            FlatStyle = FlatStyle.Flat
            FlatAppearance.BorderSize = 0
            BackColor = Color.Transparent
            Cursor = Cursors.Hand

            ' UserPaint with AllPaintingInWmPaint makes OnPaint draw the whole face. ResizeRedraw
            ' is needed because the radius, glyph width and chevron all scale with the height.
            SetStyle(ControlStyles.AllPaintingInWmPaint Or
                     ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.ResizeRedraw Or
                     ControlStyles.SupportsTransparentBackColor Or
                     ControlStyles.UserPaint, True)
        End Sub

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        <Obsolete("RootHost is a raw wiring property kept for compatibility. Prefer DRAVOLIOApplicationWindow.Shell.CreateMenuButton or DRAVOLIOApplicationWindow.Shell.BindMenuButton.", False)>
        Friend Property RootHost As DRAVOLIOSkiaRootHost
            Get
                Return _rootHost
            End Get
            Set(value As DRAVOLIOSkiaRootHost)
                ' Changing the host always discards the old popup service, closing any open menu,
                ' and creates one from the new host.
                _rootHost = value
                RebuildMenuService()
            End Set
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property MenuBuilder As Action(Of DRAVOLIODropDownMenuBuilder) Implements IMASMenuTrigger.MenuBuilder
            Get
                Return _menuBuilder
            End Get
            Set(value As Action(Of DRAVOLIODropDownMenuBuilder))
                ' Reassigning the same delegate changes nothing and does not close an open menu.
                If ReferenceEquals(_menuBuilder, value) Then
                    Return
                End If

                ' Any open popup was built from the old builder, so it is closed before the
                ' builder is replaced.
                CloseMenu()
                _menuBuilder = value
                Invalidate()
            End Set
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property CommandHandler As Action(Of String) Implements IMASMenuTrigger.CommandHandler
            Get
                Return _commandHandler
            End Get
            Set(value As Action(Of String))
                ' No menu is closed here. A popup that is already open keeps the handler that was
                ' passed to Show when it opened.
                If ReferenceEquals(_commandHandler, value) Then
                    Return
                End If

                _commandHandler = value
            End Set
        End Property

        Public Shared Function Create() As DRAVOLIOMenuButton
            Return New DRAVOLIOMenuButton()
        End Function

        Friend Shared Function [Default]() As DRAVOLIOMenuButton
            Return Create()
        End Function

        <Obsolete("WithRootHost is a raw wiring shortcut kept for compatibility. Prefer DRAVOLIOApplicationWindow.Shell.CreateMenuButton or DRAVOLIOApplicationWindow.Shell.BindMenuButton.", False)>
        Friend Function WithRootHost(rootHost As DRAVOLIOSkiaRootHost) As DRAVOLIOMenuButton
            ' Has the same effect as the RootHost setter and BindToShellRootHost: it sets the
            ' field and rebuilds the popup service.
            _rootHost = rootHost
            RebuildMenuService()
            Return Me
        End Function

        Friend Function BindToShellRootHost(rootHost As DRAVOLIOSkiaRootHost) As DRAVOLIOMenuButton
            _rootHost = rootHost
            RebuildMenuService()
            Return Me
        End Function

        Public Function WithText(text As String) As DRAVOLIOMenuButton
            Me.Text = DRAVOLIOMenuButtonChromePolicy.NormalizeText(text)
            Return Me
        End Function

        Public Function WithSize(sizeIntent As Privarex.UI.Layout.DRAVOLIOSize) As DRAVOLIOMenuButton
            Dim measuredSize = Privarex.UI.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveMenuButtonDefaultSize()
            Dim minimumSize = Privarex.UI.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveMenuButtonMinimumSize()
            ' The intent is resolved against infinite available space, default density and a scale
            ' of 1.0, starting from the default size, minimum size and content inset for a menu
            ' button.
            Dim result = Privarex.UI.Layout.DRAVOLIOSizeResolver.FromMeasured(
                measuredSize,
                minimumSize,
                New SkiaSharp.SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                sizeIntent,
                New Privarex.UI.Layout.DRAVOLIOSizeContext(New SkiaSharp.SKSize(Single.PositiveInfinity, Single.PositiveInfinity), Privarex.UI.Layout.DRAVOLIOControlDensity.Default, 1.0F, Nothing),
                False,
                False,
                Privarex.UI.Layout.DRAVOLIOIntrinsicControlSizeMetrics.CreateMenuButtonContentInset(),
                Privarex.UI.Layout.DRAVOLIOLayoutInset.Empty,
                Privarex.UI.Layout.DRAVOLIOLayoutInset.Empty,
                False)

            ' The desired size is rounded up to whole pixels and then passed through the width and
            ' height rules in WithSize(Integer, Integer).
            Return WithSize(ToWinFormsPixels(result.DesiredSize.Width), ToWinFormsPixels(result.DesiredSize.Height))
        End Function

        Friend Function WithDefaultSize() As DRAVOLIOMenuButton
            Return WithSize(Privarex.UI.Layout.DRAVOLIOSize.Default)
        End Function

        Friend Function WithCompactSize() As DRAVOLIOMenuButton
            Return WithSize(Privarex.UI.Layout.DRAVOLIOSize.Compact)
        End Function

        Friend Function WithLargeSize() As DRAVOLIOMenuButton
            Return WithSize(Privarex.UI.Layout.DRAVOLIOSize.Large)
        End Function

        Friend Function WithFillWidthSize() As DRAVOLIOMenuButton
            Return WithSize(Privarex.UI.Layout.DRAVOLIOSize.FillWidth)
        End Function

        Friend Function WithHugContentSize() As DRAVOLIOMenuButton
            Return WithSize(Privarex.UI.Layout.DRAVOLIOSize.HugContent)
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithSize(width As Integer, height As Integer) As DRAVOLIOMenuButton
            ' Unlike the constructor, explicit sizes go through the metrics' width and height
            ' resolvers.
            Me.Width = SafeWidth(width)
            Me.Height = SafeHeight(height)
            Return Me
        End Function

        Friend Function WithBounds(x As Integer, y As Integer, width As Integer, height As Integer) As DRAVOLIOMenuButton
            SetBounds(x, y, SafeWidth(width), SafeHeight(height))
            Return Me
        End Function

        Public Function WithMenu(buildMenu As Action(Of DRAVOLIODropDownMenuBuilder)) As DRAVOLIOMenuButton
            MenuBuilder = buildMenu
            Return Me
        End Function

        Friend Function OnCommand(commandHandler As Action(Of String)) As DRAVOLIOMenuButton
            Me.CommandHandler = commandHandler
            Return Me
        End Function

        Public Function WithAction(text As String, commandId As String, Optional handler As Action = Nothing, Optional enabled As Boolean = True, Optional shortcutText As String = "", Optional intent As DRAVOLIODropDownMenuItemIntent = DRAVOLIODropDownMenuItemIntent.Default) As DRAVOLIOMenuButton
            ' The local copy captures the builder that exists now. Reading the property inside the
            ' lambda would call the new builder and recurse.
            Dim previousBuilder = MenuBuilder
            ' Each chained builder first runs all earlier steps, so items appear in the order the
            ' With calls were made. Each new lambda is a new delegate, so the setter also closes
            ' any open menu.
            MenuBuilder = Sub(menu)
                              If previousBuilder IsNot Nothing Then
                                  previousBuilder(menu)
                              End If

                              menu.AddAction(text, commandId, handler, enabled, shortcutText, intent)
                          End Sub
            Return Me
        End Function

        Public Function WithSeparator() As DRAVOLIOMenuButton
            Dim previousBuilder = MenuBuilder
            ' Follows the same chaining pattern as WithAction: earlier items are built first, then
            ' the separator is added.
            MenuBuilder = Sub(menu)
                              If previousBuilder IsNot Nothing Then
                                  previousBuilder(menu)
                              End If

                              menu.AddSeparator()
                          End Sub
            Return Me
        End Function

        Public Function WithSubMenu(text As String, configure As Action(Of DRAVOLIODropDownMenuBuilder), Optional enabled As Boolean = True) As DRAVOLIOMenuButton
            Dim previousBuilder = MenuBuilder
            ' The nested configure delegate is stored as given and is first called when a menu is
            ' built.
            MenuBuilder = Sub(menu)
                              If previousBuilder IsNot Nothing Then
                                  previousBuilder(menu)
                              End If

                              menu.AddSubMenu(text, configure, enabled)
                          End Sub
            Return Me
        End Function

        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            MyBase.OnMouseEnter(e)
            _isHovering = True
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            MyBase.OnMouseLeave(e)
            _isHovering = False
            ' Leaving while the button is held drops the pressed look, so the button does not stay
            ' pressed after the pointer moves away.
            _isPressing = False
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)

            ' The pressed state is entered only by the left button and only when a menu could
            ' actually open, so a button without a host or builder never looks pressed.
            If e IsNot Nothing AndAlso e.Button = MouseButtons.Left AndAlso CanShowMenu() Then
                _isPressing = True
                Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)

            ' Repaints only if a press was recorded, which avoids a redraw on every mouse up.
            If _isPressing Then
                _isPressing = False
                Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnEnabledChanged(e As EventArgs)
            MyBase.OnEnabledChanged(e)
            ' Clears both pointer flags so that a re-enabled button does not start in a stale
            ' hover or pressed state.
            _isHovering = False
            _isPressing = False
            If Not Enabled Then
                CloseMenu()
            End If

            Invalidate()
        End Sub

        Protected Overrides Sub OnGotFocus(e As EventArgs)
            MyBase.OnGotFocus(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnLostFocus(e As EventArgs)
            MyBase.OnLostFocus(e)
            ' Focus loss cancels a press but keeps hover, because the pointer may still be over
            ' the control.
            _isPressing = False
            Invalidate()
        End Sub

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
            ' An open popup stays anchored to this control, so it is closed when the control is
            ' hidden, detached or loses its handle.
            If Not Visible Then
                CloseMenu()
            End If
        End Sub

        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            If Parent Is Nothing Then
                CloseMenu()
            End If
        End Sub

        Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
            ' Closing before the base call means the menu is already closed when HandleDestroyed
            ' subscribers run.
            CloseMenu()
            MyBase.OnHandleDestroyed(e)
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e IsNot Nothing Then
                ' Escape is consumed even when no menu is open, because CloseMenu does nothing
                ' without a service.
                If DRAVOLIOMenuButtonChromePolicy.ShouldCloseFromKey(e.KeyCode) Then
                    CloseMenu()
                    _isPressing = False
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Invalidate()
                    Return
                End If

                ' ShowMenu toggles, so an open key pressed while the menu is open closes it
                ' instead.
                If DRAVOLIOMenuButtonChromePolicy.ShouldOpenFromKey(e.KeyCode, e.Alt) AndAlso CanShowMenu() Then
                    ' The pressed flag is set only while ShowMenu runs and is cleared before the
                    ' repaint is requested.
                    _isPressing = True
                    ShowMenu()
                    _isPressing = False
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Invalidate()
                    Return
                End If
            End If

            ' Keys handled above return before this line, so KeyDown subscribers never see them.
            MyBase.OnKeyDown(e)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            If e Is Nothing OrElse e.Graphics Is Nothing Then
                Return
            End If

            Dim g = e.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit

            Dim clientRect = ClientRectangle
            ' A client area of one pixel or less draws nothing, because the inset shape rectangle
            ' below would collapse.
            If clientRect.Width <= 1 OrElse clientRect.Height <= 1 Then
                Return
            End If

            ' The half-pixel offset and the width and height reduced by one put the 1-pixel border
            ' on pixel centers inside the client area. A client area of 120x30 gives a shape of
            ' 0.5,0.5,119,29.
            Dim shapeRect = New RectangleF(0.5F, 0.5F, Math.Max(1, clientRect.Width - 1), Math.Max(1, clientRect.Height - 1))
            ' Reads the live Focused property, so focus changes take effect through the
            ' invalidations in OnGotFocus and OnLostFocus.
            Dim state = DRAVOLIOMenuButtonChromePolicy.ResolveState(Enabled, _isHovering, _isPressing, Focused)
            Dim cornerRadius = DRAVOLIOMenuButtonChromePolicy.ResolveCornerRadius(shapeRect)
            Dim chrome = DRAVOLIOMenuButtonChromePolicy.ResolveChrome(state)

            Using shapePath = CreateRoundedRectanglePath(shapeRect, cornerRadius)
                ' The vertical gradient runs from FillTop to FillBottom across the same rounded
                ' path that the wash, border and clip use.
                Using fillBrush As New LinearGradientBrush(shapeRect, chrome.FillTop, chrome.FillBottom, LinearGradientMode.Vertical)
                    g.FillPath(fillBrush, shapePath)
                End Using

                ' The wash is a translucent overlay on the gradient. It is invisible in states
                ' whose wash alpha is zero.
                Using washBrush As New SolidBrush(chrome.Wash)
                    g.FillPath(washBrush, shapePath)
                End Using

                Using borderPen As New Pen(chrome.Border, 1.0F)
                    g.DrawPath(borderPen, shapePath)
                End Using

                ' The ring is drawn only when Windows focus cues are shown, such as after keyboard
                ' navigation.
                If Focused AndAlso ShowFocusCues Then
                    Dim focusBounds = shapeRect
                    ' Insets the ring by 2.5 on each side and reduces its radius by 2, with a
                    ' floor of 1, so it follows the outer corner inside the border.
                    focusBounds.Inflate(-2.5F, -2.5F)

                    Using focusPath = CreateRoundedRectanglePath(focusBounds, Math.Max(1.0F, cornerRadius - 2.0F))
                        Using focusPen As New Pen(chrome.FocusRing, 1.2F)
                            g.DrawPath(focusPen, focusPath)
                        End Using
                    End Using
                End If
            End Using

            ' Text and chevron are laid out against the full client rectangle, not the half-pixel
            ' shape rectangle.
            Dim glyphWidth = DRAVOLIOMenuButtonChromePolicy.ResolveGlyphWidth(clientRect)
            Dim textBounds = DRAVOLIOMenuButtonChromePolicy.ResolveTextRect(clientRect, Padding, glyphWidth, RightToLeft)
            Dim textFlags = DRAVOLIOMenuButtonChromePolicy.ResolveTextFlags(RightToLeft)
            TextRenderer.DrawText(g, DRAVOLIOMenuButtonChromePolicy.NormalizeText(Text), Font, textBounds, chrome.Text, textFlags)

            DrawChevron(g, clientRect, chrome.Glyph)
        End Sub

        Private Shared Function CreateRoundedRectanglePath(bounds As RectangleF, radius As Single) As GraphicsPath
            Dim path = New GraphicsPath()
            ' A non-positive size returns an empty path, which fills and draws nothing.
            If bounds.Width <= 0F OrElse bounds.Height <= 0F Then
                Return path
            End If

            Dim effectiveRadius = radius
            ' A NaN, infinite or negative radius falls back to square corners.
            If Single.IsNaN(effectiveRadius) OrElse Single.IsInfinity(effectiveRadius) OrElse effectiveRadius < 0F Then
                effectiveRadius = 0F
            End If

            ' The radius is capped at half the shorter side so that opposite arcs never overlap. A
            ' shape of 119x29 with a requested radius of 20 is reduced to 14.5.
            effectiveRadius = Math.Min(effectiveRadius, Math.Min(bounds.Width, bounds.Height) * 0.5F)
            ' Radii of half a pixel or less would produce degenerate arcs, so a plain rectangle is
            ' used instead.
            If effectiveRadius <= 0.5F Then
                path.AddRectangle(bounds)
                path.CloseFigure()
                Return path
            End If

            Dim diameter = effectiveRadius * 2.0F
            Dim right = bounds.Right - diameter
            Dim bottom = bounds.Bottom - diameter

            ' The arcs run clockwise from the top-left corner (start angles 180, 270, 0 and 90).
            ' AddArc joins consecutive arcs with straight edges, and CloseFigure closes the left
            ' edge.
            path.AddArc(bounds.Left, bounds.Top, diameter, diameter, 180.0F, 90.0F)
            path.AddArc(right, bounds.Top, diameter, diameter, 270.0F, 90.0F)
            path.AddArc(right, bottom, diameter, diameter, 0.0F, 90.0F)
            path.AddArc(bounds.Left, bottom, diameter, diameter, 90.0F, 90.0F)
            path.CloseFigure()

            Return path
        End Function

        Private Sub DrawChevron(g As Graphics, bounds As Rectangle, color As Color)
            ' Uses the same size guard as OnPaint, so the chevron is skipped on a degenerate
            ' client area.
            If g Is Nothing OrElse bounds.Width <= 1 OrElse bounds.Height <= 1 Then
                Return
            End If

            Dim chevronCenterX = DRAVOLIOMenuButtonChromePolicy.ResolveChevronCenterX(bounds, Padding, RightToLeft)
            ' The chevron is drawn one pixel below the vertical middle.
            Dim chevronCenterY = bounds.Top + (bounds.Height * 0.5F) + 1.0F
            Dim chevronSize = DRAVOLIOMenuButtonChromePolicy.ResolveChevronSize(bounds)

            Using pen As New Pen(color, 1.45F)
                pen.StartCap = Drawing2D.LineCap.Round
                pen.EndCap = Drawing2D.LineCap.Round
                pen.LineJoin = Drawing2D.LineJoin.Round

                ' This is a V of two segments: the outer points sit 0.35×size above the center and
                ' the tip 0.45×size below it. With size 5.4 the points are (cx−5.4, cy−1.89), (cx,
                ' cy+2.43) and (cx+5.4, cy−1.89).
                g.DrawLines(pen,
                            New PointF() {
                                New PointF(chevronCenterX - chevronSize, chevronCenterY - (chevronSize * 0.35F)),
                                New PointF(chevronCenterX, chevronCenterY + (chevronSize * 0.45F)),
                                New PointF(chevronCenterX + chevronSize, chevronCenterY - (chevronSize * 0.35F))})
            End Using
        End Sub

        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e)
            ' Each click goes through ShowMenu, so a second click on an open menu closes it.
            ShowMenu()
        End Sub

        Public Sub ShowMenu() Implements IMASMenuTrigger.ShowMenu
            ' This check guarantees that _rootHost and _menuBuilder are set for the rest of the
            ' method.
            If Not CanShowMenu() Then
                Return
            End If

            ' Creates the service on demand if none exists yet, for example when the host was set
            ' before a service could be produced.
            EnsureMenuService()
            If _menuService Is Nothing Then
                Return
            End If

            ' The call toggles the menu: if it is already open, the menu is closed and not
            ' reopened.
            If _menuService.IsOpen Then
                CloseMenu()
                Return
            End If

            ' The anchor is recomputed on each open, so the popup follows the button's current
            ' position. No extra state is passed.
            _menuService.Show(GetMenuAnchorRectPx(), _menuBuilder, _commandHandler, Nothing)
            _rootHost.RequestInvalidate()
        End Sub

        Public Sub CloseMenu() Implements IMASMenuTrigger.CloseMenu
            ' This is safe to call at any time: without a service it does nothing and requests no
            ' repaint.
            If _menuService Is Nothing Then
                Return
            End If

            _menuService.Close()
            If _rootHost IsNot Nothing Then
                _rootHost.RequestInvalidate()
            End If
        End Sub

        Public Function GetMenuAnchorRectPx() As SkiaSharp.SKRect Implements IMASMenuTrigger.GetMenuAnchorRectPx
            If _rootHost Is Nothing Then
                Return SkiaSharp.SKRect.Empty
            End If

            ' The control's top-left corner is converted to screen coordinates and then into the
            ' root host's client pixel space.
            Dim screenPoint = PointToScreen(New Point(0, 0))
            Dim clientPoint = _rootHost.ScreenToClientPx(screenPoint)
            ' Width and height are the control's own pixel size, so a 120x30 button at host point
            ' (40,10) anchors at (40,10)–(160,40).
            Return New SkiaSharp.SKRect(clientPoint.X, clientPoint.Y, clientPoint.X + Width, clientPoint.Y + Height)
        End Function

        Private Sub EnsureMenuService()
            ' An existing service is kept, and an open menu is not closed.
            If _menuService Is Nothing Then
                RebuildMenuService()
            End If
        End Sub

        Private Sub RebuildMenuService()
            ' The old service is closed before it is dropped, so a menu opened through it does not
            ' stay on screen.
            If _menuService IsNot Nothing Then
                _menuService.Close()
            End If

            _menuService = Nothing

            If _rootHost IsNot Nothing Then
                ' With no host, the service stays Nothing, and ShowMenu and CloseMenu then do
                ' nothing.
                _menuService = _rootHost.CreateDropDownMenuPopupServiceCore(Nothing)
            End If
        End Sub

        Private Function CanShowMenu() As Boolean
            ' Gathers the live control state into the shared policy, so the mouse and keyboard
            ' paths apply the same rule.
            Return DRAVOLIOMenuButtonChromePolicy.CanShowMenu(DesignMode, Enabled, _rootHost IsNot Nothing, _menuBuilder IsNot Nothing)
        End Function

        Private Shared Function SafeWidth(value As Integer) As Integer
            Return Privarex.UI.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveMenuButtonWidth(value)
        End Function

        Private Shared Function SafeHeight(value As Integer) As Integer
            Return Privarex.UI.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveMenuButtonHeight(value)
        End Function

        Private Shared Function ToWinFormsPixels(value As Single) As Integer
            ' Rounds up and clamps at zero: 23.2 gives 24, and −3 gives 0.
            Return Math.Max(0, CInt(Math.Ceiling(value)))
        End Function

    End Class
End Namespace
