' Theme identity: id, display name and integer version, the same three members as the public
' IMASAppTheme but Friend here.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASThemeIdentity

        ReadOnly Property Id As String
        ReadOnly Property DisplayName As String
        ReadOnly Property Version As Integer

    End Interface
End Namespace
