' Holds five fixed readiness flags for the title control and reduces them to one verdict. Status
' walks the flags in a set order and returns the blocking reason for the first False flag. Later
' failures stay hidden until the earlier ones pass. IsReady compares Status with Ready.
' CreateCurrent passes True for every flag, so it reports Ready.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Controls.Governance
    Friend NotInheritable Class DRAVOLIOTitleReadinessManifest

        ''' <summary>
        ''' Values are stored unchanged; the properties are read-only, so the verdict cannot change
        ''' after construction.
        ''' </summary>
        Friend Sub New(hasTitleTypographyPolicy As Boolean,
                       hasSeparatorPolicy As Boolean,
                       hasRtlShapedTextRoute As Boolean,
                       hasThemeHierarchyRoute As Boolean,
                       hasNoPublicApiLeak As Boolean)
            Me.HasTitleTypographyPolicy = hasTitleTypographyPolicy
            Me.HasSeparatorPolicy = hasSeparatorPolicy
            Me.HasRtlShapedTextRoute = hasRtlShapedTextRoute
            Me.HasThemeHierarchyRoute = hasThemeHierarchyRoute
            Me.HasNoPublicApiLeak = hasNoPublicApiLeak
        End Sub

        Friend ReadOnly Property HasTitleTypographyPolicy As Boolean
        Friend ReadOnly Property HasSeparatorPolicy As Boolean
        Friend ReadOnly Property HasRtlShapedTextRoute As Boolean
        Friend ReadOnly Property HasThemeHierarchyRoute As Boolean
        Friend ReadOnly Property HasNoPublicApiLeak As Boolean

        ''' <summary>
        ''' Example: with HasSeparatorPolicy and HasThemeHierarchyRoute both False, the result is
        ''' BlockedByMissingSeparatorPolicy, because the separator check runs first.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOTitleReadinessStatus
            Get
                If Not HasTitleTypographyPolicy Then
                    Return DRAVOLIOTitleReadinessStatus.BlockedByMissingTitleTypographyPolicy
                End If

                If Not HasSeparatorPolicy Then
                    Return DRAVOLIOTitleReadinessStatus.BlockedByMissingSeparatorPolicy
                End If

                If Not HasRtlShapedTextRoute Then
                    Return DRAVOLIOTitleReadinessStatus.BlockedByMissingRtlShapedTextRoute
                End If

                If Not HasThemeHierarchyRoute Then
                    Return DRAVOLIOTitleReadinessStatus.BlockedByMissingThemeHierarchyRoute
                End If

                ' HasNoPublicApiLeak passes when True; False blocks with BlockedByPublicApiLeak.
                If Not HasNoPublicApiLeak Then
                    Return DRAVOLIOTitleReadinessStatus.BlockedByPublicApiLeak
                End If

                Return DRAVOLIOTitleReadinessStatus.Ready
            End Get
        End Property

        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Me.Status = DRAVOLIOTitleReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' Every flag is True, so Status is Ready and IsReady is True.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOTitleReadinessManifest
            Return New DRAVOLIOTitleReadinessManifest(
                hasTitleTypographyPolicy:=True,
                hasSeparatorPolicy:=True,
                hasRtlShapedTextRoute:=True,
                hasThemeHierarchyRoute:=True,
                hasNoPublicApiLeak:=True)
        End Function

    End Class
End Namespace
