' Carries the inputs of a measure pass: the available size, the integration context with its
' theme, and a diagnostics bag. All values are fixed at construction. There the size is sanitized,
' a missing integration context becomes DRAVOLIOSizeLayoutIntegrationContext.Empty, and a missing
' diagnostics bag is replaced by a new one, so Diagnostics is never null.
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Composition
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutMeasureContext

        Private _AvailableSize As SkiaSharp.SKSize
        Private _ThemeContext As DRAVOLIOThemeContext
        Private _Diagnostics As DRAVOLIOLayoutDiagnosticBag
        Private _IntegrationContext As DRAVOLIOSizeLayoutIntegrationContext

        Friend ReadOnly Property AvailableSize As SkiaSharp.SKSize
            Get
                Return _AvailableSize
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

        ''' <summary>
        ''' Compatibility constructor for older call sites and D2B tests.
        ''' Newer composition code can flow the full D1B integration context.
        ''' </summary>
        Friend Sub New(availableSize As SkiaSharp.SKSize,
                       Optional themeContext As DRAVOLIOThemeContext = Nothing,
                       Optional diagnostics As DRAVOLIOLayoutDiagnosticBag = Nothing)
            ' The theme context is converted into an integration context, so both constructors end
            ' in the same initialization.
            Me.New(availableSize, DRAVOLIOSizeLayoutIntegrationGateway.FromTheme(themeContext), diagnostics)
        End Sub

        Friend Sub New(availableSize As SkiaSharp.SKSize,
                       integrationContext As DRAVOLIOSizeLayoutIntegrationContext,
                       Optional diagnostics As DRAVOLIOLayoutDiagnosticBag = Nothing)
            Dim safeIntegration = If(integrationContext, DRAVOLIOSizeLayoutIntegrationContext.Empty)

            _AvailableSize = New SkiaSharp.SKSize(SafeSize(availableSize.Width), SafeSize(availableSize.Height))
            _IntegrationContext = safeIntegration
            ' The theme context is always taken from the integration context, so the two cannot
            ' disagree.
            _ThemeContext = safeIntegration.ThemeContext
            ' Without a shared bag, warnings go to a private bag that only holders of this context
            ' can read.
            _Diagnostics = If(diagnostics, New DRAVOLIOLayoutDiagnosticBag())
        End Sub

        Friend Function ToSizeContext() As Layout.DRAVOLIOSizeContext
            Return New DRAVOLIOSizeContext(AvailableSize, IntegrationContext, Nothing)
        End Function

        Friend Function ToSizeContext(availableOverride As SkiaSharp.SKSize) As Layout.DRAVOLIOSizeContext
            ' Lets a parent measure a child against a different available size while keeping the
            ' same integration context. The override is passed through without being sanitized.
            Return New DRAVOLIOSizeContext(availableOverride, IntegrationContext, Nothing)
        End Function

        ''' <summary>
        ''' NaN, negative values and negative infinity become 0. Positive infinity is kept, so an
        ''' unbounded available size stays unbounded.
        ''' </summary>
        Private Shared Function SafeSize(value As Single) As Single
            If Single.IsNaN(value) OrElse value < 0 Then
                Return 0
            End If

            If Single.IsPositiveInfinity(value) Then
                Return value
            End If

            If Single.IsNegativeInfinity(value) Then
                Return 0
            End If

            Return value
        End Function
    End Class

End Namespace
