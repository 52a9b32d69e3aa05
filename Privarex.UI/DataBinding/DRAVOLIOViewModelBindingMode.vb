' Binding directions. OneWayToTarget is 0, so an unset mode is one way.
Namespace DataBinding

    Friend Enum DRAVOLIOViewModelBindingMode
        OneWayToTarget
        TwoWay
        OneTime
    End Enum

End Namespace
