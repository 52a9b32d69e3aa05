Namespace Architecture

    ''' <summary>
    ''' A declared relation between two component types, such as a combo box that opens its list
    ''' popup. An external relation has a source that is not itself a registered component.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentRelationDeclaration

        Private Sub New(sourceType As Type, targetType As Type, kind As DRAVOLIOComponentRelationKind, description As String, isExternal As Boolean)
            Me.SourceType = sourceType
            Me.TargetType = targetType
            Me.Kind = kind
            Me.Description = If(description, String.Empty)
            Me.IsExternal = isExternal
        End Sub

        ''' <summary>A relation between two registered component types.</summary>
        Friend Shared Function Create(sourceType As Type, targetType As Type, kind As DRAVOLIOComponentRelationKind, description As String) As DRAVOLIOComponentRelationDeclaration
            Return New DRAVOLIOComponentRelationDeclaration(sourceType, targetType, kind, description, False)
        End Function

        ''' <summary>A relation whose source is an outside type that is not registered.</summary>
        Friend Shared Function CreateExternal(sourceType As Type, targetType As Type, kind As DRAVOLIOComponentRelationKind, description As String) As DRAVOLIOComponentRelationDeclaration
            Return New DRAVOLIOComponentRelationDeclaration(sourceType, targetType, kind, description, True)
        End Function

        Friend ReadOnly Property SourceType As Type
        Friend ReadOnly Property TargetType As Type
        Friend ReadOnly Property Kind As DRAVOLIOComponentRelationKind
        Friend ReadOnly Property Description As String
        Friend ReadOnly Property IsExternal As Boolean

        Public Overrides Function ToString() As String
            Return If(SourceType Is Nothing, "<null>", SourceType.Name) & " " & Kind.ToString() & " " &
                   If(TargetType Is Nothing, "<null>", TargetType.Name)
        End Function

    End Class

End Namespace
