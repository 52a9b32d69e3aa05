' Wraps the window's tooltip manager so callers can register tooltip targets by rectangle or by
' control and get removable handles back. Manager access, except through the obsolete
' AdvancedTooltips property, goes through TooltipsCore, which first runs the owner's
' throw-if-disposed callback. This class keeps no disposal state of its own. Each registration
' returns a DRAVOLIOApplicationTooltipTarget whose Remove or Dispose unregisters that target.
Imports Privarex.UI.Controls
Imports Privarex.UI.Host
Imports SkiaSharp

Namespace Application
Public NotInheritable Class DRAVOLIOApplicationWindowTooltips
    Private ReadOnly _tooltips As DRAVOLIOTooltips
    Private ReadOnly _throwIfDisposed As Action

    Private ReadOnly Property TooltipsCore As DRAVOLIOTooltips
        Get
            ' Runs the owner's callback so a disposed window throws here before the manager is
            ' touched.
            _throwIfDisposed()
            Return _tooltips
        End Get
    End Property

    Public Property SurfaceMaterial As String
        Get
            Return TooltipsCore.SurfaceMaterial
        End Get
        Set(value As String)
            TooltipsCore.SurfaceMaterial = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the material and returns this same instance, so configuration calls can be chained.
    ''' </summary>
    Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOApplicationWindowTooltips
        SurfaceMaterial = materialKey
        Return Me
    End Function

    Friend Sub New(tooltips As DRAVOLIOTooltips, throwIfDisposed As Action)
        If tooltips Is Nothing Then Throw New ArgumentNullException(NameOf(tooltips))
        If throwIfDisposed Is Nothing Then Throw New ArgumentNullException(NameOf(throwIfDisposed))

        _tooltips = tooltips
        _throwIfDisposed = throwIfDisposed
    End Sub

    Friend Function Register(rectProvider As Func(Of SKRect), text As String) As DRAVOLIOApplicationTooltipTarget
        ' Blank text is rejected up front. Fixed text is then wrapped in a provider that returns
        ' the same string on every call, so both overloads register through the provider path.
        If String.IsNullOrWhiteSpace(text) Then Throw New ArgumentException("Tooltip text cannot be empty.", NameOf(text))
        Return Register(rectProvider, Function() text)
    End Function

    Friend Function Register(rectProvider As Func(Of SKRect), textProvider As Func(Of String)) As DRAVOLIOApplicationTooltipTarget
        If rectProvider Is Nothing Then Throw New ArgumentNullException(NameOf(rectProvider))
        If textProvider Is Nothing Then Throw New ArgumentNullException(NameOf(textProvider))

        Dim target As DRAVOLIOTooltipTarget = TooltipsCore.AddTarget(rectProvider, textProvider)
        Return New DRAVOLIOApplicationTooltipTarget(target)
    End Function

    Public Function Register(control As DRAVOLIOControlBase) As DRAVOLIOApplicationTooltipTarget
        If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))

        Dim target As DRAVOLIOTooltipTarget = TooltipsCore.AddControlTarget(control)
        Return New DRAVOLIOApplicationTooltipTarget(target)
    End Function

    Friend Function Register(control As DRAVOLIOControlBase, rectProvider As Func(Of SKRect)) As DRAVOLIOApplicationTooltipTarget
        If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
        If rectProvider Is Nothing Then Throw New ArgumentNullException(NameOf(rectProvider))

        Dim target As DRAVOLIOTooltipTarget = TooltipsCore.AddControlTarget(control, rectProvider)
        Return New DRAVOLIOApplicationTooltipTarget(target)
    End Function

    ''' <summary>
    ''' Nothing is ignored. The manager is not touched here, so removal still works after the owner
    ''' is disposed, and a handle that was already removed ignores the call.
    ''' </summary>
    Public Sub Remove(target As DRAVOLIOApplicationTooltipTarget)
        If target Is Nothing Then Return
        target.Remove()
    End Sub

    ''' <summary>
    ''' Handles from earlier registrations still report IsRegistered as True after this call,
    ''' because their own flag is unchanged.
    ''' </summary>
    Public Sub Clear()
        TooltipsCore.ClearTargets()
    End Sub

    ''' <summary>
    ''' Marked obsolete with error set to True, so code that references it fails to compile. It
    ''' returns the manager without running the disposal check.
    ''' </summary>
    <Obsolete("AdvancedTooltips is an internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services.Tooltips.Register/Remove/Clear for new SDK code.", True)>
    Friend ReadOnly Property AdvancedTooltips As DRAVOLIOTooltips
        Get
            Return _tooltips
        End Get
    End Property
End Class
End Namespace
