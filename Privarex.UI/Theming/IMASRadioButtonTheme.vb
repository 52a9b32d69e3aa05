' Radio button theme, split like the check box theme into text and selection parts.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASRadioButtonTheme

        ReadOnly Property Text As DRAVOLIORadioButtonTextTheme
        ReadOnly Property Selection As DRAVOLIORadioButtonSelectionTheme

    End Interface
End Namespace
