Option Strict On
Option Explicit On

Imports System.Text

Namespace Architecture
    ''' <summary>
    ''' Checks that registered component contracts can be consumed at runtime: each descriptor
    ''' must name its component type, and the current theme must carry every section its surface
    ''' family draws from.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOContractConsumptionGuard

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Validates every registered descriptor and throws once with all findings together.
        ''' </summary>
        Friend Shared Sub ValidateOrThrow()
            Dim errors As New StringBuilder()

            For Each descriptor As DRAVOLIOComponentDescriptor In DRAVOLIOComponentRegistry.Components
                TryValidateDescriptor(descriptor, errors)
            Next

            If errors.Length > 0 Then
                Throw New InvalidOperationException(
                    "DRAVOLIO component contracts are not runtime-consumable with the current theme:" & Environment.NewLine &
                    errors.ToString())
            End If
        End Sub

        ''' <summary>
        ''' Appends one line per finding to errors and returns True when it appended none.
        ''' </summary>
        Friend Shared Function TryValidateDescriptor(descriptor As DRAVOLIOComponentDescriptor, errors As StringBuilder) As Boolean
            If errors Is Nothing Then Throw New ArgumentNullException(NameOf(errors))

            Dim before As Integer = errors.Length

            If descriptor Is Nothing Then
                errors.AppendLine("- A registered descriptor is Nothing.")
                Return False
            End If

            If descriptor.ComponentType Is Nothing Then
                errors.AppendLine("- A registered descriptor has no ComponentType.")
                Return False
            End If

            PrivarexUIContractRegistry.ValidateThemeForDescriptor(descriptor, errors)
            Return errors.Length = before
        End Function

    End Class
End Namespace
