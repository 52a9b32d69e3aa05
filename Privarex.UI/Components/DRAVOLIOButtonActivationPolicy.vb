' Cleans up button inputs before they are stored or drawn, and decides whether a button looks
' enabled, may fire, and which label it shows. The normalizers turn null strings into empty
' strings and turn non-finite numbers into zero; extents also lose negative values. Enum values
' that are not declared members are replaced with a fixed default. CanActivate adds a visibility
' requirement on top of CanRenderAsEnabled, and EffectiveText swaps in the busy label while the
' button is busy.
Option Strict On
Option Explicit On

Namespace Components

    Friend NotInheritable Class DRAVOLIOButtonActivationPolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A null label becomes an empty string, so later length and measuring code needs no null
        ''' check.
        ''' </summary>
        Friend Shared Function NormalizeText(ByVal value As String) As String
            Return If(value, String.Empty)
        End Function

        Friend Shared Function NormalizeTooltip(ByVal value As String) As String
            Return If(value, String.Empty)
        End Function

        ''' <summary>
        ''' For sizes, NaN, either infinity and negative values all become 0. For example, -3 gives
        ''' 0 and 12.5 stays 12.5.
        ''' </summary>
        Friend Shared Function NormalizeExtent(ByVal value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0 Then
                Return 0F
            End If

            Return value
        End Function

        ''' <summary>
        ''' Unlike NormalizeExtent, negative values pass through here; only NaN and infinities are
        ''' replaced.
        ''' </summary>
        Friend Shared Function NormalizeCoordinate(ByVal value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 0F
            End If

            Return value
        End Function

        ''' <summary>
        ''' Enum.IsDefined accepts only declared member values, so any other number cast to the enum
        ''' falls back to Default. The two normalizers below follow the same pattern with their own
        ''' defaults.
        ''' </summary>
        Friend Shared Function NormalizeIntent(ByVal value As Theming.DRAVOLIOButtonIntent) As Theming.DRAVOLIOButtonIntent
            If [Enum].IsDefined(GetType(Theming.DRAVOLIOButtonIntent), value) Then
                Return value
            End If

            Return Theming.DRAVOLIOButtonIntent.[Default]
        End Function

        Friend Shared Function NormalizePersonality(ByVal value As DRAVOLIOButtonPersonality) As DRAVOLIOButtonPersonality
            If [Enum].IsDefined(GetType(DRAVOLIOButtonPersonality), value) Then
                Return value
            End If

            Return DRAVOLIOButtonPersonality.DRAVOLIO
        End Function

        Friend Shared Function NormalizeIconPlacement(ByVal value As Controls.DRAVOLIOButtonIconPlacement) _
            As Controls.DRAVOLIOButtonIconPlacement

            If [Enum].IsDefined(GetType(Controls.DRAVOLIOButtonIconPlacement), value) Then
                Return value
            End If

            Return Controls.DRAVOLIOButtonIconPlacement.Left
        End Function

        ''' <summary>
        ''' Disabled always wins. Busy only greys the button when disableWhileBusy is set, so
        ''' enabled, busy and disableWhileBusy False still gives True.
        ''' </summary>
        Friend Shared Function CanRenderAsEnabled(ByVal isEnabled As Boolean,
                                                  ByVal isBusy As Boolean,
                                                  ByVal disableWhileBusy As Boolean) As Boolean

            If Not isEnabled Then
                Return False
            End If

            If isBusy AndAlso disableWhileBusy Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' A hidden button never activates, even when it would otherwise render as enabled.
        ''' </summary>
        Friend Shared Function CanActivate(ByVal isEnabled As Boolean,
                                           ByVal isVisible As Boolean,
                                           ByVal isBusy As Boolean,
                                           ByVal disableWhileBusy As Boolean) As Boolean

            If Not isVisible Then
                Return False
            End If

            Return CanRenderAsEnabled(isEnabled, isBusy, disableWhileBusy)
        End Function

        ''' <summary>
        ''' When busy but busyText is null or empty, the normal text is shown. A null normal text
        ''' yields an empty string.
        ''' </summary>
        Friend Shared Function EffectiveText(ByVal text As String,
                                             ByVal busyText As String,
                                             ByVal isBusy As Boolean) As String

            If isBusy AndAlso Not String.IsNullOrEmpty(busyText) Then
                Return busyText
            End If

            Return NormalizeText(text)
        End Function

        ''' <summary>
        ''' Null and empty count as equal, so switching between them needs no relayout. The
        ''' comparison is ordinal, so "a" to "A" does require one.
        ''' </summary>
        Friend Shared Function RequiresLayoutInvalidation(ByVal oldText As String, ByVal newText As String) _
            As Boolean

            Return Not String.Equals(If(oldText, String.Empty),
                                     If(newText, String.Empty),
                                     StringComparison.Ordinal)
        End Function

    End Class

End Namespace
