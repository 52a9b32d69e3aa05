Namespace PropertyGrid

    ''' <summary>
    ''' Runtime-owned display kind for a PropertyGrid value row.
    ''' </summary>
    Friend Enum DRAVOLIOPropertyGridValueKind
        ''' <summary>
        ''' Unknown is 0, so a row whose kind was never set reads Unknown.
        ''' </summary>
        Unknown
        Text
        BooleanValue
        Number
        EnumValue
        DateTimeText
        ObjectText
    End Enum

End Namespace
