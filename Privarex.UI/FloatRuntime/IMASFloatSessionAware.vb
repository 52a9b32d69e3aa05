' Lets an object be handed a float session and later detached from it.
Namespace FloatRuntime

    Friend Interface IMASFloatSessionAware

        Sub AttachFloatSession(session As IMASFloatSession)
        Sub DetachFloatSession()

    End Interface

End Namespace
