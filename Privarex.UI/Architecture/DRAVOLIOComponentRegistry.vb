Namespace Architecture

    ''' <summary>
    ''' The catalog of registered component descriptors and relations, collected once from the
    ''' providers of DRAVOLIOArchitectureProviderManifest in their listed order.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentRegistry

        ''' <summary>
        ''' The Lazy wrapper delays collecting until Components is first read. With the default
        ''' Lazy(Of T) thread-safety mode, CollectComponents runs once even when several threads
        ''' read at the same time, and every later read returns that same list.
        ''' </summary>
        Private Shared ReadOnly _components As New Lazy(Of IReadOnlyList(Of DRAVOLIOComponentDescriptor))(AddressOf CollectComponents)
        ''' <summary>
        ''' Relations are collected on their own schedule, so reading Components never calls the
        ''' relation providers, and reading Relations never calls the component providers.
        ''' </summary>
        Private Shared ReadOnly _relations As New Lazy(Of IReadOnlyList(Of DRAVOLIOComponentRelationDeclaration))(AddressOf CollectRelations)

        ''' <summary>
        ''' The private constructor stops the class from being created; it is used only through its
        ''' shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>Every registered descriptor, provider by provider.</summary>
        Friend Shared ReadOnly Property Components As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
            Get
                ' Each read returns the same list holding the same descriptor instances. The
                ' resolver's ReferenceEquals registration check depends on this.
                Return _components.Value
            End Get
        End Property

        ''' <summary>Every declared relation, provider by provider.</summary>
        Friend Shared ReadOnly Property Relations As IReadOnlyList(Of DRAVOLIOComponentRelationDeclaration)
            Get
                Return _relations.Value
            End Get
        End Property

        Private Shared Function CollectComponents() As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
            Dim list As New List(Of DRAVOLIOComponentDescriptor)()
            ' Providers are visited in the order the manifest returns them. A provider that
            ' returns Nothing adds nothing and does not stop the loop. Duplicate descriptors are
            ' kept as they are.
            For Each provider In DRAVOLIOArchitectureProviderManifest.GetComponentRegistrationProviders()
                Dim items = provider.GetComponents()
                If items IsNot Nothing Then list.AddRange(items)
            Next
            ' AsReadOnly wraps the list, so callers cannot add or remove entries.
            Return list.AsReadOnly()
        End Function

        Private Shared Function CollectRelations() As IReadOnlyList(Of DRAVOLIOComponentRelationDeclaration)
            Dim list As New List(Of DRAVOLIOComponentRelationDeclaration)()
            For Each provider In DRAVOLIOArchitectureProviderManifest.GetComponentRelationProviders()
                Dim items = provider.GetRelations()
                If items IsNot Nothing Then list.AddRange(items)
            Next
            Return list.AsReadOnly()
        End Function

    End Class

End Namespace
