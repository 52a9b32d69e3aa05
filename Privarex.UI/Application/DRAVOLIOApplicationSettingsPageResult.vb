' Describes the outcome of showing the settings page as a status, a message and the controls that
' were created. Shown carries the controls with an empty message. Failed carries a status and
' message with an empty control list. The constructor replaces a null control list or message with
' empty values, so readers never need a null check. Succeeded is decided from the status alone.
Imports Privarex.UI.Controls

Namespace Application

    Friend NotInheritable Class DRAVOLIOApplicationSettingsPageResult

        ''' <summary>
        ''' Never Nothing after construction; for every failure it is a zero-length read-only list.
        ''' </summary>
        Private ReadOnly _controls As IReadOnlyList(Of DRAVOLIOControlBase)

        Private _Status As DRAVOLIOApplicationSettingsPageResultStatus
        Friend ReadOnly Property Status() As DRAVOLIOApplicationSettingsPageResultStatus
            Get
                Return _Status
            End Get
        End Property

        Private _Message As String
        Friend ReadOnly Property Message() As String
            Get
                Return _Message
            End Get
        End Property

        Friend ReadOnly Property Controls() As IReadOnlyList(Of DRAVOLIOControlBase)
            Get
                Return _controls
            End Get
        End Property

        ''' <summary>
        ''' Only the Shown status counts as success, whatever the control list or message holds.
        ''' </summary>
        Friend ReadOnly Property Succeeded() As Boolean
            Get
                Return Status = DRAVOLIOApplicationSettingsPageResultStatus.Shown
            End Get
        End Property

        Friend Shared Function Shown(ByVal controls As IReadOnlyList(Of DRAVOLIOControlBase)) As DRAVOLIOApplicationSettingsPageResult
            Return New DRAVOLIOApplicationSettingsPageResult(DRAVOLIOApplicationSettingsPageResultStatus.Shown, controls, String.Empty)
        End Function

        Friend Shared Function Failed(ByVal status As DRAVOLIOApplicationSettingsPageResultStatus, ByVal message As String) As DRAVOLIOApplicationSettingsPageResult
            ' Each failure gets its own empty read-only wrapper, so no shared list is handed out.
            Return New DRAVOLIOApplicationSettingsPageResult(status, Array.AsReadOnly(Of DRAVOLIOControlBase)(New DRAVOLIOControlBase() {}), message)
        End Function

        Private Sub New(ByVal status As DRAVOLIOApplicationSettingsPageResultStatus, ByVal controls As IReadOnlyList(Of DRAVOLIOControlBase), ByVal message As String)
            _Status = status
            _controls = If(controls, Array.AsReadOnly(Of DRAVOLIOControlBase)(New DRAVOLIOControlBase() {}))
            _Message = If(message, String.Empty)
        End Sub

    End Class

End Namespace
