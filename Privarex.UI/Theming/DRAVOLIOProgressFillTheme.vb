' Groups four fill-state themes for a progress bar, named Normal, Success, Warning and Danger,
' into one read-only structure.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOProgressFillTheme

        Friend ReadOnly Normal As ProgressFillStateTheme
        Friend ReadOnly Success As ProgressFillStateTheme
        Friend ReadOnly Warning As ProgressFillStateTheme
        Friend ReadOnly Danger As ProgressFillStateTheme

        ''' <summary>
        ''' Because this is a Structure, Nothing or a default instance skips this constructor and
        ''' leaves all four states at their defaults. Copying the value copies all twelve colors of
        ''' the four nested states.
        ''' </summary>
        Friend Sub New(normalState As ProgressFillStateTheme,
                       successState As ProgressFillStateTheme,
                       warningState As ProgressFillStateTheme,
                       dangerState As ProgressFillStateTheme)

            Me.Normal = normalState
            Me.Success = successState
            Me.Warning = warningState
            Me.Danger = dangerState

        End Sub

    End Structure
End Namespace
