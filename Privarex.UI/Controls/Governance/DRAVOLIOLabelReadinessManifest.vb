' Holds six fixed readiness flags for the label control and reduces them to one verdict. Status
' checks the flags in a set order and returns the first blocking reason it meets. When several
' flags are False, only the earliest one in that order is reported. IsReady is True only when
' Status is Ready. CreateCurrent sets every flag True, so its instance reports Ready.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Controls.Governance
    Friend NotInheritable Class DRAVOLIOLabelReadinessManifest

        ''' <summary>
        ''' Flags are stored as given and are read-only afterwards, so Status gives the same answer
        ''' on every read.
        ''' </summary>
        Friend Sub New(hasTypographyPolicy As Boolean,
                       hasThemeTextRoleRoute As Boolean,
                       hasWrappedTextPolicy As Boolean,
                       hasRtlAlignmentPolicy As Boolean,
                       hasNoAdHocTextMeasurement As Boolean,
                       hasNoPublicApiLeak As Boolean)
            Me.HasTypographyPolicy = hasTypographyPolicy
            Me.HasThemeTextRoleRoute = hasThemeTextRoleRoute
            Me.HasWrappedTextPolicy = hasWrappedTextPolicy
            Me.HasRtlAlignmentPolicy = hasRtlAlignmentPolicy
            Me.HasNoAdHocTextMeasurement = hasNoAdHocTextMeasurement
            Me.HasNoPublicApiLeak = hasNoPublicApiLeak
        End Sub

        Friend ReadOnly Property HasTypographyPolicy As Boolean
        Friend ReadOnly Property HasThemeTextRoleRoute As Boolean
        Friend ReadOnly Property HasWrappedTextPolicy As Boolean
        Friend ReadOnly Property HasRtlAlignmentPolicy As Boolean
        Friend ReadOnly Property HasNoAdHocTextMeasurement As Boolean
        Friend ReadOnly Property HasNoPublicApiLeak As Boolean

        ''' <summary>
        ''' Order decides the result. With both HasWrappedTextPolicy and HasNoPublicApiLeak False,
        ''' the answer is BlockedByMissingWrappedTextPolicy.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOLabelReadinessStatus
            Get
                If Not HasTypographyPolicy Then
                    Return DRAVOLIOLabelReadinessStatus.BlockedByMissingTypographyPolicy
                End If

                If Not HasThemeTextRoleRoute Then
                    Return DRAVOLIOLabelReadinessStatus.BlockedByMissingThemeTextRoleRoute
                End If

                If Not HasWrappedTextPolicy Then
                    Return DRAVOLIOLabelReadinessStatus.BlockedByMissingWrappedTextPolicy
                End If

                If Not HasRtlAlignmentPolicy Then
                    Return DRAVOLIOLabelReadinessStatus.BlockedByMissingRtlAlignmentPolicy
                End If

                ' The two HasNo flags pass when True, so False here yields
                ' BlockedByAdHocTextMeasurement.
                If Not HasNoAdHocTextMeasurement Then
                    Return DRAVOLIOLabelReadinessStatus.BlockedByAdHocTextMeasurement
                End If

                If Not HasNoPublicApiLeak Then
                    Return DRAVOLIOLabelReadinessStatus.BlockedByPublicApiLeak
                End If

                Return DRAVOLIOLabelReadinessStatus.Ready
            End Get
        End Property

        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Me.Status = DRAVOLIOLabelReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' Every flag is True, so this instance's Status is Ready and IsReady is True.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOLabelReadinessManifest
            Return New DRAVOLIOLabelReadinessManifest(
                hasTypographyPolicy:=True,
                hasThemeTextRoleRoute:=True,
                hasWrappedTextPolicy:=True,
                hasRtlAlignmentPolicy:=True,
                hasNoAdHocTextMeasurement:=True,
                hasNoPublicApiLeak:=True)
        End Function

    End Class
End Namespace
