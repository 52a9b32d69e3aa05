Imports Privarex.UI.Host
Imports System
Imports System.Windows.Forms

Namespace Application
''' <summary>
''' Form-level window chrome facade.
''' Chrome owns native/form visual affordances such as shadow; it is intentionally separate from Skia surface rendering and window graphic settings.
''' 窗口外壳 facade。
''' Chrome 管理原生/窗体视觉形态（例如阴影），它独立于 Skia surface 渲染和窗口图形设置。
''' </summary>
Public NotInheritable Class DRAVOLIOApplicationWindowChrome
    Implements IDisposable

    Private ReadOnly _controller As DRAVOLIOWindowChromeController

    Friend Sub New(owner As Form)
        If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
        ' The controller works on the form itself rather than the Skia surface, so the shadow is
        ' independent of surface rendering.
        _controller = New DRAVOLIOWindowChromeController(owner, "DRAVOLIOApplicationWindowChrome")
    End Sub

    ''' <summary>
    ''' These reads go straight to the controller with no disposed check of their own.
    ''' </summary>
    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return _controller.IsDisposed
        End Get
    End Property

    Public ReadOnly Property HasShadow As Boolean
        Get
            Return _controller.HasShadow
        End Get
    End Property

    ''' <summary>
    ''' Defaults are PopupSafe mode, no apply delay and no pulse fix. Returns this facade for
    ''' chaining.
    ''' </summary>
    Public Function UseSoftShadow(Optional mode As DRAVOLIOWindowShadowMode = DRAVOLIOWindowShadowMode.PopupSafe,
                                  Optional applyDelayMs As Integer = 0,
                                  Optional usePulseFix As Boolean = False) As DRAVOLIOApplicationWindowChrome
        Dim options As New DRAVOLIOWindowChromeOptions With {
            .ShadowMode = mode,
            .ApplyDelayMs = applyDelayMs,
            .UsePulseFix = usePulseFix
        }
        Return UseSoftShadow(options)
    End Function

    Friend Function UseSoftShadow(options As DRAVOLIOWindowChromeOptions) As DRAVOLIOApplicationWindowChrome
        _controller.UseSoftShadow(options)
        Return Me
    End Function

    Public Sub Apply()
        _controller.Apply()
    End Sub

    Public Sub Clear()
        _controller.Clear()
    End Sub

    ''' <summary>
    ''' Also called from DRAVOLIOApplicationWindow.Dispose when the window is torn down.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _controller.Dispose()
    End Sub
End Class
End Namespace
