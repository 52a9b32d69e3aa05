Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace Output

    ''' <summary>
    ''' The answer to one export: status, failure reason, where the artifact went and what it held.
    ''' Text results carry Content; binary results carry their byte count. Text is never Nothing.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOOutputResult

        Private ReadOnly _artifactKind As DRAVOLIOOutputArtifactKind
        Private ReadOnly _format As DRAVOLIOOutputFormat
        Private ReadOnly _status As DRAVOLIOOutputOperationStatus
        Private ReadOnly _failureReason As DRAVOLIOOutputFailureReason
        Private ReadOnly _targetKind As DRAVOLIOOutputTargetKind
        Private ReadOnly _artifactPath As String
        Private ReadOnly _content As String
        ''' <summary>
        ''' Only the length of the byte array is kept; the bytes themselves are not stored.
        ''' </summary>
        Private ReadOnly _contentByteCount As Integer
        Private ReadOnly _summary As String
        Private ReadOnly _details As IReadOnlyList(Of String)

        ''' <summary>
        ''' Private, so results can be made only through the four factories below. Nothing values
        ''' become empty strings. The path and content are not trimmed, so text output keeps its
        ''' exact characters; only the summary is trimmed.
        ''' </summary>
        Private Sub New(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat, status As DRAVOLIOOutputOperationStatus, failureReason As DRAVOLIOOutputFailureReason, targetKind As DRAVOLIOOutputTargetKind, artifactPath As String, content As String, contentBytes As Byte(), summary As String, details As IEnumerable(Of String))
            _artifactKind = artifactKind
            _format = format
            _status = status
            _failureReason = failureReason
            _targetKind = targetKind
            _artifactPath = If(artifactPath, String.Empty)
            _content = If(content, String.Empty)
            ' Text results pass Nothing here, which gives 0.
            _contentByteCount = If(contentBytes Is Nothing, 0, contentBytes.Length)
            _summary = If(summary, String.Empty).Trim()
            Dim items As New List(Of String)()
            If details IsNot Nothing Then
                For Each detail As String In details
                    ' Blank or whitespace-only details are dropped and the rest are trimmed. For
                    ' example, {" a ", "", Nothing, "  "} becomes {"a"}.
                    If Not String.IsNullOrWhiteSpace(detail) Then items.Add(detail.Trim())
                Next
            End If
            _details = New ReadOnlyCollection(Of String)(items)
        End Sub

        Public ReadOnly Property ArtifactKind As DRAVOLIOOutputArtifactKind
            Get
                Return _artifactKind
            End Get
        End Property

        Public ReadOnly Property Format As DRAVOLIOOutputFormat
            Get
                Return _format
            End Get
        End Property

        Public ReadOnly Property Status As DRAVOLIOOutputOperationStatus
            Get
                Return _status
            End Get
        End Property

        Public ReadOnly Property FailureReason As DRAVOLIOOutputFailureReason
            Get
                Return _failureReason
            End Get
        End Property

        Public ReadOnly Property TargetKind As DRAVOLIOOutputTargetKind
            Get
                Return _targetKind
            End Get
        End Property

        Public ReadOnly Property Succeeded As Boolean
            Get
                ' Unsupported and Failed both give False; only the two success statuses count.
                Return _status = DRAVOLIOOutputOperationStatus.Succeeded OrElse _status = DRAVOLIOOutputOperationStatus.SucceededWithWarnings
            End Get
        End Property

        ''' <summary>The full path written, or empty for Memory targets and failures.</summary>
        Public ReadOnly Property ArtifactPath As String
            Get
                Return _artifactPath
            End Get
        End Property

        ''' <summary>The text content; empty for binary artifacts and failures.</summary>
        Public ReadOnly Property Content As String
            Get
                Return _content
            End Get
        End Property

        ''' <summary>The number of bytes of a binary artifact; 0 for text artifacts.</summary>
        Public ReadOnly Property ContentByteCount As Integer
            Get
                Return _contentByteCount
            End Get
        End Property

        Public ReadOnly Property Summary As String
            Get
                Return _summary
            End Get
        End Property

        Public ReadOnly Property Details As IReadOnlyList(Of String)
            Get
                Return _details
            End Get
        End Property

        Friend Shared Function Success(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat, targetKind As DRAVOLIOOutputTargetKind, artifactPath As String, content As String, summary As String, details As IEnumerable(Of String)) As DRAVOLIOOutputResult
            ' Text success: the failure reason is None and no bytes are given, so ContentByteCount
            ' is 0.
            Return New DRAVOLIOOutputResult(artifactKind, format, DRAVOLIOOutputOperationStatus.Succeeded, DRAVOLIOOutputFailureReason.None, targetKind, artifactPath, content, Nothing, summary, details)
        End Function

        Friend Shared Function SuccessBinary(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat, targetKind As DRAVOLIOOutputTargetKind, artifactPath As String, contentBytes As Byte(), summary As String, details As IEnumerable(Of String)) As DRAVOLIOOutputResult
            ' Binary success: the content is empty and the byte count is the array's length, so a
            ' 2048-byte PNG gives 2048.
            Return New DRAVOLIOOutputResult(artifactKind, format, DRAVOLIOOutputOperationStatus.Succeeded, DRAVOLIOOutputFailureReason.None, targetKind, artifactPath, String.Empty, contentBytes, summary, details)
        End Function

        Friend Shared Function Unsupported(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat, target As DRAVOLIOOutputTarget, reason As DRAVOLIOOutputFailureReason, summary As String, details As IEnumerable(Of String)) As DRAVOLIOOutputResult
            ' No path or content is recorded. A Nothing target is reported as Memory, so
            ' TargetKind alone cannot tell a missing target from a memory one.
            Return New DRAVOLIOOutputResult(artifactKind, format, DRAVOLIOOutputOperationStatus.Unsupported, reason, If(target Is Nothing, DRAVOLIOOutputTargetKind.Memory, target.Kind), String.Empty, String.Empty, Nothing, summary, details)
        End Function

        Friend Shared Function Failed(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat, target As DRAVOLIOOutputTarget, reason As DRAVOLIOOutputFailureReason, summary As String, details As IEnumerable(Of String)) As DRAVOLIOOutputResult
            ' Has the same shape as Unsupported except for the status. The reason is whatever the
            ' caller passes; it is not forced to differ from None.
            Return New DRAVOLIOOutputResult(artifactKind, format, DRAVOLIOOutputOperationStatus.Failed, reason, If(target Is Nothing, DRAVOLIOOutputTargetKind.Memory, target.Kind), String.Empty, String.Empty, Nothing, summary, details)
        End Function

    End Class

End Namespace
