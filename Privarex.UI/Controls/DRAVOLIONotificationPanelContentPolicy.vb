' Shared helpers for a notification panel. They trim and cap text lengths, map tones, limit the
' visible row count, build the count label and decide text direction. The class cannot be
' instantiated. It also exposes three constant flags that the readiness manifest reads.
Imports System.Globalization
Imports Privarex.UI.Controls
Imports Privarex.UI.Localization

Namespace Controls

    Friend NotInheritable Class DRAVOLIONotificationPanelContentPolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The title and message caps are 96 and 180 characters, and each has a caller-supplied
        ''' fallback. Timestamp and action text are capped at 28 and 32 characters and fall back to
        ''' an empty string.
        ''' </summary>
        Friend Shared Function NormalizeTitle(ByVal value As String, ByVal fallback As String) As String
            Return NormalizeText(value, fallback, 96)
        End Function

        Friend Shared Function NormalizeMessage(ByVal value As String, ByVal fallback As String) As String
            Return NormalizeText(value, fallback, 180)
        End Function

        Friend Shared Function NormalizeTimestampText(ByVal value As String) As String
            Return NormalizeText(value, String.Empty, 28)
        End Function

        Friend Shared Function NormalizeActionText(ByVal value As String) As String
            Return NormalizeText(value, String.Empty, 32)
        End Function

        ''' <summary>
        ''' Any value outside the five named tones, such as an unnamed integer cast to the enum,
        ''' becomes Info.
        ''' </summary>
        Friend Shared Function NormalizeTone(ByVal value As DRAVOLIOToastTone) As DRAVOLIOToastTone
            Select Case value
                Case DRAVOLIOToastTone.Neutral,
                     DRAVOLIOToastTone.Info,
                     DRAVOLIOToastTone.Success,
                     DRAVOLIOToastTone.Warning,
                     DRAVOLIOToastTone.Danger
                    Return value
                Case Else
                    Return DRAVOLIOToastTone.Info
            End Select
        End Function

        Friend Shared Function NormalizeVisibleRows(
            ByVal itemCount As Integer,
            ByVal availableRows As Integer
        ) As Integer

            ' At most four rows are shown. For example, 10 items with 3 available rows gives 3; 2
            ' items with 0 available rows treats the rows as 1 and gives 1; and 0 items gives 0
            ' whatever the rows.
            Dim safeAvailableRows = Math.Max(1, availableRows)
            If itemCount <= 0 Then Return 0
            Return Math.Min(Math.Min(itemCount, 4), safeAvailableRows)
        End Function

        Friend Shared Function ResolveCountText(
            ByVal itemCount As Integer,
            ByVal unreadCount As Integer
        ) As String

            ' Unread count takes priority: 3 unread shows "3 unread", and 0 unread with 5 items
            ' shows "5 total". Digits use the invariant culture, while the words are fixed
            ' English.
            If unreadCount > 0 Then
                Return unreadCount.ToString(CultureInfo.InvariantCulture) & " unread"
            ElseIf itemCount > 0 Then
                Return itemCount.ToString(CultureInfo.InvariantCulture) & " total"
            End If
            Return String.Empty
        End Function

        Friend Shared Function ResolveTextIsRtl(ByVal text As String) As Boolean
            ' A right-to-left UI culture decides the result on its own. Otherwise the first UTF-16
            ' character in U+0590–U+08FF, which covers the Hebrew and Arabic-family blocks, makes
            ' the text right-to-left.
            If DRAVOLIOLocalization.IsCurrentRightToLeft() Then Return True

            Dim value = If(text, String.Empty)
            For index = 0 To value.Length - 1
                Dim codePoint = AscW(value.Chars(index))
                If codePoint >= &H590 AndAlso codePoint <= &H8FF Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' These three flags are constants that DRAVOLIONotificationPanelReadinessManifest copies
        ''' into its own flags.
        ''' </summary>
        Friend Shared ReadOnly Property HasActionBoundary As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoNotificationQueueOrService As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoVirtualizationOwner As Boolean
            Get
                Return True
            End Get
        End Property

        Private Shared Function NormalizeText(
            ByVal value As String,
            ByVal fallback As String,
            ByVal maxLength As Integer
        ) As String

            ' The value is trimmed, and if nothing remains the fallback is used untrimmed. The
            ' result is then cut to maxLength; for example, "  Hi  " becomes "Hi". A maxLength of
            ' 0 or less applies no cap.
            Dim normalized = (If(value, String.Empty)).Trim()
            If normalized.Length = 0 Then normalized = If(fallback, String.Empty)
            Dim safeMaxLength = Math.Max(0, maxLength)
            If safeMaxLength > 0 AndAlso normalized.Length > safeMaxLength Then
                normalized = normalized.Substring(0, safeMaxLength)
            End If
            Return normalized
        End Function

    End Class

End Namespace
