' Input field theme: surface, border, text and state parts, plus separate parts for search,
' password and numeric inputs. All seven are read-only typed theme objects, and the contract is
' marked Advanced for editor browsing.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASInputTheme

        ReadOnly Property Surface As DRAVOLIOInputSurfaceTheme
        ReadOnly Property Border As DRAVOLIOInputBorderTheme
        ReadOnly Property Text As DRAVOLIOInputTextTheme
        ReadOnly Property States As DRAVOLIOInputStateTheme
        ReadOnly Property Search As DRAVOLIOInputSearchTheme
        ReadOnly Property Password As DRAVOLIOInputPasswordTheme
        ReadOnly Property Numeric As DRAVOLIOInputNumericTheme

    End Interface
End Namespace
