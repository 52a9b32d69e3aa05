Namespace Layout

    ''' <summary>
    ''' Resolver-owned geometry contracts for component families whose root
    ''' surface consumes theme, state, and responsive layout facts.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceLayoutKind

        ''' <summary>
        ''' Shared header/body/footer panel shell.
        ''' </summary>
        PanelShell

        ''' <summary>
        ''' Shared elevated card surface.
        ''' </summary>
        Card

        ''' <summary>
        ''' Shared caption-driven container surface.
        ''' </summary>
        GroupBox

        ''' <summary>
        ''' Shared color picker root surface.
        ''' </summary>
        ColorPicker

    End Enum

End Namespace
