' Holds a button's label, personality, intent and its default, selected and enabled flags, fixed
' at construction and exposed through read-only properties only.
Option Strict On
Option Explicit On

Imports Privarex.UI.Theming

Namespace Components

    Friend NotInheritable Class DRAVOLIOButtonSpec

        Private _Text As String
        Private _Personality As DRAVOLIOButtonPersonality
        Private _Intent As DRAVOLIOButtonIntent
        Private _IsDefault As Boolean
        Private _IsSelected As Boolean
        Private _IsEnabled As Boolean

        Friend ReadOnly Property Text As String
            Get
                Return _Text
            End Get
        End Property

        Friend ReadOnly Property Personality As DRAVOLIOButtonPersonality
            Get
                Return _Personality
            End Get
        End Property

        Friend ReadOnly Property Intent As DRAVOLIOButtonIntent
            Get
                Return _Intent
            End Get
        End Property

        Friend ReadOnly Property IsDefault As Boolean
            Get
                Return _IsDefault
            End Get
        End Property

        Friend ReadOnly Property IsSelected As Boolean
            Get
                Return _IsSelected
            End Get
        End Property

        Friend ReadOnly Property IsEnabled As Boolean
            Get
                Return _IsEnabled
            End Get
        End Property

        ''' <summary>
        ''' With only the required arguments, the result is an enabled button that is neither
        ''' default nor selected. No property can change after this constructor runs.
        ''' </summary>
        Friend Sub New(ByVal text As String,
                       ByVal personality As DRAVOLIOButtonPersonality,
                       ByVal intent As DRAVOLIOButtonIntent,
                       Optional ByVal isDefault As Boolean = False,
                       Optional ByVal isSelected As Boolean = False,
                       Optional ByVal isEnabled As Boolean = True)

            ' Null text is stored as empty, so readers never need a null check. Personality and
            ' intent are stored as given, without the enum checks in DRAVOLIOButtonActivationPolicy.
            _Text = If(text, String.Empty)
            _Personality = personality
            _Intent = intent
            _IsDefault = isDefault
            _IsSelected = isSelected
            _IsEnabled = isEnabled
        End Sub

    End Class

End Namespace
