' Records a star-rating control's readiness status along with the evidence flags it was derived
' from. CreateDefault reads the constant flags from DRAVOLIORatingPolicy, derives a status from
' them and passes both to the constructor. Once built, a manifest is read-only.
Namespace Components

    Friend NotInheritable Class DRAVOLIORatingReadinessManifest

        ''' <summary>
        ''' These fields are written only in the constructor and exposed through read-only
        ''' properties, so a manifest never changes after creation.
        ''' </summary>
        Private _Status As DRAVOLIORatingReadinessStatus
        Private _HasOfficialControlSurface As Boolean
        Private _HasNoReviewStoragePath As Boolean
        Private _HasNoAnalyticsPath As Boolean
        Private _HasNoFeedbackSubmissionPath As Boolean
        Private _HasNoPersistencePath As Boolean
        Private _HasNoRecommendationModelPath As Boolean

        ''' <summary>
        ''' Values are stored exactly as given, and nothing checks that the status matches the
        ''' flags. CreateDefault is where the two are made consistent.
        ''' </summary>
        Friend Sub New(
            status As DRAVOLIORatingReadinessStatus,
            hasOfficialControlSurface As Boolean,
            hasNoReviewStoragePath As Boolean,
            hasNoAnalyticsPath As Boolean,
            hasNoFeedbackSubmissionPath As Boolean,
            hasNoPersistencePath As Boolean,
            hasNoRecommendationModelPath As Boolean
        )
            _Status = status
            _HasOfficialControlSurface = hasOfficialControlSurface
            _HasNoReviewStoragePath = hasNoReviewStoragePath
            _HasNoAnalyticsPath = hasNoAnalyticsPath
            _HasNoFeedbackSubmissionPath = hasNoFeedbackSubmissionPath
            _HasNoPersistencePath = hasNoPersistencePath
            _HasNoRecommendationModelPath = hasNoRecommendationModelPath
        End Sub

        Friend ReadOnly Property Status As DRAVOLIORatingReadinessStatus
            Get
                Return _Status
            End Get
        End Property

        Friend ReadOnly Property HasOfficialControlSurface As Boolean
            Get
                Return _HasOfficialControlSurface
            End Get
        End Property

        Friend ReadOnly Property HasNoReviewStoragePath As Boolean
            Get
                Return _HasNoReviewStoragePath
            End Get
        End Property

        Friend ReadOnly Property HasNoAnalyticsPath As Boolean
            Get
                Return _HasNoAnalyticsPath
            End Get
        End Property

        Friend ReadOnly Property HasNoFeedbackSubmissionPath As Boolean
            Get
                Return _HasNoFeedbackSubmissionPath
            End Get
        End Property

        Friend ReadOnly Property HasNoPersistencePath As Boolean
            Get
                Return _HasNoPersistencePath
            End Get
        End Property

        Friend ReadOnly Property HasNoRecommendationModelPath As Boolean
            Get
                Return _HasNoRecommendationModelPath
            End Get
        End Property

        ''' <summary>
        ''' Builds the manifest from the DRAVOLIORatingPolicy flags. With every flag True as they stand,
        ''' the status is Ready.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIORatingReadinessManifest

            Dim has_official_control_surface As Boolean
            Dim has_no_review_storage_path As Boolean
            Dim has_no_analytics_path As Boolean
            Dim has_no_feedback_submission_path As Boolean
            Dim has_no_persistence_path As Boolean
            Dim has_no_recommendation_model_path As Boolean
            Dim status As DRAVOLIORatingReadinessStatus

            ' The control-surface flag is fixed to True here rather than read from the policy.
            has_official_control_surface = True
            has_no_review_storage_path = DRAVOLIORatingPolicy.HasNoReviewStoragePath()
            has_no_analytics_path = DRAVOLIORatingPolicy.HasNoAnalyticsPath()
            has_no_feedback_submission_path = DRAVOLIORatingPolicy.HasNoFeedbackSubmissionPath()
            has_no_persistence_path = DRAVOLIORatingPolicy.HasNoPersistencePath()
            has_no_recommendation_model_path = DRAVOLIORatingPolicy.HasNoRecommendationModelPath()

            ' The status starts as Ready and each failing check overwrites it. Because of this
            ' order, a later check wins over an earlier one.
            status = DRAVOLIORatingReadinessStatus.Ready

            ' A missing control surface, persistence flag or recommendation-model flag downgrades
            ' the status only to IncompleteEvidence. Any blocked status below replaces it.
            If Not has_official_control_surface OrElse
               Not has_no_persistence_path OrElse
               Not has_no_recommendation_model_path Then
                status = DRAVOLIORatingReadinessStatus.IncompleteEvidence
            End If

            If Not has_no_review_storage_path Then
                status = DRAVOLIORatingReadinessStatus.BlockedByReviewStorageLeak
            End If

            If Not has_no_analytics_path Then
                status = DRAVOLIORatingReadinessStatus.BlockedByAnalyticsLeak
            End If

            ' The feedback-submission check runs last, so it takes precedence when several flags
            ' are False. For example, if both the analytics and feedback flags were False, the
            ' status would be BlockedByFeedbackSubmissionLeak.
            If Not has_no_feedback_submission_path Then
                status = DRAVOLIORatingReadinessStatus.BlockedByFeedbackSubmissionLeak
            End If

            Return New DRAVOLIORatingReadinessManifest(
                status,
                has_official_control_surface,
                has_no_review_storage_path,
                has_no_analytics_path,
                has_no_feedback_submission_path,
                has_no_persistence_path,
                has_no_recommendation_model_path
            )
        End Function

    End Class

End Namespace
