Namespace Components
    ''' <summary>
    ''' Compatibility marker for older bootstrap flows.
    ''' Default relation registration is now provider-owned. Do not add registrations here; add them to the
    ''' relevant provider in Core/Architecture/DefaultRelations instead.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODefaultComponentRelationRegistration
        ''' <summary>
        ''' The type has no members and cannot be instantiated; only its name is used.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
End Namespace
