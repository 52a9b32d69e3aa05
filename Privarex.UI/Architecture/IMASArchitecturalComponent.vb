Namespace Architecture

    ''' <summary>
    ''' Marks a type that takes part in the DRAVOLIO architecture: it is registered through a
    ''' component descriptor and draws from its resolved contract.
    ''' </summary>
    Friend Interface IMASArchitecturalComponent
    End Interface

End Namespace
