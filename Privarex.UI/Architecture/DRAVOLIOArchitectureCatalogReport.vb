Option Strict On
Option Explicit On

Imports System.Text

Namespace Architecture

    ''' <summary>
    ''' Plain-text developer reports over the component registry and the architecture validator.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOArchitectureCatalogReport

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated, so it is used only
        ''' through its shared report functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds the catalog report again on every call, reading the registry's current contents
        ''' into one StringBuilder that AppendCatalogReport fills.
        ''' </summary>
        Friend Shared Function BuildReport() As String
            Dim [structure] As New StringBuilder()

            AppendCatalogReport([structure])
            Return [structure].ToString()
        End Function

        ''' <summary>
        ''' Writes a title and underline, then one numbered block per registry entry listing its
        ''' type name and each role on its own line with a blank line after it, and ends with a
        ''' total. For example, a registry of three entries whose second is Nothing prints "1. …",
        ''' "2. &lt;null descriptor&gt;", "3. …" and then "Total components: 3".
        ''' </summary>
        Private Shared Sub AppendCatalogReport(sb As StringBuilder)
            sb.AppendLine("DRAVOLIO Architecture Catalog Report")
            sb.AppendLine("================================")
            sb.AppendLine()

            Dim index As Integer = 0

            ' Null entries still take a number, so the numbers match registry positions and the
            ' total includes them.
            For Each descriptor As DRAVOLIOComponentDescriptor In DRAVOLIOComponentRegistry.Components
                index += 1

                If descriptor Is Nothing Then
                    sb.AppendLine(index.ToString() & ". <null descriptor>")
                    sb.AppendLine()
                    Continue For
                End If

                ' A descriptor without a ComponentType still prints its full block, with "<null>"
                ' as its heading.
                Dim componentName As String =
                    If(descriptor.ComponentType Is Nothing, "<null>", descriptor.ComponentType.FullName)

                sb.AppendLine(index.ToString() & ". " & componentName)
                ' Each role is printed with its enum ToString, which gives the member name. The
                ' labels are padded so that all the values start in the same column.
                sb.AppendLine("   Category:          " & descriptor.Category.ToString())
                ' ControlKind is nullable; no value prints as a marker.
                sb.AppendLine("   ControlKind:       " & If(descriptor.ControlKind.HasValue, descriptor.ControlKind.Value.ToString(), "<none>"))
                sb.AppendLine("   SurfaceFamily:     " & descriptor.SurfaceFamily.ToString())
                sb.AppendLine("   MaterialRole:      " & descriptor.MaterialRole.ToString())
                sb.AppendLine("   InteractionRole:   " & descriptor.InteractionRole.ToString())
                sb.AppendLine("   ShadowRole:        " & descriptor.ShadowRole.ToString())
                sb.AppendLine("   RadiusRole:        " & descriptor.RadiusRole.ToString())
                sb.AppendLine("   TypographyRole:    " & descriptor.TypographyRole.ToString())
                sb.AppendLine("   ThemeSurfaceRole:  " & descriptor.ThemeSurfaceRole.ToString())
                sb.AppendLine("   ThemeColorRole:    " & descriptor.ThemeColorRole.ToString())
                sb.AppendLine("   ThemeStateRole:    " & descriptor.ThemeStateRole.ToString())
                sb.AppendLine("   OverlayRole:       " & descriptor.OverlayRole.ToString())
                sb.AppendLine("   FloatRole:         " & descriptor.FloatRole.ToString())
                sb.AppendLine("   InputRole:         " & descriptor.InputRole.ToString())
                sb.AppendLine("   FocusRole:         " & descriptor.FocusRole.ToString())
                sb.AppendLine()
            Next

            ' An empty registry leaves index at zero, so only the title and "Total components: 0"
            ' are written.
            sb.AppendLine("Total components: " & index.ToString())
        End Sub

        ''' <summary>
        ''' Lists each issue found by DRAVOLIOArchitectureValidator.Validate as "n. text", where the
        ''' text is the issue's own ToString, and then adds the issue count and the error flag.
        ''' </summary>
        Friend Shared Function BuildValidationReport() As String
            ' Validation is rerun on every call, not cached.
            Dim validation As DRAVOLIOArchitectureValidationResult = DRAVOLIOArchitectureValidator.Validate()
            Dim sb As New StringBuilder()

            sb.AppendLine("DRAVOLIO Architecture Validation Report")
            sb.AppendLine("==================================")
            sb.AppendLine()

            ' With no issues, the report stops early and has no totals section.
            If validation.Issues.Count = 0 Then
                sb.AppendLine("No validation issues detected.")
                Return sb.ToString()
            End If

            Dim index As Integer = 0

            For Each issue As DRAVOLIOArchitectureValidationIssue In validation.Issues
                index += 1
                sb.AppendLine(index.ToString() & ". " & issue.ToString())
            Next

            sb.AppendLine()
            ' This count comes from the same Issues collection that was numbered above, so it
            ' equals the last number listed.
            sb.AppendLine("Total issues: " & validation.Issues.Count.ToString())
            ' HasErrors is reported separately, because the issues listed may include entries that
            ' are not errors.
            sb.AppendLine("Has errors: " & validation.HasErrors.ToString())

            Return sb.ToString()
        End Function

    End Class

End Namespace
