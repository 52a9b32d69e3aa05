Imports SkiaSharp
Imports Privarex.UI.Components

Namespace FloatRuntime

''' <summary>
''' Runtime settings of the file explorer float, mapped from DRAVOLIOApplicationFileExplorerOptions.
''' Empty BoundsPx lets the builder centre the panel itself.
''' </summary>
Friend NotInheritable Class DRAVOLIOFileExplorerFloatOptions

    Friend Property BoundsPx As SKRect = SKRect.Empty
    Friend Property ShowCloseButton As Boolean = True
    Friend Property UseDefaultComputerRoot As Boolean = True
    Friend Property Root As DRAVOLIOFileExplorerItem
    Friend Property InitialFolder As DRAVOLIOFileExplorerItem
    Friend Property InitialViewMode As DRAVOLIOListViewMode = DRAVOLIOListViewMode.Details
    Friend Property SearchPlaceholder As String = "Search in current folder..."
    Friend Property AcceptOnItemActivated As Boolean
    Friend Property ConfigureExplorer As Action(Of DRAVOLIOFileExplorerView)

    Friend Shared Function CreateDefault() As DRAVOLIOFileExplorerFloatOptions
        Return New DRAVOLIOFileExplorerFloatOptions()
    End Function

    ''' <summary>
    ''' The copy shares the ConfigureExplorer delegate and the item instances.
    ''' </summary>
    Friend Function Clone() As DRAVOLIOFileExplorerFloatOptions
        Return New DRAVOLIOFileExplorerFloatOptions() With {
            .BoundsPx = BoundsPx,
            .ShowCloseButton = ShowCloseButton,
            .UseDefaultComputerRoot = UseDefaultComputerRoot,
            .Root = Root,
            .InitialFolder = InitialFolder,
            .InitialViewMode = InitialViewMode,
            .SearchPlaceholder = SearchPlaceholder,
            .AcceptOnItemActivated = AcceptOnItemActivated,
            .ConfigureExplorer = ConfigureExplorer
        }
    End Function

End Class

End Namespace
