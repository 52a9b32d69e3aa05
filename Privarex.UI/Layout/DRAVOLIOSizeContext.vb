Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' What a control is told when it measures itself: the logical space available and the
    ''' integration snapshot (theme, size profile, density, DPI scale, text measurer).
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSizeContext

        ''' <summary>
        ''' A Nothing integration context becomes DRAVOLIOSizeLayoutIntegrationContext.Empty.
        ''' </summary>
        Friend Sub New(availableSize As SKSize, integrationContext As DRAVOLIOSizeLayoutIntegrationContext, diagnostics As DRAVOLIOSizeLayoutDiagnosticBag)
            Me.AvailableSize = availableSize
            Me.IntegrationContext = If(integrationContext, DRAVOLIOSizeLayoutIntegrationContext.Empty)
            Me.Diagnostics = diagnostics
        End Sub

        Friend Sub New(availableSize As SKSize, density As DRAVOLIOControlDensity, dpiScale As Single, themeContext As Theming.DRAVOLIOThemeContext)
            Me.New(availableSize, DRAVOLIOSizeLayoutIntegrationGateway.Create(themeContext, density, dpiScale), Nothing)
        End Sub

        Friend Sub New(availableSize As SKSize, sizeProfile As DRAVOLIOSizeProfile, dpiScale As Single, themeContext As Theming.DRAVOLIOThemeContext)
            Me.New(availableSize, DRAVOLIOSizeLayoutIntegrationGateway.Create(themeContext, sizeProfile, dpiScale), Nothing)
        End Sub

        ''' <summary>
        ''' Logical size offered by the parent; an axis may be infinite for unbounded measuring.
        ''' </summary>
        Friend ReadOnly Property AvailableSize As SKSize
        Friend ReadOnly Property IntegrationContext As DRAVOLIOSizeLayoutIntegrationContext
        Friend ReadOnly Property Diagnostics As DRAVOLIOSizeLayoutDiagnosticBag

        Friend ReadOnly Property Density As DRAVOLIOControlDensity
            Get
                Return IntegrationContext.Density
            End Get
        End Property

        Friend ReadOnly Property SizeProfile As DRAVOLIOSizeProfile
            Get
                Return IntegrationContext.SizeProfile
            End Get
        End Property

        Friend ReadOnly Property ThemeContext As Theming.DRAVOLIOThemeContext
            Get
                Return IntegrationContext.ThemeContext
            End Get
        End Property

    End Class

End Namespace
