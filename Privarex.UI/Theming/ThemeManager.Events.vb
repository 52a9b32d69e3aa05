' Declares the plain-named events, raised last in each notification sequence after the Core events
' and the public handler lists. Unlike the public handlers, exceptions from these handlers reach
' the caller of TryApplyThemeCore or RegisterCore.
Namespace Theming
Partial Friend NotInheritable Class ThemeManager
    Friend Delegate Sub CurrentChangedEventHandler(ByVal newTheme As IMASAppTheme)
    Friend Delegate Sub CurrentThemeChangedEventHandler(ByVal sender As Object, ByVal e As CurrentThemeChangedEventArgs)
    Friend Delegate Sub ThemeRegisteredEventHandler(ByVal theme As IMASAppTheme)
    Friend Shared Event CurrentChanged As CurrentChangedEventHandler
    Friend Shared Event CurrentThemeChanged As CurrentThemeChangedEventHandler
    Friend Shared Event ThemeRegistered As ThemeRegisteredEventHandler
End Class
End Namespace
