' Carries the details of a closed application surface to event handlers: the surface handle, the
' surface and owner keys read from it, the result and the close reason. FromFloatEventArgs builds
' one from a FloatRuntime closed event by passing the handle, the result and the close reason
' through their own mappers, and it returns Nothing when given Nothing. Each Was* flag and Failed
' compares Result.Status with a different status value, so at most one of them is true for any
' instance.
Imports System

Namespace Application
Public NotInheritable Class DRAVOLIOApplicationClosedEventArgs
    Inherits EventArgs

    Private ReadOnly _Handle As DRAVOLIOApplicationSurfaceHandle
    Private ReadOnly _SurfaceKey As String
    Private ReadOnly _OwnerKey As String
    Private ReadOnly _Result As DRAVOLIOApplicationResult
    Private ReadOnly _CloseReason As DRAVOLIOApplicationCloseReason

    Public ReadOnly Property Handle As DRAVOLIOApplicationSurfaceHandle
        Get
            Return _Handle
        End Get
    End Property

    Public ReadOnly Property SurfaceKey As String
        Get
            Return _SurfaceKey
        End Get
    End Property

    Public ReadOnly Property OwnerKey As String
        Get
            Return _OwnerKey
        End Get
    End Property

    Public ReadOnly Property Result As DRAVOLIOApplicationResult
        Get
            Return _Result
        End Get
    End Property

    Public ReadOnly Property CloseReason As DRAVOLIOApplicationCloseReason
        Get
            Return _CloseReason
        End Get
    End Property

    Public ReadOnly Property WasAccepted As Boolean
        Get
            Return Result.Status = DRAVOLIOApplicationResultStatus.Accepted
        End Get
    End Property

    Public ReadOnly Property WasCancelled As Boolean
        Get
            Return Result.Status = DRAVOLIOApplicationResultStatus.Cancelled
        End Get
    End Property

    Public ReadOnly Property WasDismissed As Boolean
        Get
            Return Result.Status = DRAVOLIOApplicationResultStatus.Dismissed
        End Get
    End Property

    Public ReadOnly Property Failed As Boolean
        Get
            Return Result.Status = DRAVOLIOApplicationResultStatus.Failed
        End Get
    End Property

    Friend Sub New(handle As DRAVOLIOApplicationSurfaceHandle,
                   result As DRAVOLIOApplicationResult,
                   closeReason As DRAVOLIOApplicationCloseReason)
        If handle Is Nothing Then Throw New ArgumentNullException("handle")
        _Handle = handle
        ' The keys are read once and stored, so SurfaceKey and OwnerKey report what the handle
        ' held when the args were built.
        _SurfaceKey = handle.SurfaceKey
        _OwnerKey = handle.OwnerKey
        ' A null result is replaced with DRAVOLIOApplicationResult.None so that the Was* and Failed
        ' properties can read Status directly.
        _Result = If(result, DRAVOLIOApplicationResult.None)
        _CloseReason = closeReason
    End Sub

    Friend Shared Function FromFloatEventArgs(args As Privarex.UI.FloatRuntime.DRAVOLIOFloatClosedEventArgs,
                                              Optional valueConverter As Func(Of Object, Object) = Nothing) As DRAVOLIOApplicationClosedEventArgs
        If args Is Nothing Then Return Nothing
        ' If the handle mapper yields Nothing for args.Handle, the constructor throws
        ' ArgumentNullException instead of returning Nothing. The optional valueConverter is
        ' handed only to the result mapper.
        Return New DRAVOLIOApplicationClosedEventArgs(
            DRAVOLIOApplicationSurfaceHandle.FromFloatHandle(args.Handle),
            DRAVOLIOApplicationResult.FromFloatResult(args.Result, valueConverter),
            DRAVOLIOApplicationSurfaceContractMapper.ToApplicationCloseReason(args.CloseReason))
    End Function
End Class
End Namespace
