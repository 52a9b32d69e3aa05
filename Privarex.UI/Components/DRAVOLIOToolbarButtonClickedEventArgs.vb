' Event data for a toolbar button click. It carries a string identifier and the control that
' raised the click, both fixed at construction.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Components
    Public NotInheritable Class DRAVOLIOToolbarButtonClickedEventArgs
        Inherits EventArgs

        Private ReadOnly _Id As String

        Private ReadOnly _Control As UI.Controls.DRAVOLIOControlBase

        Friend Sub New(ByVal id As String, ByVal control As UI.Controls.DRAVOLIOControlBase)
            ' A null id becomes String.Empty, so handlers can compare Id without a null check. The
            ' control is stored as given and may be Nothing.
            _Id = If(id, String.Empty)
            _Control = control
        End Sub

        Public ReadOnly Property Id As String
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Control As UI.Controls.DRAVOLIOControlBase
            Get
                Return _Control
            End Get
        End Property
    End Class
End Namespace
