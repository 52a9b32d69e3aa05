Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Composition
    ''' <summary>
    ''' Carries the bounds, theme, diagnostics, integration context and an optional scroll offset
    ''' callback through an arrange pass.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutArrangeContext

        ''' <summary>
        ''' May be Nothing, in which case every scroll offset resolves to 0.
        ''' </summary>
        Private ReadOnly _scrollOffsetResolver As Func(Of String, Single)

        ''' <summary>
        ''' These four fields are set once in the constructor and only read afterwards; the
        ''' properties below expose them unchanged.
        ''' </summary>
        Private _BoundsLogical As SkiaSharp.SKRect
        Private _ThemeContext As DRAVOLIOThemeContext
        Private _Diagnostics As DRAVOLIOLayoutDiagnosticBag
        Private _IntegrationContext As DRAVOLIOSizeLayoutIntegrationContext

        Friend ReadOnly Property BoundsLogical As SkiaSharp.SKRect
            Get
                Return _BoundsLogical
            End Get
        End Property

        Friend ReadOnly Property ThemeContext As DRAVOLIOThemeContext
            Get
                Return _ThemeContext
            End Get
        End Property

        Friend ReadOnly Property Diagnostics As DRAVOLIOLayoutDiagnosticBag
            Get
                Return _Diagnostics
            End Get
        End Property

        Friend ReadOnly Property IntegrationContext As DRAVOLIOSizeLayoutIntegrationContext
            Get
                Return _IntegrationContext
            End Get
        End Property

        Friend Sub New(boundsLogical As SkiaSharp.SKRect,
                       Optional themeContext As DRAVOLIOThemeContext = Nothing,
                       Optional diagnostics As DRAVOLIOLayoutDiagnosticBag = Nothing,
                       Optional scrollOffsetResolver As Func(Of String, Single) = Nothing)
            ' The theme is wrapped into an integration context by the gateway, and the other
            ' constructor then does all validation, so both entry points share the same rules.
            Me.New(boundsLogical, DRAVOLIOSizeLayoutIntegrationGateway.FromTheme(themeContext), diagnostics, scrollOffsetResolver)
        End Sub

        Friend Sub New(boundsLogical As SkiaSharp.SKRect,
                       integrationContext As DRAVOLIOSizeLayoutIntegrationContext,
                       Optional diagnostics As DRAVOLIOLayoutDiagnosticBag = Nothing,
                       Optional scrollOffsetResolver As Func(Of String, Single) = Nothing)
            ' A null integration context becomes Empty, so IntegrationContext is never Nothing
            ' after construction.
            Dim safeIntegration = If(integrationContext, DRAVOLIOSizeLayoutIntegrationContext.Empty)

            ' Bounds with NaN edges or negative width or height become SKRect.Empty, and nodes
            ' return early on empty bounds.
            _BoundsLogical = SafeRect(boundsLogical)
            _IntegrationContext = safeIntegration
            ' The theme is always read from the integration context rather than passed separately,
            ' so ThemeContext and IntegrationContext cannot disagree.
            _ThemeContext = safeIntegration.ThemeContext
            ' With no bag passed in, this context owns a fresh bag. Scroll resolver warnings then
            ' reach a caller only through the Diagnostics property.
            _Diagnostics = If(diagnostics, New DRAVOLIOLayoutDiagnosticBag())
            _scrollOffsetResolver = scrollOffsetResolver
        End Sub

        Friend Function ToSizeContext() As DRAVOLIOSizeContext
            ' Only the width and height of the bounds carry over, and the position is dropped.
            ' Because the bounds were sanitized, the size is never NaN or negative.
            Return New DRAVOLIOSizeContext(New SkiaSharp.SKSize(BoundsLogical.Width, BoundsLogical.Height), IntegrationContext, Nothing)
        End Function

        Friend Function ToSizeContext(availableOverride As SkiaSharp.SKSize) As DRAVOLIOSizeContext
            ' The override is passed through as given, without the checks that the constructor
            ' applies to bounds.
            Return New DRAVOLIOSizeContext(availableOverride, IntegrationContext, Nothing)
        End Function

        ''' <summary>
        ''' Always returns a finite, non-negative offset. A missing resolver, a bad value or an
        ''' exception all give 0.
        ''' </summary>
        Friend Function ResolveScrollOffset(scrollKey As String) As Single
            If _scrollOffsetResolver Is Nothing Then
                Return 0
            End If

            Try
                ' The key is handed to the resolver unchanged, including Nothing.
                Dim offset = _scrollOffsetResolver.Invoke(scrollKey)
                ' The NaN test is needed because NaN < 0 is False. For example, a resolver
                ' returning -3 or positive infinity yields 0, while 12.5 is returned as is.
                If Single.IsNaN(offset) OrElse Single.IsInfinity(offset) OrElse offset < 0 Then
                    Return 0
                End If

                Return offset
            Catch ex As Exception
                If Me.Diagnostics IsNot Nothing Then
                    Me.Diagnostics.AddWarning(
                        "DRAVOLIOLayout.ScrollOffsetResolverException",
                        "The scroll offset resolver failed during Arrange; offset 0 was used.",
                        ex.GetType().Name & ": " & ex.Message)
                End If

                Return 0
            End Try
        End Function

        ''' <summary>
        ''' The new context shares this context's diagnostics bag and scroll resolver, so warnings
        ''' from child arrangement land in the parent's bag.
        ''' </summary>
        Friend Function WithBoundsLogical(boundsLogical As SkiaSharp.SKRect) As DRAVOLIOLayoutArrangeContext
            ' The bounds pass through the constructor again, so a child rect with, for example,
            ' Left 10 and Right 4 is reduced to SKRect.Empty here too.
            Return New DRAVOLIOLayoutArrangeContext(boundsLogical, IntegrationContext, Me.Diagnostics, _scrollOffsetResolver)
        End Function

        Private Shared Function SafeRect(rect As SkiaSharp.SKRect) As SkiaSharp.SKRect
            If rect.IsEmpty Then
                Return SkiaSharp.SKRect.Empty
            End If

            ' This check must come before the width and height test: any comparison with NaN is
            ' False, so a NaN edge would otherwise slip past that test and be returned.
            If Single.IsNaN(rect.Left) OrElse Single.IsNaN(rect.Top) OrElse
               Single.IsNaN(rect.Right) OrElse Single.IsNaN(rect.Bottom) Then
                Return SkiaSharp.SKRect.Empty
            End If

            ' Width is Right minus Left, so a rect with Left 10 and Right 4 has width -6 and
            ' becomes Empty. A zero width or height passes through.
            If rect.Width < 0 OrElse rect.Height < 0 Then
                Return SkiaSharp.SKRect.Empty
            End If

            ' The rect is returned unchanged, with no rounding or normalising of its edges.
            Return rect
        End Function

    End Class

End Namespace
