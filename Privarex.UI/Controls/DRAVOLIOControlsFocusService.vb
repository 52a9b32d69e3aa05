' Moves keyboard focus from the caller's focused control to a requested one by comparing both
' controls' parent chains. Controls that leave the chain are blurred and controls that join it are
' focused, root first. If any control refuses, every control on both chains is reset to its state
' under the old chain and the caller's reference is not changed. If anything throws, the same
' reset runs and the reference is put back. The focused control is held by the caller and passed
' ByRef, and this class keeps no state of its own.
Option Strict On
Option Explicit On

Imports Privarex.UI.Diagnostics

Namespace Controls

    Friend NotInheritable Class DRAVOLIOControlsFocusService

        Private Sub New()
        End Sub

        Friend Shared Sub SetFocusedControl(ByRef focusedControl As DRAVOLIOControlBase,
                                            requestedControl As DRAVOLIOControlBase,
                                            canStayFocused As Func(Of DRAVOLIOControlBase, Boolean))
            Dim nextFocused As DRAVOLIOControlBase = requestedControl
            ' A control the predicate rejects, or any control when no predicate is supplied,
            ' becomes a clear-focus request, so focus can still leave the old control.
            If nextFocused IsNot Nothing AndAlso
               (canStayFocused Is Nothing OrElse Not canStayFocused(nextFocused)) Then
                nextFocused = Nothing
            End If

            ' The same target, including Nothing to Nothing, returns without touching any control.
            If ReferenceEquals(focusedControl, nextFocused) Then Return

            ' Both chains are built before any change, so a restore uses the chains as they were
            ' before the transition; focusing C under B under A gives [C, B, A].
            Dim oldChain As List(Of DRAVOLIOControlBase) = BuildFocusChain(focusedControl)
            Dim newChain As List(Of DRAVOLIOControlBase) = BuildFocusChain(nextFocused)
            Dim previousFocused As DRAVOLIOControlBase = focusedControl

            Try
                ' Shared ancestors are skipped because they also appear in newChain; moving from C
                ' (under B under A) to D (under A) blurs only C and then B.
                For Each control In oldChain
                    If Not newChain.Contains(control) AndAlso Not control.TrySetKeyboardFocusInternal(False) Then
                        ' A refusal can come after earlier controls were already blurred, so both
                        ' chains are reset rather than only the refusing control.
                        RestoreFocusTransition(previousFocused, oldChain, newChain)
                        Return
                    End If
                Next

                ' The walk runs backwards, so ancestors gain focus before descendants; in the
                ' example A is set to True again, and then D.
                For index As Integer = newChain.Count - 1 To 0 Step -1
                    Dim control = newChain(index)
                    If control IsNot Nothing AndAlso Not control.TrySetKeyboardFocusInternal(True) Then
                        RestoreFocusTransition(previousFocused, oldChain, newChain)
                        Return
                    End If
                Next

                ' The caller's reference moves only after every control has accepted its change.
                focusedControl = nextFocused
            Catch ex As System.Exception
                ' The exception is reported and not rethrown, so callers see only the unchanged
                ' focus.
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "ControlsLayer.Focus.Transition",
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "SetFocusedControl")
                RestoreFocusTransition(previousFocused, oldChain, newChain)
                focusedControl = previousFocused
            End Try
        End Sub

        ''' <summary>
        ''' Each control is restored with "focused" equal to its membership in the old chain, so
        ''' old-chain controls go back to focused and new-only controls go back to unfocused; one
        ''' visited list spans both passes, so a shared ancestor is restored once.
        ''' </summary>
        Private Shared Sub RestoreFocusTransition(previousFocused As DRAVOLIOControlBase,
                                                  oldChain As List(Of DRAVOLIOControlBase),
                                                  newChain As List(Of DRAVOLIOControlBase))
            Dim visited As New List(Of DRAVOLIOControlBase)()
            RestoreFocusChainControls(oldChain, oldChain, visited)
            RestoreFocusChainControls(newChain, oldChain, visited)
        End Sub

        Private Shared Sub RestoreFocusChainControls(sourceChain As List(Of DRAVOLIOControlBase),
                                                     focusedChain As List(Of DRAVOLIOControlBase),
                                                     visited As List(Of DRAVOLIOControlBase))
            If sourceChain Is Nothing Then Return

            For Each control In sourceChain
                If control Is Nothing Then Continue For
                ' With a null visited list, duplicates are not filtered.
                If visited IsNot Nothing AndAlso visited.Contains(control) Then Continue For
                If visited IsNot Nothing Then visited.Add(control)

                ' Each restore is isolated, so one failing control does not stop the others from
                ' being reset.
                Try
                    control.RestoreKeyboardFocusStateInternal(focusedChain IsNot Nothing AndAlso
                                                              focusedChain.Contains(control))
                Catch ex As System.Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                        ex,
                        "ControlsLayer.Focus.Restore",
                        "RestoreFocusChainControls")
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Returns the control followed by each ancestor reached through ParentControlInternal, up
        ''' to the control with no parent; Nothing gives an empty list.
        ''' </summary>
        Friend Shared Function BuildFocusChain(control As DRAVOLIOControlBase) As List(Of DRAVOLIOControlBase)
            Dim result As New List(Of DRAVOLIOControlBase)()
            Dim cursor As DRAVOLIOControlBase = control
            While cursor IsNot Nothing
                result.Add(cursor)
                cursor = cursor.ParentControlInternal
            End While
            Return result
        End Function

    End Class

End Namespace
