' Gathers the checkbox control's interaction rules as shared functions so DRAVOLIOCheckBox keeps
' no decision logic inline. A box can interact and take keyboard focus only when it is both
' enabled and visible. Space and Enter toggle it, and Escape cancels an active press.
Imports System.Windows.Forms

Namespace Components

    ''' <summary>
    ''' Stateless rules used by DRAVOLIOCheckBox; the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCheckBoxInteractionPolicy

        Private Sub New()
        End Sub

        Friend Shared Function NormalizeText(value As String) As String
            ' Null becomes an empty string, so stored label text is never Nothing.
            Return If(value, String.Empty)
        End Function

        Friend Shared Function NormalizeChecked(value As Boolean) As Boolean
            Return value
        End Function

        Friend Shared Function CanInteract(isEnabled As Boolean, isVisible As Boolean) As Boolean
            Return isEnabled AndAlso isVisible
        End Function

        Friend Shared Function WantsKeyboardFocus(isEnabled As Boolean, isVisible As Boolean) As Boolean
            Return CanInteract(isEnabled, isVisible)
        End Function

        Friend Shared Function ShouldToggleFromKey(keyCode As Keys) As Boolean
            Return keyCode = Keys.Space OrElse keyCode = Keys.Enter
        End Function

        Friend Shared Function ShouldCancelFromKey(keyCode As Keys) As Boolean
            Return keyCode = Keys.Escape
        End Function

        Friend Shared Function ResolveNextChecked(currentValue As Boolean) As Boolean
            ' Every toggle flips the value. No indeterminate third state exists.
            Return Not currentValue
        End Function

        Friend Shared Function HasReadableLabel(text As String) As Boolean
            ' False for null, empty or whitespace-only text.
            Return Not String.IsNullOrWhiteSpace(text)
        End Function
    End Class
End Namespace
