' Holds seven fixed readiness flags for validation messages and reduces them to one status. Status
' tests the flags in a set order: presentation, tone route, icon route, form boundary, vocabulary,
' error-provider route, then API leak. It returns the blocking value for the first False flag, so
' one answer names at most one problem. IsReady is True only when every flag passes. CreateCurrent
' builds an instance with all seven flags True, so it reports Ready.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Controls.Governance
    Friend NotInheritable Class DRAVOLIOValidationMessageReadinessManifest

        ''' <summary>
        ''' Arguments are stored as given, and the read-only properties keep the resulting status
        ''' fixed.
        ''' </summary>
        Friend Sub New(hasPresentationPolicy As Boolean,
                       hasOfficialSemanticToneRoute As Boolean,
                       hasOfficialDravolioIconRoute As Boolean,
                       hasOfficialFormValidationBoundary As Boolean,
                       hasNoDuplicateValidationVocabulary As Boolean,
                       hasNoNativeErrorProviderRoute As Boolean,
                       hasNoPublicApiLeak As Boolean)
            Me.HasPresentationPolicy = hasPresentationPolicy
            Me.HasOfficialSemanticToneRoute = hasOfficialSemanticToneRoute
            Me.HasOfficialDravolioIconRoute = hasOfficialDravolioIconRoute
            Me.HasOfficialFormValidationBoundary = hasOfficialFormValidationBoundary
            Me.HasNoDuplicateValidationVocabulary = hasNoDuplicateValidationVocabulary
            Me.HasNoNativeErrorProviderRoute = hasNoNativeErrorProviderRoute
            Me.HasNoPublicApiLeak = hasNoPublicApiLeak
        End Sub

        Friend ReadOnly Property HasPresentationPolicy As Boolean
        Friend ReadOnly Property HasOfficialSemanticToneRoute As Boolean
        Friend ReadOnly Property HasOfficialDravolioIconRoute As Boolean
        Friend ReadOnly Property HasOfficialFormValidationBoundary As Boolean
        Friend ReadOnly Property HasNoDuplicateValidationVocabulary As Boolean
        Friend ReadOnly Property HasNoNativeErrorProviderRoute As Boolean
        Friend ReadOnly Property HasNoPublicApiLeak As Boolean

        ''' <summary>
        ''' Order decides the reported reason. If HasOfficialDravolioIconRoute and
        ''' HasNoDuplicateValidationVocabulary are both False, the result is
        ''' BlockedByMissingDravolioIconRoute.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOValidationMessageReadinessStatus
            Get
                If Not HasPresentationPolicy Then
                    Return DRAVOLIOValidationMessageReadinessStatus.BlockedByMissingPresentationPolicy
                End If

                If Not HasOfficialSemanticToneRoute Then
                    ' Official-prefixed flags map to status values without that prefix, so
                    ' HasOfficialSemanticToneRoute False yields BlockedByMissingSemanticToneRoute.
                    Return DRAVOLIOValidationMessageReadinessStatus.BlockedByMissingSemanticToneRoute
                End If

                If Not HasOfficialDravolioIconRoute Then
                    Return DRAVOLIOValidationMessageReadinessStatus.BlockedByMissingDravolioIconRoute
                End If

                If Not HasOfficialFormValidationBoundary Then
                    Return DRAVOLIOValidationMessageReadinessStatus.BlockedByMissingFormValidationBoundary
                End If

                ' The three HasNo flags pass when True, so False here yields
                ' BlockedByDuplicateValidationVocabulary.
                If Not HasNoDuplicateValidationVocabulary Then
                    Return DRAVOLIOValidationMessageReadinessStatus.BlockedByDuplicateValidationVocabulary
                End If

                If Not HasNoNativeErrorProviderRoute Then
                    Return DRAVOLIOValidationMessageReadinessStatus.BlockedByNativeErrorProviderRoute
                End If

                If Not HasNoPublicApiLeak Then
                    Return DRAVOLIOValidationMessageReadinessStatus.BlockedByPublicApiLeak
                End If

                Return DRAVOLIOValidationMessageReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' Reads Status each time, so all seven checks run on every call.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Me.Status = DRAVOLIOValidationMessageReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' All seven flags are True, so Status is Ready and IsReady is True.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOValidationMessageReadinessManifest
            Return New DRAVOLIOValidationMessageReadinessManifest(
                hasPresentationPolicy:=True,
                hasOfficialSemanticToneRoute:=True,
                hasOfficialDravolioIconRoute:=True,
                hasOfficialFormValidationBoundary:=True,
                hasNoDuplicateValidationVocabulary:=True,
                hasNoNativeErrorProviderRoute:=True,
                hasNoPublicApiLeak:=True)
        End Function

    End Class
End Namespace
