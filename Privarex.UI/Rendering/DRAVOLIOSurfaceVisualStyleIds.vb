' Style key constants. The registry treats "auto" and blank keys as "platform.dialog-frame".
Option Explicit On
Option Strict On

Imports System.ComponentModel

Namespace Rendering
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOSurfaceVisualStyleIds

    Friend Const Auto As String = "auto"
    Friend Const PlatformDialogFrame As String = "platform.dialog-frame"

    Private Sub New()
    End Sub

End Class
End Namespace
