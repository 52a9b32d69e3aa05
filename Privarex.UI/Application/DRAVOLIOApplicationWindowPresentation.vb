Imports Privarex.UI.Host

Namespace Application

    ''' <summary>
    ''' Presentation facade of an application window, tied to the owner form and the window's root
    ''' host for the window's lifetime.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowPresentation
        Implements IDisposable

        Private _rootHost As DRAVOLIOSkiaRootHost

        Friend Sub New(owner As Form, rootHost As DRAVOLIOSkiaRootHost)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
        End Sub

        ''' <summary>
        ''' Lets go of the form and host; the window disposes them itself.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _rootHost = Nothing
        End Sub

    End Class

End Namespace
