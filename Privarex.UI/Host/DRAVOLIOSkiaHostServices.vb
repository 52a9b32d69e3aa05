' Bundles the five host services given to the constructor and rejects any that is Nothing, so each
' property is non-null for the object's lifetime. Dispose runs once and releases the services in
' reverse of the constructor's parameter order: input coordinator, runtime, WinForms controls
' layer, controls layer, and theme host last.
Option Strict On
Option Explicit On

Imports System
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming

Namespace Host
	Friend NotInheritable Class DRAVOLIOSkiaHostServices
		Implements IDisposable

		''' <summary>
		''' Makes Dispose idempotent. The properties still return the released services afterwards.
		''' </summary>
		Private _disposed As Boolean

        ''' <summary>
        ''' These read-only auto properties can only be assigned in the constructor.
        ''' </summary>
        Friend ReadOnly Property ThemeHost As ThemeHost
        Friend ReadOnly Property ControlsLayer As ControlsLayer
        Friend ReadOnly Property ControlsWinForms As DRAVOLIOSkiaWinFormsControlsLayer
        Friend ReadOnly Property Runtime As DRAVOLIOSkiaHostRuntime
        Friend ReadOnly Property Input As DRAVOLIOSkiaRootInputCoordinator

        Friend Sub New(themeHost As ThemeHost,
                 controlsLayer As ControlsLayer,
                 controlsWinForms As DRAVOLIOSkiaWinFormsControlsLayer,
                 runtime As DRAVOLIOSkiaHostRuntime,
                 input As DRAVOLIOSkiaRootInputCoordinator)

            If themeHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(themeHost))
            End If

            If controlsLayer Is Nothing Then
                Throw New ArgumentNullException(NameOf(controlsLayer))
            End If

            If controlsWinForms Is Nothing Then
                Throw New ArgumentNullException(NameOf(controlsWinForms))
            End If

            If runtime Is Nothing Then
                Throw New ArgumentNullException(NameOf(runtime))
            End If

            If input Is Nothing Then
                Throw New ArgumentNullException(NameOf(input))
            End If

            Me.ThemeHost = themeHost
            Me.ControlsLayer = controlsLayer
            Me.ControlsWinForms = controlsWinForms
            Me.Runtime = runtime
            Me.Input = input
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            ' Set before any service is released, so a repeated or re-entrant Dispose returns at
            ' once.
            _disposed = True
            ' Dispose errors during teardown are intentionally suppressed so all
            ' host services still get a chance to release resources.
            Try
                ' Input goes first and ThemeHost last; reordering changes which services are still
                ' live while the others are torn down.
                Input.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try

            Try
                Runtime.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try

            Try
                ControlsWinForms.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try

            Try
                ControlsLayer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try

            Try
                ThemeHost.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try
        End Sub
	End Class
End Namespace
