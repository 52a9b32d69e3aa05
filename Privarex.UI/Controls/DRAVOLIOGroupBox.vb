' Implements a framed group box that draws a title header over a padded content area and lays out
' child controls inside it, measuring and rendering through SkiaSharp. Property setters normalize
' input through DRAVOLIOGroupBoxSurfacePolicy, ignore changes that leave the stored value
' unchanged, and then request a repaint; padding and the header-reservation flag also request a
' size-layout refresh. Children can be given rectangles relative to the content area; those
' rectangles are kept in a dictionary and mapped onto the current content bounds again whenever
' the control's bounds change. Measurement passes title width, header height and a padding inset
' to the shared surface layout resolver. Rendering converts this control's enums to the renderer's
' enums and hands a fresh spec to a per-instance renderer, which is disposed after the base
' control.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.ComponentModel
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Controls
Public NotInheritable Class DRAVOLIOGroupBox
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract
    Implements IMASSurfaceLayoutContract

    ' ============================================================
    ' FIELDS
    ' ============================================================

    Private ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOGroupBox))

    ''' <summary>
    ''' Owned by this control. Render hands it the resolved component contract and a new spec on
    ''' each call, and Dispose releases it once the base disposal has run.
    ''' </summary>
    Private ReadOnly _renderer As New Privarex.UI.Rendering.DRAVOLIOGroupBoxRenderer()

    ''' <summary>
    ''' Holds only normalized text: both the title constructor and the Title setter pass input
    ''' through NormalizeTitle before storing it.
    ''' </summary>
    Private _title As String = String.Empty
    ''' <summary>
    ''' These defaults are the same values the internal Default preset applies through its fluent
    ''' calls.
    ''' </summary>
    Private _surfaceSource As DRAVOLIOGroupBoxSurfaceSource = DRAVOLIOGroupBoxSurfaceSource.Acrylic
    Private _borderRecipe As DRAVOLIOGroupBoxBorderRecipe = DRAVOLIOGroupBoxBorderRecipe.ListSurface
    Private _borderStrength As DRAVOLIOGroupBoxBorderStrength = DRAVOLIOGroupBoxBorderStrength.Level5

    ' "auto" resolves semantically at render time:
    ' - Dark  -> legacy asset
    ' - Light -> light asset
    Private _surfaceMaterialKey As String = "auto"

    ''' <summary>
    ''' DrawShadow reaches both the render spec and the measured surface characteristics; the
    ''' separator and premium-border flags reach only the render spec.
    ''' </summary>
    Private _drawShadow As Boolean = True
    Private _drawSeparator As Boolean = False
    Private _drawPremiumBorder As Boolean = True
    ''' <summary>
    ''' Feeds ResolveHeaderHeight together with the title, so it changes the header height used by
    ''' both measurement and the fallback content bounds.
    ''' </summary>
    Private _reserveHeaderWhenEmpty As Boolean = True

    ''' <summary>
    ''' Insets between the frame and the content area, in logical units, kept separate from the
    ''' header height. Measurement adds the header height onto the top inset, and
    ''' GetContentBoundsLogical passes both values to the policy.
    ''' </summary>
    Private _paddingLeft As Single = 14.0F
    Private _paddingTop As Single = 12.0F
    Private _paddingRight As Single = 14.0F
    Private _paddingBottom As Single = 14.0F

    ''' <summary>
    ''' Only children added with a relative rectangle get an entry, keyed by the child itself, so
    ''' that OnBoundsChanged can place them again after a resize. Adding the same child a second
    ''' time overwrites its rectangle.
    ''' </summary>
    Private ReadOnly _relativeChildBounds As New Dictionary(Of DRAVOLIOControlBase, SKRect)()

    ' ============================================================
    ' TITLE NOTCH — Live Mission §3.1 / §3.2
    ' ============================================================

    Private _titleNotchEnabled As Boolean = True
    ''' <summary>
    ''' Stored exactly as assigned; ToRendererTitlePlateStrength maps any value other than Soft or
    ''' Strong to Premium.
    ''' </summary>
    Private _titlePlateStrength As DRAVOLIOGroupBoxTitlePlateStrength = DRAVOLIOGroupBoxTitlePlateStrength.Premium
    Private _titleLift As Single = 0.38F   ' default compliant nel range 0.34..0.42 spec LM

    ' ============================================================
    ' CONTRUCTORS
    ' ============================================================

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Writes the field directly rather than going through the Title setter, so no TextChanged
    ''' event is raised and no repaint is requested during construction.
    ''' </summary>
    Public Sub New(title As String)
        _title = DRAVOLIOGroupBoxSurfacePolicy.NormalizeTitle(title)
    End Sub

    ' ============================================================
    ' PUBLIC API SURFACE
    ' Prefer explicit Live methods for presets, and WithX for Fluent composition.
    ' Internal testing / compatibility Style presets are intentionally not exposed here.
    ' ============================================================

