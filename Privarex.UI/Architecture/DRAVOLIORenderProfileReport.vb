' Builds a plain-text report listing each registered component's type name with the render layers
' of its resolved profile, followed by a total. Entries are numbered in the order the registry
' enumerates them.
Option Strict On
Option Explicit On

Imports System.Text

Namespace Architecture

    Friend NotInheritable Class DRAVOLIORenderProfileReport

        Private Sub New()
        End Sub

        Friend Shared Function BuildReport() As String
            Dim sb As New StringBuilder()
            ' Counts components as they are written and serves as both the 1-based entry number
            ' and the final total. For example, three components print 1., 2., 3. and then Total
            ' profiles: 3, while an empty registry prints only the header and Total profiles: 0.
            Dim index As Integer = 0

            sb.AppendLine("DRAVOLIO Render Profile Report")
            sb.AppendLine("=========================")
            sb.AppendLine()

            For Each descriptor As DRAVOLIOComponentDescriptor In DRAVOLIOComponentRegistry.Components
                index += 1

                Dim profile As DRAVOLIORenderProfile = DRAVOLIORenderProfileResolver.Resolve(descriptor)

                sb.AppendLine(index.ToString() & ". " & descriptor.ComponentType.Name)
                sb.AppendLine("   Layers: " & profile.ToString())
                sb.AppendLine()
            Next

            sb.AppendLine("Total profiles: " & index.ToString())

            Return sb.ToString()
        End Function

    End Class

End Namespace
