' Holds the settings for opening a file explorer surface, with defaults set by the property
' initializers. Clone copies the options into a new instance of the same type, and ToFloatOptions
' copies the same properties into the FloatRuntime options type. Both copies are shallow: Root,
' InitialFolder and the ConfigureExplorer delegate are shared by reference with the source.
Imports SkiaSharp
Imports Privarex.UI.Components

Namespace Application
Public NotInheritable Class DRAVOLIOApplicationFileExplorerOptions
    ''' <summary>
    ''' This is Friend, so only code in this assembly sets the bounds. SKRect.Empty is the default
    ''' when nothing sets it.
    ''' </summary>
    Friend Property BoundsPx As SKRect = SKRect.Empty
    Public Property ShowCloseButton As Boolean = True
    Public Property UseDefaultComputerRoot As Boolean = True
    Public Property Root As DRAVOLIOFileExplorerItem
    Public Property InitialFolder As DRAVOLIOFileExplorerItem
    Public Property InitialViewMode As DRAVOLIOListViewMode = DRAVOLIOListViewMode.Details
    Public Property SearchPlaceholder As String = "Search in current folder..."
    Public Property AcceptOnItemActivated As Boolean = False
    Public Property ConfigureExplorer As Action(Of DRAVOLIOFileExplorerView)

    ''' <summary>
    ''' Every property must be listed here. A property added to the class but left out of this list
    ''' comes back at its default value in the clone.
    ''' </summary>
    Public Function Clone() As DRAVOLIOApplicationFileExplorerOptions
        Return New DRAVOLIOApplicationFileExplorerOptions() With {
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

    Friend Shared Function CreateDefault() As DRAVOLIOApplicationFileExplorerOptions
        Return New DRAVOLIOApplicationFileExplorerOptions()
    End Function

    ''' <summary>
    ''' This list mirrors Clone. A property missing here never reaches the FloatRuntime options.
    ''' </summary>
    Friend Function ToFloatOptions() As Privarex.UI.FloatRuntime.DRAVOLIOFileExplorerFloatOptions
        Return New Privarex.UI.FloatRuntime.DRAVOLIOFileExplorerFloatOptions() With {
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
