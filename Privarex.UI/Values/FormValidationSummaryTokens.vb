Namespace Values

    ''' <summary>
    ''' Height of the form validation summary: the 12 dip content inset on both ends, the 34 dip
    ''' header, the 32 dip metric band, an 8 dip gap and one 28 dip row per message.
    ''' </summary>
    Friend NotInheritable Class FormValidationSummaryTokens

        Private Const ContentInsetDip As Single = 12.0F
        Private Const HeaderHeightDip As Single = 34.0F
        Private Const MetricBandHeightDip As Single = 32.0F
        Private Const MessageGapDip As Single = 8.0F
        Private Const MessageRowHeightDip As Single = 28.0F

        Private Sub New()
        End Sub

        ''' <summary>A negative count counts as none; 0 messages give 98 dip, each message adds 28.</summary>
        Friend Shared Function ResolveDesiredHeightDip(messageCount As Integer) As Single
            Return ContentInsetDip * 2.0F + HeaderHeightDip + MetricBandHeightDip + MessageGapDip +
                   Math.Max(0, messageCount) * MessageRowHeightDip
        End Function

    End Class

End Namespace
