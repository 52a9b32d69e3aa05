Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The four media regions, the control and the text parts; none may be Nothing.
    ''' </summary>
    Friend NotInheritable Class MediaThemeRecipe

        ''' <summary>
        ''' Four parameters share DRAVOLIOMediaRegionTheme, so a positional caller can swap shell,
        ''' toolbar, stage and footer without any error. Named arguments at the call site guard
        ''' against that.
        ''' </summary>
        Friend Sub New(shell As DRAVOLIOMediaRegionTheme,
                       toolbar As DRAVOLIOMediaRegionTheme,
                       stage As DRAVOLIOMediaRegionTheme,
                       footer As DRAVOLIOMediaRegionTheme,
                       control As DRAVOLIOMediaControlTheme,
                       text As DRAVOLIOMediaTextTheme)
            ' The checks run in parameter order before anything is stored. If stage and text are
            ' both Nothing, the exception names stage, and no field has been assigned.
            If shell Is Nothing Then Throw New ArgumentNullException(NameOf(shell))
            If toolbar Is Nothing Then Throw New ArgumentNullException(NameOf(toolbar))
            If stage Is Nothing Then Throw New ArgumentNullException(NameOf(stage))
            If footer Is Nothing Then Throw New ArgumentNullException(NameOf(footer))
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
            If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
            ' Assignment starts only after all six checks pass, so every field is set or the
            ' recipe is never built.
            _Shell = shell
            _Toolbar = toolbar
            _Stage = stage
            _Footer = footer
            _Control = control
            _Text = text
        End Sub

        ''' <summary>
        ''' Only the constructor writes these properties. MediaTheme relies on that and checks only
        ''' the recipe reference.
        ''' </summary>
        Friend ReadOnly Property Shell As DRAVOLIOMediaRegionTheme
        Friend ReadOnly Property Toolbar As DRAVOLIOMediaRegionTheme
        Friend ReadOnly Property Stage As DRAVOLIOMediaRegionTheme
        Friend ReadOnly Property Footer As DRAVOLIOMediaRegionTheme
        Friend ReadOnly Property Control As DRAVOLIOMediaControlTheme
        Friend ReadOnly Property Text As DRAVOLIOMediaTextTheme

    End Class
End Namespace
