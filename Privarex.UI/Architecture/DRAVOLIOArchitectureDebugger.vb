' Builds plain-text diagnostic reports of the DRAVOLIO architecture, either for the whole registry
' or for one component type. DumpAll first prints any findings from DRAVOLIOArchitectureValidator
' and then walks DRAVOLIOComponentRegistry.Components. DumpComponent looks up a single descriptor
' through DRAVOLIOArchitectureRuntime. Both pass each descriptor to AppendDescriptor, which prints
' its declared roles and then runs DRAVOLIOArchitectureGuard's non-throwing check to report
' whether the contract resolves at runtime. Validation failures become report text rather than
' exceptions, so a report can still be produced when the registry is broken.
Imports System.Text

Namespace Architecture
''' <summary>
''' Runtime diagnostics for the DRAVOLIO architecture.
'''
''' This helper is internal on purpose.
''' </summary>
Friend NotInheritable Class DRAVOLIOArchitectureDebugger

    Private Sub New()
    End Sub

    Friend Shared Function DumpAll() As String
        Dim sb As New StringBuilder()
        sb.AppendLine("DRAVOLIO Architecture Runtime Report")
        sb.AppendLine("================================")
        sb.AppendLine()

        ' The validation section is printed only when the validator returns a result with at least
        ' one issue; a Nothing result or an empty list leaves out the section and its trailing
        ' blank line.
        Dim validation As DRAVOLIOArchitectureValidationResult = DRAVOLIOArchitectureValidator.Validate()
        If validation IsNot Nothing AndAlso validation.Issues.Count > 0 Then
            sb.AppendLine("Validation Issues")
            sb.AppendLine("-----------------")
            For Each issue As DRAVOLIOArchitectureValidationIssue In validation.Issues
                ' Null entries in the issue list are skipped without output, unlike null
                ' descriptors below, which get a placeholder line.
                If issue Is Nothing Then Continue For
                sb.AppendLine(issue.ToString())
            Next
            sb.AppendLine()
        End If

        sb.AppendLine("Registered Components")
        sb.AppendLine("---------------------")

        For Each descriptor As DRAVOLIOComponentDescriptor In DRAVOLIOComponentRegistry.Components
            ' A null registry entry is reported in place so the listing still shows the slot,
            ' instead of failing inside AppendDescriptor, which reads descriptor members without
            ' checking.
            If descriptor Is Nothing Then
                sb.AppendLine("<null descriptor>")
                Continue For
            End If
            AppendDescriptor(sb, descriptor)
        Next

        Return sb.ToString()
    End Function

    Friend Shared Function DumpComponent(componentType As Type) As String
        ' A null type is the only input that throws; every other outcome, including an
        ' unregistered type, is returned as report text.
        If componentType Is Nothing Then Throw New ArgumentNullException(NameOf(componentType))

        Dim sb As New StringBuilder()
        sb.AppendLine("DRAVOLIO Architecture Component Report")
        sb.AppendLine("=================================")
        sb.AppendLine()

        Dim descriptor As DRAVOLIOComponentDescriptor = Nothing

        If Not DRAVOLIOArchitectureRuntime.TryGetDescriptor(componentType, descriptor) Then
            sb.AppendLine("Component is not registered: " & componentType.FullName)
            Return sb.ToString()
        End If

        AppendDescriptor(sb, descriptor)

        Return sb.ToString()
    End Function

    Private Shared Sub AppendDescriptor(sb As StringBuilder, descriptor As DRAVOLIOComponentDescriptor)
        Dim typeName As String = If(descriptor.ComponentType Is Nothing, "<null>", descriptor.ComponentType.FullName)
        sb.AppendLine(typeName)

        sb.AppendLine("  Category:          " & descriptor.Category.ToString())
        sb.AppendLine("  ControlKind:       " & If(descriptor.ControlKind.HasValue, descriptor.ControlKind.Value.ToString(), "<none>"))
        sb.AppendLine("  SurfaceFamily:     " & descriptor.SurfaceFamily.ToString())
        sb.AppendLine("  MaterialRole:      " & descriptor.MaterialRole.ToString())
        sb.AppendLine("  InteractionRole:   " & descriptor.InteractionRole.ToString())
        sb.AppendLine("  ShadowRole:        " & descriptor.ShadowRole.ToString())
        sb.AppendLine("  RadiusRole:        " & descriptor.RadiusRole.ToString())
        sb.AppendLine("  TypographyRole:    " & descriptor.TypographyRole.ToString())
        sb.AppendLine("  ThemeSurfaceRole:  " & descriptor.ThemeSurfaceRole.ToString())
        sb.AppendLine("  ThemeColorRole:    " & descriptor.ThemeColorRole.ToString())
        sb.AppendLine("  ThemeStateRole:    " & descriptor.ThemeStateRole.ToString())
        sb.AppendLine("  OverlayRole:       " & descriptor.OverlayRole.ToString())
        sb.AppendLine("  InputRole:         " & descriptor.InputRole.ToString())
        sb.AppendLine("  FocusRole:         " & descriptor.FocusRole.ToString())

        Dim resolved As DRAVOLIOResolvedComponentContract = Nothing
        Dim errorMessage As String = Nothing

        ' The runtime check is skipped for a descriptor without a ComponentType; errorMessage then
        ' stays Nothing, so the report shows FAILED with Error <unknown>. TryValidateComponentType
        ' turns any exception from lookup, resolution or consistency checks into errorMessage, and
        ' on success resolved has already passed the guard's null check, so the lines below can
        ' dereference it.
        If descriptor.ComponentType IsNot Nothing AndAlso
           DRAVOLIOArchitectureGuard.TryValidateComponentType(descriptor.ComponentType, resolved, errorMessage) Then

            sb.AppendLine("  RuntimeStatus:     OK")
            sb.AppendLine("  RenderProfile:     " & If(resolved.RenderProfile Is Nothing, "<none>", resolved.RenderProfile.ToString()))
            sb.AppendLine("  Capabilities:      " & resolved.Capabilities.ToString())
            sb.AppendLine("  InteractionStates: " & resolved.InteractionStates.ToString())
        Else
            sb.AppendLine("  RuntimeStatus:     FAILED")
            sb.AppendLine("  Error:             " & If(errorMessage, "<unknown>"))
        End If

        sb.AppendLine()
    End Sub

End Class
End Namespace
