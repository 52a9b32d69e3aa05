Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace FormValidation
    ''' <summary>
    ''' Internal form validation snapshot.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFormValidationSummary
        ''' <summary>
        ''' Both lists are fixed at construction. Nothing entries are removed before wrapping, so
        ''' the counts and predicates below never meet Nothing.
        ''' </summary>
        Private ReadOnly _fields As IReadOnlyList(Of DRAVOLIOFormFieldState)
        Private ReadOnly _messages As IReadOnlyList(Of DRAVOLIOFormValidationMessage)

        ''' <summary>
        ''' Strings are trimmed and Nothing becomes empty. A Nothing sequence gives an empty list,
        ''' and Nothing items inside a sequence are dropped.
        ''' </summary>
        Friend Sub New(
    formName As String,
    fields As IEnumerable(Of DRAVOLIOFormFieldState),
    messages As IEnumerable(Of DRAVOLIOFormValidationMessage),
    submitCommandId As String,
    status As DRAVOLIOFormValidationStatus,
    bindingPushCount As Integer,
    sourceName As String)

            Me.FormName = Normalize(formName)
            ' ReadOnlyCollection wraps the new list that NormalizeFields builds. No other
            ' reference to that list exists, so the field list cannot change afterwards.
            _fields = New ReadOnlyCollection(Of DRAVOLIOFormFieldState)(NormalizeFields(fields))
            _messages = New ReadOnlyCollection(Of DRAVOLIOFormValidationMessage)(NormalizeMessages(messages))
            Me.SubmitCommandId = Normalize(submitCommandId)
            Me.Status = status
            ' Stored as given, with no range check.
            Me.BindingPushCount = bindingPushCount
            Me.SourceName = Normalize(sourceName)
        End Sub

        Friend ReadOnly Property FormName As String

        Friend ReadOnly Property SubmitCommandId As String

        Friend ReadOnly Property Status As DRAVOLIOFormValidationStatus

        Friend ReadOnly Property BindingPushCount As Integer

        Friend ReadOnly Property SourceName As String

        Friend ReadOnly Property Fields As IReadOnlyList(Of DRAVOLIOFormFieldState)
            Get
                Return _fields
            End Get
        End Property

        Friend ReadOnly Property Messages As IReadOnlyList(Of DRAVOLIOFormValidationMessage)
            Get
                Return _messages
            End Get
        End Property

        Friend ReadOnly Property FieldCount As Integer
            Get
                Return _fields.Count
            End Get
        End Property

        ''' <summary>
        ''' Recounted from the fields on every read rather than cached. This also applies to
        ''' DirtyFieldCount and every property built on them.
        ''' </summary>
        Friend ReadOnly Property RequiredFieldCount As Integer
            Get
                Return _fields.Where(Function([field]) [field].IsRequired).Count()
            End Get
        End Property

        Friend ReadOnly Property DirtyFieldCount As Integer
            Get
                Return _fields.Where(Function([field]) [field].IsDirty).Count()
            End Get
        End Property

        Friend ReadOnly Property MessageCount As Integer
            Get
                Return _messages.Count
            End Get
        End Property

        Friend ReadOnly Property HasRequiredFields As Boolean
            Get
                Return RequiredFieldCount > 0
            End Get
        End Property

        Friend ReadOnly Property HasValidationSummary As Boolean
            Get
                ' A form with no fields never reports a summary, whatever its status.
                Return FieldCount > 0 AndAlso Status <> DRAVOLIOFormValidationStatus.Unknown
            End Get
        End Property

        Friend ReadOnly Property IsDirty As Boolean
            Get
                Return DirtyFieldCount > 0
            End Get
        End Property

        Friend ReadOnly Property IsValid As Boolean
            Get
                ' An empty form is never valid. Any message also makes the form invalid, whether
                ' or not IsError holds for it. Example: three valid fields plus one warning
                ' message gives False.
                Return FieldCount > 0 AndAlso
               MessageCount = 0 AndAlso
               _fields.All(Function([field]) [field].IsValid)
            End Get
        End Property

        Friend ReadOnly Property ReadyForSubmit As Boolean
            Get
                ' All three must hold. Example: a submit id of "  " is trimmed to empty by the
                ' constructor, so a dirty, valid form is still not ready.
                Return IsDirty AndAlso
                       IsValid AndAlso
                       SubmitCommandId.Length > 0
            End Get
        End Property

        Friend ReadOnly Property ReadyForBusinessFormFoundation As Boolean
            Get
                ' IsValid and IsDirty are not checked here. A form with failing fields can still
                ' be ready for the foundation if it has a known status, required fields, a submit
                ' id and a source name.
                Return HasValidationSummary AndAlso
                       HasRequiredFields AndAlso
                       SubmitCommandId.Length > 0 AndAlso
                       SourceName.Length > 0 AndAlso
                       Not FieldCount < RequiredFieldCount
            End Get
        End Property

        ''' <summary>
        ''' Keeps the caller's order and any duplicates, and drops only Nothing entries.
        ''' NormalizeMessages below follows the same rule.
        ''' </summary>
        Private Shared Function NormalizeFields(values As IEnumerable(Of DRAVOLIOFormFieldState)) As List(Of DRAVOLIOFormFieldState)
            Dim normalized As New List(Of DRAVOLIOFormFieldState)()
            If values Is Nothing Then
                Return normalized
            End If

            For Each value In values
                If value IsNot Nothing Then
                    normalized.Add(value)
                End If
            Next

            Return normalized
        End Function

        Private Shared Function NormalizeMessages(values As IEnumerable(Of DRAVOLIOFormValidationMessage)) As List(Of DRAVOLIOFormValidationMessage)
            Dim normalized As New List(Of DRAVOLIOFormValidationMessage)()
            If values Is Nothing Then
                Return normalized
            End If

            For Each value In values
                If value IsNot Nothing Then
                    normalized.Add(value)
                End If
            Next

            Return normalized
        End Function

        ''' <summary>
        ''' Never returns Nothing, so the Length checks in the readiness properties always have a
        ''' string to read.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function
    End Class
End Namespace
