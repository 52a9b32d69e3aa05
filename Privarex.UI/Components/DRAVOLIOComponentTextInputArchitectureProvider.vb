' Registers six text-input control types by returning one descriptor for each. Every descriptor
' passes the same fourteen role arguments: control category, input surface, material and
' interaction roles, control shadow, surface-family radius, border color, editable state, body
' typography, no overlay or float, text-input role and focusable. Only the generic type argument
' and the ControlKind value differ between entries, and that value tells each variant apart. The
' class holds no state, so GetComponents can be called any number of times in any order.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Values
Imports System.Collections.Generic

Namespace Components

''' <summary>
''' Friend limits use to this assembly, and NotInheritable stops subclasses from changing the list.
''' Code outside the assembly reaches these descriptors only through the
''' IMASComponentRegistrationProvider interface.
''' </summary>
Friend NotInheritable Class DRAVOLIOComponentTextInputArchitectureProvider
    Implements IMASComponentRegistrationProvider

    ''' <summary>
    ''' A new List is built on every call, so each caller gets its own collection. Adding to or
    ''' removing from the result does not change what later calls return. The declared return type
    ''' is IEnumerable, so callers should not rely on it being a List.
    ''' </summary>
    Public Function GetComponents() As IEnumerable(Of DRAVOLIOComponentDescriptor) Implements IMASComponentRegistrationProvider.GetComponents
        ' Entries are listed in this order: numeric, password, path, search, multiline, then plain
        ' text box. To add another text-input variant, copy one entry and change only the type
        ' argument and the ControlKind. That keeps its styling and focus behaviour the same as its
        ' siblings. If you change a shared role such as DRAVOLIORadiusRole.SurfaceFamily in one
        ' entry and not the others, that one control will look or behave differently from the
        ' rest. Each Create call takes fifteen arguments in a fixed order, so misplacing one would
        ' shift every role after it.
        Return New List(Of DRAVOLIOComponentDescriptor) From {
            DRAVOLIOComponentDescriptor.Create(Of DRAVOLIONumericTextBox)(
                DRAVOLIOComponentCategory.Control,
                CommonEnums.SurfaceFamily.Input,
                DRAVOLIOMaterialRole.Input,
                DRAVOLIOInteractionRole.Input,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Input,
                PrivarexUIColorRole.Border,
                PrivarexUIStateRole.Editable,
                CommonEnums.ControlKind.NumericInput,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.TextInput,
                DRAVOLIOFocusRole.Focusable),
            DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOPasswordTextBox)(
                DRAVOLIOComponentCategory.Control,
                CommonEnums.SurfaceFamily.Input,
                DRAVOLIOMaterialRole.Input,
                DRAVOLIOInteractionRole.Input,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Input,
                PrivarexUIColorRole.Border,
                PrivarexUIStateRole.Editable,
                CommonEnums.ControlKind.PasswordBox,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.TextInput,
                DRAVOLIOFocusRole.Focusable),
            DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOPathTextBox)(
                DRAVOLIOComponentCategory.Control,
                CommonEnums.SurfaceFamily.Input,
                DRAVOLIOMaterialRole.Input,
                DRAVOLIOInteractionRole.Input,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Input,
                PrivarexUIColorRole.Border,
                PrivarexUIStateRole.Editable,
                CommonEnums.ControlKind.PathTextBox,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.TextInput,
                DRAVOLIOFocusRole.Focusable),
            DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOSearchTextBox)(
                DRAVOLIOComponentCategory.Control,
                CommonEnums.SurfaceFamily.Input,
                DRAVOLIOMaterialRole.Input,
                DRAVOLIOInteractionRole.Input,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Input,
                PrivarexUIColorRole.Border,
                PrivarexUIStateRole.Editable,
                CommonEnums.ControlKind.SearchBox,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.TextInput,
                DRAVOLIOFocusRole.Focusable),
            DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOMultilineTextBox)(
                DRAVOLIOComponentCategory.Control,
                CommonEnums.SurfaceFamily.Input,
                DRAVOLIOMaterialRole.Input,
                DRAVOLIOInteractionRole.Input,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Input,
                PrivarexUIColorRole.Border,
                PrivarexUIStateRole.Editable,
                CommonEnums.ControlKind.MultilineTextBox,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.TextInput,
                DRAVOLIOFocusRole.Focusable),
            DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOTextBox)(
                DRAVOLIOComponentCategory.Control,
                CommonEnums.SurfaceFamily.Input,
                DRAVOLIOMaterialRole.Input,
                DRAVOLIOInteractionRole.Input,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Input,
                PrivarexUIColorRole.Border,
                PrivarexUIStateRole.Editable,
                CommonEnums.ControlKind.TextBox,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.TextInput,
                DRAVOLIOFocusRole.Focusable)
        }
    End Function
End Class

End Namespace
