' Owns a tooltip coordinator bound to the root host and gives callers a disposable handle for each
' target they register. Adding checks the arguments and forwards to the coordinator, while removal
' comes back from DRAVOLIOTooltipTarget.Dispose through RemoveTargetCore. Changing the material
' key, removing a target and clearing all request a root host invalidate; adding a target does
' not. After Dispose, adding throws ObjectDisposedException, while removing and clearing do
' nothing.
Imports SkiaSharp
Imports MainInternal = Privarex.UI.Diagnostics

Namespace Host
''' <summary>
''' Formal tooltip service facade. Interaction, layout and overlay rendering are
''' delegated to <see cref="Controls.DRAVOLIOTooltipCoordinator"/>.
''' </summary>
Friend NotInheritable Class DRAVOLIOTooltips
    Implements IDisposable

    Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
    Private ReadOnly _coordinator As Controls.DRAVOLIOTooltipCoordinator
    Private _disposed As Boolean
    ''' <summary>
    ''' The key starts as "auto" and is later replaced only by normalized values.
    ''' </summary>
    Private _surfaceMaterialKey As String = "auto"

    Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
        _rootHost = rootHost
        _coordinator = New Controls.DRAVOLIOTooltipCoordinator(rootHost)
    End Sub

    Friend Property SurfaceMaterial As String
        Get
            Return _surfaceMaterialKey
        End Get
        Set(value As String)
            ' The new value is normalized first and compared ignoring case, so setting an
            ' equivalent key neither reaches the coordinator nor triggers a redraw.
            Dim materialKey As String =
                Rendering.DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
            If String.Equals(_surfaceMaterialKey, materialKey, StringComparison.OrdinalIgnoreCase) Then Return
            _surfaceMaterialKey = materialKey
            _coordinator.SurfaceMaterial = materialKey
            _rootHost.RequestInvalidate()
        End Set
    End Property

    Friend Function AddTarget(rectProvider As Func(Of SKRect),
                              textProvider As Func(Of String)) As DRAVOLIOTooltipTarget
        ThrowIfDisposed()
        If rectProvider Is Nothing Then Throw New ArgumentNullException(NameOf(rectProvider))
        If textProvider Is Nothing Then Throw New ArgumentNullException(NameOf(textProvider))
        ' The coordinator target is wrapped so that disposing the handle calls back into
        ' RemoveTargetCore.
        Return New DRAVOLIOTooltipTarget(Me, _coordinator.AddTarget(rectProvider, textProvider))
    End Function

    Friend Function AddControlTarget(control As Controls.DRAVOLIOControlBase) As DRAVOLIOTooltipTarget
        ThrowIfDisposed()
        If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
        ' The default rectangle is worked out each time the provider runs, using the root host DPI
        ' at that moment, so it follows later layout and DPI changes.
        Return AddControlTarget(control,
                                Function() Layout.DRAVOLIOLayoutSlotBoundsResolver.ResolveFloatAnchorPixel(control,
                                                                                                      Me._rootHost.GetDpi()))
    End Function

    Friend Function AddControlTarget(control As Controls.DRAVOLIOControlBase,
                                     rectProvider As Func(Of SKRect)) As DRAVOLIOTooltipTarget
        ThrowIfDisposed()
        If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
        If rectProvider Is Nothing Then Throw New ArgumentNullException(NameOf(rectProvider))
        Dim target As Controls.DRAVOLIOTooltipCoordinator.TooltipTarget =
            _coordinator.AddControlTarget(control, rectProvider)
        Return New DRAVOLIOTooltipTarget(Me, target)
    End Function

    ''' <summary>
    ''' Called by the handle. It does nothing once the service is disposed, because the coordinator
    ''' has been disposed too.
    ''' </summary>
    Friend Sub RemoveTargetCore(target As Controls.DRAVOLIOTooltipCoordinator.TooltipTarget)
        If _disposed OrElse target Is Nothing Then Return
        _coordinator.RemoveTarget(target)
        _rootHost.RequestInvalidate()
    End Sub

    Friend Sub ClearTargets()
        If _disposed Then Return
        _coordinator.ClearTargets()
        _rootHost.RequestInvalidate()
    End Sub

    Private Sub ThrowIfDisposed()
        If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOTooltips))
    End Sub

    ''' <summary>
    ''' The flag is set first, so the service counts as disposed even if disposing the coordinator
    ''' throws.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        Try
            _coordinator.Dispose()
        Catch ex As Exception
            MainInternal.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                "DRAVOLIOTooltips.Dispose.Coordinator",
                NameOf(Dispose))
        End Try
    End Sub
End Class
End Namespace
