' Shows a single hover tooltip for whichever registered screen region lies under the pointer,
' driven by pointer and focus events from a root input coordinator. Each target supplies its
' rectangle and text through delegates, which are re-invoked on every pointer move rather than
' cached. On each move the targets are scanned newest first, and the first usable rectangle
' containing the point with non-blank text is forwarded, with the pointer position and text, to
' the float service. A miss, a button press, the pointer leaving or the host losing focus hides
' the tooltip. Dispose detaches the four handlers and disposes the float service only when this
' instance created it.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic

Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host
Imports Privarex.UI.Rendering

Imports SkiaSharp

Namespace Controls
Friend NotInheritable Class DRAVOLIOTooltipCoordinator
    Implements IDisposable

    Private ReadOnly _input As DRAVOLIOSkiaRootInputCoordinator
    Private ReadOnly _tooltipService As DRAVOLIOTooltipFloatService
    ''' <summary>
    ''' True only for the root-host constructor; Dispose checks it so a service passed in from
    ''' outside is hidden but left alive for its owner.
    ''' </summary>
    Private ReadOnly _ownsService As Boolean
    Private ReadOnly _targets As New List(Of TooltipTarget)
    ''' <summary>
    ''' Target whose tooltip is currently shown, or Nothing; HideCurrentTarget checks it to skip
    ''' redundant hide calls while the pointer moves over empty space.
    ''' </summary>
    Private _currentTarget As TooltipTarget
    Private _disposed As Boolean
    ''' <summary>
    ''' Held in normalized form; the float service is not told about it until the setter runs with a
    ''' key that normalizes to something different.
    ''' </summary>
    Private _surfaceMaterialKey As String = "auto"

    ''' <summary>
    ''' Creates its own float service bound to the root host and listens to the host's input core,
    ''' so this instance owns the service.
    ''' </summary>
    Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))

        _input = rootHost.InputCore
        _tooltipService = New DRAVOLIOTooltipFloatService(rootHost, "DRAVOLIO.RootHost.Tooltip")
        _ownsService = True
        AttachInputEvents()
    End Sub

    ''' <summary>
    ''' Shares an existing service and input source; the service is never disposed here.
    ''' </summary>
    Friend Sub New(input As DRAVOLIOSkiaRootInputCoordinator, tooltipService As DRAVOLIOTooltipFloatService)
        If input Is Nothing Then Throw New ArgumentNullException(NameOf(input))
        If tooltipService Is Nothing Then Throw New ArgumentNullException(NameOf(tooltipService))

        _input = input
        _tooltipService = tooltipService
        _ownsService = False
        AttachInputEvents()
    End Sub

    Friend Property SurfaceMaterial As String
        Get
            Return _surfaceMaterialKey
        End Get
        Set(value As String)
            ' The comparison is on the normalized key and ignores case, so setting a value that
            ' normalizes to the current key does not touch the service.
            Dim normalized = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
            If String.Equals(_surfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then Return
            _surfaceMaterialKey = normalized
            If _tooltipService IsNot Nothing Then _tooltipService.SurfaceMaterial = normalized
        End Set
    End Property

    ''' <summary>
    ''' Null providers are rejected by the TooltipTarget constructor. Targets added later win where
    ''' rectangles overlap, because OnPointerMoved scans from the end. Keep the returned handle for
    ''' RemoveTarget.
    ''' </summary>
    Friend Function AddTarget(rectProvider As Func(Of SKRect), textProvider As Func(Of String)) As TooltipTarget
        ThrowIfDisposed()
        Dim target As New TooltipTarget(rectProvider, textProvider)
        _targets.Add(target)
        Return target
    End Function

    Friend Function AddControlTarget(control As DRAVOLIOControlBase, rectProvider As Func(Of SKRect)) As TooltipTarget
        ThrowIfDisposed()
        If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
        If rectProvider Is Nothing Then Throw New ArgumentNullException(NameOf(rectProvider))

        ' Text is read from provider.Tooltip on each hover, so a change to the control's tooltip
        ' appears on the next pointer move.
        Dim provider = TryCast(control, IMASTooltipProvider)
        If provider Is Nothing Then
            Throw New InvalidOperationException("The supplied control does not provide tooltip text. Use Register(rectProvider, text) or implement IMASTooltipProvider on the control.")
        End If

        Return AddTarget(rectProvider, Function() provider.Tooltip)
    End Function

    ''' <summary>
    ''' Does nothing after dispose or for null; a target not in the list is simply not found. The
    ''' tooltip is hidden when the shown target is removed or the list becomes empty.
    ''' </summary>
    Friend Sub RemoveTarget(target As TooltipTarget)
        If _disposed OrElse target Is Nothing Then Return
        _targets.Remove(target)
        If ReferenceEquals(_currentTarget, target) OrElse _targets.Count = 0 Then
            _currentTarget = Nothing
            HideImmediate()
        End If
    End Sub

    Friend Sub ClearTargets()
        If _disposed Then Return
        _targets.Clear()
        _currentTarget = Nothing
        HideImmediate()
    End Sub

    Private Sub ThrowIfDisposed()
        If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOTooltipCoordinator))
    End Sub

    Private Sub AttachInputEvents()
        AddHandler _input.PointerMoved, AddressOf OnPointerMoved
        AddHandler _input.PointerDown, AddressOf OnPointerDown
        AddHandler _input.PointerLeft, AddressOf OnPointerLeft
        AddHandler _input.HostFocusLost, AddressOf OnHostFocusLost
    End Sub

    Private Sub OnPointerMoved(clientX As Single, clientY As Single)
        If _disposed Then Return
        If Not IsFinite(clientX) OrElse Not IsFinite(clientY) Then
            HideCurrentTarget()
            Return
        End If

        If IsPointerSuppressedByFloat(clientX, clientY) Then
            HideCurrentTarget()
            Return
        End If

        Dim pointer As New SKPoint(clientX, clientY)
        ' Scans backwards so the most recently added target takes precedence. The index check
        ' covers the list shrinking while provider callbacks run.
        For i = _targets.Count - 1 To 0 Step -1
            If i >= _targets.Count Then Continue For

            Dim target = _targets(i)
            Dim rect As SKRect
            ' Provider failures, empty or non-finite rectangles and misses all fall through to the
            ' next earlier target.
            If target IsNot Nothing AndAlso TryResolveRect(target, rect) AndAlso IsUsableRect(rect) AndAlso rect.Contains(pointer) Then
                Dim text As String = String.Empty
                ' A hit with blank text, or whose text provider throws, hides and stops; it does
                ' not fall through to an earlier target underneath. For example, with A added
                ' before B and both containing the point, blank text on B hides the tooltip even
                ' if A has text.
                If Not TryResolveText(target, text) OrElse String.IsNullOrWhiteSpace(text) Then
                    HideCurrentTarget()
                    Return
                End If

                ' The text provider may have run code that removed this target, so membership is
                ' checked again before showing it.
                If Not _targets.Contains(target) Then
                    HideCurrentTarget()
                    Return
                End If

                _currentTarget = target
                ShowForRect(rect, clientX, clientY, text)
                ' Both calls run on every move inside a target, including repeated moves within
                ' the same one.
                UpdatePointer(clientX, clientY)
                Return
            End If
        Next

        ' Reached only when no target's rectangle contains the pointer.
        HideCurrentTarget()
    End Sub

    ''' <summary>
    ''' A throwing provider is reported to the silencer instead of propagating, so one faulty target
    ''' cannot stop pointer handling for the rest; False makes the caller skip it.
    ''' </summary>
    Private Function TryResolveRect(target As TooltipTarget, ByRef rect As SKRect) As Boolean
        rect = SKRect.Empty
        Try
            rect = target.RectProvider.Invoke()
            Return True
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTooltipCoordinator.RectProvider")
            rect = SKRect.Empty
            Return False
        End Try
    End Function

    Private Function TryResolveText(target As TooltipTarget, ByRef text As String) As Boolean
        text = String.Empty
        Try
            ' A null result becomes an empty string, which the caller then treats as blank.
            text = If(target.TextProvider.Invoke(), String.Empty)
            Return True
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTooltipCoordinator.TextProvider")
            text = String.Empty
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An exception from the float-block check counts as not blocked, so tooltips keep working.
    ''' </summary>
    Private Function IsPointerSuppressedByFloat(clientX As Single, clientY As Single) As Boolean
        Try
            Return _input IsNot Nothing AndAlso _input.IsPointerBlockedByFloat(clientX, clientY)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTooltipCoordinator.IsPointerSuppressedByFloat")
            Return False
        End Try
    End Function

    Private Sub ShowForRect(hoverRectClientPx As SKRect, clientX As Single, clientY As Single, text As String)
        If _tooltipService IsNot Nothing Then _tooltipService.ShowForRect(hoverRectClientPx, clientX, clientY, text)
    End Sub

    Private Sub UpdatePointer(clientX As Single, clientY As Single)
        If _tooltipService IsNot Nothing Then _tooltipService.UpdatePointer(clientX, clientY)
    End Sub

    Private Sub HideCurrentTarget()
        If _currentTarget Is Nothing Then Return
        _currentTarget = Nothing
        HideImmediate()
    End Sub

    Private Sub HideImmediate()
        If _tooltipService IsNot Nothing Then _tooltipService.HideTooltipImmediate()
    End Sub

    ''' <summary>
    ''' Any press hides the tooltip, whatever the button or position; the next move can show it
    ''' again.
    ''' </summary>
    Private Sub OnPointerDown(clientX As Single, clientY As Single, button As System.Windows.Forms.MouseButtons)
        If _disposed Then Return
        _currentTarget = Nothing
        HideImmediate()
    End Sub

    Private Sub OnPointerLeft()
        If _disposed Then Return
        _currentTarget = Nothing
        HideImmediate()
    End Sub

    Private Sub OnHostFocusLost()
        If _disposed Then Return
        _currentTarget = Nothing
        HideImmediate()
    End Sub

    ''' <summary>
    ''' Rejects empty, zero- or negative-size and NaN or infinite rectangles. For example, Left 10
    ''' and Right 10 give width 0, so the rectangle is rejected.
    ''' </summary>
    Private Shared Function IsUsableRect(rect As SKRect) As Boolean
        If rect.IsEmpty Then Return False
        If rect.Width <= 0F OrElse rect.Height <= 0F Then Return False
        Return IsFinite(rect.Left) AndAlso IsFinite(rect.Top) AndAlso IsFinite(rect.Right) AndAlso IsFinite(rect.Bottom)
    End Function

    Private Shared Function IsFinite(value As Single) As Boolean
        Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value)
    End Function

    ''' <summary>
    ''' _disposed is set first so handlers that still fire during teardown return early. Each step
    ''' has its own Try so one failure does not skip the later cleanup.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True

        Try
            RemoveHandler _input.PointerMoved, AddressOf OnPointerMoved
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOTooltipCoordinator.Dispose.PointerMoved")
        End Try
        Try
            RemoveHandler _input.PointerDown, AddressOf OnPointerDown
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOTooltipCoordinator.Dispose.PointerDown")
        End Try
        Try
            RemoveHandler _input.PointerLeft, AddressOf OnPointerLeft
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOTooltipCoordinator.Dispose.PointerLeft")
        End Try
        Try
            RemoveHandler _input.HostFocusLost, AddressOf OnHostFocusLost
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOTooltipCoordinator.Dispose.HostFocusLost")
        End Try

        Try
            HideImmediate()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOTooltipCoordinator.Dispose.HideImmediate")
        End Try

        If _ownsService AndAlso _tooltipService IsNot Nothing Then
            Try
                _tooltipService.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOTooltipCoordinator.Dispose.TooltipService")
            End Try
        End If

        ' Cleared last, after the handlers are gone, so no pointer event can repopulate state.
        _currentTarget = Nothing
        _targets.Clear()
    End Sub

    ''' <summary>
    ''' Immutable pair of providers. RemoveTarget and the current-target check compare instances by
    ''' reference, so two targets with identical delegates remain distinct.
    ''' </summary>
    Friend NotInheritable Class TooltipTarget
        Private ReadOnly _RectProvider As Func(Of SKRect)
        Private ReadOnly _TextProvider As Func(Of String)

        Friend Sub New(rectProvider As Func(Of SKRect), textProvider As Func(Of String))
            If rectProvider Is Nothing Then Throw New ArgumentNullException(NameOf(rectProvider))
            If textProvider Is Nothing Then Throw New ArgumentNullException(NameOf(textProvider))
            _RectProvider = rectProvider
            _TextProvider = textProvider
        End Sub

        Friend ReadOnly Property RectProvider As Func(Of SKRect)
            Get
                Return _RectProvider
            End Get
        End Property

        Friend ReadOnly Property TextProvider As Func(Of String)
            Get
                Return _TextProvider
            End Get
        End Property
    End Class

End Class
End Namespace
