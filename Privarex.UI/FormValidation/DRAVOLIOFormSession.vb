Option Strict On
Option Explicit On

Imports Privarex.UI.CommandActions
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics

Namespace FormValidation
    ''' <summary>
    ''' Internal form-validation session connected to the binding and command-action foundations.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFormSession
        Friend Const OfficialSystemName As String = "Privarex UI Form / Validation System Foundation"

        ''' <summary>
        ''' May be Nothing. In that case nothing is pushed and every summary reports a push count of
        ''' 0.
        ''' </summary>
        Private ReadOnly _binder As DRAVOLIOViewModelBinder
        ''' <summary>
        ''' A registry gates submission. When it is Nothing, CanSubmit returns False and TrySubmit
        ''' returns MissingCommandRegistry without validating.
        ''' </summary>
        Private ReadOnly _registry As DRAVOLIOCommandRegistry
        ''' <summary>
        ''' Fields are kept in the order they were added. Duplicate keys are allowed, and FindField
        ''' returns the first match.
        ''' </summary>
        Private ReadOnly _fields As New List(Of DRAVOLIOFormFieldState)()
        Private _formName As String
        Private _sourceName As String
        Private _submitCommandId As String
        ''' <summary>
        ''' The count returned by the most recent push. It is copied into every summary, including
        ''' the blocked summary built when the registry is missing.
        ''' </summary>
        Private _lastBindingPushCount As Integer
        Private _lastSubmitResult As DRAVOLIOFormSubmitResult

        ''' <summary>
        ''' An empty form name becomes "Form", and an empty source name falls back to the form name.
        ''' </summary>
        Private Sub New(
    binder As DRAVOLIOViewModelBinder,
    registry As DRAVOLIOCommandRegistry,
    formName As String,
    sourceName As String)

            _binder = binder
            _registry = registry
            _formName = Normalize(formName)
            _sourceName = Normalize(sourceName)

            If _formName.Length = 0 Then
                _formName = "Form"
            End If

            If _sourceName.Length = 0 Then
                _sourceName = _formName
            End If
        End Sub

        Friend Shared Function Create(
    binder As DRAVOLIOViewModelBinder,
    registry As DRAVOLIOCommandRegistry,
    Optional formName As String = "") As DRAVOLIOFormSession

            ' Create passes formName for both arguments, so a session built here has a source name
            ' equal to its form name after the defaults are applied.
            Return New DRAVOLIOFormSession(binder, registry, formName, formName)
        End Function

        Friend ReadOnly Property FormName As String
            Get
                Return _formName
            End Get
        End Property

        Friend ReadOnly Property FieldCount As Integer
            Get
                Return _fields.Count
            End Get
        End Property

        Friend ReadOnly Property SubmitCommandId As String
            Get
                Return _submitCommandId
            End Get
        End Property

        Friend ReadOnly Property LastSubmitResult As DRAVOLIOFormSubmitResult
            Get
                Return _lastSubmitResult
            End Get
        End Property

        ''' <summary>
        ''' No duplicate-key check is made. Building the state reads the target immediately to set
        ''' that field's clean baseline.
        ''' </summary>
        Friend Function AddField(
    fieldKey As String,
    sourcePath As String,
    label As String,
    kind As DRAVOLIOFormFieldKind,
    target As DRAVOLIOViewModelBindingTarget,
    Optional required As Boolean = False) As DRAVOLIOFormFieldState

            Dim state As New DRAVOLIOFormFieldState(fieldKey, sourcePath, label, kind, target, required)
            _fields.Add(state)
            Return state
        End Function

        Friend Function AddRequiredField(
    fieldKey As String,
    sourcePath As String,
    label As String,
    kind As DRAVOLIOFormFieldKind,
    target As DRAVOLIOViewModelBindingTarget) As DRAVOLIOFormFieldState

            Return AddField(fieldKey, sourcePath, label, kind, target, True)
        End Function

        ''' <summary>
        ''' The key is matched trimmed and case-insensitively. An unknown key is silently ignored,
        ''' and Me is still returned.
        ''' </summary>
        Friend Function AddRule(fieldKey As String, rule As DRAVOLIOFormValidationRule) As DRAVOLIOFormSession
            Dim state = FindField(fieldKey)
            If state IsNot Nothing Then
                state.AddRule(rule)
            End If

            Return Me
        End Function

        Friend Function RegisterSubmitCommand(
    commandId As String,
    text As String,
    submit As Action(Of DRAVOLIOFormValidationSummary),
    Optional category As String = "Forms",
    Optional description As String = "Submit form") As DRAVOLIOFormSession

            ' The normalized id is stored even when the registry is missing or the id is empty. In
            ' that case nothing is registered, but summaries still carry the id.
            _submitCommandId = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
            If _registry Is Nothing OrElse _submitCommandId.Length = 0 Then
                Return Me
            End If

            ' The can-execute callback is CanSubmit, so every query of the command's state pushes
            ' bindings and revalidates every field.
            _registry.Register(
            _submitCommandId,
            text,
            Sub(context)
                ' Execution runs the full TrySubmit path. Any result other than Submitted is
                ' turned into an exception carrying the result message, so the command system sees
                ' a failure.
                Dim result = TrySubmit(submit)
                If Not result.Submitted Then
                    Throw New InvalidOperationException(result.Message)
                End If
            End Sub,
            Function(context) CanSubmit(),
            Nothing,
            category,
            description)

            Return Me
        End Function

        Friend Function Validate() As DRAVOLIOFormValidationSummary
            ' The binder pushes target values to its source before any field is read, so
            ' validation runs after that push.
            PushBindingValuesToSource()
            Return ValidateCore()
        End Function

        ''' <summary>
        ''' The summary is returned whether or not a control was given. The control only receives a
        ''' copy of the result.
        ''' </summary>
        Friend Function ValidateInto(target As Privarex.UI.Controls.DRAVOLIOFormValidationSummary) As DRAVOLIOFormValidationSummary
            Dim summary = Validate()
            If target IsNot Nothing Then
                target.ApplyFormValidationSummaryInternal(summary)
            End If

            Return summary
        End Function

        ''' <summary>
        ''' This is not a cheap query: each call pushes bindings and revalidates every field,
        ''' replacing each field's messages.
        ''' </summary>
        Friend Function CanSubmit() As Boolean
            If _registry Is Nothing Then
                Return False
            End If

            Return Validate().ReadyForSubmit
        End Function

        Friend Function TrySubmit(submit As Action(Of DRAVOLIOFormValidationSummary)) As DRAVOLIOFormSubmitResult
            ' With no registry, the summary is built from the current field objects without
            ' pushing or validating. It carries a single form-level message.
            If _registry Is Nothing Then
                Dim blockedSummary = New DRAVOLIOFormValidationSummary(
                _formName,
                _fields,
                {New DRAVOLIOFormValidationMessage(
                    String.Empty,
                    _formName,
                    "A CommandActionSystem registry is required for submit.",
                    DRAVOLIOFormValidationRuleKind.Custom,
                    DRAVOLIOFormValidationStatus.MissingCommandRegistry)},
                _submitCommandId,
                DRAVOLIOFormValidationStatus.MissingCommandRegistry,
                _lastBindingPushCount,
                _sourceName)

                _lastSubmitResult = New DRAVOLIOFormSubmitResult(
                DRAVOLIOFormValidationStatus.MissingCommandRegistry,
                blockedSummary,
                "A CommandActionSystem registry is required for submit.")
                Return _lastSubmitResult
            End If

            Dim summary = Validate()
            ' ReadyForSubmit is decided by the summary. The blocked message says submission needs
            ' a form that is both dirty and valid.
            If Not summary.ReadyForSubmit Then
                _lastSubmitResult = New DRAVOLIOFormSubmitResult(
                DRAVOLIOFormValidationStatus.SubmissionBlocked,
                summary,
                "Submit is blocked until the form is dirty and valid.")
                Return _lastSubmitResult
            End If

            ' If submit throws, the result is Failed with the pre-submit summary. MarkClean is
            ' skipped, so the fields stay dirty and a retry sends the same values.
            Try
                If submit IsNot Nothing Then
                    submit.Invoke(summary)
                End If

                ' MarkClean runs before ValidateCore, which does not push again, so the Submitted
                ' summary is built after the baselines have moved.
                MarkClean()
                Dim submittedSummary = ValidateCore()
                _lastSubmitResult = New DRAVOLIOFormSubmitResult(
                DRAVOLIOFormValidationStatus.Submitted,
                submittedSummary,
                String.Empty)
            Catch ex As Exception
                _lastSubmitResult = New DRAVOLIOFormSubmitResult(
                DRAVOLIOFormValidationStatus.Failed,
                summary,
                ex.Message)
            End Try

            Return _lastSubmitResult
        End Function

        Friend Sub MarkClean()
            For Each fieldState In _fields
                If fieldState IsNot Nothing Then
                    fieldState.MarkClean()
                End If
            Next
        End Sub

        ''' <summary>
        ''' The snapshot is a full Validate, so taking it pushes bindings and overwrites every
        ''' field's messages.
        ''' </summary>
        Friend Function CreateSnapshot() As DRAVOLIOFormValidationSummary
            Return Validate()
        End Function

        Private Sub PushBindingValuesToSource()
            ' The count is reset first, so a missing binder or a disposed binder reports zero
            ' pushes rather than a stale number.
            _lastBindingPushCount = 0
            If _binder Is Nothing Then
                Return
            End If

            Try
                _lastBindingPushCount = _binder.PushTargetValuesToSource()
            Catch ex As ObjectDisposedException
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                ex,
                "DRAVOLIOFormSession.PushBindingValuesToSource.ObjectDisposed",
                "PushBindingValuesToSource")
                _lastBindingPushCount = 0
            End Try
        End Sub

        Private Function ValidateCore() As DRAVOLIOFormValidationSummary
            Dim messages As New List(Of DRAVOLIOFormValidationMessage)()
            ' The flag starts False when there are no fields, so an empty form is Invalid even
            ' though it has no messages.
            Dim isValid = _fields.Count > 0

            For Each fieldState In _fields
                If fieldState Is Nothing Then
                    Continue For
                End If

                ' Every field is validated even after one fails, so messages from all fields are
                ' gathered in field order.
                If Not fieldState.Validate() Then
                    isValid = False
                End If

                messages.AddRange(fieldState.Messages)
            Next

            Dim status As DRAVOLIOFormValidationStatus
            status = If(isValid, DRAVOLIOFormValidationStatus.Valid, DRAVOLIOFormValidationStatus.Invalid)
            Return New DRAVOLIOFormValidationSummary(
            _formName,
            _fields,
            messages,
            _submitCommandId,
            status,
            _lastBindingPushCount,
            _sourceName)
        End Function

        Private Function FindField(fieldKey As String) As DRAVOLIOFormFieldState
            Dim normalizedKey = Normalize(fieldKey)
            ' Field keys are already trimmed by the field state, so only the lookup key needs
            ' normalizing here. The first case-insensitive match wins.
            Return _fields.FirstOrDefault(
            Function([field]) String.Equals(
                [field].FieldKey,
                normalizedKey,
                StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function Normalize(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function
    End Class
End Namespace
