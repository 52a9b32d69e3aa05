Option Strict On
Option Explicit On

Namespace Architecture
    ''' <summary>
    ''' Reads focus eligibility from a resolved contract's registered focus and input roles.
    ''' Without a contract nothing can take focus.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFocusResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Focusable role (Focusable, FocusScope, ModalFocusScope) and an input role that takes
        ''' keys.
        ''' </summary>
        Friend Shared Function CanReceiveKeyboardFocus(contract As DRAVOLIOResolvedComponentContract) As Boolean
            If Not HasFocusableRole(contract) Then Return False

            Select Case contract.Source.InputRole
                Case DRAVOLIOInputRole.KeyboardOnly, DRAVOLIOInputRole.PointerAndKeyboard, DRAVOLIOInputRole.TextInput,
                     DRAVOLIOInputRole.RoutedContainer, DRAVOLIOInputRole.IMETextInput
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Focusable role and an input role that takes the pointer.
        ''' </summary>
        Friend Shared Function CanReceivePointerFocus(contract As DRAVOLIOResolvedComponentContract) As Boolean
            If Not HasFocusableRole(contract) Then Return False

            Select Case contract.Source.InputRole
                Case DRAVOLIOInputRole.PointerOnly, DRAVOLIOInputRole.PointerAndKeyboard, DRAVOLIOInputRole.TextInput,
                     DRAVOLIOInputRole.RoutedContainer, DRAVOLIOInputRole.IMETextInput
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Friend Shared Function HasFocusableRole(contract As DRAVOLIOResolvedComponentContract) As Boolean
            If contract Is Nothing OrElse contract.Source Is Nothing Then Return False

            Select Case contract.Source.FocusRole
                Case DRAVOLIOFocusRole.Focusable, DRAVOLIOFocusRole.FocusScope, DRAVOLIOFocusRole.ModalFocusScope
                    Return True
                Case Else
                    Return False
            End Select
        End Function

    End Class
End Namespace
