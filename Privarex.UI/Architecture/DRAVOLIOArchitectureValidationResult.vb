' Collects validation findings in insertion order and reports whether any of them is an error.
Namespace Architecture
Friend NotInheritable Class DRAVOLIOArchitectureValidationResult

    Private ReadOnly _issues As List(Of DRAVOLIOArchitectureValidationIssue)

    Friend Sub New()
        _issues = New List(Of DRAVOLIOArchitectureValidationIssue)()
    End Sub

    ''' <summary>
    ''' Returns the internal list itself, typed as read-only, so issues added later through AddIssue
    ''' are visible to anyone holding this reference.
    ''' </summary>
    Friend ReadOnly Property Issues As IReadOnlyList(Of DRAVOLIOArchitectureValidationIssue)
        Get
            Return _issues
        End Get
    End Property

    ''' <summary>
    ''' Only Error severity counts, so both an empty result and one holding only other severities
    ''' report False.
    ''' </summary>
    Friend ReadOnly Property HasErrors As Boolean
        Get
            Return _issues.Any(Function(x) x.Severity = DRAVOLIOArchitectureValidationSeverity.Error)
        End Get
    End Property

    Friend Sub AddIssue(severity As DRAVOLIOArchitectureValidationSeverity,
                        componentType As Type,
                        message As String)
        _issues.Add(New DRAVOLIOArchitectureValidationIssue(severity, componentType, message))
    End Sub

End Class
End Namespace
