Option Explicit On
Option Strict On

Namespace Layout

    ''' <summary>
    ''' One tracked responsive consumer: a component layout plan and what it consumes.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOResponsiveLayoutConsumptionItem

        ''' <summary>
        ''' Stores the values as given. The auditor sets HasLayoutPlan to True and
        ''' ProtectsTinyBounds only for Locked rows, but nothing here ties the flags to Status.
        ''' </summary>
        Friend Sub New(componentName As String, kind As DRAVOLIOResponsiveLayoutConsumerKind, status As DRAVOLIOResponsiveLayoutConsumptionStatus, hasLayoutPlan As Boolean, usesResponsiveProfile As Boolean, protectsTinyBounds As Boolean, evidence As String)
            ' Nothing becomes an empty string for ComponentName and Evidence, so consumers never
            ' see Nothing in these text fields.
            Me.ComponentName = If(componentName, String.Empty)
            Me.Kind = kind
            Me.Status = status
            Me.HasLayoutPlan = hasLayoutPlan
            Me.UsesResponsiveProfile = usesResponsiveProfile
            Me.ProtectsTinyBounds = protectsTinyBounds
            Me.Evidence = If(evidence, String.Empty)
        End Sub

        Friend ReadOnly Property ComponentName As String
        Friend ReadOnly Property Kind As DRAVOLIOResponsiveLayoutConsumerKind
        Friend ReadOnly Property Status As DRAVOLIOResponsiveLayoutConsumptionStatus
        Friend ReadOnly Property HasLayoutPlan As Boolean
        Friend ReadOnly Property UsesResponsiveProfile As Boolean
        Friend ReadOnly Property ProtectsTinyBounds As Boolean
        ''' <summary>
        ''' When the auditor builds the item, this holds Plan=, Profile= and Thresholds= parts
        ''' separated by semicolons.
        ''' </summary>
        Friend ReadOnly Property Evidence As String

    End Class

End Namespace
