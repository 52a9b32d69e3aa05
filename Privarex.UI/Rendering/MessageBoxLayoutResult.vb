' Holds what the layout computation produces for one message box: pixel rectangles for the shell
' parts, text, checkbox and buttons, the wrapped text lines, and the scroll limits. Every
' rectangle starts Empty and every number starts at zero, so any part that is skipped, or an early
' return, leaves those defaults in place.
Imports SkiaSharp

Namespace Rendering
    Friend NotInheritable Class MessageBoxLayoutResult
        Friend Property PanelRect As SKRect = SKRect.Empty
        Friend Property CompanyIconRect As SKRect = SKRect.Empty
        Friend Property HeaderRect As SKRect = SKRect.Empty
        Friend Property IconRect As SKRect = SKRect.Empty
        Friend Property CloseRect As SKRect = SKRect.Empty
        Friend Property TitleRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' ContentRect is the full, unscrolled extent of the text. ContentViewportRect is the
        ''' visible text column. ContentScrollHostRect is the whole scroll area, including any rail.
        ''' </summary>
        Friend Property ContentRect As SKRect = SKRect.Empty
        Friend Property ContentViewportRect As SKRect = SKRect.Empty
        Friend Property ContentScrollHostRect As SKRect = SKRect.Empty
        Friend Property ContentScrollRailRect As SKRect = SKRect.Empty
        Friend Property MessageRect As SKRect = SKRect.Empty
        Friend Property DetailRect As SKRect = SKRect.Empty
        Friend Property ButtonsBlockRect As SKRect = SKRect.Empty
        Friend Property ButtonsRowRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Entries follow the planner's row order, left to right within each row, and carry no
        ''' index back to the request's buttons.
        ''' </summary>
        Friend Property ButtonRects As New System.Collections.Generic.List(Of SkiaSharp.SKRect)()
        Friend Property TitleLines As New System.Collections.Generic.List(Of String)()
        Friend Property MessageLines As New System.Collections.Generic.List(Of String)()
        Friend Property DetailLines As New System.Collections.Generic.List(Of String)()
        ''' <summary>
        ''' These are the left and right bounds of the text column, shared by the message and detail
        ''' rectangles.
        ''' </summary>
        Friend Property TextLeft As Single = 0.0F
        Friend Property TextRight As Single = 0.0F
        Friend Property HeaderHeight As Single = 0.0F
        Friend Property MessageIconSize As Single = 0.0F
        Friend Property CompanyIconSize As Single = 0.0F
        Friend Property CloseButtonSize As Single = 0.0F
        Friend Property ButtonsRowCount As Integer = 0
        Friend Property HasScrollableContent As Boolean
        Friend Property MaxContentScrollOffsetY As Single
        Friend Property CheckBoxRowRect As SKRect = SKRect.Empty
        Friend Property CheckBoxBoxRect As SKRect = SKRect.Empty
        Friend Property CheckBoxTextRect As SKRect = SKRect.Empty
        Friend Property ShellContentRect As SKRect = SKRect.Empty
        Friend Property ShellResult As DRAVOLIOPanelShellResult = Nothing
    End Class
End Namespace
