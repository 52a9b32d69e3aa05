Namespace FloatRuntime
    ''' <summary>
    ''' Architecture key of the file explorer's view-mode menu float ("DRAVOLIO.FileExplorer.ViewModeMenu").
    ''' Never instantiated; the type itself is the key the descriptor is registered under.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileExplorerViewModeMenuFloatContract
        Implements Privarex.UI.Architecture.IMASArchitecturalComponent

        Private Sub New()
        End Sub
    End Class
End Namespace
