' Serves as the base for binders that each wrap one DRAVOLIOControlBase. A derived class supplies
' that control once through SetControl. The owner then connects it to a ThemeHost and an
' invalidation callback with AttachTo, may disconnect it with Detach, and finally calls Dispose.
' Bounds, Visible and Enabled pass through to the control and return neutral defaults while no
' control is set. InvalidateVisual lets derived classes ask for a repaint through the stored
' callback and records each request with DRAVOLIOPerformanceSystem.
Option Strict On
Option Explicit On

Imports System
Imports SkiaSharp
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Performance
Imports Privarex.UI.Theming

Namespace Bindings
    Friend MustInherit Class DRAVOLIOControlBinderBase
        Implements IDisposable

        ''' <summary>
        ''' Assigned once through SetControl and cleared only by Dispose.
        ''' </summary>
        Private _control As DRAVOLIOControlBase
        Private _host As ThemeHost
        Private _invalidateVisual As Action
        ''' <summary>
        ''' Once set, SetControl and AttachTo throw and InvalidateVisual does nothing; Detach does
        ''' not check it.
        ''' </summary>
        Private _disposed As Boolean

        Protected Sub New()
        End Sub

        Friend ReadOnly Property Control As DRAVOLIOControlBase
            Get
                Return _control
            End Get
        End Property

        Protected ReadOnly Property Host As ThemeHost
            Get
                Return _host
            End Get
        End Property

        Protected ReadOnly Property IsAttached As Boolean
            Get
                ' Attached means both host and control are set. `_invalidateVisual` is always
                ' assigned and cleared together with `_host`.
                Return _host IsNot Nothing AndAlso _control IsNot Nothing
            End Get
        End Property

        Friend Sub AttachTo(host As ThemeHost, invalidateVisual As Action)
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOControlBinderBase))
            End If

            If host Is Nothing Then
                Throw New ArgumentNullException(NameOf(host))
            End If

            If invalidateVisual Is Nothing Then
                Throw New ArgumentNullException(NameOf(invalidateVisual))
            End If

            ' SetControl has to run before any AttachTo.
            If _control Is Nothing Then
                Throw New InvalidOperationException("Control not initialized.")
            End If

            If _host IsNot Nothing Then
                ' Re-attaching with the same host and the same delegate instance does nothing. A
                ' different host, or a newly created delegate even for the same method, counts as
                ' a change and leads to a detach first.
                If ReferenceEquals(_host, host) AndAlso ReferenceEquals(_invalidateVisual, invalidateVisual) Then
                    Return
                End If

                ' Detaching first keeps the control from being attached to two hosts at once.
                Detach()
            End If

            _host = host
            _invalidateVisual = invalidateVisual
            _control.Attach(host, invalidateVisual)
        End Sub

        ''' <summary>
        ''' Works when nothing is attached or no control is set. Host and callback are always
        ''' cleared, even if the control's Detach throws.
        ''' </summary>
        Friend Sub Detach()
            If _control IsNot Nothing Then
                Try
                    _control.Detach()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
                End Try
            End If

            _host = Nothing
            _invalidateVisual = Nothing
        End Sub

        Protected Sub SetControl(ctrl As DRAVOLIOControlBase)
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOControlBinderBase))
            End If

            If ctrl Is Nothing Then
                Throw New ArgumentNullException(NameOf(ctrl))
            End If

            ' Passing the same control again is accepted; a different control throws.
            If _control IsNot Nothing AndAlso Not ReferenceEquals(_control, ctrl) Then
                Throw New InvalidOperationException("Control is already initialized.")
            End If

            _control = ctrl
        End Sub

        ''' <summary>
        ''' While no control is set, the getter returns SKRect.Empty and the setter is ignored.
        ''' Visible and Enabled follow the same pattern and return False.
        ''' </summary>
        Friend Property Bounds As SKRect
            Get
                If _control Is Nothing Then
                    Return SKRect.Empty
                End If

                Return _control.BoundsLogical
            End Get
            Set(value As SKRect)
                If _control IsNot Nothing Then
                    _control.SetLocalLayoutBoundsInternal(value)
                End If
            End Set
        End Property

        Friend Property Visible As Boolean
            Get
                If _control Is Nothing Then
                    Return False
                End If

                Return _control.Visible
            End Get
            Set(value As Boolean)
                If _control IsNot Nothing Then
                    _control.Visible = value
                End If
            End Set
        End Property

        Friend Property Enabled As Boolean
            Get
                If _control Is Nothing Then
                    Return False
                End If

                Return _control.Enabled
            End Get
            Set(value As Boolean)
                If _control IsNot Nothing Then
                    _control.Enabled = value
                End If
            End Set
        End Property

        Protected Sub InvalidateVisual()
            ' Does nothing after Dispose or while detached, so derived classes can call it at any
            ' time.
            If _disposed OrElse _invalidateVisual Is Nothing Then
                Return
            End If

            ' The request is recorded before the callback runs, so a callback that throws is still
            ' counted.
            DRAVOLIOPerformanceSystem.RecordConsumerInvalidation(
                DRAVOLIOPerformanceConsumerKind.Control,
                "DRAVOLIOControlBinderBase.InvalidateVisual")

            Try
                _invalidateVisual.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try
        End Sub

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            ' The flag is set before teardown, so a repeated or re-entrant call returns at once.
            If _disposed Then Return
            _disposed = True

            If _control IsNot Nothing Then
                Try
                    ' Detach and Dispose sit in separate Try blocks, so a failed detach does not
                    ' skip disposal.
                    _control.Detach()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
                End Try

                Try
                    _control.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
                End Try
            End If

            ' Afterwards Control returns Nothing and IsAttached is False.
            _host = Nothing
            _invalidateVisual = Nothing
            _control = Nothing
        End Sub

    End Class

End Namespace
