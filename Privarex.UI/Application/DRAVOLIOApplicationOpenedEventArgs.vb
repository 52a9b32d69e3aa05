' Carries the handle of a newly opened application surface to event handlers, along with its
' surface and owner keys, which are read once at construction. The constructor rejects a null
' handle. FromFloatHandle wraps a FloatRuntime handle first and returns Nothing when that wrapping
' yields Nothing.
Imports System

Namespace Application
Public NotInheritable Class DRAVOLIOApplicationOpenedEventArgs
    Inherits EventArgs

    Private ReadOnly _Handle As DRAVOLIOApplicationSurfaceHandle
    Private ReadOnly _SurfaceKey As String
    Private ReadOnly _OwnerKey As String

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

    Friend Sub New(handle As DRAVOLIOApplicationSurfaceHandle)
        If handle Is Nothing Then Throw New ArgumentNullException("handle")
        _Handle = handle
        _SurfaceKey = handle.SurfaceKey
        _OwnerKey = handle.OwnerKey
    End Sub

    Friend Shared Function FromFloatHandle(handle As Privarex.UI.FloatRuntime.DRAVOLIOFloatHandle) As DRAVOLIOApplicationOpenedEventArgs
        Dim wrapped = DRAVOLIOApplicationSurfaceHandle.FromFloatHandle(handle)
        ' Returning Nothing here keeps the constructor's ArgumentNullException from being raised
        ' for an unmappable handle.
        If wrapped Is Nothing Then Return Nothing
        Return New DRAVOLIOApplicationOpenedEventArgs(wrapped)
    End Function
End Class
End Namespace
