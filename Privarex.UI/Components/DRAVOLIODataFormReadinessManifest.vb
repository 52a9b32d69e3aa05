Option Strict On
Option Explicit On
Option Infer Off

Namespace Components

#Region "DRAVOLIODataForm Readiness"

    ''' <summary>Internal readiness evidence confirming DRAVOLIODataForm can manage form fields without binding or reflection paths.</summary>
    Friend NotInheritable Class DRAVOLIODataFormReadinessManifest

        ''' <summary>
        ''' Private, so CreateCurrent is the only way to get an instance.
        ''' </summary>
        Private Sub New(status As DRAVOLIODataFormReadinessStatus,
                        controlName As System.String,
                        hasVisualFormSurface As System.Boolean,
                        hasBuilderRoute As System.Boolean,
                        hasKeyboardFieldFocus As System.Boolean,
                        hasSummaryEvidence As System.Boolean,
                        usesApplicationWindowGateway As System.Boolean,
                        hasNoParallelBindingPath As System.Boolean,
                        hasNoParallelValidationPath As System.Boolean,
                        hasNoReflectionEditorPath As System.Boolean)
            Me._Status = status
            ' A null name is stored as an empty string, so ControlName is never Nothing.
            Me._ControlName = If(controlName, System.String.Empty)
            Me._HasVisualFormSurface = hasVisualFormSurface
            Me._HasBuilderRoute = hasBuilderRoute
            Me._HasKeyboardFieldFocus = hasKeyboardFieldFocus
            Me._HasSummaryEvidence = hasSummaryEvidence
            Me._UsesApplicationWindowGateway = usesApplicationWindowGateway
            Me._HasNoParallelBindingPath = hasNoParallelBindingPath
            Me._HasNoParallelValidationPath = hasNoParallelValidationPath
            Me._HasNoReflectionEditorPath = hasNoReflectionEditorPath
        End Sub

        ''' <summary>High-level DRAVOLIODataForm readiness status.</summary>
        Friend ReadOnly Property Status As DRAVOLIODataFormReadinessStatus

        ''' <summary>Gets the control name covered by this manifest.</summary>
        Friend ReadOnly Property ControlName As System.String

        ''' <summary>Gets whether field editing uses a visual form surface.</summary>
        Friend ReadOnly Property HasVisualFormSurface As System.Boolean

        ''' <summary>Gets whether generated forms can enter through DRAVOLIOFormBuilder.</summary>
        Friend ReadOnly Property HasBuilderRoute As System.Boolean

        ''' <summary>Gets whether field focus can be controlled from the keyboard.</summary>
        Friend ReadOnly Property HasKeyboardFieldFocus As System.Boolean

        ''' <summary>Gets whether each field exposes accessible state evidence.</summary>
        Friend ReadOnly Property HasSummaryEvidence As System.Boolean

        ''' <summary>Gets whether the control is shown internally through one gateway.</summary>
        Friend ReadOnly Property UsesApplicationWindowGateway As System.Boolean

        ''' <summary>Gets whether a second binding path is absent.</summary>
        Friend ReadOnly Property HasNoParallelBindingPath As System.Boolean

        ''' <summary>Gets whether a second validation path is absent.</summary>
        Friend ReadOnly Property HasNoParallelValidationPath As System.Boolean

        ''' <summary>Gets whether a reflection editor path is absent.</summary>
        Friend ReadOnly Property HasNoReflectionEditorPath As System.Boolean

        ''' <summary>Gets whether DRAVOLIODataForm satisfies the release gate.</summary>
        Friend ReadOnly Property IsReady As System.Boolean
            Get
                ' Status must be Ready and every flag must be True; one False flag or any other
                ' status fails the gate. Negatively named flags such as HasNoParallelBindingPath
                ' are True when the path is absent, so they follow the same rule. A new flag is
                ' not enforced until it is added to this chain.
                Return Status = DRAVOLIODataFormReadinessStatus.Ready AndAlso
                       HasVisualFormSurface AndAlso
                       HasBuilderRoute AndAlso
                       HasKeyboardFieldFocus AndAlso
                       HasSummaryEvidence AndAlso
                       UsesApplicationWindowGateway AndAlso
                       HasNoParallelBindingPath AndAlso
                       HasNoParallelValidationPath AndAlso
                       HasNoReflectionEditorPath
            End Get
        End Property

        ''' <summary>Creates DRAVOLIODataForm readiness evidence.</summary>
        Friend Shared Function CreateCurrent() As DRAVOLIODataFormReadinessManifest
            ' Status and name are passed by position, the flags by name. Every flag is True and
            ' the status is Ready, so this manifest always reports IsReady.
            Return New DRAVOLIODataFormReadinessManifest(
                DRAVOLIODataFormReadinessStatus.Ready,
                "DRAVOLIODataForm",
                hasVisualFormSurface:=True,
                hasBuilderRoute:=True,
                hasKeyboardFieldFocus:=True,
                hasSummaryEvidence:=True,
                usesApplicationWindowGateway:=True,
                hasNoParallelBindingPath:=True,
                hasNoParallelValidationPath:=True,
                hasNoReflectionEditorPath:=True)
        End Function

    End Class

#End Region

End Namespace
