' Holds a content section's own padding and one group box settings object that the section creates
' and keeps for its lifetime. UseGroupBox and UseScrollableGroupBox enable that box with a
' placement and return it for further chaining. ApplyPadding shrinks bounds by the section
' padding, independently of the group box's own padding and insets.
Option Strict On
Option Explicit On
Option Infer On

Imports System
Imports SkiaSharp

Namespace Application
    Friend NotInheritable Class DRAVOLIOApplicationPanelShellContentSection

        ''' <summary>
        ''' Created once in the constructor and never replaced, so changes made through GroupBox and
        ''' through the Use methods affect the same object.
        ''' </summary>
        Private ReadOnly _groupBox As DRAVOLIOApplicationPanelShellContentGroupBox

        Friend Sub New()
            _groupBox = New DRAVOLIOApplicationPanelShellContentGroupBox()
        End Sub

        Friend ReadOnly Property GroupBox() As DRAVOLIOApplicationPanelShellContentGroupBox
            Get
                Return _groupBox
            End Get
        End Property

        Friend Function UseGroupBox(Optional title As String = Nothing) As DRAVOLIOApplicationPanelShellContentGroupBox
            Return _groupBox.UseForContentBody(title)
        End Function

        Friend Function UseScrollableGroupBox(Optional title As String = Nothing) As DRAVOLIOApplicationPanelShellContentGroupBox
            Return _groupBox.UseForScrollableArea(title)
        End Function

        Friend Sub DisableGroupBox()
            _groupBox.Disable()
        End Sub

        Friend Property PaddingLeftPx As Single = 0.0F
        Friend Property PaddingTopPx As Single = 0.0F
        Friend Property PaddingRightPx As Single = 0.0F
        Friend Property PaddingBottomPx As Single = 0.0F
        Friend Property ScrollbarEdgeInsetPx As Single = 6.0F

        Friend Sub SetPadding(allPx As Single)
            SetPadding(allPx, allPx, allPx, allPx)
        End Sub

        Friend Sub SetPadding(horizontalPx As Single, verticalPx As Single)
            SetPadding(horizontalPx, verticalPx, horizontalPx, verticalPx)
        End Sub

        ''' <summary>
        ''' Each side is clamped with Math.Max, so a negative value is stored as 0.
        ''' </summary>
        Friend Sub SetPadding(leftPx As Single, topPx As Single, rightPx As Single, bottomPx As Single)
            PaddingLeftPx = Math.Max(0.0F, leftPx)
            PaddingTopPx = Math.Max(0.0F, topPx)
            PaddingRightPx = Math.Max(0.0F, rightPx)
            PaddingBottomPx = Math.Max(0.0F, bottomPx)
        End Sub

        ''' <summary>
        ''' An empty input is returned unchanged. A result whose width or height is zero or less
        ''' becomes Empty; for example, 0,0,20,20 with 10 px left and right padding gives right
        ''' equal to left. Unlike the group box, there is no 1 px minimum, so a 0.5 px wide result
        ''' is returned.
        ''' </summary>
        Friend Function ApplyPadding(boundsPx As SKRect) As SKRect
            If boundsPx.IsEmpty Then
                Return boundsPx
            End If

            Dim contentBounds As New SKRect(
                boundsPx.Left + Math.Max(0.0F, PaddingLeftPx),
                boundsPx.Top + Math.Max(0.0F, PaddingTopPx),
                boundsPx.Right - Math.Max(0.0F, PaddingRightPx),
                boundsPx.Bottom - Math.Max(0.0F, PaddingBottomPx))

            If contentBounds.Right <= contentBounds.Left OrElse contentBounds.Bottom <= contentBounds.Top Then
                Return SKRect.Empty
            End If

            Return contentBounds
        End Function

    End Class
End Namespace
