Namespace Motion

''' <summary>
''' The built-in easing curves, each a cubic Bezier definition created once.
''' </summary>
Friend NotInheritable Class DRAVOLIOEasing

    ''' <summary>
    ''' Each field passes its own name through NameOf, so validation errors report the field name.
    ''' </summary>
    Friend Shared ReadOnly [Default] As New DRAVOLIOEasingDefinition(NameOf([Default]), 0.25F, 0.1F, 0.25F, 1.0F)
    ''' <summary>
    ''' Standard, EmphasizedEasing and MenuButtonTransparentContainerMorph have the same control
    ''' points (0.2, 0, 0, 1). They are separate instances, so editing one leaves the others
    ''' unchanged.
    ''' </summary>
    Friend Shared ReadOnly Standard As New DRAVOLIOEasingDefinition(NameOf(Standard), 0.2F, 0.0F, 0.0F, 1.0F)
    Friend Shared ReadOnly StandardAccelerate As New DRAVOLIOEasingDefinition(NameOf(StandardAccelerate), 0.3F, 0.0F, 1.0F, 1.0F)
    Friend Shared ReadOnly StandardDecelerate As New DRAVOLIOEasingDefinition(NameOf(StandardDecelerate), 0.0F, 0.0F, 0.0F, 1.0F)
    ''' <summary>
    ''' StationaryFast, LiquidSingleCurve and MenuButtonPath share the control points (0.4, 0, 0.2,
    ''' 1).
    ''' </summary>
    Friend Shared ReadOnly StationaryFast As New DRAVOLIOEasingDefinition(NameOf(StationaryFast), 0.4F, 0.0F, 0.2F, 1.0F)
    Friend Shared ReadOnly StationaryNormal As New DRAVOLIOEasingDefinition(NameOf(StationaryNormal), 0.4F, 0.0F, 0.4F, 1.0F)
    Friend Shared ReadOnly StationarySlow As New DRAVOLIOEasingDefinition(NameOf(StationarySlow), 0.45F, 0.0F, 0.55F, 1.0F)
    Friend Shared ReadOnly EmphasizedEasing As New DRAVOLIOEasingDefinition(NameOf(EmphasizedEasing), 0.2F, 0.0F, 0.0F, 1.0F)
    Friend Shared ReadOnly LiquidEmphasized As New DRAVOLIOEasingDefinition(NameOf(LiquidEmphasized), 0.05F, 0.7F, 0.1F, 1.0F)
    Friend Shared ReadOnly LiquidSingleCurve As New DRAVOLIOEasingDefinition(NameOf(LiquidSingleCurve), 0.4F, 0.0F, 0.2F, 1.0F)
    Friend Shared ReadOnly CriticallyDamped As New DRAVOLIOEasingDefinition(NameOf(CriticallyDamped), 0.17F, 0.89F, 0.32F, 1.0F)
    Friend Shared ReadOnly MenuButtonMorph As New DRAVOLIOEasingDefinition(NameOf(MenuButtonMorph), 0.65F, 0.0F, 0.35F, 1.0F)
    Friend Shared ReadOnly MenuButtonPath As New DRAVOLIOEasingDefinition(NameOf(MenuButtonPath), 0.4F, 0.0F, 0.2F, 1.0F)
    ''' <summary>
    ''' Both control points lie on the diagonal from (0,0) to (1,1), so progress is linear in time.
    ''' </summary>
    Friend Shared ReadOnly MenuButtonColor As New DRAVOLIOEasingDefinition(NameOf(MenuButtonColor), 0.0F, 0.0F, 1.0F, 1.0F)
    ''' <summary>
    ''' A Y1 of 1.56 makes the curve overshoot the end value before settling back at 1. IsValid
    ''' allows this because it bounds only the X values.
    ''' </summary>
    Friend Shared ReadOnly MenuButtonRotation As New DRAVOLIOEasingDefinition(NameOf(MenuButtonRotation), 0.34F, 1.56F, 0.64F, 1.0F)
    Friend Shared ReadOnly MenuButtonCloseFade As New DRAVOLIOEasingDefinition(NameOf(MenuButtonCloseFade), 0.4F, 0.0F, 1.0F, 1.0F)
    Friend Shared ReadOnly MenuButtonTransparentContainerMorph As New DRAVOLIOEasingDefinition(NameOf(MenuButtonTransparentContainerMorph), 0.2F, 0.0F, 0.0F, 1.0F)
    Friend Shared ReadOnly UndoClearHistory As New DRAVOLIOEasingDefinition(NameOf(UndoClearHistory), 0.0F, 0.0F, 0.2F, 1.0F)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Throws InvalidOperationException naming every built-in curve that is missing or invalid.
    ''' </summary>
    Friend Shared Sub ValidateRegisteredEasings()
        ' Only curves listed in this array are checked. A field added above but left out of this
        ' list is never validated.
        Dim registered As DRAVOLIOEasingDefinition() = {
            [Default], Standard, StandardAccelerate, StandardDecelerate, StationaryFast, StationaryNormal,
            StationarySlow, EmphasizedEasing, LiquidEmphasized, LiquidSingleCurve, CriticallyDamped,
            MenuButtonMorph, MenuButtonPath, MenuButtonColor, MenuButtonRotation, MenuButtonCloseFade,
            MenuButtonTransparentContainerMorph, UndoClearHistory}
        Dim invalid As New List(Of String)()
        For i As Integer = 0 To registered.Length - 1
            ' The Nothing test comes first so IsValid is never read on a null entry. A null entry
            ' has no name, so it is reported by its zero-based position, for example "#4" for
            ' StationaryFast.
            If registered(i) Is Nothing Then
                invalid.Add("#" & i.ToString(Globalization.CultureInfo.InvariantCulture))
            ElseIf Not registered(i).IsValid Then
                invalid.Add(registered(i).Name)
            End If
        Next
        ' Failures are collected before throwing, so a single exception lists every bad curve,
        ' comma-separated, in array order. An empty list means the method returns without
        ' throwing.
        If invalid.Count > 0 Then
            Throw New InvalidOperationException("Invalid easing definitions: " & String.Join(", ", invalid))
        End If
    End Sub

End Class

End Namespace
