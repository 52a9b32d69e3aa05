' Routes pointer, wheel, keyboard, text and IME input from the host to open floats. Each method
' picks a target record while holding the lock on _state.SyncRoot, then calls the content's
' handler after the lock is released, passing any exception to DRAVOLIOExceptionSilencer. For
' pointer events, an active capture wins first. Otherwise the topmost hit float competes with the
' topmost float whose outside-pointer policy claims the point, and a modal blocking float is the
' last fallback. Keyboard and text go to the focus owner when it qualifies, otherwise to the
' topmost accepting float. Outside presses are prepared under the lock as an OutsidePointerWork
' snapshot and executed afterwards, because executing one may call _coordinator.Close.
Imports System.Runtime.CompilerServices
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace FloatRuntime
	Friend NotInheritable Class DRAVOLIOFloatInputRouter
		Private ReadOnly _coordinator As DRAVOLIOFloatCoordinator
		Private ReadOnly _state As DRAVOLIOFloatRuntimeState
		Private ReadOnly _host As DRAVOLIOFloatHost
		Private ReadOnly _focusManager As DRAVOLIOFloatFocusManager
		''' <summary>
		''' Set when a pointer down is routed to a hit float. Cleared on pointer up, on host focus
		''' loss, when an outside close succeeds for that float, or when its record is no longer an
		''' Open or Opening current slot record.
		''' </summary>
		Private _capturedPointerHandle As DRAVOLIOFloatHandle

		''' <summary>
		''' All four collaborators are required; the first null one found raises
		''' ArgumentNullException with its parameter name.
		''' </summary>
		Friend Sub New(coordinator As DRAVOLIOFloatCoordinator, state As DRAVOLIOFloatRuntimeState, host As DRAVOLIOFloatHost, focusManager As DRAVOLIOFloatFocusManager)
			If coordinator Is Nothing Then
				Throw New ArgumentNullException(NameOf(coordinator))
			End If

			If state Is Nothing Then
				Throw New ArgumentNullException(NameOf(state))
			End If

			If host Is Nothing Then
				Throw New ArgumentNullException(NameOf(host))
			End If

			If focusManager Is Nothing Then
				Throw New ArgumentNullException(NameOf(focusManager))
			End If

			_coordinator = coordinator
			_state = state
			_host = host
			_focusManager = focusManager
		End Sub

		''' <summary>
		''' Returns NotHandled when no float can take the move. Otherwise it returns HandledResult,
		''' whose flag says whether the float's visuals may have changed.
		''' </summary>
		Friend Function RoutePointerMove(ctx As DRAVOLIOThemeContext, ptPx As SkiaSharp.SKPoint) As DRAVOLIOFloatPointerMoveRoutingResult
			If ctx Is Nothing Then
				Return DRAVOLIOFloatPointerMoveRoutingResult.NotHandled()
			End If

			Dim routedInput As IMASFloatRoutedInputContent = Nothing

			SyncLock _state.SyncRoot
				' Capture takes precedence over position, so a drag that started inside a float
				' keeps reaching it after the pointer leaves its bounds.
				Dim targetRecord As DRAVOLIOFloatLifecycleRecord = FindCapturedPointerRecord()
				Dim inputPolicy As IMASFloatInputPolicy

				If targetRecord Is Nothing Then
					Dim hitRecord As DRAVOLIOFloatLifecycleRecord = FindTopPointerRecordAt(ctx, ptPx)
					' With includeCloseOnOutside False, only floats that swallow outside pointers
					' can claim a move that lands outside them; close-on-outside alone does not.
					Dim outsideRecord As DRAVOLIOFloatLifecycleRecord = FindTopOutsidePointerPolicyRecord(ctx, ptPx, includeCloseOnOutside:=False)

					' Example: the pointer is over a tooltip but outside a swallowing dropdown
					' that ranks above the tooltip, so the dropdown receives the move instead of
					' the tooltip.
					If outsideRecord IsNot Nothing AndAlso IsAboveForRouting(outsideRecord, hitRecord) Then
						targetRecord = outsideRecord
					Else
						targetRecord = hitRecord
					End If
				End If

				If targetRecord Is Nothing Then
					' The fallback ignores position. A modal blocking float that accepts pointer
					' input receives moves even when the pointer is over no float.
					targetRecord = FindTopBlockingPointerRecord()
				End If

				If targetRecord Is Nothing Then
					Return DRAVOLIOFloatPointerMoveRoutingResult.NotHandled()
				End If
				inputPolicy = GetInputPolicy(targetRecord)
				' Neither the captured record nor the blocking fallback passed the same Open and
				' policy filter as the hit search, so pointer acceptance is checked again for
				' every path.
				If inputPolicy Is Nothing OrElse Not HasCapability(targetRecord, DRAVOLIOFloatCapabilities.PointerInput) OrElse Not inputPolicy.AcceptsPointerInput Then
					Return DRAVOLIOFloatPointerMoveRoutingResult.NotHandled()
				End If


				' Only the content reference is taken under the lock. The handler runs after
				' SyncRoot is released.
				routedInput = GetRoutedInputContent(targetRecord)
			End SyncLock

			' A float that accepts pointer input but has no routed content still consumes the
			' move, reporting no visual change.
			If routedInput Is Nothing Then
				Return DRAVOLIOFloatPointerMoveRoutingResult.HandledResult(changed:=False)
			End If

			Try
				' Only change-aware content reports whether a repaint is needed; other content is
				' assumed to have changed.
				Dim changeAware As IMASFloatPointerMoveChangeAwareContent = TryCast(routedInput, IMASFloatPointerMoveChangeAwareContent)
				If changeAware IsNot Nothing Then
					Return DRAVOLIOFloatPointerMoveRoutingResult.HandledResult(changeAware.PointerMoveFloatVisualChanged(ctx, ptPx))
				End If

				routedInput.PointerMoveFloat(ctx, ptPx)
				Return DRAVOLIOFloatPointerMoveRoutingResult.HandledResult(changed:=True)
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.RoutePointerMove")
				' Even after a swallowed exception the move counts as handled and changed.
				Return DRAVOLIOFloatPointerMoveRoutingResult.HandledResult(changed:=True)
			End Try
		End Function

		''' <summary>
		''' True means a float consumed the press; False lets it continue past the floats. Outside
		''' presses may close a float and still return either value.
		''' </summary>
		Friend Function RoutePointerDown(ctx As DRAVOLIOThemeContext, ptPx As SkiaSharp.SKPoint, button As System.Windows.Forms.MouseButtons) As Boolean
			If ctx Is Nothing Then
				Return False
			End If

			Dim outsideWork As OutsidePointerWork = Nothing
			Dim routedInput As IMASFloatRoutedInputContent = Nothing

			SyncLock _state.SyncRoot
				Dim hitRecord As DRAVOLIOFloatLifecycleRecord = FindTopPointerRecordAt(ctx, ptPx)
				' On a press, floats that close on an outside pointer also become candidates,
				' which lets a press outside a dropdown dismiss it.
				Dim outsideRecord As DRAVOLIOFloatLifecycleRecord = FindTopOutsidePointerPolicyRecord(ctx, ptPx, includeCloseOnOutside:=True)

				' There are three cases. If an outside-policy float ranks above the hit float, it
				' gets outside handling. If nothing was hit, the topmost Open pointer float gets
				' outside handling. Otherwise the hit float is captured and receives the press.
				If outsideRecord IsNot Nothing AndAlso IsAboveForRouting(outsideRecord, hitRecord) Then
					outsideWork = PrepareOutsidePointerToRecord(outsideRecord)
				ElseIf hitRecord Is Nothing Then
					outsideWork = PrepareOutsidePointerToTopRecord()
					' No Open pointer-accepting float exists. The press is consumed only when an
					' Open or Opening modal blocking float accepts pointer input.
					If outsideWork Is Nothing Then
						Return FindTopBlockingPointerRecord() IsNot Nothing
					End If
				Else
					Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(hitRecord)
					If inputPolicy Is Nothing OrElse Not HasCapability(hitRecord, DRAVOLIOFloatCapabilities.PointerInput) OrElse Not inputPolicy.AcceptsPointerInput Then
						Return False
					End If

					' Capture here makes the following moves and the matching up reach this float
					' even outside its bounds.
					CapturePointer(hitRecord.Handle)
					routedInput = GetRoutedInputContent(hitRecord)
				End If
			End SyncLock

			' Executed after the lock is released because it may call _coordinator.Close.
			If outsideWork IsNot Nothing Then
				Return ExecuteOutsidePointerWork(outsideWork)
			End If

			If routedInput Is Nothing Then
				Return True
			End If

			Try
				' The content's own return value decides whether the press is consumed; an
				' exception makes it count as consumed.
				Return routedInput.PointerDownFloat(ctx, ptPx, button)
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.RoutePointerDown")
				Return True
			End Try
		End Function

		''' <summary>
		''' Selects the target the same way as RoutePointerMove, then ends any capture once the
		''' captured float has seen the up.
		''' </summary>
		Friend Function RoutePointerUp(ctx As DRAVOLIOThemeContext, ptPx As SkiaSharp.SKPoint, button As System.Windows.Forms.MouseButtons) As Boolean
			If ctx Is Nothing Then
				Return False
			End If

			Dim routedInput As IMASFloatRoutedInputContent = Nothing
			Dim releaseCaptureAfterRoute As Boolean = False

			SyncLock _state.SyncRoot
				Dim targetRecord As DRAVOLIOFloatLifecycleRecord = FindCapturedPointerRecord()
				' Remembered so that capture is released after delivery only when the up actually
				' went to the captured float.
				releaseCaptureAfterRoute = targetRecord IsNot Nothing

				If targetRecord Is Nothing Then
					Dim hitRecord As DRAVOLIOFloatLifecycleRecord = FindTopPointerRecordAt(ctx, ptPx)
					Dim outsideRecord As DRAVOLIOFloatLifecycleRecord = FindTopOutsidePointerPolicyRecord(ctx, ptPx, includeCloseOnOutside:=False)

					If outsideRecord IsNot Nothing AndAlso IsAboveForRouting(outsideRecord, hitRecord) Then
						targetRecord = outsideRecord
					Else
						targetRecord = hitRecord
					End If
				End If

				If targetRecord Is Nothing Then
					targetRecord = FindTopBlockingPointerRecord()
				End If

				' Nothing can take the up, so any leftover capture is dropped before the event is
				' declined.
				If targetRecord Is Nothing Then
					ReleasePointerCapture()
					Return False
				End If

				Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(targetRecord)
				If inputPolicy Is Nothing OrElse Not HasCapability(targetRecord, DRAVOLIOFloatCapabilities.PointerInput) OrElse Not inputPolicy.AcceptsPointerInput Then
					ReleasePointerCapture()
					Return False
				End If

				routedInput = GetRoutedInputContent(targetRecord)

				' No routed content: the capture is released at once because the Finally path
				' below is never reached.
				If routedInput Is Nothing Then
					If releaseCaptureAfterRoute Then
						ReleasePointerCapture()
					End If

					Return True
				End If
			End SyncLock

			Try
				routedInput.PointerUpFloat(ctx, ptPx, button)
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.RoutePointerUp")
			Finally
				' The handler ran outside the lock, so the lock is taken again to clear capture.
				' This runs even when the handler threw.
				If releaseCaptureAfterRoute Then
					SyncLock _state.SyncRoot
						ReleasePointerCapture()
					End SyncLock
				End If
			End Try

			' Once delivered, the up always counts as consumed, whatever the handler did.
			Return True
		End Function

		''' <summary>
		''' Wheel events ignore capture and go to the hit float or an outside-swallowing float above
		''' it. The handler's result is returned, and an exception counts as consumed.
		''' </summary>
		Friend Function RoutePointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SkiaSharp.SKPoint, delta As Integer) As Boolean
			If ctx Is Nothing Then
				Return False
			End If

			Dim routedInput As IMASFloatRoutedInputContent = Nothing

			SyncLock _state.SyncRoot
				Dim hitRecord As DRAVOLIOFloatLifecycleRecord = FindTopPointerRecordAt(ctx, ptPx)
				Dim outsideRecord As DRAVOLIOFloatLifecycleRecord = FindTopOutsidePointerPolicyRecord(ctx, ptPx, includeCloseOnOutside:=False)
				Dim targetRecord As DRAVOLIOFloatLifecycleRecord = Nothing

				If outsideRecord IsNot Nothing AndAlso IsAboveForRouting(outsideRecord, hitRecord) Then
					targetRecord = outsideRecord
				Else
					targetRecord = hitRecord
				End If

				If targetRecord Is Nothing Then
					' No float under or claiming the point: the wheel is consumed without delivery
					' only while a modal blocking float exists.
					Return FindTopBlockingPointerRecord() IsNot Nothing
				End If

				Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(targetRecord)
				If inputPolicy Is Nothing OrElse Not HasCapability(targetRecord, DRAVOLIOFloatCapabilities.PointerInput) OrElse Not inputPolicy.AcceptsPointerInput Then
					Return False
				End If

				routedInput = GetRoutedInputContent(targetRecord)
			End SyncLock

			If routedInput Is Nothing Then
				Return True
			End If

			Try
				Return routedInput.PointerWheelFloat(ctx, ptPx, delta)
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.RoutePointerWheel")
				Return True
			End Try
		End Function

		''' <summary>
		''' Escape first tries to close the keyboard target when it allows escape dismissal. If
		''' there is no such float or Close returns False, Escape falls through to normal keyboard
		''' routing like any other key.
		''' </summary>
		Friend Function RouteKeyDown(ctx As DRAVOLIOThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean
			If ctx Is Nothing Then
				Return False
			End If

			If keyCode = System.Windows.Forms.Keys.Escape Then
				Dim escapeCloseHandle As DRAVOLIOFloatHandle = Nothing

				SyncLock _state.SyncRoot
					escapeCloseHandle = FindEscapeCloseHandle()
				End SyncLock

				' The handle is looked up under the lock, but Close is called after the lock is
				' released.
				If escapeCloseHandle IsNot Nothing AndAlso _coordinator.Close(escapeCloseHandle, DRAVOLIOFloatCloseReason.EscapeKey, requestedBySession:=False) Then
					Return True
				End If
			End If

			Dim routedInput As IMASFloatRoutedInputContent = Nothing

			SyncLock _state.SyncRoot
				Dim targetRecord As DRAVOLIOFloatLifecycleRecord = FindTopKeyboardRecord()
				If targetRecord Is Nothing Then
					Return False
				End If
				Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(targetRecord)
				If inputPolicy Is Nothing OrElse Not HasCapability(targetRecord, DRAVOLIOFloatCapabilities.KeyboardInput) OrElse Not inputPolicy.AcceptsKeyboardInput Then
					Return False
				End If


				routedInput = GetRoutedInputContent(targetRecord)
			End SyncLock

			If routedInput Is Nothing Then
				Return True
			End If

			Try
				' Unlike pointer routing, a swallowed exception here reports the key as not
				' consumed.
				Return routedInput.KeyDownFloat(ctx, keyCode)
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.RouteKeyDown")
				Return False
			End Try
		End Function

		''' <summary>
		''' Uses the same target selection as RouteKeyDown but has no Escape handling.
		''' </summary>
		Friend Function RouteKeyUp(ctx As DRAVOLIOThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean
			If ctx Is Nothing Then
				Return False
			End If

			Dim routedInput As IMASFloatRoutedInputContent = Nothing

			SyncLock _state.SyncRoot
				Dim targetRecord As DRAVOLIOFloatLifecycleRecord = FindTopKeyboardRecord()
				If targetRecord Is Nothing Then
					Return False
				End If
				Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(targetRecord)
				If inputPolicy Is Nothing OrElse Not HasCapability(targetRecord, DRAVOLIOFloatCapabilities.KeyboardInput) OrElse Not inputPolicy.AcceptsKeyboardInput Then
					Return False
				End If


				routedInput = GetRoutedInputContent(targetRecord)
			End SyncLock

			If routedInput Is Nothing Then
				Return True
			End If

			Try
				Return routedInput.KeyUpFloat(ctx, keyCode)
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.RouteKeyUp")
				Return False
			End Try
		End Function

		''' <summary>
		''' Null or empty text is never routed. The target comes from FindTopTextRecord, which may
		''' differ from the keyboard target.
		''' </summary>
		Friend Function RouteTextInput(ctx As DRAVOLIOThemeContext, text As String) As Boolean
			If ctx Is Nothing Then
				Return False
			End If

			If String.IsNullOrEmpty(text) Then
				Return False
			End If

			Dim routedInput As IMASFloatRoutedInputContent = Nothing

			SyncLock _state.SyncRoot
				Dim targetRecord As DRAVOLIOFloatLifecycleRecord = FindTopTextRecord()
				If targetRecord Is Nothing Then
					Return False

				End If
				Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(targetRecord)
				If inputPolicy Is Nothing OrElse Not HasCapability(targetRecord, DRAVOLIOFloatCapabilities.TextInput) OrElse Not inputPolicy.AcceptsTextInput Then
					Return False
				End If


				routedInput = GetRoutedInputContent(targetRecord)
			End SyncLock

			If routedInput Is Nothing Then
				Return True
			End If

			Try
				Return routedInput.TextInputFloat(ctx, text)
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.RouteTextInput")
				Return False
			End Try
		End Function

		''' <summary>
		''' Uses the same target as RouteTextInput. When the target has no routed content, the
		''' message is reported as unhandled, whereas text input counts as consumed.
		''' </summary>
		Friend Function RouteWin32ImeMessage(ctx As DRAVOLIOThemeContext, hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean
			If ctx Is Nothing Then
				Return False
			End If

			Dim routedInput As IMASFloatRoutedInputContent = Nothing

			SyncLock _state.SyncRoot
				Dim targetRecord As DRAVOLIOFloatLifecycleRecord = FindTopTextRecord()
				If targetRecord Is Nothing Then
					Return False
				End If
				Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(targetRecord)
				If inputPolicy Is Nothing OrElse Not HasCapability(targetRecord, DRAVOLIOFloatCapabilities.TextInput) OrElse Not inputPolicy.AcceptsTextInput Then
					Return False
				End If


				routedInput = GetRoutedInputContent(targetRecord)
			End SyncLock

			If routedInput Is Nothing Then
				Return False
			End If

			Try
				Return routedInput.Win32ImeMessageFloat(ctx, hwnd, message, wParam, lParam)
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.RouteWin32ImeMessage")
				Return False
			End Try
		End Function

		''' <summary>
		''' Capture and focus are cleared together under the lock, so a routing call cannot run
		''' between the two steps.
		''' </summary>
		Friend Sub HostLostFocus()
			SyncLock _state.SyncRoot
				ReleasePointerCapture()
				_focusManager.Clear()
			End SyncLock
		End Sub

		''' <summary>
		''' Escape dismissal alone, with no fall-through to keyboard handlers; False when no float
		''' qualifies or Close declines.
		''' </summary>
		Friend Function RouteEscapeKey() As Boolean
			Dim escapeCloseHandle As DRAVOLIOFloatHandle = Nothing

			SyncLock _state.SyncRoot
				escapeCloseHandle = FindEscapeCloseHandle()
			End SyncLock

			If escapeCloseHandle Is Nothing Then
				Return False
			End If

			Return _coordinator.Close(escapeCloseHandle, DRAVOLIOFloatCloseReason.EscapeKey, requestedBySession:=False)
		End Function

		''' <summary>
		''' Treats a press as outside the slot's current record whatever the pointer position. An
		''' empty slot returns False without any work.
		''' </summary>
		Friend Function RouteOutsidePointerForSlot(slot As DRAVOLIOFloatSlot) As Boolean
			Dim work As OutsidePointerWork = Nothing

			SyncLock _state.SyncRoot
				Dim slotState As DRAVOLIOFloatSlotState = _state.GetSlotState(slot)
				If slotState Is Nothing OrElse slotState.Current Is Nothing Then
					Return False
				End If

				work = PrepareOutsidePointerToRecord(slotState.Current)
			End SyncLock

			Return ExecuteOutsidePointerWork(work)
		End Function

		''' <summary>
		''' Matches by Id and Generation against current slot records only. No match leaves work as
		''' Nothing, which ExecuteOutsidePointerWork turns into False.
		''' </summary>
		Friend Function RouteOutsidePointerToHandle(handle As DRAVOLIOFloatHandle) As Boolean
			If handle Is Nothing Then
				Return False
			End If

			Dim work As OutsidePointerWork = Nothing

			SyncLock _state.SyncRoot
				For Each slotState In _state.GetAllSlotStates()
					If slotState IsNot Nothing AndAlso slotState.Current IsNot Nothing AndAlso IsSameHandle(slotState.Current.Handle, handle) Then
						work = PrepareOutsidePointerToRecord(slotState.Current)
						Exit For
					End If
				Next
			End SyncLock

			Return ExecuteOutsidePointerWork(work)
		End Function

		''' <summary>
		''' True when some Open current slot record both has the capability for, and its policy
		''' accepts, at least one of pointer, keyboard or text input. Opening floats never count.
		''' </summary>
		Friend Function HasInteractiveFloat() As Boolean
			SyncLock _state.SyncRoot
				For Each slotState In _state.GetAllSlotStates()
					If slotState Is Nothing OrElse slotState.Current Is Nothing Then
						Continue For
					End If

					Dim record As DRAVOLIOFloatLifecycleRecord = slotState.Current
					If record.State <> DRAVOLIOFloatLifecycleState.Open Then
						Continue For
					End If

					Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(record)
					If inputPolicy Is Nothing Then
						Continue For
					End If

					If (HasCapability(record, DRAVOLIOFloatCapabilities.PointerInput) AndAlso inputPolicy.AcceptsPointerInput) OrElse
				   (HasCapability(record, DRAVOLIOFloatCapabilities.KeyboardInput) AndAlso inputPolicy.AcceptsKeyboardInput) OrElse
				   (HasCapability(record, DRAVOLIOFloatCapabilities.TextInput) AndAlso inputPolicy.AcceptsTextInput) Then
						Return True
					End If
				Next
			End SyncLock

			Return False
		End Function

		''' <summary>
		''' Uses the same three sources as pointer routing but ignores capture. A point over no
		''' float still counts as owned while a modal blocking float exists.
		''' </summary>
		Friend Function IsPointerOwnedByFloat(ctx As DRAVOLIOThemeContext, ptPx As SkiaSharp.SKPoint) As Boolean
			If ctx Is Nothing Then
				Return False
			End If

			SyncLock _state.SyncRoot
				If FindTopPointerRecordAt(ctx, ptPx) IsNot Nothing Then
					Return True
				End If

				If FindTopOutsidePointerPolicyRecord(ctx, ptPx, includeCloseOnOutside:=False) IsNot Nothing Then
					Return True
				End If

				Return FindTopBlockingPointerRecord() IsNot Nothing
			End SyncLock
		End Function

		''' <summary>
		''' Callers must hold SyncRoot. The target needs keyboard capability and acceptance plus
		''' both EscapeDismiss capability and CloseOnEscape; failing any check yields Nothing.
		''' </summary>
		Private Function FindEscapeCloseHandle() As DRAVOLIOFloatHandle
			Dim record As DRAVOLIOFloatLifecycleRecord = FindTopKeyboardRecord()
			If record Is Nothing Then
				Return Nothing
			End If

			Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(record)
			If inputPolicy Is Nothing Then
				Return Nothing
			End If

			If Not HasCapability(record, DRAVOLIOFloatCapabilities.KeyboardInput) OrElse Not inputPolicy.AcceptsKeyboardInput Then
				Return Nothing
			End If

			If Not HasCapability(record, DRAVOLIOFloatCapabilities.EscapeDismiss) OrElse Not inputPolicy.CloseOnEscape Then
				Return Nothing
			End If

			Return record.Handle
		End Function

		''' <summary>
		''' Ignores pointer position and picks the topmost Open float that accepts pointer input.
		''' </summary>
		Private Function PrepareOutsidePointerToTopRecord() As OutsidePointerWork
			Dim record As DRAVOLIOFloatLifecycleRecord = FindTopPointerRecord()
			If record Is Nothing Then
				Return Nothing
			End If

			Return PrepareOutsidePointerToRecord(record)
		End Function

		''' <summary>
		''' Snapshots every decision while the lock is held, so execution outside the lock never
		''' re-reads the record. ShouldClose needs both the policy flag and the OutsideDismiss
		''' capability.
		''' </summary>
		Private Function PrepareOutsidePointerToRecord(record As DRAVOLIOFloatLifecycleRecord) As OutsidePointerWork
			If record Is Nothing Then
				Return Nothing
			End If

			Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(record)
			If inputPolicy Is Nothing Then
				Return Nothing
			End If

			Dim shouldClose As Boolean = inputPolicy.CloseOnOutsidePointer AndAlso HasCapability(record, DRAVOLIOFloatCapabilities.OutsideDismiss)

			Return New OutsidePointerWork() With {
				.Handle = record.Handle,
				.ShouldClose = shouldClose,
				.Swallow = inputPolicy.SwallowOutsidePointer,
				.AllowPointerThroughAfterClose = AllowsPointerThroughAfterOutsideClose(record, inputPolicy)
			}
		End Function

		''' <summary>
		''' Lets the press pass through after a close only for a non-swallowing float whose
		''' descriptor key matches the dropdown key below exactly, using ordinal comparison.
		''' </summary>
		Private Shared Function AllowsPointerThroughAfterOutsideClose(record As DRAVOLIOFloatLifecycleRecord,
	                                                 policy As IMASFloatInputPolicy) As Boolean
			If record Is Nothing OrElse policy Is Nothing Then
				Return False
			End If

			' Existing DRAVOLIO swallowing policy stays protected.
			If policy.SwallowOutsidePointer Then
				Return False
			End If

			' GlobalClose requirement: dropdown outside click may close the dropdown
			' and let the same pointer-down continue to the underlying control.
			If record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Descriptor Is Nothing Then
				Return False
			End If

			Return String.Equals(record.ResolvedRequest.Descriptor.Key,
	                         "DRAVOLIO.MenuBar.DropDownMenu",
	                         StringComparison.Ordinal)
		End Function

		''' <summary>
		''' Example: a dropdown closes and allows pass-through, so the result is False. A successful
		''' close without pass-through gives True. If no close was requested or Close returns False,
		''' the Swallow flag decides.
		''' </summary>
		Private Function ExecuteOutsidePointerWork(work As OutsidePointerWork) As Boolean
			If work Is Nothing Then
				Return False
			End If

			If work.ShouldClose Then
				If _coordinator.Close(work.Handle, DRAVOLIOFloatCloseReason.OutsidePointer, requestedBySession:=False) Then
					' Drops capture held by the float just closed, so a later move or up cannot
					' target it.
					ReleasePointerCaptureIfSame(work.Handle)

					If work.AllowPointerThroughAfterClose Then

						Return False
					End If


					Return True
				End If
			End If

			Return work.Swallow
		End Function

		''' <summary>
		''' Finds the topmost Open pointer-accepting float that qualifies as an outside-policy
		''' candidate, has known bounds, and does not contain the point.
		''' </summary>
		Private Function FindTopOutsidePointerPolicyRecord(ctx As DRAVOLIOThemeContext, ptPx As SkiaSharp.SKPoint, includeCloseOnOutside As Boolean) As DRAVOLIOFloatLifecycleRecord
			If ctx Is Nothing Then
				Return Nothing
			End If

			Dim best As DRAVOLIOFloatLifecycleRecord = Nothing

			For Each record In _host.State.Records
				If record Is Nothing OrElse record.Handle Is Nothing OrElse record.State <> DRAVOLIOFloatLifecycleState.Open Then
					Continue For
				End If

				Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(record)
				If inputPolicy Is Nothing OrElse Not HasCapability(record, DRAVOLIOFloatCapabilities.PointerInput) OrElse Not inputPolicy.AcceptsPointerInput Then
					Continue For
				End If

				Dim isOutsidePolicyCandidate As Boolean = inputPolicy.SwallowOutsidePointer OrElse
			   (includeCloseOnOutside AndAlso inputPolicy.CloseOnOutsidePointer AndAlso HasCapability(record, DRAVOLIOFloatCapabilities.OutsideDismiss))

				If Not isOutsidePolicyCandidate Then
					Continue For
				End If

				Dim boundsPx As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
				' Floats whose bounds the host cannot report are skipped, so they can never claim
				' an outside pointer.
				If Not _host.State.TryGetBoundsPx(record.Handle, boundsPx) Then
					Continue For
				End If

				' A point that hits the float is inside it, so the float is not an outside
				' candidate for this point.
				If IsRecordHit(ctx, record, boundsPx, ptPx) Then
					Continue For
				End If

				If IsAboveForRouting(record, best) Then
					best = record
				End If
			Next

			Return best
		End Function

		''' <summary>
		''' First a rectangle test, then the content's own HitTestFloat may refine it. Empty or
		''' non-positive bounds never hit, and an exception in the content counts as a miss.
		''' </summary>
		Private Function IsRecordHit(ctx As DRAVOLIOThemeContext, record As DRAVOLIOFloatLifecycleRecord, boundsPx As SkiaSharp.SKRect, ptPx As SkiaSharp.SKPoint) As Boolean
			If record Is Nothing Then
				Return False
			End If

			If boundsPx.IsEmpty OrElse boundsPx.Width <= 0.0F OrElse boundsPx.Height <= 0.0F Then
				Return False
			End If

			If Not boundsPx.Contains(ptPx.X, ptPx.Y) Then
				Return False
			End If

			Dim routedInput As IMASFloatRoutedInputContent = GetRoutedInputContent(record)
			' Without routed content, the rectangle alone decides.
			If routedInput Is Nothing Then
				Return True
			End If

			Try
				Return routedInput.HitTestFloat(ctx, boundsPx, ptPx)
			Catch ex As Exception
				DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.HitTesting.IsRecordHit")
				Return False
			End Try
		End Function


		''' <summary>
		''' Returns the topmost Open pointer-accepting float under the point, ranked by
		''' IsAboveForRouting.
		''' </summary>
		Private Function FindTopPointerRecordAt(ctx As DRAVOLIOThemeContext, ptPx As SkiaSharp.SKPoint) As DRAVOLIOFloatLifecycleRecord
			Dim best As DRAVOLIOFloatLifecycleRecord = Nothing

			For Each record In _host.State.Records
				If record Is Nothing OrElse record.Handle Is Nothing OrElse record.State <> DRAVOLIOFloatLifecycleState.Open Then
					Continue For
				End If

				Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(record)
				If inputPolicy Is Nothing OrElse Not HasCapability(record, DRAVOLIOFloatCapabilities.PointerInput) OrElse Not inputPolicy.AcceptsPointerInput Then
					Continue For
				End If
				Dim boundsPx As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
				If Not _host.State.TryGetBoundsPx(record.Handle, boundsPx) Then
					Continue For
				End If

				If Not IsRecordHit(ctx, record, boundsPx, ptPx) Then
					Continue For
				End If

				If IsAboveForRouting(record, best) Then
					best = record
				End If
			Next

			Return best
		End Function
		''' <summary>
		''' Same filter as FindTopPointerRecordAt but without bounds or hit testing.
		''' </summary>
		Private Function FindTopPointerRecord() As DRAVOLIOFloatLifecycleRecord
			Dim best As DRAVOLIOFloatLifecycleRecord = Nothing

			For Each record In _host.State.Records
				If record Is Nothing OrElse record.Handle Is Nothing OrElse record.State <> DRAVOLIOFloatLifecycleState.Open Then
					Continue For
				End If

				Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(record)
				If inputPolicy Is Nothing Then
					Continue For
				End If

				If Not HasCapability(record, DRAVOLIOFloatCapabilities.PointerInput) OrElse Not inputPolicy.AcceptsPointerInput Then
					Continue For
				End If

				If IsAboveForRouting(record, best) Then
					best = record
				End If
			Next

			Return best
		End Function

		''' <summary>
		''' Unlike the other searches, Opening floats qualify here, so a modal float blocks pointer
		''' input while it is still opening.
		''' </summary>
		Private Function FindTopBlockingPointerRecord() As DRAVOLIOFloatLifecycleRecord
			Dim best As DRAVOLIOFloatLifecycleRecord = Nothing

			For Each record In _host.State.Records
				If record Is Nothing OrElse record.Handle Is Nothing OrElse Not IsVisualLifecycleState(record.State) Then
					Continue For
				End If

				If Not HasCapability(record, DRAVOLIOFloatCapabilities.ModalBlocking) Then
					Continue For
				End If


				Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(record)
				If inputPolicy Is Nothing OrElse Not HasCapability(record, DRAVOLIOFloatCapabilities.PointerInput) OrElse Not inputPolicy.AcceptsPointerInput Then
					Continue For
				End If
				If IsAboveForRouting(record, best) Then
					best = record
				End If
			Next

			Return best
		End Function

		''' <summary>
		''' The focus owner wins when it is an Open or Opening current slot record that accepts
		''' keyboard input and the focus manager agrees. Otherwise the topmost Open
		''' keyboard-accepting float is used.
		''' </summary>
		Private Function FindTopKeyboardRecord() As DRAVOLIOFloatLifecycleRecord
			Dim focusedHandle As DRAVOLIOFloatHandle = _focusManager.CurrentFocusOwner
			If focusedHandle IsNot Nothing Then
				Dim focusedRecord As DRAVOLIOFloatLifecycleRecord = FindCurrentRecordByHandle(focusedHandle)
				If focusedRecord IsNot Nothing Then
					Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(focusedRecord)
					If inputPolicy IsNot Nothing AndAlso
					   HasCapability(focusedRecord, DRAVOLIOFloatCapabilities.KeyboardInput) AndAlso
					   inputPolicy.AcceptsKeyboardInput AndAlso
					   _focusManager.ShouldRouteKeyboardTo(focusedRecord) Then
						Return focusedRecord
					End If
				End If
			End If
			Dim best As DRAVOLIOFloatLifecycleRecord = Nothing

			For Each record In _host.State.Records
				If record Is Nothing OrElse record.Handle Is Nothing OrElse record.State <> DRAVOLIOFloatLifecycleState.Open Then
					Continue For
				End If

				Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(record)
				If inputPolicy Is Nothing Then
					Continue For
				End If

				If Not HasCapability(record, DRAVOLIOFloatCapabilities.KeyboardInput) OrElse Not inputPolicy.AcceptsKeyboardInput Then
					Continue For
				End If

				If IsAboveForRouting(record, best) Then
					best = record
				End If
			Next

			Return best
		End Function


		''' <summary>
		''' Mirrors FindTopKeyboardRecord with text capability and acceptance. The focus manager is
		''' still asked through ShouldRouteKeyboardTo.
		''' </summary>
		Private Function FindTopTextRecord() As DRAVOLIOFloatLifecycleRecord
			Dim focusedHandle As DRAVOLIOFloatHandle = _focusManager.CurrentFocusOwner
			If focusedHandle IsNot Nothing Then
				Dim focusedRecord As DRAVOLIOFloatLifecycleRecord = FindCurrentRecordByHandle(focusedHandle)
				If focusedRecord IsNot Nothing Then
					Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(focusedRecord)
					If inputPolicy IsNot Nothing AndAlso
					   HasCapability(focusedRecord, DRAVOLIOFloatCapabilities.TextInput) AndAlso
					   inputPolicy.AcceptsTextInput AndAlso
					   _focusManager.ShouldRouteKeyboardTo(focusedRecord) Then
						Return focusedRecord
					End If
				End If
			End If
			Dim best As DRAVOLIOFloatLifecycleRecord = Nothing

			For Each record In _host.State.Records
				If record Is Nothing OrElse record.Handle Is Nothing OrElse record.State <> DRAVOLIOFloatLifecycleState.Open Then
					Continue For
				End If

				Dim inputPolicy As IMASFloatInputPolicy = GetInputPolicy(record)
				If inputPolicy Is Nothing Then
					Continue For
				End If

				If Not HasCapability(record, DRAVOLIOFloatCapabilities.TextInput) OrElse Not inputPolicy.AcceptsTextInput Then
					Continue For
				End If

				If IsAboveForRouting(record, best) Then
					best = record
				End If
			Next

			Return best
		End Function


		''' <summary>
		''' Has a side effect: a capture whose handle no longer matches an Open or Opening current
		''' record is cleared here.
		''' </summary>
		Private Function FindCapturedPointerRecord() As DRAVOLIOFloatLifecycleRecord
			If _capturedPointerHandle Is Nothing Then
				Return Nothing
			End If

			Dim record As DRAVOLIOFloatLifecycleRecord = FindCurrentRecordByHandle(_capturedPointerHandle)
			If record Is Nothing Then
				ReleasePointerCapture()
				Return Nothing
			End If

			Return record
		End Function

		''' <summary>
		''' Searches only the current record of each slot, unlike FindHostedRecordByHandle, and
		''' requires Open or Opening state.
		''' </summary>
		Private Function FindCurrentRecordByHandle(handle As DRAVOLIOFloatHandle) As DRAVOLIOFloatLifecycleRecord
			If handle Is Nothing Then
				Return Nothing
			End If

			For Each slotState In _state.GetAllSlotStates()
				If slotState Is Nothing OrElse slotState.Current Is Nothing Then
					Continue For
				End If

				Dim record As DRAVOLIOFloatLifecycleRecord = slotState.Current
				If record.State <> DRAVOLIOFloatLifecycleState.Open AndAlso record.State <> DRAVOLIOFloatLifecycleState.Opening Then
					Continue For
				End If

				If IsSameHandle(record.Handle, handle) Then
					Return record
				End If
			Next

			Return Nothing
		End Function

		Private Sub CapturePointer(handle As DRAVOLIOFloatHandle)
			If handle Is Nothing Then
				_capturedPointerHandle = Nothing
				Return
			End If

			_capturedPointerHandle = handle
		End Sub

		Private Sub ReleasePointerCapture()
			_capturedPointerHandle = Nothing
		End Sub

		Private Sub ReleasePointerCaptureIfSame(handle As DRAVOLIOFloatHandle)
			If _capturedPointerHandle IsNot Nothing AndAlso handle IsNot Nothing AndAlso
		   IsSameHandle(_capturedPointerHandle, handle) Then
				_capturedPointerHandle = Nothing
			End If
		End Sub

		''' <summary>
		''' The policy is the request's content itself. No content, or content not implementing the
		''' interface, yields Nothing, which every caller treats as not accepting input.
		''' </summary>
		Private Shared Function GetInputPolicy(record As DRAVOLIOFloatLifecycleRecord) As IMASFloatInputPolicy
			If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Request Is Nothing Then
				Return Nothing
			End If
			Return TryCast(record.ResolvedRequest.Request.Content, IMASFloatInputPolicy)
		End Function

		''' <summary>
		''' Also reads the request content, so one object can serve as both policy and handler.
		''' </summary>
		Private Shared Function GetRoutedInputContent(record As DRAVOLIOFloatLifecycleRecord) As IMASFloatRoutedInputContent
			If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Request Is Nothing Then
				Return Nothing
			End If

			Return TryCast(record.ResolvedRequest.Request.Content, IMASFloatRoutedInputContent)
		End Function

		''' <summary>
		''' A missing request or descriptor means no capability. HasFlag requires every bit of the
		''' given value to be set.
		''' </summary>
		Private Shared Function HasCapability(record As DRAVOLIOFloatLifecycleRecord, capability As DRAVOLIOFloatCapabilities) As Boolean
			If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Descriptor Is Nothing Then
				Return False
			End If

			Return record.ResolvedRequest.Descriptor.Capabilities.HasFlag(capability)
		End Function
		''' <summary>
		''' Decides the order in three steps. A descendant ranks above its ancestor. Otherwise the
		''' higher Handle.Layer wins. Otherwise the later position in host records wins. Example: a
		''' child popup on layer 1 still ranks above its parent on layer 2. A tie returns False, so
		''' the record seen first stays best.
		''' </summary>
		Private Function IsAboveForRouting(candidate As DRAVOLIOFloatLifecycleRecord, currentBest As DRAVOLIOFloatLifecycleRecord) As Boolean
			If candidate Is Nothing OrElse candidate.Handle Is Nothing Then
				Return False
			End If

			If currentBest Is Nothing OrElse currentBest.Handle Is Nothing Then
				Return True
			End If

			' When each is reported as a descendant of the other, or neither is, this step is a
			' tie and layer decides.
			Dim candidateIsDescendant As Boolean = IsDescendantOf(candidate, currentBest)
			Dim bestIsDescendant As Boolean = IsDescendantOf(currentBest, candidate)

			If candidateIsDescendant <> bestIsDescendant Then
				Return candidateIsDescendant
			End If

			If candidate.Handle.Layer <> currentBest.Handle.Layer Then
				Return candidate.Handle.Layer > currentBest.Handle.Layer
			End If

			Return GetHostOrderIndex(candidate.Handle) > GetHostOrderIndex(currentBest.Handle)
		End Function
		''' <summary>
		''' Walks the ParentFloat chain through host records. Example: for C with parent B and B
		''' with parent A, the walk finds B, then A, and returns True.
		''' </summary>
		Private Function IsDescendantOf(candidate As DRAVOLIOFloatLifecycleRecord, possibleAncestor As DRAVOLIOFloatLifecycleRecord) As Boolean
			If candidate Is Nothing OrElse candidate.Handle Is Nothing Then
				Return False
			End If

			If possibleAncestor Is Nothing OrElse possibleAncestor.Handle Is Nothing Then
				Return False
			End If

			If ReferenceEquals(candidate, possibleAncestor) Then
				Return False
			End If

			Dim currentParent As DRAVOLIOFloatHandle = GetParentHandle(candidate)
			' Limits the walk to 16 parent hops, so a cyclic chain cannot loop forever.
			Dim guard As Integer = 0

			While currentParent IsNot Nothing AndAlso guard < 16
				If IsSameHandle(currentParent, possibleAncestor.Handle) Then
					Return True
				End If

				Dim parentRecord As DRAVOLIOFloatLifecycleRecord = FindHostedRecordByHandle(currentParent)
				If parentRecord Is Nothing Then
					' A parent that is no longer in host records ends the walk as not a
					' descendant.
					Exit While
				End If

				currentParent = GetParentHandle(parentRecord)
				guard += 1
			End While

			Return False
		End Function
		''' <summary>
		''' Searches all host records in any lifecycle state, which lets the ancestry walk pass
		''' through floats that are not Open.
		''' </summary>
		Private Function FindHostedRecordByHandle(handle As DRAVOLIOFloatHandle) As DRAVOLIOFloatLifecycleRecord
			If handle Is Nothing Then
				Return Nothing
			End If

			For Each record In _host.State.Records
				If record Is Nothing OrElse record.Handle Is Nothing Then
					Continue For
				End If

				If IsSameHandle(record.Handle, handle) Then
					Return record
				End If
			Next

			Return Nothing
		End Function

		''' <summary>
		''' Only requests scoped to ParentFloat have a parent; every other scope ends an ancestry
		''' walk.
		''' </summary>
		Private Shared Function GetParentHandle(record As DRAVOLIOFloatLifecycleRecord) As DRAVOLIOFloatHandle
			If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Request Is Nothing Then
				Return Nothing
			End If

			If record.ResolvedRequest.Scope <> DRAVOLIOFloatScope.ParentFloat Then
				Return Nothing
			End If

			Return record.ResolvedRequest.Request.ParentHandle
		End Function

		''' <summary>
		''' Returns the position in host records, used as the final tiebreak. An absent handle gives
		''' -1 and so ranks below any present one.
		''' </summary>
		Private Function GetHostOrderIndex(handle As DRAVOLIOFloatHandle) As Integer
			If handle Is Nothing Then
				Return -1
			End If

			Dim records = _host.State.Records

			For i As Integer = 0 To records.Count - 1
				Dim record = records(i)
				If record Is Nothing OrElse record.Handle Is Nothing Then
					Continue For
				End If

				If IsSameHandle(record.Handle, handle) Then
					Return i
				End If
			Next

			Return -1
		End Function
		''' <summary>
		''' True while any current slot record is Open or Opening, regardless of input policy.
		''' </summary>
		Friend Function HasAnyFloatVisual() As Boolean
			SyncLock _state.SyncRoot
				For Each slotState In _state.GetAllSlotStates()
					If slotState Is Nothing OrElse slotState.Current Is Nothing Then
						Continue For
					End If

					If IsVisualLifecycleState(slotState.Current.State) Then
						Return True
					End If
				Next
			End SyncLock

			Return False
		End Function

		''' <summary>
		''' Unlike FindTopBlockingPointerRecord, this reads slot current records and does not
		''' require pointer acceptance.
		''' </summary>
		Friend Function HasBlockingFloat() As Boolean
			SyncLock _state.SyncRoot
				For Each slotState In _state.GetAllSlotStates()
					If slotState Is Nothing OrElse slotState.Current Is Nothing Then
						Continue For
					End If

					Dim record As DRAVOLIOFloatLifecycleRecord = slotState.Current
					If Not IsVisualLifecycleState(record.State) Then
						Continue For
					End If

					If HasCapability(record, DRAVOLIOFloatCapabilities.ModalBlocking) Then
						Return True
					End If
				Next
			End SyncLock

			Return False
		End Function

		Private Shared Function IsVisualLifecycleState(state As DRAVOLIOFloatLifecycleState) As Boolean
			Return state = DRAVOLIOFloatLifecycleState.Open OrElse state = DRAVOLIOFloatLifecycleState.Opening
		End Function

		''' <summary>
		''' Both Id and Generation must match. Example: Id 7 with Generation 3 does not match Id 7
		''' with Generation 4. A null on either side never matches, not even another null.
		''' </summary>
		Private Shared Function IsSameHandle(left As DRAVOLIOFloatHandle, right As DRAVOLIOFloatHandle) As Boolean
			If left Is Nothing OrElse right Is Nothing Then
				Return False
			End If

			Return left.Id = right.Id AndAlso left.Generation = right.Generation
		End Function

		''' <summary>
		''' A snapshot of one outside-press decision, passed from the prepare step under the lock to
		''' ExecuteOutsidePointerWork.
		''' </summary>
		Private NotInheritable Class OutsidePointerWork
			Friend Property Handle As DRAVOLIOFloatHandle
			Friend Property ShouldClose As Boolean
			Friend Property Swallow As Boolean
			Friend Property AllowPointerThroughAfterClose As Boolean
		End Class
	End Class
End Namespace
