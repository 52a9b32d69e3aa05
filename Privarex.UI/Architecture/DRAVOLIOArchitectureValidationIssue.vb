' Immutable record of one validation finding: a severity, the component type it concerns (which
' may be Nothing) and a message, all fixed at construction and exposed read-only.
Namespace Architecture
''' <summary>
''' Single architecture validation finding.
''' </summary>
Friend NotInheritable Class DRAVOLIOArchitectureValidationIssue

    Private _Severity As DRAVOLIOArchitectureValidationSeverity
    Private _ComponentType As Type
    Private _Message As String

    Friend Sub New(severity As DRAVOLIOArchitectureValidationSeverity,
                   componentType As Type,
                   message As String)
        _Severity = severity
        _ComponentType = componentType
        _Message = message
    End Sub

    Friend ReadOnly Property Severity As DRAVOLIOArchitectureValidationSeverity
        Get
            Return _Severity
        End Get
    End Property

    Friend ReadOnly Property ComponentType As Type
        Get
            Return _ComponentType
        End Get
    End Property

    Friend ReadOnly Property Message As String
        Get
            Return _Message
        End Get
    End Property

    ''' <summary>
    ''' Formats as "[Severity] Full.Type.Name -&gt; message"; for example, an Error with no type
    ''' gives "[Error] &lt;unknown&gt; -&gt; message", which is the line
    ''' DRAVOLIOArchitectureDebugger prints.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim typeName As String = If(ComponentType Is Nothing, "<unknown>", ComponentType.FullName)
        Return "[" & Severity.ToString() & "] " & typeName & " -> " & Message
    End Function

End Class
End Namespace
