Imports System.ComponentModel
Imports System.Windows.Forms
Imports Privarex.UI.Theming

Namespace Host

    ''' <summary>
    ''' Internal host contract used by rare controls that need a WinForms native control instead of
    ''' forcing that dependency into DRAVOLIOControlBase itself.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASWinFormsNativeControlHost

        ''' <summary>
        ''' Native controls are enumerated on demand. Return an empty sequence rather than Nothing
        ''' when there are none.
        ''' </summary>
        ReadOnly Property NativeControls As IEnumerable(Of Control)

        ''' <summary>
        ''' Receives the theme context and host surface so native control bounds can follow the
        ''' current layout.
        ''' </summary>
        Sub UpdateNativeControlLayout(ctx As DRAVOLIOThemeContext, hostSurface As Control)

    End Interface

End Namespace