#Region "GroupBox Live public / integration API"

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' The comparison is ordinal and uses the normalized value. Inputs that normalize to
            ' the current title therefore raise no TextChanged and trigger no repaint.
            Dim normalized As String = DRAVOLIOGroupBoxSurfacePolicy.NormalizeTitle(value)
            If Not String.Equals(_title, normalized, StringComparison.Ordinal) Then
                _title = normalized
                RaiseTextChanged()
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property SurfaceSource As DRAVOLIOGroupBoxSurfaceSource
        Get
            Return _surfaceSource
        End Get
        Set(value As DRAVOLIOGroupBoxSurfaceSource)
            ' The enum setters normalize first and compare against the normalized value, so an
            ' input that normalizes to the current value is a no-op. These settings only affect
            ' drawing, so they request a repaint and no layout refresh.
            Dim normalized As DRAVOLIOGroupBoxSurfaceSource = DRAVOLIOGroupBoxSurfacePolicy.NormalizeSurfaceSource(value)
            If _surfaceSource <> normalized Then
                _surfaceSource = normalized
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property BorderRecipe As DRAVOLIOGroupBoxBorderRecipe
        Get
            Return _borderRecipe
        End Get
        Set(value As DRAVOLIOGroupBoxBorderRecipe)
            Dim normalized As DRAVOLIOGroupBoxBorderRecipe = DRAVOLIOGroupBoxSurfacePolicy.NormalizeBorderRecipe(value)
            If _borderRecipe <> normalized Then
                _borderRecipe = normalized
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property BorderStrength As DRAVOLIOGroupBoxBorderStrength
        Get
            Return _borderStrength
        End Get
        Set(value As DRAVOLIOGroupBoxBorderStrength)
            Dim normalized As DRAVOLIOGroupBoxBorderStrength = DRAVOLIOGroupBoxSurfacePolicy.NormalizeBorderStrength(value)
            If _borderStrength <> normalized Then
                _borderStrength = normalized
                InvalidateVisual()
            End If
        End Set
    End Property

    ' Live public string-based tint key. Keep the value semantic, not storage-bound.
    ' "auto" resolves from theme at render time.
    Public Property SurfaceMaterial As String
        Get
            Return _surfaceMaterialKey
        End Get
        Set(value As String)
            Dim normalized As String = DRAVOLIOGroupBoxSurfacePolicy.NormalizeSurfaceMaterial(value)
            ' The comparison ignores case, so a change that differs only in letter case keeps the
            ' stored spelling and triggers no repaint.
            If Not String.Equals(_surfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then
                _surfaceMaterialKey = normalized
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property DrawPremiumBorder As Boolean
        Get
            Return _drawPremiumBorder
        End Get
        Set(value As Boolean)
            ' Change-only update that requests a repaint; the flag is read only when the render
            ' spec is built.
            If _drawPremiumBorder <> value Then
                _drawPremiumBorder = value
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property DrawShadow As Boolean
        Get
            Return _drawShadow
        End Get
        Set(value As Boolean)
            ' Besides repainting, the shadow flag is also passed into
            ' DRAVOLIOSurfaceLayoutCharacteristics during measurement.
            If _drawShadow <> value Then
                _drawShadow = value
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property DrawSeparator As Boolean
        Get
            Return _drawSeparator
        End Get
        Set(value As Boolean)
            If _drawSeparator <> value Then
                _drawSeparator = value
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property ReserveHeaderWhenEmpty As Boolean
        Get
            Return _reserveHeaderWhenEmpty
        End Get
        Set(value As Boolean)
            If _reserveHeaderWhenEmpty <> value Then
                _reserveHeaderWhenEmpty = value
                ' The header height depends on this flag, so a layout refresh is requested before
                ' the repaint. The string identifies where the refresh request came from.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOGroupBox.ReserveHeaderWhenEmpty")
                InvalidateVisual()
            End If
        End Set
    End Property



    ''' <summary>
    ''' Each padding side is normalized and then compared with a 0.001 tolerance. If normalization
    ''' leaves the input as is, setting 14.0004 over 14.0 differs by 0.0004, so there is neither a
    ''' layout refresh nor a repaint.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Property PaddingLeft As Single
        Get
            Return _paddingLeft
        End Get
        Set(value As Single)
            Dim normalized As Single = DRAVOLIOGroupBoxSurfacePolicy.NormalizePadding(value)
            If Math.Abs(_paddingLeft - normalized) >= 0.001F Then
                _paddingLeft = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOGroupBox.PaddingLeft")
                InvalidateVisual()
            End If
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Property PaddingTop As Single
        Get
            Return _paddingTop
        End Get
        Set(value As Single)
            Dim normalized As Single = DRAVOLIOGroupBoxSurfacePolicy.NormalizePadding(value)
            If Math.Abs(_paddingTop - normalized) >= 0.001F Then
                _paddingTop = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOGroupBox.PaddingTop")
                InvalidateVisual()
            End If
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Property PaddingRight As Single
        Get
            Return _paddingRight
        End Get
        Set(value As Single)
            Dim normalized As Single = DRAVOLIOGroupBoxSurfacePolicy.NormalizePadding(value)
            If Math.Abs(_paddingRight - normalized) >= 0.001F Then
                _paddingRight = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOGroupBox.PaddingRight")
                InvalidateVisual()
            End If
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Property PaddingBottom As Single
        Get
            Return _paddingBottom
        End Get
        Set(value As Single)
            Dim normalized As Single = DRAVOLIOGroupBoxSurfacePolicy.NormalizePadding(value)
            If Math.Abs(_paddingBottom - normalized) >= 0.001F Then
                _paddingBottom = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOGroupBox.PaddingBottom")
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns whatever CreateCurrent produces; no state of this instance is read.
    ''' </summary>
    Friend Function CreateGroupBoxReadinessManifest() As DRAVOLIOGroupBoxReadinessManifest
        Return DRAVOLIOGroupBoxReadinessManifest.CreateCurrent()
    End Function

    ' ============================================================
    ' FACTORY
    ' Neutral public construction. No business-styled creation helpers belong here.
    ' ============================================================

    Public Shared Function Create() As DRAVOLIOGroupBox
        Return New DRAVOLIOGroupBox()
    End Function

    Public Shared Function Create(title As String) As DRAVOLIOGroupBox
        Return New DRAVOLIOGroupBox(title)
    End Function

    ' ============================================================
    ' INTERNAL TESTING PRESETS
    ' Convenience-only static shadings for demos/tests. Not public API.
    ' They intentionally encode policy and must not be reintroduced as Live material.
    ' ============================================================

    Friend Shared Function [Default]() As DRAVOLIOGroupBox
        ' Each With call runs through the normal property setters, so normalization and change
        ' detection apply exactly as they would for direct assignment.
        Return New DRAVOLIOGroupBox() _
            .WithSurfaceSource(DRAVOLIOGroupBoxSurfaceSource.Acrylic) _
            .WithBorderRecipe(DRAVOLIOGroupBoxBorderRecipe.ListSurface) _
            .WithBorderStrength(DRAVOLIOGroupBoxBorderStrength.Level5) _
            .WithPremiumBorder(True) _
            .WithShadow(True)
    End Function


    ' ============================================================
    ' OWNED-BOUNDS COMPATIBILITY SEAM
    ' Host/layout uses SetBounds(...) for actual application sizing.
    ' Declarative WithBounds(...) remains compatibility-only.
    ' ============================================================

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function SetBounds(bounds As SKRect) As DRAVOLIOGroupBox
        ' Writes the bounds through the base's internal layout setter and returns this instance,
        ' so the call can be chained.
        SetLocalLayoutBoundsInternal(bounds)
        Return Me
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function SetBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOGroupBox
        ' Converts an origin and size into SKRect's left/top/right/bottom form. For example, x=10,
        ' y=20, width=100, height=50 becomes (10, 20, 110, 70).
        SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
        Return Me
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function WithBounds(bounds As SKRect) As DRAVOLIOGroupBox
        ' Alias that forwards straight to SetBounds, with identical behaviour.
        Return SetBounds(bounds)
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOGroupBox
        Return SetBounds(x, y, width, height)
    End Function

    ' ============================================================
    ' Fluent WITH API
    ' Prefer for host-level composition and non-preset configuration.
    ' ============================================================

    Public Function WithTitle(title As String) As DRAVOLIOGroupBox
        ' The fluent setters assign through the public properties, so normalization, change
        ' detection and invalidation match a direct assignment.
        Me.Title = title
        Return Me
    End Function

    Public Function WithSurfaceSource(value As DRAVOLIOGroupBoxSurfaceSource) As DRAVOLIOGroupBox
        Me.SurfaceSource = value
        Return Me
    End Function

    Public Function WithBorderRecipe(value As DRAVOLIOGroupBoxBorderRecipe) As DRAVOLIOGroupBox
        Me.BorderRecipe = value
        Return Me
    End Function

    Public Function WithBorderStrength(value As DRAVOLIOGroupBoxBorderStrength) As DRAVOLIOGroupBox
        Me.BorderStrength = value
        Return Me
    End Function

    Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOGroupBox
        Me.SurfaceMaterial = materialKey
        Return Me
    End Function

    Public Function WithPremiumBorder(value As Boolean) As DRAVOLIOGroupBox
        Me.DrawPremiumBorder = value
        Return Me
    End Function

    Public Function WithShadow(value As Boolean) As DRAVOLIOGroupBox
        Me.DrawShadow = value
        Return Me
    End Function

    Public Function WithSeparator(value As Boolean) As DRAVOLIOGroupBox
        Me.DrawSeparator = value
        Return Me
    End Function

    Public Function WithReserveHeaderWhenEmpty(value As Boolean) As DRAVOLIOGroupBox
        Me.ReserveHeaderWhenEmpty = value
        Return Me
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function WithPadding(all As Single) As DRAVOLIOGroupBox
        ' Delegates to SetPadding, which updates all four sides and issues a single layout
        ' refresh.
        SetPadding(all)
        Return Me
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function WithPadding(horizontal As Single, vertical As Single) As DRAVOLIOGroupBox
        SetPadding(horizontal, vertical)
        Return Me
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function WithPadding(left As Single, top As Single, right As Single, bottom As Single) As DRAVOLIOGroupBox
        ' Four separate property writes: each side that changes requests its own layout refresh
        ' and repaint. SetPadding instead batches them into one request.
        Me.PaddingLeft = left
        Me.PaddingTop = top
        Me.PaddingRight = right
        Me.PaddingBottom = bottom
        Return Me
    End Function

    ' -- Content child invocations
    Public Function Add(control As DRAVOLIOControlBase) As DRAVOLIOGroupBox
        ' Without a relative rectangle the child is not tracked for re-placement; its position is
        ' left to whatever sets its bounds.
        AddChild(control)
        Return Me
    End Function

    Public Function Add(control As DRAVOLIOControlBase, relativeContentBounds As SKRect) As DRAVOLIOGroupBox
        ' Records the relative rectangle and places the child immediately; see the AddChild
        ' overload for the order of steps.
        AddChild(control, relativeContentBounds)
        Return Me
    End Function

    Public Function Remove(control As DRAVOLIOControlBase) As DRAVOLIOGroupBox
        ' Null is tolerated here, whereas Add with a null control throws through AddChild.
        RemoveChild(control)
        Return Me
    End Function

    Public Function Clear() As DRAVOLIOGroupBox
        ClearChildren()
        Return Me
    End Function

    ' -- Primitive conveniencies: compact, explicit, fluent
    Public Function Show() As DRAVOLIOGroupBox
        ' Visible and Enabled belong to the base class; these helpers only assign them and return
        ' this instance for chaining.
        Me.Visible = True
        Return Me
    End Function

    Public Function Hide() As DRAVOLIOGroupBox
        Me.Visible = False
        Return Me
    End Function

    Public Function Enable() As DRAVOLIOGroupBox
        Me.Enabled = True
        Return Me
    End Function

    Public Function Disable() As DRAVOLIOGroupBox
        Me.Enabled = False
        Return Me
    End Function

    ' -- Compact declarative state (fluent setters)
    Public Function WithVisible(value As Boolean) As DRAVOLIOGroupBox
        Me.Visible = value
        Return Me
    End Function

    Public Function WithEnabled(value As Boolean) As DRAVOLIOGroupBox
        Me.Enabled = value
        Return Me
    End Function

    ' ============================================================
    ' SELF SIZING / COMPOSITION
    ' ============================================================

    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOGroupBox
        ' Records the size intent through the base SetSize. Measurement later reads it back as
        ' SizeIntent.
        SetSize(sizeIntent)
        Return Me
    End Function

    ' ============================================================
    ' CHILD METHODS
    ' ============================================================

#Region "Child API"

    Friend ReadOnly Property Controls As ControlsLayer
        Get
            ' Exposes the base class's internal child layer to friend code.
            Return ChildLayerInternal
        End Get
    End Property

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Sub SetPadding(all As Single)
        ' Returns early only when all four sides already lie within 0.001 of the normalized value.
        ' Otherwise all four are overwritten and a single layout refresh and repaint follow.
        Dim normalized As Single = DRAVOLIOGroupBoxSurfacePolicy.NormalizePadding(all)
        If Math.Abs(_paddingLeft - normalized) < 0.001F AndAlso
           Math.Abs(_paddingTop - normalized) < 0.001F AndAlso
           Math.Abs(_paddingRight - normalized) < 0.001F AndAlso
           Math.Abs(_paddingBottom - normalized) < 0.001F Then
            Return
        End If

        _paddingLeft = normalized
        _paddingTop = normalized
        _paddingRight = normalized
        _paddingBottom = normalized
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOGroupBox.SetPadding")
        InvalidateVisual()
    End Sub

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Sub SetPadding(horizontal As Single, vertical As Single)
        ' Horizontal applies to left and right, vertical to top and bottom. If normalization
        ' leaves them as they are, (8, 4) gives left = right = 8 and top = bottom = 4.
        Dim normalizedX As Single = DRAVOLIOGroupBoxSurfacePolicy.NormalizePadding(horizontal)
        Dim normalizedY As Single = DRAVOLIOGroupBoxSurfacePolicy.NormalizePadding(vertical)
        If Math.Abs(_paddingLeft - normalizedX) < 0.001F AndAlso
           Math.Abs(_paddingRight - normalizedX) < 0.001F AndAlso
           Math.Abs(_paddingTop - normalizedY) < 0.001F AndAlso
           Math.Abs(_paddingBottom - normalizedY) < 0.001F Then
            Return
        End If

        _paddingLeft = normalizedX
        _paddingRight = normalizedX
        _paddingTop = normalizedY
        _paddingBottom = normalizedY
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOGroupBox.SetPadding")
        InvalidateVisual()
    End Sub

    Public Sub AddChild(child As DRAVOLIOControlBase)
        ' Null is rejected here, while RemoveChild ignores it.
        If child Is Nothing Then
            Throw New ArgumentNullException(NameOf(child))
        End If

        ' Leaves _relativeChildBounds untouched, so a rectangle recorded earlier for the same
        ' child stays in effect for re-placement.
        ChildLayerInternal.Add(child)
        InvalidateVisual()
    End Sub

    Public Sub AddChild(child As DRAVOLIOControlBase, relativeContentBounds As SKRect)
        If child Is Nothing Then
            Throw New ArgumentNullException(NameOf(child))
        End If

        ' The rectangle is recorded first, then the child joins the layer, then it is placed
        ' against the current content bounds. If the content area is not usable yet, the child
        ' gets empty bounds until the next OnBoundsChanged places it again from the stored
        ' rectangle.
        Dim normalizedRelative As SKRect = DRAVOLIOGroupBoxSurfacePolicy.NormalizeRelativeBounds(relativeContentBounds)
        _relativeChildBounds(child) = normalizedRelative
        ChildLayerInternal.Add(child)
        SetChildBoundsInContent(child, normalizedRelative)
        InvalidateVisual()
    End Sub

    Public Sub RemoveChild(child As DRAVOLIOControlBase)
        If child Is Nothing Then
            Return
        End If

        ' Asks the layer to remove the child only when a layer exists. The relative entry is
        ' dropped in either case, so the child is no longer re-placed on resize.
        If HasChildLayerInternal() Then
            ChildLayerInternal.Remove(child)
        End If
        _relativeChildBounds.Remove(child)
        InvalidateVisual()
    End Sub

    Public Sub ClearChildren()
        ' The layer is cleared only if it exists, but the relative-bounds map is emptied
        ' unconditionally, so no stale entries survive.
        If HasChildLayerInternal() Then
            ChildLayerInternal.Clear()
        End If
        _relativeChildBounds.Clear()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Prefers the content bounds supplied by the layout system when they exceed 1 unit in both
    ''' dimensions. Otherwise it derives them from the control's own bounds, the header height and
    ''' the padding through the policy. Own bounds of 1 unit or less in either dimension yield
    ''' SKRect.Empty.
    ''' </summary>
    Public Function GetContentBoundsLogical() As SKRect
        Dim layoutContentBounds As SKRect = GetLayoutContentBoundsLogicalInternal()
        If layoutContentBounds.Width > 1.0F AndAlso layoutContentBounds.Height > 1.0F Then
            Return layoutContentBounds
        End If

        Dim boundsLogical As SKRect = Me.BoundsLogical
        If boundsLogical.Width <= 1.0F OrElse boundsLogical.Height <= 1.0F Then
            Return SKRect.Empty
        End If

        Dim headerHeight As Single = ResolveHeaderHeightLogical()
        Return DRAVOLIOGroupBoxSurfacePolicy.ResolveContentBounds(boundsLogical, headerHeight, _paddingLeft, _paddingTop, _paddingRight, _paddingBottom)
    End Function

    ''' <summary>
    ''' The relative rectangle is an offset inside the content area. With content starting at (14,
    ''' 40) and a relative rectangle of (0, 0, 100, 30), the child receives (14, 40, 114, 70).
    ''' Calling this directly does not update _relativeChildBounds, so a stored rectangle takes over
    ''' again at the next bounds change.
    ''' </summary>
    Public Sub SetChildBoundsInContent(child As DRAVOLIOControlBase, relativeContentBounds As SKRect)
        If child Is Nothing Then
            Throw New ArgumentNullException(NameOf(child))
        End If

        Dim normalizedRelative As SKRect = DRAVOLIOGroupBoxSurfacePolicy.NormalizeRelativeBounds(relativeContentBounds)
        Dim contentBounds As SKRect = GetContentBoundsLogical()
        ' A degenerate content area or a normalized rectangle with no extent sets the child to
        ' SKRect.Empty instead of leaving stale bounds in place.
        If contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F OrElse normalizedRelative.Width <= 0.0F OrElse normalizedRelative.Height <= 0.0F Then
            child.SetLocalLayoutBoundsInternal(SKRect.Empty)
            Return
        End If

        child.SetLocalLayoutBoundsInternal(New SKRect(
            contentBounds.Left + normalizedRelative.Left,
            contentBounds.Top + normalizedRelative.Top,
            contentBounds.Left + normalizedRelative.Right,
            contentBounds.Top + normalizedRelative.Bottom))
    End Sub

    Protected Overrides Sub OnBoundsChanged()
        ' The base runs first; re-placement then reads the control's current bounds through
        ' GetContentBoundsLogical.
        MyBase.OnBoundsChanged()

        ' Nothing to re-place when no child was added with a relative rectangle.
        If _relativeChildBounds.Count = 0 Then
            Return
        End If

        ' Iterates over a copy, so changes to the dictionary during the loop cannot invalidate the
        ' enumeration.
        Dim relativeEntries As New List(Of KeyValuePair(Of DRAVOLIOControlBase, SKRect))(_relativeChildBounds)
        For Each entry As KeyValuePair(Of DRAVOLIOControlBase, SKRect) In relativeEntries
            If entry.Key Is Nothing Then
                Continue For
            End If

            SetChildBoundsInContent(entry.Key, entry.Value)
        Next
    End Sub

#End Region

    ' ============================================================
    ' FOCUS POLICY
    ' ============================================================

    Private Shared Function SafeNonNegative(value As Single) As Single
        Return DRAVOLIOGroupBoxSurfacePolicy.NormalizePadding(value)
    End Function

    ''' <summary>
    ''' The group box never takes keyboard or pointer focus. It is still not excluded from pointer
    ''' routing, so the hit test below decides whether a point lands on it.
    ''' </summary>
    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return False
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return False
    End Function

    Protected Overrides Function ExcludeFromPointerRouting() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Plain containment check in pixel space against the hit bounds the base computes for the
    ''' current theme context.
    ''' </summary>
    Protected Overrides Function HitTest(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
        Return GetPixelHitBounds(ctx).Contains(ptPx.X, ptPx.Y)
    End Function

    ' ============================================================
    ' LIFETIME / DISPOSAL
    ' ============================================================

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Disposes the base first and then the renderer. An exception from the renderer is passed
        ' to the silencer, so it does not leave Dispose.
        MyBase.Dispose(disposing)

        Try
            _renderer.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
        End Try
    End Sub

#End Region

    ' ============================================================
    ' GROUPBOX LAYOUT CONTRACTS
    ' ============================================================

#Region "GroupBox layout contracts"

    ''' <summary>
    ''' Both layout-participant methods run a full intrinsic measurement with the control's
    ''' SizeIntent and keep one part of the result. A null measure context is replaced by an
    ''' unbounded default context.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        ' A null context means an infinite available size in both dimensions, so the resolver
        ' measures without limits.
        Return MeasureSurfaceLayout(context, ResolveAvailableSize(context), intent)
    End Function

    Friend Function MeasureSurfaceLayout(context As DRAVOLIOSizeContext, availableSize As SKSize, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASSurfaceLayoutContract.MeasureSurfaceLayout
        ' A null context is replaced with a default one built around the given available size, so
        ' the title measurement below always has a context to read.
        Dim sizeContext As DRAVOLIOSizeContext = EnsureSizeContext(context, availableSize)
        Dim headerHeight As Single = ResolveHeaderHeightLogical()
        Dim titleWidth As Single = MeasureTitleWidth(sizeContext)
        Dim existingLayoutSize As SKSize = ResolveExistingLayoutSize()
        ' The top inset includes the header height. With a header height of 24 and the default
        ' paddings, the inset becomes (14, 36, 14, 14).
        Dim characteristics As New DRAVOLIOSurfaceLayoutCharacteristics(
            False,
            False,
            False,
            titleWidth,
            headerHeight,
            New DRAVOLIOLayoutInset(_paddingLeft, headerHeight + _paddingTop, _paddingRight, _paddingBottom),
            _drawShadow,
            existingLayoutSize)
        Return DRAVOLIOSurfaceLayoutSizeResolver.Resolve(DRAVOLIOSurfaceLayoutKind.GroupBox, sizeContext, availableSize, intent, characteristics)
    End Function

    Private Shared Function EnsureSizeContext(context As DRAVOLIOSizeContext, availableSize As SKSize) As DRAVOLIOSizeContext
        If context IsNot Nothing Then
            Return context
        End If

        ' Fallback context: default density, scale factor 1.0, and no integration context.
        Return New DRAVOLIOSizeContext(availableSize, DRAVOLIOControlDensity.Default, 1.0F, Nothing)
    End Function

    Private Shared Function ResolveAvailableSize(context As DRAVOLIOSizeContext) As SKSize
        If context Is Nothing Then
            Return New SKSize(Single.PositiveInfinity, Single.PositiveInfinity)
        End If

        Return context.AvailableSize
    End Function

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
        End If

        ' Converts the layout context into a size context, keeping the layout context's own
        ' available size.
        Return context.ToSizeContext(context.AvailableSize)
    End Function

    Private Function MeasureTitleWidth(context As DRAVOLIOSizeContext) As Single
        ' Empty or whitespace-only titles contribute no width, so no text measurement takes place.
        If String.IsNullOrWhiteSpace(_title) Then
            Return 0.0F
        End If

        ' Measured in the Button text style with an infinite maximum width, so the returned width
        ' is that of the whole title without a width limit.
        Return DRAVOLIOLayoutTextMeasureGateway.Measure(
            context.IntegrationContext,
            _title,
            DRAVOLIOTypography.DRAVOLIOTextStyle.Button,
            Single.PositiveInfinity,
            False).Size.Width
    End Function

    Private Function ResolveExistingLayoutSize() As SKSize
        ' Until the control has been given bounds, this reports an empty size; afterwards it
        ' reports the current logical width and height.
        If BoundsLogical.IsEmpty Then
            Return SKSize.Empty
        End If

        Return New SKSize(BoundsLogical.Width, BoundsLogical.Height)
    End Function

#End Region

    ' ============================================================
    ' GROUPBOX RENDER
    ' ============================================================

#Region "GroupBox render"

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
        ' Drawing is skipped without a canvas or theme context, and also when the pixel bounds are
        ' 2 pixels or less in either dimension.
        If canvas Is Nothing OrElse ctx Is Nothing Then
            Return
        End If
        If pixelBounds.Width <= 2.0F OrElse pixelBounds.Height <= 2.0F Then
            Return
        End If

        ' The spec is rebuilt from the fields on every call. The title passes through
        ' ResolveRenderTitle, so the drawn text can differ from the stored Title.
        _renderer.Render(canvas, ctx, _contract, pixelBounds, New Rendering.DRAVOLIOGroupBoxRenderer.RenderSpec With {
            .Title = DRAVOLIOGroupBoxSurfacePolicy.ResolveRenderTitle(_title),
            .SurfaceSource = ToRendererSurfaceSource(_surfaceSource),
            .BorderRecipe = ToRendererBorderRecipe(_borderRecipe),
            .BorderStrength = ToRendererBorderStrength(_borderStrength),
            .SurfaceMaterialKey = _surfaceMaterialKey,
            .DrawShadow = _drawShadow,
            .DrawSeparator = _drawSeparator,
            .DrawPremiumBorder = _drawPremiumBorder,
            .Enabled = Me.Enabled,
            .TitleNotchEnabled = _titleNotchEnabled,
            .TitlePlateStrength = ToRendererTitlePlateStrength(_titlePlateStrength),
            .TitleLift = _titleLift
        }, Nothing)
    End Sub

#Region "Inset / content bounds"

    ''' <summary>
    ''' The single source of the header height, shared by measurement and the fallback content
    ''' bounds so both use the same value.
    ''' </summary>
    Private Function ResolveHeaderHeightLogical() As Single
        Return DRAVOLIOGroupBoxSurfacePolicy.ResolveHeaderHeight(_title, _reserveHeaderWhenEmpty)
    End Function

    Private Shared Function ToRendererSurfaceSource(value As DRAVOLIOGroupBoxSurfaceSource) As Rendering.DRAVOLIOGroupBoxRenderer.GroupBoxRenderSurfaceSource
        ' Plain and TransparentFrame map by name; any other value falls back to Acrylic, which is
        ' also the field default.
        Select Case value
            Case DRAVOLIOGroupBoxSurfaceSource.Plain
                Return Rendering.DRAVOLIOGroupBoxRenderer.GroupBoxRenderSurfaceSource.Plain
            Case DRAVOLIOGroupBoxSurfaceSource.TransparentFrame
                Return Rendering.DRAVOLIOGroupBoxRenderer.GroupBoxRenderSurfaceSource.TransparentFrame
            Case Else
                Return Rendering.DRAVOLIOGroupBoxRenderer.GroupBoxRenderSurfaceSource.Acrylic
        End Select
    End Function

    Private Shared Function ToRendererBorderRecipe(value As DRAVOLIOGroupBoxBorderRecipe) As Rendering.DRAVOLIOGroupBoxRenderer.GroupBoxRenderBorderRecipe
        ' Only AcrylicSurface maps by name; every other value renders as ListSurface.
        Select Case value
            Case DRAVOLIOGroupBoxBorderRecipe.AcrylicSurface
                Return Rendering.DRAVOLIOGroupBoxRenderer.GroupBoxRenderBorderRecipe.AcrylicSurface
            Case Else
                Return Rendering.DRAVOLIOGroupBoxRenderer.GroupBoxRenderBorderRecipe.ListSurface
        End Select
    End Function

    Private Shared Function ToRendererBorderStrength(value As DRAVOLIOGroupBoxBorderStrength) As DRAVOLIOSurfaceFrameStrength
        ' Level1 to Level5 map one-to-one; any other value maps to Level6.
        Select Case value
            Case DRAVOLIOGroupBoxBorderStrength.Level1
                Return DRAVOLIOSurfaceFrameStrength.Level1
            Case DRAVOLIOGroupBoxBorderStrength.Level2
                Return DRAVOLIOSurfaceFrameStrength.Level2
            Case DRAVOLIOGroupBoxBorderStrength.Level3
                Return DRAVOLIOSurfaceFrameStrength.Level3
            Case DRAVOLIOGroupBoxBorderStrength.Level4
                Return DRAVOLIOSurfaceFrameStrength.Level4
            Case DRAVOLIOGroupBoxBorderStrength.Level5
                Return DRAVOLIOSurfaceFrameStrength.Level5
            Case Else
                Return DRAVOLIOSurfaceFrameStrength.Level6
        End Select
    End Function


#Region "TitleNotch public API (title notch — Live Mission §3.1 / §3.2)"

    ''' <summary>
    ''' Attiva o disattiva l'effetto title notch Live.
    ''' Quando True la cornice attraversa il titolo solo disegnando la porzione notch;
    ''' quando False il titolo è senza plate (testo diretto sopra la cornice).
    ''' Default: True.
    ''' </summary>
    Public Property TitleNotchEnabled As Boolean
        Get
            Return _titleNotchEnabled
        End Get
        Set(value As Boolean)
            ' Only repaints: the notch state goes into the render spec and plays no part in
            ' measurement.
            If _titleNotchEnabled <> value Then
                _titleNotchEnabled = value
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Controlla il pacchetto decorativo sotto il testo del titolo.
    ''' Soft = patina neutra minima; Premium = plate calibrato materia-coerente (default Live);
    ''' Strong = massima evidenza ma ancora non-legacy.
    ''' Default: Premium.
    ''' </summary>
    Public Property TitlePlateStrength As DRAVOLIOGroupBoxTitlePlateStrength
        Get
            Return _titlePlateStrength
        End Get
        Set(value As DRAVOLIOGroupBoxTitlePlateStrength)
            If _titlePlateStrength <> value Then
                _titlePlateStrength = value
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Distanza verticale del titolo rispetto alla cornice top.
    ''' 0.0 = dentro topBand (sotto inset). 0.5 = centrato sulla cornice.
    ''' Range compliant spec LM: 0.34..0.42. Default: 0.38.
    ''' </summary>
    Public Property TitleLift As Single
        Get
            Return _titleLift
        End Get
        Set(value As Single)
            ' Clamped by NormalizeTitleLift and compared with a 0.001 tolerance, so repeated
            ' assignments of nearly equal values do not repaint.
            Dim clamped As Single = DRAVOLIOGroupBoxSurfacePolicy.NormalizeTitleLift(value)
            If Math.Abs(_titleLift - clamped) >= 0.001F Then
                _titleLift = clamped
                InvalidateVisual()
            End If
        End Set
    End Property

    Private Shared Function ToRendererTitlePlateStrength(value As DRAVOLIOGroupBoxTitlePlateStrength) As DRAVOLIOGroupBoxRenderer.GroupBoxRenderTitlePlateStrength
        ' Soft and Strong map by name; everything else, including the default, renders as Premium.
        Select Case value
            Case DRAVOLIOGroupBoxTitlePlateStrength.Soft
                Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderTitlePlateStrength.Soft
            Case DRAVOLIOGroupBoxTitlePlateStrength.Strong
                Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderTitlePlateStrength.Strong
            Case Else
                Return DRAVOLIOGroupBoxRenderer.GroupBoxRenderTitlePlateStrength.Premium
        End Select
    End Function

    ''' <summary>Abbreviazione Live: attiva/disattiva il title notch.</summary>
    Public Function WithTitleNotch(value As Boolean) As DRAVOLIOGroupBox
        TitleNotchEnabled = value
        Return Me
    End Function

    ''' <summary>Forza il livello di plate decorativo.</summary>
    Public Function WithTitlePlateStrength(value As DRAVOLIOGroupBoxTitlePlateStrength) As DRAVOLIOGroupBox
        TitlePlateStrength = value
        Return Me
    End Function

    ''' <summary>Setter fluente di TitleLift.</summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function WithTitleLift(value As Single) As DRAVOLIOGroupBox
        ' Assigns through TitleLift, so the same clamping and change check apply.
        TitleLift = value
        Return Me
    End Function

#End Region

#End Region

#End Region

End Class

End Namespace
