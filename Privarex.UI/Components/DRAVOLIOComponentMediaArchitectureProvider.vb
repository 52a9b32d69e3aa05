' Declares the media-family controls for the component registry by returning role descriptors
' through IMASComponentRegistrationProvider.GetComponents. The array literal is evaluated again on
' each call, so each caller receives a new array holding the same descriptor contents.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Values

Namespace Components
''' <summary>
''' The class has no fields or state, is visible only inside its assembly and cannot be subclassed.
''' </summary>
Friend NotInheritable Class DRAVOLIOComponentMediaArchitectureProvider
    Implements IMASComponentRegistrationProvider

    ''' <summary>
    ''' Only DRAVOLIOImageViewer is registered here; another media control needs its own descriptor in
    ''' this array.
    ''' </summary>
    Public Function GetComponents() As IEnumerable(Of DRAVOLIOComponentDescriptor) Implements IMASComponentRegistrationProvider.GetComponents
        ' The arguments are positional, so their order must match the parameters of
        ' DRAVOLIOComponentDescriptor.Create; swapping two roles of the same enum type would still
        ' compile. The values mark the viewer as focusable, taking pointer and keyboard input,
        ' with no overlay or float role.
        Return {
            DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOImageViewer)(DRAVOLIOComponentCategory.Control,
                                                            CommonEnums.SurfaceFamily.Media,
                                                            DRAVOLIOMaterialRole.Panel,
                                                            DRAVOLIOInteractionRole.Composite,
                                                            DRAVOLIOShadowRole.Floating,
                                                            DRAVOLIORadiusRole.SurfaceFamily,
                                                            PrivarexUISurfaceRole.Panel,
                                                            PrivarexUIColorRole.TextBody,
                                                            PrivarexUIStateRole.Interactive,
                                                            CommonEnums.ControlKind.ImageViewer,
                                                            DRAVOLIOTypographyRole.Body,
                                                            DRAVOLIOOverlayRole.None,
                                                            DRAVOLIOFloatRole.None,
                                                            DRAVOLIOInputRole.PointerAndKeyboard,
                                                            DRAVOLIOFocusRole.Focusable)
        }
    End Function
End Class
End Namespace
