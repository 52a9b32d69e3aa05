' Describes the outcome of a request to show an application surface: a status, an optional handle
' and a reason string. The constructor is private, so instances come only from the four public
' factories and the two FloatRuntime mappers. Opened and Reused carry a handle and an empty
' reason, while Queued and Rejected carry no handle and a reason. FromFloatShowResult translates a
' FloatRuntime show result status by status. Any status it does not list, or a missing result,
' becomes Rejected with a message.
Imports System
Imports System.Globalization

Namespace Application
Public NotInheritable Class DRAVOLIOApplicationSurfaceShowResult
    Private ReadOnly _Status As DRAVOLIOApplicationSurfaceShowStatus
    Private ReadOnly _Handle As DRAVOLIOApplicationSurfaceHandle
    Private ReadOnly _Reason As String

    Private Sub New(status As DRAVOLIOApplicationSurfaceShowStatus,
                    handle As DRAVOLIOApplicationSurfaceHandle,
                    reason As String)
        _Status = status
        _Handle = handle
        ' Reason is never Nothing, so callers and ToString can test it with String.IsNullOrEmpty
        ' or compare it to an empty string.
        _Reason = If(reason, String.Empty)
    End Sub

    Public ReadOnly Property Status As DRAVOLIOApplicationSurfaceShowStatus
        Get
            Return _Status
        End Get
    End Property

    Public ReadOnly Property Handle As DRAVOLIOApplicationSurfaceHandle
        Get
            Return _Handle
        End Get
    End Property

    Public ReadOnly Property Reason As String
        Get
            Return _Reason
        End Get
    End Property

    ''' <summary>
    ''' This can be False even for Opened, because FromFloatHandle may pass a handle that wraps to
    ''' Nothing into Opened.
    ''' </summary>
    Public ReadOnly Property HasHandle As Boolean
        Get
            Return Handle IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property IsAccepted As Boolean
        Get
            ' Queued counts as accepted even though it has no handle yet, so callers must check
            ' HasHandle before they use Handle.
            Return Status = DRAVOLIOApplicationSurfaceShowStatus.Opened OrElse
                   Status = DRAVOLIOApplicationSurfaceShowStatus.Queued OrElse
                   Status = DRAVOLIOApplicationSurfaceShowStatus.Reused
        End Get
    End Property

    Public Shared Function Opened(handle As DRAVOLIOApplicationSurfaceHandle) As DRAVOLIOApplicationSurfaceShowResult
        Return New DRAVOLIOApplicationSurfaceShowResult(DRAVOLIOApplicationSurfaceShowStatus.Opened, handle, String.Empty)
    End Function

    ''' <summary>
    ''' The default text applies only when the argument is omitted. An explicit Nothing, as
    ''' FromFloatShowResult may pass, becomes an empty reason through the constructor.
    ''' </summary>
    Public Shared Function Queued(Optional reason As String = "Queued by surface policy.") As DRAVOLIOApplicationSurfaceShowResult
        Return New DRAVOLIOApplicationSurfaceShowResult(DRAVOLIOApplicationSurfaceShowStatus.Queued, Nothing, reason)
    End Function

    Public Shared Function Reused(handle As DRAVOLIOApplicationSurfaceHandle) As DRAVOLIOApplicationSurfaceShowResult
        Return New DRAVOLIOApplicationSurfaceShowResult(DRAVOLIOApplicationSurfaceShowStatus.Reused, handle, String.Empty)
    End Function

    Public Shared Function Rejected(reason As String) As DRAVOLIOApplicationSurfaceShowResult
        Return New DRAVOLIOApplicationSurfaceShowResult(DRAVOLIOApplicationSurfaceShowStatus.Rejected, Nothing, reason)
    End Function

    Friend Shared Function FromFloatShowResult(result As Privarex.UI.FloatRuntime.DRAVOLIOFloatShowResult) As DRAVOLIOApplicationSurfaceShowResult
        If result Is Nothing Then Return Rejected("FloatRuntime returned no show result.")

        ' The handle is converted once before the switch, but only the Opened and Reused branches
        ' use it. A Queued result drops any handle the FloatRuntime supplied.
        Dim handle = DRAVOLIOApplicationSurfaceHandle.FromFloatHandle(result.Handle)

        Select Case result.Status
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatShowStatus.Opened
                Return Opened(handle)
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatShowStatus.Queued
                Return Queued(result.Reason)
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatShowStatus.Reused
                Return Reused(handle)
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatShowStatus.Rejected
                Return Rejected(result.Reason)
            Case Else
                ' For example, a status value not listed above produces a Rejected result whose
                ' Reason starts with "Unsupported Float show status: " followed by the enum's
                ' ToString text.
                Return Rejected("Unsupported Float show status: " & result.Status.ToString())
        End Select
    End Function

    Friend Shared Function FromFloatHandle(handle As Privarex.UI.FloatRuntime.DRAVOLIOFloatHandle) As DRAVOLIOApplicationSurfaceShowResult
        ' A missing handle becomes Rejected. Otherwise the wrapped handle is reported as Opened.
        If handle Is Nothing Then Return Rejected("No surface handle was returned.")
        Return Opened(DRAVOLIOApplicationSurfaceHandle.FromFloatHandle(handle))
    End Function

    ''' <summary>
    ''' Reason is left out when it is empty, for example
    ''' "DRAVOLIOApplicationSurfaceShowResult(Status=Opened, HasHandle=True)".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "DRAVOLIOApplicationSurfaceShowResult(Status=" & Status.ToString() &
               ", HasHandle=" & HasHandle.ToString(CultureInfo.InvariantCulture) &
               If(String.IsNullOrEmpty(Reason), String.Empty, ", Reason=" & Reason) & ")"
    End Function
End Class
End Namespace
