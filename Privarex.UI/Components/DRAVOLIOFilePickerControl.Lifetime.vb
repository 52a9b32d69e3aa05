Namespace Components
    Partial Public NotInheritable Class DRAVOLIOFilePickerControl

    End Class
End Namespace
