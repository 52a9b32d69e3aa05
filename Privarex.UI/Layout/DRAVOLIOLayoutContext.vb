Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Input of one layout pass: the logical bounds to fill, the integration snapshot and the
    ''' diagnostics bag the pass reports into.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutContext

        ''' <summary>
        ''' A Nothing integration becomes the Empty context; diagnostics may be Nothing.
        ''' </summary>
        Friend Sub New(boundsLogical As SKRect, integrationContext As DRAVOLIOSizeLayoutIntegrationContext, diagnostics As DRAVOLIOSizeLayoutDiagnosticBag)
            Me.BoundsLogical = boundsLogical
            Me.IntegrationContext = If(integrationContext, DRAVOLIOSizeLayoutIntegrationContext.Empty)
            Me.Diagnostics = diagnostics
        End Sub

        Friend ReadOnly Property BoundsLogical As SKRect
        Friend ReadOnly Property IntegrationContext As DRAVOLIOSizeLayoutIntegrationContext
        Friend ReadOnly Property Diagnostics As DRAVOLIOSizeLayoutDiagnosticBag

    End Class

End Namespace
