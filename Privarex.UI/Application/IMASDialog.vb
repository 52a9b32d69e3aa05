Namespace Application

    ''' <summary>
    ''' A dialog surface that a dialog shield can place below itself.
    ''' </summary>
    Public Interface IMASDialog
    End Interface

End Namespace
