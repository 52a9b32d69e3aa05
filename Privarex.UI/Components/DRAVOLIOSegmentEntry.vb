Option Strict On
Option Explicit On
Option Infer Off

Imports System

Namespace Components
''' <summary>
''' One Android-style segmented-control segment entry.
''' Keeps a stable logical id plus visible label and optional host tag.
''' </summary>
Public NotInheritable Class DRAVOLIOSegmentEntry
    Public ReadOnly Property Id As String
    Public ReadOnly Property Label As String
    Public ReadOnly Property Tag As Object

    Public Sub New(id As String, label As String, Optional tag As Object = Nothing)
        ' Id and label are trimmed before validation, so Nothing or whitespace-only arguments are
        ' rejected as empty.
        Dim safeId As String = If(id, String.Empty).Trim()
        Dim safeLabel As String = If(label, String.Empty).Trim()
        If safeId.Length = 0 Then Throw New ArgumentException("Segment id cannot be empty.", NameOf(id))
        If safeLabel.Length = 0 Then Throw New ArgumentException("Segment label cannot be empty.", NameOf(label))

        Me.Id = safeId
        Me.Label = safeLabel
        ' Tag is kept as given and may be Nothing.
        Me.Tag = tag
    End Sub
End Class
End Namespace
