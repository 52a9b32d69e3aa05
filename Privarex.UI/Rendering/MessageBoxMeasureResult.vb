' Holds everything one measurement pass produces: panel and block sizes in pixels, line and row
' counts, scroll figures, wrapped lines and button widths. MessageBoxMeasureEngine fills each
' field, and a default instance stands for a measurement that could not be made.
Option Strict On
Option Explicit On

Namespace Rendering
    Friend NotInheritable Class MessageBoxMeasureResult
        Friend Property PanelWidth As Single
        Friend Property PanelHeight As Single

        Friend Property HeaderHeight As Single
        Friend Property CompanyIconSize As Single
        Friend Property MessageIconSize As Single
        Friend Property CloseButtonSize As Single

        Friend Property TitleHeight As Single

        Friend Property MessageHeight As Single
        Friend Property DetailHeight As Single

        Friend Property TitleLineCount As Integer
        Friend Property MessageLineCount As Integer
        Friend Property DetailLineCount As Integer

        Friend Property ContentWidthUsed As Single

        Friend Property ButtonsBlockWidth As Single
        Friend Property ButtonsBlockHeight As Single
        Friend Property ButtonRowsCount As Integer
        Friend Property EffectiveButtonsTopGap As Single

        Friend Property ContentNaturalHeight As Single
        Friend Property ContentViewportHeight As Single
        ''' <summary>
        ''' This value is the pixel range the body can scroll. HasScrollableContent is true only
        ''' when this range exceeds 0.5.
        ''' </summary>
        Friend Property MaxContentScrollOffsetY As Single
        Friend Property HasScrollableContent As Boolean

        ''' <summary>
        ''' These flags can be set even without body scrolling, when the fixed blocks exceed the
        ''' content height.
        ''' </summary>
        Friend Property IsHeightClamped As Boolean
        Friend Property ContentOverflowY As Boolean
        Friend Property RequiresScroll As Boolean
        Friend Property WasTitleTrimmed As Boolean

        ''' <summary>
        ''' The lists start empty and are filled by appending. ButtonWidths follows the order of the
        ''' buttons.
        ''' </summary>
        Friend Property TitleLines As New List(Of String)()
        Friend Property MessageLines As New List(Of String)()
        Friend Property DetailLines As New List(Of String)()
        Friend Property ButtonWidths As New List(Of Single)()

        Friend Property CheckBoxBlockHeight As Single
    End Class
End Namespace
