' Provides static helpers that take WinForms keyboard focus and mouse capture away from whatever
' native child control holds them and hand focus to a fallback control. ClearFocus finds the
' innermost active control, releases its capture, moves focus to its parent, clears the form's
' ActiveControl, focuses the fallback, and finally collapses any text selection. Each step is
' wrapped on its own, so a failing step does not stop the rest.
Imports Privarex.UI.Diagnostics

Namespace Host

    ''' <summary>
    ''' Shared WinForms focus teardown helpers for Skia-owned native controls.
    ''' </summary>
    Friend NotInheritable Class WinFormsFocusUtility

        ''' <summary>
        ''' Private constructor, because the class exposes only Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function GetDeepActiveControl(root As Control) As Control
            If root Is Nothing Then Return Nothing

            ' Follows ActiveControl through nested ContainerControls and returns the deepest
            ' control reached. Example: for Form, then UserControl, then TextBox it returns the
            ' TextBox. A container with no active control is itself returned, so the result is
            ' Nothing only for a Nothing root.
            Dim current As Control = root
            Dim last As Control = current
            While current IsNot Nothing
                last = current
                Dim cc As ContainerControl = TryCast(current, ContainerControl)
                If cc Is Nothing Then Exit While
                current = cc.ActiveControl
            End While
            Return last
        End Function

        Friend Shared Sub ClearFocus(owner As Form, fallback As Control)
            If owner Is Nothing OrElse owner.IsDisposed Then Return

            Dim active As Control = GetDeepActiveControl(owner)
            If active Is Nothing Then
                FocusFallback(fallback)
                Return
            End If

            ' When the fallback already holds focus, capture and parent focus are skipped; only
            ' ActiveControl is cleared and the fallback is re-focused.
            If Not Object.ReferenceEquals(active, fallback) Then
                Try
                    active.Capture = False
                Catch ex As Exception
                    ' 3.11 hard-cut: focus cleanup cannot fail during lost focus.
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "ClearFocus",
                                                              "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\WinForms\WinFormsFocusUtility.vb",
                                                              52)
                End Try
                Try
                    ' Focusing the parent takes focus off the active control itself; a top-level
                    ' form has no parent, so this step does nothing for it.
                    Dim parent As Control = active.Parent
                    If parent IsNot Nothing AndAlso Not parent.IsDisposed Then
                        parent.Select()
                        parent.Focus()
                    End If
                Catch ex As Exception
                    ' 3.11 hard-cut: focus cleanup cannot fail during lost focus.
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "ClearFocus",
                                                              "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\WinForms\WinFormsFocusUtility.vb",
                                                              62)
                End Try
            End If

            Try
                ' Clears the form's record of its active child so the old native control is no
                ' longer tracked as focused.
                owner.ActiveControl = Nothing
            Catch ex As Exception
                ' 3.11 hard-cut: WinForms internal focus state must not crash teardown.
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "ClearFocus",
                                                          "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\WinForms\WinFormsFocusUtility.vb",
                                                          69)
            End Try

            FocusFallback(fallback)

            ' Runs after focus has moved, so the text box that lost focus keeps no selected range.
            Dim textBox As TextBoxBase = TryCast(active, TextBoxBase)
            If textBox IsNot Nothing Then
                Try
                    textBox.SelectionLength = 0
                Catch ex As Exception
                    ' 3.11 hard-cut: selection cleanup is cosmetic during lost focus.
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "ClearFocus",
                                                              "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\WinForms\WinFormsFocusUtility.vb",
                                                              78)
                End Try
            End If
        End Sub

        Private Shared Sub FocusFallback(fallback As Control)
            Try
                If fallback IsNot Nothing AndAlso Not fallback.IsDisposed Then
                    ' Select makes the fallback the active control in its container, and Focus
                    ' requests keyboard focus for it.
                    fallback.Select()
                    fallback.Focus()
                End If
            Catch ex As Exception
                ' 3.11 hard-cut: SKGLControl focus fallback is best-effort during WinForms lost-focus cleanup.
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "FocusFallback",
                                                          "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\WinForms\WinFormsFocusUtility.vb",
                                                          90)
            End Try
        End Sub

    End Class

End Namespace
