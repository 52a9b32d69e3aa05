' Aggregates a pivot can compute. Sum is 0, so it is the unset default.
Namespace DataBinding

    Friend Enum DRAVOLIOPivotAggregateKind
        Sum
        Count
        Average
        Minimum
        Maximum
    End Enum

End Namespace
