' Declares the Core events, which TryApplyThemeCore and RegisterCore raise first. An exception
' thrown by one of their handlers reaches the caller and stops the notifications that would follow
' it.
Namespace Theming
Partial Friend NotInheritable Class ThemeManager
    Friend Delegate Sub CurrentChangedCoreEventHandler(ByVal newTheme As IMASAppTheme)
    Friend Delegate Sub CurrentThemeChangedCoreEventHandler(ByVal sender As Object, ByVal e As CurrentThemeChangedEventArgs)
    Friend Delegate Sub ThemeRegisteredCoreEventHandler(ByVal theme As IMASAppTheme)
    Friend Shared Event CurrentChangedCore As CurrentChangedCoreEventHandler
    Friend Shared Event CurrentThemeChangedCore As CurrentThemeChangedCoreEventHandler
    Friend Shared Event ThemeRegisteredCore As ThemeRegisteredCoreEventHandler
End Class
End Namespace
