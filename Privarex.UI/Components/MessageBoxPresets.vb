' Supplies the standard message box button sets as fresh lists, built through one helper so every
' button uses the Tal personality and is enabled. In each set the first button is the default,
' with a Primary intent or, for DeleteCancel, a Danger intent; the rest are Subtle and not
' default. Order and text matter downstream, because MessageBoxResultResolver maps button text,
' such as Delete to OK, and falls back to OK for index 0 when nothing else matches.
Imports System.Collections.Generic
Imports Privarex.UI.Theming

Namespace Components
Friend NotInheritable Class MessageBoxPresets
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Fixes the personality to Tal and the fifth constructor argument to False; only text, intent,
    ''' default flag and enabled flag vary.
    ''' </summary>
    Private Shared Function MakeTalButton(text As String,
                                          intent As DRAVOLIOButtonIntent,
                                          isDefault As Boolean,
                                          isEnabled As Boolean) As DRAVOLIOButtonSpec
        Return New DRAVOLIOButtonSpec(text,
                                 DRAVOLIOButtonPersonality.Tal,
                                 intent,
                                 isDefault,
                                 False,
                                 isEnabled)
    End Function

    Friend Shared Function OK() As IReadOnlyList(Of DRAVOLIOButtonSpec)
        ' Each call allocates a new list, so presets never share a list instance between message
        ' boxes.
        Return New List(Of DRAVOLIOButtonSpec)({
            MakeTalButton("OK", DRAVOLIOButtonIntent.Primary, True, True)
        })
    End Function

    Friend Shared Function OKCancel() As IReadOnlyList(Of DRAVOLIOButtonSpec)
        Return New List(Of DRAVOLIOButtonSpec)({
            MakeTalButton("OK", DRAVOLIOButtonIntent.Primary, True, True),
            MakeTalButton("Cancel", DRAVOLIOButtonIntent.Subtle, False, True)
        })
    End Function

    Friend Shared Function YesNo() As IReadOnlyList(Of DRAVOLIOButtonSpec)
        Return New List(Of DRAVOLIOButtonSpec)({
            MakeTalButton("Yes", DRAVOLIOButtonIntent.Primary, True, True),
            MakeTalButton("No", DRAVOLIOButtonIntent.Subtle, False, True)
        })
    End Function

    Friend Shared Function YesNoCancel() As IReadOnlyList(Of DRAVOLIOButtonSpec)
        Return New List(Of DRAVOLIOButtonSpec)({
            MakeTalButton("Yes", DRAVOLIOButtonIntent.Primary, True, True),
            MakeTalButton("No", DRAVOLIOButtonIntent.Subtle, False, True),
            MakeTalButton("Cancel", DRAVOLIOButtonIntent.Subtle, False, True)
        })
    End Function

    Friend Shared Function RetryCancel() As IReadOnlyList(Of DRAVOLIOButtonSpec)
        Return New List(Of DRAVOLIOButtonSpec)({
            MakeTalButton("Retry", DRAVOLIOButtonIntent.Primary, True, True),
            MakeTalButton("Cancel", DRAVOLIOButtonIntent.Subtle, False, True)
        })
    End Function

    Friend Shared Function DeleteCancel() As IReadOnlyList(Of DRAVOLIOButtonSpec)
        Return New List(Of DRAVOLIOButtonSpec)({
            MakeTalButton("Delete", DRAVOLIOButtonIntent.Danger, True, True),
            MakeTalButton("Cancel", DRAVOLIOButtonIntent.Subtle, False, True)
        })
    End Function
End Class
End Namespace
