Namespace FloatRuntime

    Friend Interface IMASFloatContent

        ''' <summary>
        ''' The session may be used only between AttachSession and DetachSession.
        ''' </summary>
        Sub AttachSession(session As IMASFloatSession)
        Sub DetachSession()

    End Interface

End Namespace
