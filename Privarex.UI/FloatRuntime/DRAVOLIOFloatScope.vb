Namespace FloatRuntime

    '#<explain-tag>
    ''' <summary>
    ''' Controls which float session is chosen when replacing the currently open element.
    ''' </summary>
    Friend Enum DRAVOLIOFloatScope
        '#</explain-tag>

        [Global]
        ''' <summary>
        ''' Global, above, is bracketed as a Visual Basic keyword and is value zero.
        ''' </summary>
        Owner
        ParentFloat
        Control
    End Enum

End Namespace
