Option Strict On
Option Explicit On
Option Infer On

Imports System.Runtime.InteropServices
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Timing

'─────────────────────────────────────────────────────────────────────────────
' DRAVOLIODwmShadow
' ─────────────────────────────────────────────────────────────────────────────
' • Enables a real Windows system shadow.
'   DwmExtendFrameIntoClientArea  → lets DWM paint shadow outside client area
'   DwmSetWindowAttribute(2, 2)   → DWMWA_NCRENDERING_POLICY = DWMNCRP_ENABLED (force NC rendering on)
'   CS_DROPSHADOW class style     → GDI fallback shadow path
' • PulseNCArea (SWP_FRAMECHANGED|SWP_NOACTIVATE|SWP_NOZORDER|SWP_NOSIZE|SWP_NOMOVE = 0x37)
'   forces DWM to re-evaluate and redraw shadows.
'   Enable(form) with ApplyDelayMs > 0 applies the shadow on a timer after handle creation.
' ─────────────────────────────────────────────────────────────────────────────

Namespace Components

	''' <summary>
	''' Manages real Windows system shadows using DWM and classic drop-shadow fallback.
	''' </summary>
	Friend NotInheritable Class DRAVOLIODwmShadow

		Private Sub New()
		End Sub

		<StructLayout(LayoutKind.Sequential)>
		Private Structure MARGINS
			Friend cxLeftWidth, cxRightWidth, cyTopHeight, cyBottomHeight As Integer
			Friend Sub New(l As Integer, r As Integer, t As Integer, b As Integer)
				cxLeftWidth = l : cxRightWidth = r : cyTopHeight = t : cyBottomHeight = b
			End Sub
		End Structure

		''' <summary>
		''' This value is shared by every caller. A value of 0 or less makes Enable(form) apply the
		''' shadow at once.
		''' </summary>
		Friend Shared Property ApplyDelayMs As Integer = 0

		''' <summary>
		''' Only the SystemDwm path reads this, and only when composition is enabled.
		''' </summary>
		Friend Shared Property UsePulseFix As Boolean = False

		''' <summary>
		''' Gets or sets which shadow strategy should be applied.
		''' </summary>
		Friend Shared Property Mode As ShadowMode = ShadowMode.SystemDwm

		''' <summary>
		''' Used to check current shadow mode.
		''' </summary>
		Friend Shared Property ShadowModeValue As ShadowMode
			Get
				' This is an alias of Mode; both read and write the same shared value.
				Return Mode
			End Get
			Set(value As ShadowMode)
				Mode = value
			End Set
		End Property

		''' <summary>
		''' How the Form should be shadowed.
		''' </summary>
		Friend Enum ShadowMode
			SystemDwm = 0
			Classic = 1
			PopupSafe = 2
		End Enum

		''' <summary>
		''' Nothing happens before the handle exists. With a delay, the form is checked again when
		''' the timer fires, because it may have been closed in the meantime. Mode is read at that
		''' point, not when Enable was called.
		''' </summary>
		Friend Shared Sub Enable(form As Form)
			If form Is Nothing OrElse form.IsDisposed OrElse Not form.IsHandleCreated Then Return

			If ApplyDelayMs > 0 Then
				Dim t As New Timer With {.Interval = DRAVOLIOVisualClock.NormalizeVisualPulseIntervalMs(ApplyDelayMs)}
				AddHandler t.Tick, Sub()
									   ' Stopping and disposing first makes the timer a one-shot.
									   t.Stop()
									   t.Dispose()
									   If form IsNot Nothing AndAlso Not form.IsDisposed AndAlso form.IsHandleCreated Then
										   Enable(form.Handle, Mode)
									   End If
								   End Sub
				t.Start()
			Else
				Enable(form.Handle, Mode)
			End If
		End Sub

		''' <summary>
		''' This overwrites the shared ApplyDelayMs and UsePulseFix, so they stay in force for every
		''' later Enable call. A negative delay becomes 0.
		''' </summary>
		Friend Shared Sub Enable(form As Form, delayMs As Integer, enablePulseFix As Boolean)
			ApplyDelayMs = Math.Max(0, delayMs)
			UsePulseFix = enablePulseFix
			Enable(form)
		End Sub

		Friend Shared Sub Enable(hwnd As IntPtr)
			Enable(hwnd, Mode)
		End Sub

		Friend Shared Sub EnablePopup(form As Form)
			If form Is Nothing OrElse form.IsDisposed OrElse Not form.IsHandleCreated Then Return
			Enable(form.Handle, ShadowMode.PopupSafe)
		End Sub

		Friend Shared Sub EnablePopup(hwnd As IntPtr)
			If hwnd = IntPtr.Zero Then Return
			Enable(hwnd, ShadowMode.PopupSafe)
		End Sub

		''' <summary>
		''' Classic sets the class style only. PopupSafe adds rounded corners but does not extend
		''' the frame. Every other value takes the DWM path when composition is on, and otherwise
		''' falls back to the class style.
		''' </summary>
		Friend Shared Sub Enable(hwnd As IntPtr, mode As ShadowMode)
			If hwnd = IntPtr.Zero Then Return

			Select Case mode
				Case ShadowMode.Classic
					EnableClassicClassShadow(hwnd)
				Case ShadowMode.PopupSafe
					EnableClassicClassShadow(hwnd)
					ApplySystemRoundedCorners(hwnd)
				Case Else
					If Not IsDwmCompositionEnabled() Then
						EnableClassicClassShadow(hwnd)
						Return
					End If

					'' Force DWM NC rendering ON so the system shadow is always drawn.
					'' DWMWA_NCRENDERING_POLICY = 2, DWMNCRP_ENABLED = 2
					Dim policy As Integer = 2
					DwmSetWindowAttribute(hwnd, &H2, policy, Marshal.SizeOf(GetType(Integer)))

					'' Extend the frame into the client area.
					'' This is the canonical call that lets DWM paint the shadow.
					Dim margins As New MARGINS(1, 1, 1, 1)
					' The margins are 1 px on each side.
					DwmExtendFrameIntoClientArea(hwnd, margins)

					'' Force DWM to recalculate shadow shape after the frame extension.
					'' A no-op SetWindowPos with SWP_FRAMECHANGED is the canonical pulse.
					If UsePulseFix Then PulseNCArea(hwnd)

					Dim attrValue As Integer = 1
					' Each attribute goes through TrySetAttr, so a failure on one does not stop
					' the other or the class-style step below.
					TrySetAttr(hwnd, 1029, attrValue)
					TrySetAttr(hwnd, 1030, attrValue)

					'' Classic class style also adds a GDI drop-shadow as a supplemental path.
					EnableClassicClassShadow(hwnd)
			End Select
		End Sub

		Friend Shared Sub ApplySystemRoundedCorners(form As Form)
			If form Is Nothing OrElse form.IsDisposed OrElse Not form.IsHandleCreated Then Return
			ApplySystemRoundedCorners(form.Handle)
		End Sub

		Friend Shared Sub ApplySystemRoundedCorners(hwnd As IntPtr)
			' Without composition the corner preference is skipped silently.
			If hwnd = IntPtr.Zero OrElse Not IsDwmCompositionEnabled() Then Return

			Try
				'' DWMWA_WINDOW_CORNER_PREFERENCE = 33, DWMWCP_ROUND = 2.
				Dim preference As Integer = 2
				DwmSetWindowAttribute(hwnd, 33, preference, Marshal.SizeOf(GetType(Integer)))
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing)
			End Try
		End Sub

		Private Shared Function IsDwmCompositionEnabled() As Boolean
			Try
				Dim enabled As Boolean = False
				' Composition counts as enabled only when the call returns 0 and sets the flag.
				' Any exception, such as a missing dwmapi.dll, counts as disabled.
				Return (DwmIsCompositionEnabled(enabled) = 0) AndAlso enabled
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing)
				Return False
			End Try
		End Function

		Private Shared Sub TrySetAttr(hwnd As IntPtr, attr As Integer, value As Integer)
			Try
				DwmSetWindowAttribute(hwnd, attr, value, Marshal.SizeOf(GetType(Integer)))
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing)
			End Try
		End Sub

		Private Shared Sub EnableClassicClassShadow(hwnd As IntPtr)
			Try
				' The style is read first and written only when the bit is missing, so repeated
				' calls change nothing. Class styles belong to the window class, so every window
				' of that class gets the shadow.
				Dim s As Int64 = GetClassLongPtr(hwnd, GCL_STYLE).ToInt64()
				If (s And CS_DROPSHADOW) = 0 Then SetClassLongPtr(hwnd, GCL_STYLE, New IntPtr(s Or CS_DROPSHADOW))
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing)
			End Try
		End Sub

		Private Shared Sub PulseNCArea(hwnd As IntPtr)
			' 0x37 = NOSIZE 0x1 | NOMOVE 0x2 | NOZORDER 0x4 | NOACTIVATE 0x10 | FRAMECHANGED 0x20.
			' The zero position and size are ignored because of these flags.
			Try
				'' SWP_NOMOVE | SWP_NOSIZE | SWP_NOZORDER | SWP_FRAMECHANGED | SWP_NOACTIVATE
				SetWindowPos(hwnd, IntPtr.Zero, 0, 0, 0, 0, &H37UI)
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing)
			End Try
		End Sub

#Region " P/Invoke "

		Private Const GCL_STYLE As Integer = -26
		Private Const CS_DROPSHADOW As Int64 = &H20000

		Private Const DWMWA_NCRENDERING_POLICY As Integer = 2
		Private Const DWMNCRP_ENABLED As Integer = 2

		<DllImport("dwmapi.dll", EntryPoint:="DwmIsCompositionEnabled", PreserveSig:=True)>
		Private Shared Function DwmIsCompositionEnabled(ByRef pfEnabled As Boolean) As Integer
		End Function

		<DllImport("dwmapi.dll", EntryPoint:="DwmSetWindowAttribute", PreserveSig:=True)>
		Private Shared Function DwmSetWindowAttribute(hWnd As IntPtr, dwAttribute As Integer, ByRef pvAttribute As Integer, cbAttribute As Integer) As Integer
		End Function

		<DllImport("dwmapi.dll", EntryPoint:="DwmExtendFrameIntoClientArea", PreserveSig:=True)>
		Private Shared Function DwmExtendFrameIntoClientArea(hWnd As IntPtr, ByRef pMarInset As MARGINS) As Integer
		End Function

		<DllImport("user32.dll", EntryPoint:="SetWindowPos")>
		Private Shared Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr,
											  X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As UInt32) As Boolean
		End Function

		<DllImport("user32.dll", EntryPoint:="GetClassLong")>
		Private Shared Function GetClassLong32(hWnd As IntPtr, nIndex As Integer) As Int32
		End Function

		<DllImport("user32.dll", EntryPoint:="GetClassLongPtr")>
		Private Shared Function GetClassLongPtr64(hWnd As IntPtr, nIndex As Integer) As IntPtr
		End Function

		<DllImport("user32.dll", EntryPoint:="SetClassLong")>
		Private Shared Function SetClassLong32(hWnd As IntPtr, nIndex As Integer, dwNewLong As Int32) As Int32
		End Function

		<DllImport("user32.dll", EntryPoint:="SetClassLongPtr")>
		Private Shared Function SetClassLongPtr64(hWnd As IntPtr, nIndex As Integer, dwNewLong As IntPtr) As IntPtr
		End Function

		''' <summary>
		''' 32-bit user32 does not export GetClassLongPtr, so that path uses GetClassLong and widens
		''' the result.
		''' </summary>
		Private Shared Function GetClassLongPtr(hWnd As IntPtr, nIndex As Integer) As IntPtr
			If IntPtr.Size = 8 Then
				Return GetClassLongPtr64(hWnd, nIndex)
			Else
				Return New IntPtr(GetClassLong32(hWnd, nIndex))
			End If
		End Function

		Private Shared Sub SetClassLongPtr(hWnd As IntPtr, nIndex As Integer, dwNewLong As IntPtr)
			If IntPtr.Size = 8 Then
				SetClassLongPtr64(hWnd, nIndex, dwNewLong)
			Else
				SetClassLong32(hWnd, nIndex, dwNewLong.ToInt32())
			End If
		End Sub

#End Region

	End Class

End Namespace
