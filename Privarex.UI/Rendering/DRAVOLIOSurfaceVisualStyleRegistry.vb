' Maps style keys to surface visual styles and surface roles to architecture surface families. The
' style table is built once during type initialization, ignores case, and holds a single platform
' dialog frame style. Resolve normalizes the key, turns "auto" into that style's id and falls back
' to the same style for unknown keys. It never returns Nothing while that entry is present.
Option Explicit On
Option Strict On

Imports Privarex.UI.Values

Namespace Rendering
Friend NotInheritable Class DRAVOLIOSurfaceVisualStyleRegistry

    Private Shared ReadOnly _styles As Dictionary(Of String, DRAVOLIOSurfaceVisualStyle) = CreateDefaultStyles()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Nothing or "  " becomes "auto" and then "platform.dialog-frame". "Platform.Dialog-Frame"
    ''' matches because the table ignores case, and "unknown" misses and takes the fallback. The
    ''' fallback indexer throws KeyNotFoundException if the platform entry is ever removed.
    ''' </summary>
    Friend Shared Function Resolve(styleKey As String) As DRAVOLIOSurfaceVisualStyle
        Dim key As String = NormalizeKey(styleKey)
        If String.Equals(key, DRAVOLIOSurfaceVisualStyleIds.Auto, StringComparison.OrdinalIgnoreCase) Then
            key = DRAVOLIOSurfaceVisualStyleIds.PlatformDialogFrame
        End If

        Dim style As DRAVOLIOSurfaceVisualStyle = Nothing
        If _styles.TryGetValue(key, style) Then
            Return style
        End If

        Return _styles(DRAVOLIOSurfaceVisualStyleIds.PlatformDialogFrame)
    End Function

    ''' <summary>
    ''' Copies the registered styles into a new array and skips any Nothing values, so callers
    ''' cannot alter the table through the result.
    ''' </summary>
    Friend Shared Function RegisteredStyles() As DRAVOLIOSurfaceVisualStyle()
        Dim styles As New List(Of DRAVOLIOSurfaceVisualStyle)()
        For Each style As DRAVOLIOSurfaceVisualStyle In _styles.Values
            If style IsNot Nothing Then styles.Add(style)
        Next

        Return styles.ToArray()
    End Function

    ''' <summary>
    ''' Dialog and FilePicker share the PanelShell family, Control maps to Card, ApplicationChrome
    ''' maps to TopBar, and any role not listed gets Generic.
    ''' </summary>
    Friend Shared Function ResolveArchitectureSurfaceFamily(surfaceRole As DRAVOLIOSurfaceRole) As Privarex.UI.Values.CommonEnums.SurfaceFamily
        Select Case surfaceRole
            Case DRAVOLIOSurfaceRole.PanelShell, DRAVOLIOSurfaceRole.Dialog, DRAVOLIOSurfaceRole.FilePicker
                Return Privarex.UI.Values.CommonEnums.SurfaceFamily.PanelShell
            Case DRAVOLIOSurfaceRole.Toast
                Return Privarex.UI.Values.CommonEnums.SurfaceFamily.Toast
            Case DRAVOLIOSurfaceRole.DropDown
                Return Privarex.UI.Values.CommonEnums.SurfaceFamily.DropDown
            Case DRAVOLIOSurfaceRole.Popup
                Return Privarex.UI.Values.CommonEnums.SurfaceFamily.Fenster
            Case DRAVOLIOSurfaceRole.Card
                Return Privarex.UI.Values.CommonEnums.SurfaceFamily.Card
            Case DRAVOLIOSurfaceRole.ApplicationChrome
                Return Privarex.UI.Values.CommonEnums.SurfaceFamily.TopBar
            Case DRAVOLIOSurfaceRole.Control
                Return Privarex.UI.Values.CommonEnums.SurfaceFamily.Card
            Case Else
                Return Privarex.UI.Values.CommonEnums.SurfaceFamily.Generic
        End Select
    End Function

    Private Shared Function CreateDefaultStyles() As Dictionary(Of String, DRAVOLIOSurfaceVisualStyle)
        Dim styles As New Dictionary(Of String, DRAVOLIOSurfaceVisualStyle)(StringComparer.OrdinalIgnoreCase)
        Add(styles, New DRAVOLIOSurfaceVisualStyle(
            DRAVOLIOSurfaceVisualStyleIds.PlatformDialogFrame,
            "surface.material.platform-default",
            "platform.default",
            "platform.default",
            DRAVOLIOSurfaceRole.PanelShell,
            DRAVOLIOSurfaceVisualStyleFeatures.PlatformDialogFrame))
        Return styles
    End Function

    ''' <summary>
    ''' Keys the entry by the style's own Id and overwrites an existing entry with the same Id in
    ''' any letter case. A Nothing table or style is ignored.
    ''' </summary>
    Private Shared Sub Add(target As Dictionary(Of String, DRAVOLIOSurfaceVisualStyle), style As DRAVOLIOSurfaceVisualStyle)
        If target Is Nothing OrElse style Is Nothing Then Return
        target(style.Id) = style
    End Sub

    Private Shared Function NormalizeKey(value As String) As String
        Dim key As String = (If(value, String.Empty)).Trim()
        If key.Length = 0 Then Return DRAVOLIOSurfaceVisualStyleIds.Auto
        Return key
    End Function

End Class
End Namespace
