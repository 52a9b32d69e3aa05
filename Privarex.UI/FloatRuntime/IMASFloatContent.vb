' Content a float hosts: a name, plus calls to attach and detach its session.
Namespace FloatRuntime

    Friend Interface IMASFloatContent

        ReadOnly Property Name As String
        Sub AttachSession(session As IMASFloatSession)
        Sub DetachSession()

    End Interface

End Namespace
