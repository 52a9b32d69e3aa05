Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Diagnostics

Namespace Components

	''' <summary>
	''' Owns DWM shadow application for one top-level form so shells can attach shadows
	''' without each relying on static <see cref="DRAVOLIODwmShadow"/> calls.
	''' </summary>
	Friend NotInheritable Class DRAVOLIODwmShadowHost
		Implements IDisposable

		Private ReadOnly _form As Form
		Private _attached As Boolean
		Private _disposed As Boolean

		''' <summary>
		''' The default here is PopupSafe, unlike the shared DRAVOLIODwmShadow.Mode default of SystemDwm.
		''' </summary>
		Friend Property Mode As DRAVOLIODwmShadow.ShadowMode = DRAVOLIODwmShadow.ShadowMode.PopupSafe

		Friend Property ApplyDelayMs As Integer = 0

		Friend Property UsePulseFix As Boolean = False

		Friend Sub New(owner As Form)
			If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
			_form = owner
		End Sub

		Friend ReadOnly Property Owner As Form
			Get
				Return _form
			End Get
		End Property

		Friend ReadOnly Property IsAttached As Boolean
			Get
				Return _attached AndAlso Not _disposed
			End Get
		End Property

		''' <summary>
		''' Calling this again has no effect. The shadow is applied now if the handle exists, and
		''' again on every HandleCreated, which covers handle recreation, and on Shown.
		''' </summary>
		Friend Sub Attach()
			If _disposed OrElse _attached Then Return

			_attached = True
			AddHandler _form.HandleCreated, AddressOf OnHandleCreated
			AddHandler _form.Shown, AddressOf OnShown
			AddHandler _form.FormClosed, AddressOf OnFormClosed

			If _form.IsHandleCreated AndAlso Not _form.IsDisposed Then Apply()
		End Sub

		''' <summary>
		''' This also runs from Dispose. Before disposal, the host can attach again afterwards.
		''' </summary>
		Friend Sub Detach()
			If Not _attached Then Return

			_attached = False
			Try
				RemoveHandler _form.HandleCreated, AddressOf OnHandleCreated
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing)
			End Try
			Try
				RemoveHandler _form.Shown, AddressOf OnShown
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing)
			End Try
			Try
				RemoveHandler _form.FormClosed, AddressOf OnFormClosed
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing)
			End Try
		End Sub

		Friend Sub Apply()
			If _disposed OrElse _form Is Nothing OrElse _form.IsDisposed OrElse Not _form.IsHandleCreated Then Return

			Try
				' These assignments change the shared DRAVOLIODwmShadow state for other callers too.
				' Enable(hwnd, mode) applies at once, so the delay only affects later Enable(form)
				' calls.
				DRAVOLIODwmShadow.ApplyDelayMs = Math.Max(0, ApplyDelayMs)
				DRAVOLIODwmShadow.UsePulseFix = UsePulseFix
				DRAVOLIODwmShadow.Enable(_form.Handle, Mode)
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing)
			End Try
		End Sub

		Private Sub OnHandleCreated(sender As Object, e As EventArgs)
			Apply()
		End Sub

		Private Sub OnShown(sender As Object, e As EventArgs)
			Apply()
		End Sub

		''' <summary>
		''' Closing the form disposes the host. After that, Attach and Apply do nothing.
		''' </summary>
		Private Sub OnFormClosed(sender As Object, e As FormClosedEventArgs)
			Dispose()
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			If _disposed Then Return
			_disposed = True
			Detach()
		End Sub

	End Class

End Namespace
