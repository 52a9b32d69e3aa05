' Declares nine sealed marker classes for floating components: context menu, drop-down menu, file
' explorer, file picker, message box, toast, popover, drawer and tooltip. Each implements
' IMASArchitecturalComponent and adds no members of its own. Because each constructor is private,
' no code outside the class can create an instance, so the types can only be used as type
' identities.
Namespace Architecture

    Friend NotInheritable Class DRAVOLIOContextMenuFloatContract
        Implements IMASArchitecturalComponent
        ''' <summary>
        ''' The private constructor prevents instantiation, and the same pattern is repeated for
        ''' every contract in this file.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIODropDownMenuFloatContract
        Implements IMASArchitecturalComponent
        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOFileExplorerFloatContract
        Implements IMASArchitecturalComponent
        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOFilePickerFloatContract
        Implements IMASArchitecturalComponent
        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOMessageBoxFloatContract
        Implements IMASArchitecturalComponent
        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOToastFloatContract
        Implements IMASArchitecturalComponent
        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOPopoverFloatContract
        Implements IMASArchitecturalComponent
        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIODrawerFloatContract
        Implements IMASArchitecturalComponent
        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOTooltipFloatContract
        Implements IMASArchitecturalComponent
        Private Sub New()
        End Sub
    End Class

End Namespace
