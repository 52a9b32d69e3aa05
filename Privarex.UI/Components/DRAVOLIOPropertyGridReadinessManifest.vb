' Builds and holds a readiness record for the property grid. The record is eight values passed
' once to the constructor and exposed as read-only properties. IsReady combines them into one
' verdict. CreateCurrent builds a sample snapshot through the foundation builder and checks it for
' object-property editing, Boolean editing and text editing. That outcome sets the status and two
' foundation flags, while the other five flags are fixed at True, so a record from CreateCurrent
' is ready exactly when the sample check passes.
Imports Privarex.UI.PropertyGrid

Namespace Components
    ''' <summary>Internal checklist used while visual/runtime tests are open.</summary>
#Disable Warning IDE1006
    Friend NotInheritable Class DRAVOLIOPropertyGridReadinessManifest
#Enable Warning IDE1006
        ''' <summary>
        ''' Stores each argument unchanged and checks nothing across them, so a record can carry
        ''' status Ready while IsReady is still False.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOPropertyGridReadinessStatus,
                       hasPublicControl As Boolean,
                       hasObjectInspectionFoundation As Boolean,
                       hasEditCommitFoundation As Boolean,
                       hasFriendRenderer As Boolean,
                       hasArchitectureRegistration As Boolean,
                       hasNoDemoDependency As Boolean,
                       hasNoParallelPropertySystem As Boolean)
            Me.Status = status
            Me.HasPublicControl = hasPublicControl
            Me.HasObjectInspectionFoundation = hasObjectInspectionFoundation
            Me.HasEditCommitFoundation = hasEditCommitFoundation
            Me.HasFriendRenderer = hasFriendRenderer
            Me.HasArchitectureRegistration = hasArchitectureRegistration
            Me.HasNoDemoDependency = hasNoDemoDependency
            Me.HasNoParallelPropertySystem = hasNoParallelPropertySystem
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOPropertyGridReadinessStatus
        Friend ReadOnly Property HasPublicControl As Boolean
        Friend ReadOnly Property HasObjectInspectionFoundation As Boolean
        Friend ReadOnly Property HasEditCommitFoundation As Boolean
        Friend ReadOnly Property HasFriendRenderer As Boolean
        Friend ReadOnly Property HasArchitectureRegistration As Boolean
        Friend ReadOnly Property HasNoDemoDependency As Boolean
        Friend ReadOnly Property HasNoParallelPropertySystem As Boolean

        ''' <summary>
        ''' True only when the status is Ready and all seven Boolean checks hold. AndAlso stops at
        ''' the first failing term, so a status other than Ready decides the result without reading
        ''' the flags.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOPropertyGridReadinessStatus.Ready AndAlso
                       HasPublicControl AndAlso
                       HasObjectInspectionFoundation AndAlso
                       HasEditCommitFoundation AndAlso
                       HasFriendRenderer AndAlso
                       HasArchitectureRegistration AndAlso
                       HasNoDemoDependency AndAlso
                       HasNoParallelPropertySystem
            End Get
        End Property

        Friend Shared Function CreateCurrent() As DRAVOLIOPropertyGridReadinessManifest
            Dim sample = DRAVOLIOPropertyGridFoundationBuilder.BuildSampleDeveloperToolSnapshot()
            ' A missing sample counts the same as an incomplete one. Nothing, or any of the three
            ' capability flags being False, makes this False, and the status then becomes
            ' MissingFoundation.
            Dim implementedObjectEditing = sample IsNot Nothing AndAlso
                                           sample.ReadyForObjectPropertyEditing AndAlso
                                           sample.HasBooleanEditing AndAlso
                                           sample.HasTextEditing
            Return New DRAVOLIOPropertyGridReadinessManifest(
                status:=If(implementedObjectEditing,
                           DRAVOLIOPropertyGridReadinessStatus.Ready,
                           DRAVOLIOPropertyGridReadinessStatus.MissingFoundation),
                hasPublicControl:=True,
                hasObjectInspectionFoundation:=implementedObjectEditing,
                hasEditCommitFoundation:=implementedObjectEditing,
                hasFriendRenderer:=True,
                hasArchitectureRegistration:=True,
                hasNoDemoDependency:=True,
                hasNoParallelPropertySystem:=True)
        End Function
    End Class
End Namespace
