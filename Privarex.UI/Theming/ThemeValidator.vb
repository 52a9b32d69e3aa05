Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Checks the parts of an app theme before any of them is stored.
    ''' </summary>
    Friend NotInheritable Class ThemeValidator

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Id and display name must hold text, the version must be 1 or more, and both the
        ''' foundation and the families must be present.
        ''' </summary>
        Friend Shared Sub ValidateComposition(id As String,
                                              displayName As String,
                                              version As Integer,
                                              foundation As IMASThemeFoundation,
                                              families As IMASThemeFamilies)
            If String.IsNullOrWhiteSpace(id) Then Throw New ArgumentException("Theme id cannot be null, empty, or whitespace.", NameOf(id))
            If String.IsNullOrWhiteSpace(displayName) Then Throw New ArgumentException("Theme display name cannot be null, empty, or whitespace.", NameOf(displayName))
            If version < 1 Then Throw New ArgumentOutOfRangeException(NameOf(version), version, "Theme version must be 1 or greater.")
            If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))
            If families Is Nothing Then Throw New ArgumentNullException(NameOf(families))
        End Sub

    End Class
End Namespace
