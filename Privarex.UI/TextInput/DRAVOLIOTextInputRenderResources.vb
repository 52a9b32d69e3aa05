' Bundles the painters, caret engine, renderers and text paint cache used to draw one text input.
' All of them are created with the bundle and exposed through read-only properties, so every
' access returns the same instances for the bundle's lifetime. The single-line, multiline and
' styled renderer variants are all held at once. Dispose releases the members that hold disposable
' resources.
Namespace TextInput

    Friend NotInheritable Class DRAVOLIOTextInputRenderResources
        Implements IDisposable

        Private ReadOnly _surface As New Rendering.DRAVOLIOVisualPrimitivesPainter
        Private ReadOnly _shadow As New Rendering.DRAVOLIOShadowPainter
        Private ReadOnly _caret As New DRAVOLIOTextCaretEngine
        Private ReadOnly _singleLineRenderer As New DRAVOLIOTextInputRenderer
        Private ReadOnly _multilineRenderer As New DRAVOLIOTextMultilineRenderer
        Private ReadOnly _styledRenderer As New DRAVOLIOTextInputStyledRenderer
        Private ReadOnly _multilineStyledRenderer As New DRAVOLIOTextMultilineStyledRenderer
        ''' <summary>
        ''' The cache owns a cloned native paint, which is why it is disposed together with this
        ''' bundle.
        ''' </summary>
        Private ReadOnly _textPaintCache As New DRAVOLIOTextInputOwnedPaintCache()
        Private _disposed As Boolean

        Friend ReadOnly Property Surface As Rendering.DRAVOLIOVisualPrimitivesPainter
            Get
                Return _surface
            End Get
        End Property

        Friend ReadOnly Property Shadow As Rendering.DRAVOLIOShadowPainter
            Get
                Return _shadow
            End Get
        End Property

        Friend ReadOnly Property Caret As DRAVOLIOTextCaretEngine
            Get
                Return _caret
            End Get
        End Property

        Friend ReadOnly Property SingleLineRenderer As DRAVOLIOTextInputRenderer
            Get
                Return _singleLineRenderer
            End Get
        End Property

        Friend ReadOnly Property MultilineRenderer As DRAVOLIOTextMultilineRenderer
            Get
                Return _multilineRenderer
            End Get
        End Property

        Friend ReadOnly Property StyledRenderer As DRAVOLIOTextInputStyledRenderer
            Get
                Return _styledRenderer
            End Get
        End Property

        Friend ReadOnly Property MultilineStyledRenderer As DRAVOLIOTextMultilineStyledRenderer
            Get
                Return _multilineStyledRenderer
            End Get
        End Property

        Friend ReadOnly Property TextPaintCache As DRAVOLIOTextInputOwnedPaintCache
            Get
                Return _textPaintCache
            End Get
        End Property

        ''' <summary>
        ''' Repeated calls return at once because the flag is set before any disposal.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            ' The shadow painter, surface painter and paint cache are disposed in that order. Each
            ' is in its own Try, so a failure in one is sent to the render silencer and the rest
            ' still run.
            Try : _shadow.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(Dispose)) : End Try
            Try : _surface.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(Dispose)) : End Try
            Try : _textPaintCache.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(Dispose)) : End Try
        End Sub
    End Class
End Namespace
