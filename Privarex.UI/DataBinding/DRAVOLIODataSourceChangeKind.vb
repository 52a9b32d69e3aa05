' Kinds of change an items source can report, including batch begin and end markers. Unknown is 0.
Namespace DataBinding

    Friend Enum DRAVOLIODataSourceChangeKind
        Unknown
        Reset
        Add
        Remove
        Replace
        Move
        ItemChanged
        BatchBegin
        BatchEnd
    End Enum

End Namespace
