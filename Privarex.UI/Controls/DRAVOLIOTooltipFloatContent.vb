' Wraps a tooltip as Float content that only draws, and passes show, move, hide and render calls
' from the owning service on to that tooltip. Every state-changing call is ignored once the object
' is disposed; otherwise it ends with a repaint request through the invalidate callback. The Float
' runtime attaches and detaches a session, and detaching hides the tooltip at once. Sizing goes to
' the standard tooltip surface resolver. The input policy answers False to every input and close
' option, whatever state the tooltip is in.
Imports System
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Controls

    ''' <summary>
    ''' Float content that wraps a DRAVOLIOTooltip. It only draws: it takes no pointer, keyboard or text
    ''' input, and Escape or outside clicks do not close it.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipFloatContent
        Implements IMASFloatContent
        Implements IMASFloatRenderableContent
        Implements IMASFloatInputPolicy
        Implements IMASFloatSurfaceSizeContract
        Implements IDisposable

        ''' <summary>
        ''' Created in the constructor and never replaced; the tooltip's own repaint requests are
        ''' routed through _invalidate.
        ''' </summary>
        Private ReadOnly _tooltip As DRAVOLIOTooltip
        Private ReadOnly _invalidate As Action
        Private _session As IMASFloatSession
        Private _disposed As Boolean
        ''' <summary>
        ''' Starts as "auto" and afterwards only ever holds normalized keys.
        ''' </summary>
        Private _surfaceMaterialKey As String = "auto"

        ''' <summary>
        ''' A null callback is replaced by an empty one, so _invalidate.Invoke never needs a null
        ''' check.
        ''' </summary>
        Friend Sub New(Optional invalidate As Action = Nothing)
            Dim requestInvalidate As Action = invalidate
            If requestInvalidate Is Nothing Then
                requestInvalidate = _
                    Sub()
                    End Sub
            End If

            _invalidate = requestInvalidate
            ' The lambda reads _invalidate each time it runs, so the tooltip always repaints
            ' through this object's callback.
            _tooltip = New DRAVOLIOTooltip(
                Sub()
                    _invalidate.Invoke()
                End Sub)
        End Sub

        Friend Property SurfaceMaterial As String
            Get
                Return _surfaceMaterialKey
            End Get
            Set(value As String)
                ' The value is normalized before the case-insensitive compare. A spelling that
                ' normalizes to the stored key changes nothing and raises no repaint.
                Dim normalized As String = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
                If String.Equals(_surfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then Return
                _surfaceMaterialKey = normalized
                If _tooltip IsNot Nothing Then _tooltip.SurfaceMaterial = normalized
                _invalidate.Invoke()
            End Set
        End Property

        ''' <summary>
        ''' Constant name returned through the content interface.
        ''' </summary>
        Public ReadOnly Property Name As String Implements IMASFloatContent.Name
            Get
                Return "DRAVOLIO.Tooltip.FloatContent"
            End Get
        End Property

        ''' <summary>
        ''' Exposed so the owning service can give the tooltip runtime services after creating it.
        ''' </summary>
        Friend ReadOnly Property Tooltip As DRAVOLIOTooltip
            Get
                Return _tooltip
            End Get
        End Property

        ''' <summary>
        ''' Reports False after Dispose, whatever state the tooltip was left in.
        ''' </summary>
        Friend ReadOnly Property IsOpen As Boolean
            Get
                Return Not _disposed AndAlso _tooltip IsNot Nothing AndAlso _tooltip.IsOpen
            End Get
        End Property

        Public Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession
            _session = session
        End Sub

        ''' <summary>
        ''' Clears the session and hides the tooltip at once rather than through HideTooltip. After
        ''' Dispose the tooltip is left alone.
        ''' </summary>
        Public Sub DetachSession() Implements IMASFloatContent.DetachSession
            _session = Nothing

            If Not _disposed AndAlso _tooltip IsNot Nothing Then
                _tooltip.HideTooltipImmediate()
            End If
        End Sub

        ''' <summary>
        ''' Each show, move and hide method below does nothing after Dispose; otherwise it forwards
        ''' to the tooltip and then requests a repaint.
        ''' </summary>
        Friend Sub ShowAt(clientX As Single, clientY As Single, Optional text As String = Nothing)
            If _disposed Then Return

            _tooltip.ShowAt(clientX, clientY, text)
            _invalidate.Invoke()
        End Sub

        Friend Sub ShowForRect(hoverRectClientPx As SKRect, clientX As Single, clientY As Single, Optional text As String = Nothing)
            If _disposed Then Return

            _tooltip.ShowForRect(hoverRectClientPx, clientX, clientY, text)
            _invalidate.Invoke()
        End Sub

        Friend Sub UpdatePointer(clientX As Single, clientY As Single)
            If _disposed Then Return

            _tooltip.UpdatePointer(clientX, clientY)
            _invalidate.Invoke()
        End Sub

        Friend Sub HideTooltip()
            If _disposed Then Return

            _tooltip.HideTooltip()
            _invalidate.Invoke()
        End Sub

        Friend Sub HideTooltipImmediate()
            If _disposed Then Return

            _tooltip.HideTooltipImmediate()
            _invalidate.Invoke()
        End Sub

        Friend Sub ClearTooltip()
            If _disposed Then Return

            _tooltip.ClearTooltip()
            _invalidate.Invoke()
        End Sub

        ''' <summary>
        ''' A null canvas or theme context skips drawing without throwing. Drawing requests no
        ''' repaint.
        ''' </summary>
        Friend Sub RenderFloat(canvas As SkiaSharp.SKCanvas, ctx As DRAVOLIOThemeContext, boundsPx As SKRect)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return

            _tooltip.RenderAsFloat(canvas, ctx, boundsPx)
        End Sub

        ''' <summary>
        ''' Explicit interface entry point that reuses the Friend method, so both paths share its
        ''' guards.
        ''' </summary>
        Private Sub IMASFloatRenderableContent_RenderFloat(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, boundsPx As SKRect) Implements IMASFloatRenderableContent.RenderFloat
            RenderFloat(canvas, ctx, boundsPx)
        End Sub

        ''' <summary>
        ''' The Tooltip kind selects the standard tooltip sizing, and the intent is normalized
        ''' before it reaches the resolver.
        ''' </summary>
        Private Function MeasureFloatSurface(context As DRAVOLIOSizeContext, availableSize As SKSize, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASFloatSurfaceSizeContract.MeasureFloatSurface
            Return DRAVOLIOFloatSurfaceSizeResolver.ResolveStandardSurface(DRAVOLIOFloatSurfaceKind.Tooltip, context, availableSize, DRAVOLIOSize.Normalize(intent))
        End Function

        ''' <summary>
        ''' Every policy flag below is a constant False.
        ''' </summary>
        Public ReadOnly Property AcceptsPointerInput As Boolean Implements IMASFloatInputPolicy.AcceptsPointerInput
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property AcceptsKeyboardInput As Boolean Implements IMASFloatInputPolicy.AcceptsKeyboardInput
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property AcceptsTextInput As Boolean Implements IMASFloatInputPolicy.AcceptsTextInput
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements IMASFloatInputPolicy.CloseOnOutsidePointer
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property SwallowOutsidePointer As Boolean Implements IMASFloatInputPolicy.SwallowOutsidePointer
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CloseOnEscape As Boolean Implements IMASFloatInputPolicy.CloseOnEscape
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Marked disposed before the tooltip is disposed, so reentrant calls return early. A
        ''' failure while disposing the tooltip is logged and the session is still cleared. No
        ''' repaint is requested.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                If _tooltip IsNot Nothing Then _tooltip.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOTooltipFloatContent.Dispose.Tooltip", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(Dispose))
            End Try

            _session = Nothing
        End Sub

    End Class

End Namespace
