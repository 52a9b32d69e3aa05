' Holds the outcome of a surface as a fixed status, an optional value and an error text, and
' converts it to and from the float runtime's result type. Factory functions build the Accepted,
' Cancelled, Dismissed and Failed outcomes, and a shared instance stands for None. FromFloatResult
' and ToFloatResult send the status through the contract mapper and carry the value and message
' across.
Namespace Application
Public NotInheritable Class DRAVOLIOApplicationResult
    ''' <summary>
    ''' One shared instance is returned both by None and by FromFloatResult when it gets Nothing, so
    ''' both give the same object.
    ''' </summary>
    Private Shared _None As DRAVOLIOApplicationResult = New DRAVOLIOApplicationResult(DRAVOLIOApplicationResultStatus.None, Nothing, String.Empty)

    Public Shared ReadOnly Property None As DRAVOLIOApplicationResult
        Get
            Return _None
        End Get
    End Property

    Public ReadOnly Property Status As DRAVOLIOApplicationResultStatus

    Public ReadOnly Property Value As Object

    Public ReadOnly Property ErrorMessage As String

    Friend Sub New(status As DRAVOLIOApplicationResultStatus, value As Object)
        ' This overload leaves ErrorMessage empty.
        Me.New(status, value, String.Empty)
    End Sub

    Friend Sub New(status As DRAVOLIOApplicationResultStatus, value As Object, errorMessage As String)
        Me.Status = status
        Me.Value = value
        ' Nothing becomes an empty string, so ErrorMessage is never Nothing; Failed(Nothing) gives
        ' an empty message.
        Me.ErrorMessage = If(errorMessage Is Nothing, String.Empty, errorMessage)
    End Sub

    Public Shared Function Accepted(value As Object) As DRAVOLIOApplicationResult
        Return New DRAVOLIOApplicationResult(DRAVOLIOApplicationResultStatus.Accepted, value, String.Empty)
    End Function

    Public Shared Function Cancelled() As DRAVOLIOApplicationResult
        Return New DRAVOLIOApplicationResult(DRAVOLIOApplicationResultStatus.Cancelled, Nothing, String.Empty)
    End Function

    Public Shared Function Dismissed() As DRAVOLIOApplicationResult
        Return New DRAVOLIOApplicationResult(DRAVOLIOApplicationResultStatus.Dismissed, Nothing, String.Empty)
    End Function

    Public Shared Function Failed(errorMessage As String) As DRAVOLIOApplicationResult
        Return New DRAVOLIOApplicationResult(DRAVOLIOApplicationResultStatus.Failed, Nothing, errorMessage)
    End Function

    Friend Shared Function FromFloatResult(result As Privarex.UI.FloatRuntime.DRAVOLIOFloatResult,
                                           Optional valueConverter As Func(Of Object, Object) = Nothing) As DRAVOLIOApplicationResult
        ' A missing float result gives None instead of throwing.
        If result Is Nothing Then
            Return None
        End If

        Dim value As Object = result.Value
        ' The converter is skipped for a Nothing value, so it never receives Nothing; an Accepted
        ' float result with Value Nothing keeps Nothing.
        If valueConverter IsNot Nothing AndAlso value IsNot Nothing Then
            value = valueConverter(value)
        End If

        ' Any float status other than the four named ones comes back as None.
        Return New DRAVOLIOApplicationResult(
            DRAVOLIOApplicationSurfaceContractMapper.ToApplicationResultStatus(result.Status),
            value,
            result.ErrorMessage)
    End Function

    Friend Function ToFloatResult() As Privarex.UI.FloatRuntime.DRAVOLIOFloatResult
        ' Value is passed as it is; no inverse of a FromFloatResult converter is applied.
        Return New Privarex.UI.FloatRuntime.DRAVOLIOFloatResult(
            DRAVOLIOApplicationSurfaceContractMapper.ToFloatResultStatus(Status),
            Value,
            ErrorMessage)
    End Function

End Class
End Namespace
