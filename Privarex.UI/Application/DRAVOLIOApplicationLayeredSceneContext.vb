' Carries the theme context and pixel size that Application-layer scene drawing needs, and
' DRAVOLIOApplicationPanelShellChrome.Draw reads its theme context and Dpi. Construction requires
' a theme context and raises negative sizes to 0, so WidthPx and HeightPx are never negative; for
' example, a width of -20 is stored as 0.
Option Strict On
Option Explicit On

Imports System
Imports Privarex.UI.Theming

Namespace Application
''' <summary>
''' Application-layer advanced scene-context bridge.
''' This type stays internal and public exposure remains owned by DRAVOLIOApplicationLayeredScene.
''' </summary>
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOApplicationLayeredSceneContext
    Private ReadOnly _themeContext As DRAVOLIOThemeContext
    Private ReadOnly _width As Integer
    Private ReadOnly _height As Integer

    Friend Sub New(
        ByVal themeContext As DRAVOLIOThemeContext,
        ByVal width As Integer,
        ByVal height As Integer
    )
        If themeContext Is Nothing Then
            Throw New ArgumentNullException(NameOf(themeContext))
        End If

        _themeContext = themeContext
        _width = Math.Max(0, width)
        _height = Math.Max(0, height)
    End Sub

    Friend ReadOnly Property Dpi As Single
        Get
            ' Read from the theme context on every access rather than stored, then floored at 1,
            ' so a theme dpi of 0.75 reads as 1.
            Return Math.Max(1.0F, _themeContext.Dpi)
        End Get
    End Property

    Friend ReadOnly Property WidthPx As Integer
        Get
            Return _width
        End Get
    End Property

    Friend ReadOnly Property HeightPx As Integer
        Get
            Return _height
        End Get
    End Property

    Friend ReadOnly Property ThemeContextCore As DRAVOLIOThemeContext
        Get
            Return _themeContext
        End Get
    End Property

End Class
End Namespace
