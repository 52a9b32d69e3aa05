' Resolves button theme parts on demand: each function takes a personality and an intent and
' returns the surface, text or interaction theme for that pair, so combinations are looked up, not
' stored as properties.
Imports System.ComponentModel
Imports Privarex.UI.Components

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASButtonTheme

        Function Surface(personality As DRAVOLIOButtonPersonality, intent As DRAVOLIOButtonIntent) As DRAVOLIOButtonSurfaceTheme
        Function Text(personality As DRAVOLIOButtonPersonality, intent As DRAVOLIOButtonIntent) As DRAVOLIOButtonTextTheme
        Function Interaction(personality As DRAVOLIOButtonPersonality, intent As DRAVOLIOButtonIntent) As DRAVOLIOButtonInteractionTheme

    End Interface
End Namespace
