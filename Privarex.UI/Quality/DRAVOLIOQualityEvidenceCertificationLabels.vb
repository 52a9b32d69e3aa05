' Maps a certification kind to its display label. Only GateCertified yields GATE-CERTIFIED, and
' every other value, including undefined enum values, falls through to DECLARED-ONLY.
Namespace Quality
    Friend Module DRAVOLIOQualityEvidenceCertificationLabels
        Friend Const DeclaredOnlyLabel As String = "DECLARED-ONLY"
        Friend Const GateCertifiedLabel As String = "GATE-CERTIFIED"

        Friend Function Resolve(kind As DRAVOLIOQualityEvidenceCertificationKind) As String
            Select Case kind
                Case DRAVOLIOQualityEvidenceCertificationKind.GateCertified
                    Return GateCertifiedLabel
                Case Else
                    Return DeclaredOnlyLabel
            End Select
        End Function
    End Module
End Namespace
