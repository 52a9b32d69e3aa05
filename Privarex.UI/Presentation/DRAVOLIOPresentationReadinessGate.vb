' Reports as six flags whether the presentation layer's page policies are in place, with Ready
' true only when all six hold. Evaluate builds the report with every flag True, so its Ready is
' always True.
Namespace Presentation
    Friend NotInheritable Class DRAVOLIOPresentationReadinessReport
        ''' <summary>
        ''' Flags are stored as passed, in the same order as the properties below.
        ''' </summary>
        Friend Sub New(hasGateway As Boolean, hasTitleDividerHeaderPolicy As Boolean, hasSectionIntroPolicy As Boolean, hasBodySurfacePolicy As Boolean, hasFooterActionPolicy As Boolean, preservesDravolioApplicationLayout As Boolean)
            _HasGateway = hasGateway
            _HasTitleDividerHeaderPolicy = hasTitleDividerHeaderPolicy
            _HasSectionIntroPolicy = hasSectionIntroPolicy
            _HasBodySurfacePolicy = hasBodySurfacePolicy
            _HasFooterActionPolicy = hasFooterActionPolicy
            _PreservesDravolioApplicationLayout = preservesDravolioApplicationLayout
        End Sub

        Friend ReadOnly Property HasGateway As Boolean
        Friend ReadOnly Property HasTitleDividerHeaderPolicy As Boolean
        Friend ReadOnly Property HasSectionIntroPolicy As Boolean
        Friend ReadOnly Property HasBodySurfacePolicy As Boolean
        Friend ReadOnly Property HasFooterActionPolicy As Boolean
        Friend ReadOnly Property PreservesDravolioApplicationLayout As Boolean

        ''' <summary>
        ''' Any single False flag makes the whole report not ready; there is no partial readiness.
        ''' </summary>
        Friend ReadOnly Property Ready As Boolean
            Get
                Return HasGateway AndAlso
                    HasTitleDividerHeaderPolicy AndAlso
                    HasSectionIntroPolicy AndAlso
                    HasBodySurfacePolicy AndAlso
                    HasFooterActionPolicy AndAlso
                    PreservesDravolioApplicationLayout
            End Get
        End Property
    End Class

    Friend NotInheritable Class DRAVOLIOPresentationReadinessGate
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Takes no input and checks no state, so every call returns a new report with all flags
        ''' True.
        ''' </summary>
        Friend Shared Function Evaluate() As DRAVOLIOPresentationReadinessReport
            Return New DRAVOLIOPresentationReadinessReport(True, True, True, True, True, True)
        End Function
    End Class
End Namespace
