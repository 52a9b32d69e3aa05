' Shows toasts for an application window through a float service it owns. Every show variant
' builds DRAVOLIOToastOptions and funnels them through ShowEx into the service. The public methods
' return only the toast id, while the Friend Ex variants return a result pairing that id with the
' surface outcome. Every member except Dispose throws ObjectDisposedException once the instance is
' disposed, and Dispose also disposes the service.
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics

Namespace Application
Public NotInheritable Class DRAVOLIOApplicationWindowToasts
    Implements IDisposable

    ''' <summary>
    ''' Owned by this instance: Dispose disposes it, so it must not be shared with anything that
    ''' outlives this wrapper.
    ''' </summary>
    Private ReadOnly _service As DRAVOLIOToastFloatService
    Private _disposed As Boolean

    Friend Sub New(service As DRAVOLIOToastFloatService)
        If service Is Nothing Then Throw New ArgumentNullException(NameOf(service))
        _service = service
    End Sub

    Public Function Show(options As DRAVOLIOToastOptions) As Integer
        Return ShowEx(options).ToastId
    End Function

    Friend Function ShowEx(options As DRAVOLIOToastOptions) As DRAVOLIOApplicationToastShowResult
        ThrowIfDisposed()
        ' Starts at 0 and is passed to the service; the value it holds after the call is reported
        ' as the toast id.
        Dim toastId As Integer = 0
        Dim result As FloatRuntime.DRAVOLIOFloatShowResult = _service.ShowWithSurfaceResult(options, toastId)
        ' The float runtime's result is converted into the application-level surface result that
        ' travels alongside the id.
        Return New DRAVOLIOApplicationToastShowResult(toastId, DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(result))
    End Function

    Public Function Info(message As String, Optional title As String = "") As Integer
        Return InfoEx(message, title).ToastId
    End Function

    Friend Function InfoEx(message As String, Optional title As String = "") As DRAVOLIOApplicationToastShowResult
        ThrowIfDisposed()
        Return ShowEx(DRAVOLIOToastOptions.Info(message, title))
    End Function

    Public Function Success(message As String, Optional title As String = "") As Integer
        Return SuccessEx(message, title).ToastId
    End Function

    Friend Function SuccessEx(message As String, Optional title As String = "") As DRAVOLIOApplicationToastShowResult
        ThrowIfDisposed()
        Return ShowEx(DRAVOLIOToastOptions.Success(message, title))
    End Function

    Public Function Warning(message As String, Optional title As String = "") As Integer
        Return WarningEx(message, title).ToastId
    End Function

    Friend Function WarningEx(message As String, Optional title As String = "") As DRAVOLIOApplicationToastShowResult
        ThrowIfDisposed()
        Return ShowEx(DRAVOLIOToastOptions.Warning(message, title))
    End Function

    ''' <summary>
    ''' Failure, Error and Danger all end up using Danger toast options, so the three look the same
    ''' to the user.
    ''' </summary>
    Public Function Failure(message As String, Optional title As String = "") As Integer
        Return FailureEx(message, title).ToastId
    End Function

    Friend Function FailureEx(message As String, Optional title As String = "") As DRAVOLIOApplicationToastShowResult
        ThrowIfDisposed()
        Return ShowEx(DRAVOLIOToastOptions.Danger(message, title))
    End Function

    Public Function [Error](message As String, Optional title As String = "") As Integer
        Return ErrorEx(message, title).ToastId
    End Function

    Friend Function ErrorEx(message As String, Optional title As String = "") As DRAVOLIOApplicationToastShowResult
        ThrowIfDisposed()
        Return ShowEx(DRAVOLIOToastOptions.Danger(message, title))
    End Function

    Public Function Danger(message As String, Optional title As String = "") As Integer
        ' Goes through Failure rather than building options itself, so any change to Failure also
        ' changes Danger.
        Return Failure(message, title)
    End Function

    Friend Function DangerEx(message As String, Optional title As String = "") As DRAVOLIOApplicationToastShowResult
        Return FailureEx(message, title)
    End Function

    ''' <summary>
    ''' Returns whatever the service reports for this id.
    ''' </summary>
    Public Function Dismiss(toastId As Integer) As Boolean
        ThrowIfDisposed()
        Return _service.Dismiss(toastId)
    End Function

    Public Sub ClearAll()
        ThrowIfDisposed()
        _service.ClearAll()
    End Sub

    Public ReadOnly Property HasAnyToast As Boolean
        Get
            ThrowIfDisposed()
            Return _service.HasAnyToast
        End Get
    End Property

    Private Sub ThrowIfDisposed()
        If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationWindowToasts))
    End Sub

    ''' <summary>
    ''' Repeated calls return immediately. An exception from the service's Dispose is handed to the
    ''' silencer, and the instance stays marked disposed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True

        Try
            _service.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, category:=DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try
    End Sub
End Class

''' <summary>
''' Pairs a toast id with its surface outcome. Surface is never Nothing after construction, because
''' a missing result is replaced with a Rejected one, so IsAccepted is False when the service
''' returned nothing.
''' </summary>
Friend NotInheritable Class DRAVOLIOApplicationToastShowResult
    Friend Sub New(toastId As Integer, surface As DRAVOLIOApplicationSurfaceShowResult)
        Me.ToastId = toastId
        Me.Surface = If(surface, DRAVOLIOApplicationSurfaceShowResult.Rejected("Toast surface show did not return a result."))
    End Sub

    Friend ReadOnly Property ToastId As Integer
    Friend ReadOnly Property Surface As DRAVOLIOApplicationSurfaceShowResult

    Friend ReadOnly Property IsAccepted As Boolean
        Get
            Return Surface IsNot Nothing AndAlso Surface.IsAccepted
        End Get
    End Property
End Class

End Namespace
