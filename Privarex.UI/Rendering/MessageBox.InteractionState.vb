' Holds the hover, pressed and scroll state of a message box and starts cleared through Reset.
' Reset keeps the same ButtonStates list object and only clears it, so references held elsewhere
' still point at it.
Imports Privarex.UI.Components

Namespace Rendering
Friend NotInheritable Class MessageBoxInteractionState
    Friend Sub New()
        Reset()
    End Sub

    Friend Property CloseHover As Boolean
    Friend Property ClosePressed As Boolean
    Friend Property ButtonStates As List(Of DRAVOLIOButtonState)
    Friend Property ContentScrollOffsetY As Single
    Friend Property CheckBoxHover As Boolean
    Friend Property CheckBoxPressed As Boolean

    Friend Sub Reset()
        CloseHover = False
        ClosePressed = False
        If ButtonStates Is Nothing Then
            ButtonStates = New List(Of DRAVOLIOButtonState)
        Else
            ButtonStates.Clear()
        End If
        ContentScrollOffsetY = 0.0F
        CheckBoxHover = False
        CheckBoxPressed = False
    End Sub
End Class
End Namespace
