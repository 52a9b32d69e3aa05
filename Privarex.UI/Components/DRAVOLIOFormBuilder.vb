' Collects form field descriptions in order and normalizes each one once, when it is added, so
' that whatever reads them later sees trimmed, length-capped text and a consistent pairing of
' state and required flag. The typed Add methods all go through AddField, which enforces the
' 80-field cap and builds an immutable FieldDraft. FieldDraft's constructor passes every input
' through DRAVOLIOFormBuilderFieldPolicy. ApplyTo hands the whole builder to a form's SetFields,
' and Snapshot gives internal callers a copy of the field list. Every mutator returns the same
' builder, so calls can be chained.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

Namespace Components
    ''' <summary>
    ''' DataForm 字段定义 builder。它只描述字段，不反向依赖 DRAVOLIODataForm runtime 和 Modal 结果。
    ''' </summary>
    Public NotInheritable Class DRAVOLIOFormBuilder
        ''' <summary>
        ''' Hard cap on stored fields; AddField quietly ignores anything past the 80th field instead
        ''' of throwing.
        ''' </summary>
        Private Const MaxFields As Integer = 80
        Private ReadOnly _fields As List(Of FieldDraft)

        Public Sub New()
            _fields = New List(Of FieldDraft)()
        End Sub

        Public ReadOnly Property FieldCount As Integer
            Get
                Return _fields.Count
            End Get
        End Property

        ''' <summary>
        ''' Counts the stored Required flags. FieldDraft sets this flag both for an explicit
        ''' required argument and for a requested Required state, so AddField(..., state:=Required)
        ''' is counted even when required is False.
        ''' </summary>
        Friend ReadOnly Property RequiredFieldCount As Integer
            Get
                Dim count As Integer = 0
                For Each field As FieldDraft In _fields
                    If field.Required Then count += 1
                Next
                Return count
            End Get
        End Property

        ''' <summary>
        ''' Counts fields whose normalized state is Warning or Error; Required and Normal states are
        ''' not counted as issues.
        ''' </summary>
        Friend ReadOnly Property IssueFieldCount As Integer
            Get
                Dim count As Integer = 0
                For Each field As FieldDraft In _fields
                    If DRAVOLIOFormBuilderFieldPolicy.IsIssueState(field.State) Then count += 1
                Next
                Return count
            End Get
        End Property

        ''' <summary>
        ''' The state and required arguments are reconciled in FieldDraft. For example,
        ''' required:=True with state Normal is stored as state Required, while required:=True with
        ''' state Warning keeps Warning and still sets Required.
        ''' </summary>
        Public Function AddField(label As String, valueText As String,
                                 Optional kind As DRAVOLIODataFormFieldKind = DRAVOLIODataFormFieldKind.Text,
                                 Optional state As DRAVOLIODataFormFieldState = DRAVOLIODataFormFieldState.Normal,
                                 Optional helperText As String = "",
                                 Optional required As Boolean = False) As DRAVOLIOFormBuilder
            ' When the cap is reached the field is dropped and Me is still returned, so a chained
            ' call goes on without any sign that fields were lost.
            If _fields.Count >= MaxFields Then Return Me
            _fields.Add(New FieldDraft(label, valueText, kind, state, helperText, required))
            Return Me
        End Function

        Public Function AddText(label As String, valueText As String,
                                 Optional required As Boolean = False,
                                 Optional helperText As String = "") As DRAVOLIOFormBuilder
            ' Picks the Required state itself when required is set; NormalizeState would produce
            ' the same pairing anyway.
            Return AddField(label, valueText, DRAVOLIODataFormFieldKind.Text,
                            If(required, DRAVOLIODataFormFieldState.Required, DRAVOLIODataFormFieldState.Normal),
                            helperText, required)
        End Function

        Public Function AddSelection(label As String, valueText As String,
                                      Optional helperText As String = "") As DRAVOLIOFormBuilder
            Return AddField(label, valueText, DRAVOLIODataFormFieldKind.Selection,
                            DRAVOLIODataFormFieldState.Normal, helperText, False)
        End Function

        Public Function AddToggle(label As String, checked As Boolean,
                                   Optional helperText As String = "") As DRAVOLIOFormBuilder
            ' Toggle values are stored as the text "On" or "Off", so a toggle field carries no
            ' separate Boolean.
            Return AddField(label, DRAVOLIOFormBuilderFieldPolicy.FormatToggleValue(checked),
                            DRAVOLIODataFormFieldKind.Toggle, DRAVOLIODataFormFieldState.Normal, helperText, False)
        End Function

        Public Function AddDate(label As String, valueText As String,
                                 Optional helperText As String = "") As DRAVOLIOFormBuilder
            Return AddField(label, valueText, DRAVOLIODataFormFieldKind.Date, DRAVOLIODataFormFieldState.Normal,
                            helperText, False)
        End Function

        Public Function AddTags(label As String, valueText As String,
                                 Optional helperText As String = "") As DRAVOLIOFormBuilder
            Return AddField(label, valueText, DRAVOLIODataFormFieldKind.Tags, DRAVOLIODataFormFieldState.Normal,
                            helperText, False)
        End Function

        Public Function Clear() As DRAVOLIOFormBuilder
            ' Empties the existing list in place; the readonly field keeps pointing at the same
            ' instance.
            _fields.Clear()
            Return Me
        End Function

        Public Function ApplyTo(form As DRAVOLIODataForm) As DRAVOLIODataForm
            ' A null form raises ArgumentNullException before any work is done; the return value
            ' is whatever SetFields returns.
            If form Is Nothing Then Throw New ArgumentNullException(NameOf(form))
            Return form.SetFields(Me)
        End Function

        Friend Function Snapshot() As List(Of FieldDraft)
            ' Returns a new list that holds the same FieldDraft references. Adding to or removing
            ' from the copy does not change the builder, and the drafts themselves cannot be
            ' modified.
            Return New List(Of FieldDraft)(_fields)
        End Function

        Friend Shared Function NormalizeText(value As String, fallback As String) As String
            ' Uses a fixed cap of 160 characters, the same figure as the policy's MaxValueLength.
            Return DRAVOLIOFormBuilderFieldPolicy.NormalizeText(value, fallback, 160)
        End Function

        ''' <summary>
        ''' Immutable record of a single field. All normalization happens in the constructor, so the
        ''' getters simply return stored values.
        ''' </summary>
        Friend NotInheritable Class FieldDraft
            Private ReadOnly _Label As String
            Private ReadOnly _ValueText As String
            Private ReadOnly _Kind As DRAVOLIODataFormFieldKind
            Private ReadOnly _State As DRAVOLIODataFormFieldState
            Private ReadOnly _HelperText As String
            Private ReadOnly _Required As Boolean

            Friend Sub New(label As String, valueText As String, kind As DRAVOLIODataFormFieldKind,
                           state As DRAVOLIODataFormFieldState, helperText As String, required As Boolean)
                ' Kind and state are normalized first because the value text and the required flag
                ' are then derived from the normalized values. An out-of-range kind becomes
                ' Custom, and an out-of-range state becomes Normal, or Required when required is
                ' set.
                Dim normalizedKind As DRAVOLIODataFormFieldKind = DRAVOLIOFormBuilderFieldPolicy.NormalizeKind(kind)
                Dim normalizedState As DRAVOLIODataFormFieldState = DRAVOLIOFormBuilderFieldPolicy.NormalizeState(state, required)
                _Label = DRAVOLIOFormBuilderFieldPolicy.NormalizeLabel(label)
                _ValueText = DRAVOLIOFormBuilderFieldPolicy.NormalizeValueText(valueText, normalizedKind)
                _Kind = normalizedKind
                _State = normalizedState
                _HelperText = DRAVOLIOFormBuilderFieldPolicy.NormalizeHelperText(helperText)
                ' Required is computed from the already normalized state. Passing state Required
                ' with required False therefore stores Required = True, which keeps the flag and
                ' the state consistent.
                _Required = DRAVOLIOFormBuilderFieldPolicy.NormalizeRequired(required, normalizedState)
            End Sub

            Friend ReadOnly Property Label As String
                Get
                    Return _Label
                End Get
            End Property

            Friend ReadOnly Property ValueText As String
                Get
                    Return _ValueText
                End Get
            End Property

            Friend ReadOnly Property Kind As DRAVOLIODataFormFieldKind
                Get
                    Return _Kind
                End Get
            End Property

            Friend ReadOnly Property State As DRAVOLIODataFormFieldState
                Get
                    Return _State
                End Get
            End Property

            Friend ReadOnly Property HelperText As String
                Get
                    Return _HelperText
                End Get
            End Property

            Friend ReadOnly Property Required As Boolean
                Get
                    Return _Required
                End Get
            End Property
        End Class
    End Class

    ''' <summary>
    ''' DataForm builder 的字段归一化策略。
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFormBuilderFieldPolicy
        ''' <summary>
        ''' Character limits for label, value and helper text; each is enforced by truncating in
        ''' NormalizeText, never by rejecting the input.
        ''' </summary>
        Friend Const MaxLabelLength As Integer = 80
        Friend Const MaxValueLength As Integer = 160
        Friend Const MaxHelperLength As Integer = 180

        Private Sub New()
        End Sub

        Friend Shared Function NormalizeLabel(label As String) As String
            ' A null or whitespace label becomes "Field"; a label of 100 characters is cut to its
            ' first 80.
            Return NormalizeText(label, "Field", MaxLabelLength)
        End Function

        Friend Shared Function NormalizeValueText(valueText As String, kind As DRAVOLIODataFormFieldKind) As String
            ' Empty input stays empty because the fallback is String.Empty; non-empty values are
            ' trimmed and cut at 160 characters.
            Return NormalizeText(valueText, String.Empty, MaxValueLength)
        End Function

        Friend Shared Function NormalizeHelperText(helperText As String) As String
            Return NormalizeText(helperText, String.Empty, MaxHelperLength)
        End Function

        Friend Shared Function NormalizeKind(kind As DRAVOLIODataFormFieldKind) As DRAVOLIODataFormFieldKind
            ' Enum.IsDefined rejects integer values that are cast into the enum but match no
            ' member, and those values map to Custom.
            If [Enum].IsDefined(GetType(DRAVOLIODataFormFieldKind), kind) Then Return kind
            Return DRAVOLIODataFormFieldKind.Custom
        End Function

        Friend Shared Function NormalizeRequired(required As Boolean, state As DRAVOLIODataFormFieldState) As Boolean
            Return required OrElse state = DRAVOLIODataFormFieldState.Required
        End Function

        Friend Shared Function NormalizeState(state As DRAVOLIODataFormFieldState,
                                              required As Boolean) As DRAVOLIODataFormFieldState
            ' Undefined states are reset to Normal before the required check. As a result, an
            ' undefined state combined with required=True ends up Required, while Warning and
            ' Error are never replaced by Required.
            Dim normalized As DRAVOLIODataFormFieldState = state
            If Not [Enum].IsDefined(GetType(DRAVOLIODataFormFieldState), normalized) Then
                normalized = DRAVOLIODataFormFieldState.Normal
            End If
            If required AndAlso normalized = DRAVOLIODataFormFieldState.Normal Then
                Return DRAVOLIODataFormFieldState.Required
            End If
            Return normalized
        End Function

        Friend Shared Function FormatToggleValue(checked As Boolean) As String
            Return If(checked, "On", "Off")
        End Function

        ''' <summary>
        ''' 控件场景里空值默认用 em-dash，因为字段不确定时不应暗示空白是决策文本。
        ''' </summary>
        Friend Shared Function ResolveEmptyValuePlaceholder(kind As DRAVOLIODataFormFieldKind) As String
            ' The kind is normalized first, so an undefined kind becomes Custom and falls through
            ' to Case Else, which returns the em dash.
            Select Case NormalizeKind(kind)
                Case DRAVOLIODataFormFieldKind.Toggle
                    Return "Off"
                Case DRAVOLIODataFormFieldKind.Tags
                    Return "No tags"
                Case DRAVOLIODataFormFieldKind.Selection
                    Return "Not selected"
                Case Else
                    Return "—"
            End Select
        End Function

        Friend Shared Function IsIssueState(state As DRAVOLIODataFormFieldState) As Boolean
            ' Only Warning and Error count as issues; Required is a separate signal that
            ' HasValidationSignal checks on its own.
            Return state = DRAVOLIODataFormFieldState.Warning OrElse state = DRAVOLIODataFormFieldState.Error
        End Function

        ''' <summary>
        ''' validation signal 包括 required、状态风险和 helper/error 文案。
        ''' </summary>
        Friend Shared Function HasValidationSignal(state As DRAVOLIODataFormFieldState, required As Boolean,
                                                   helperText As String) As Boolean
            ' True when the field is required (directly or through its state), has a Warning or
            ' Error state, or has non-blank helper text. For example, state Normal, required False
            ' and helper text "   " trims to an empty string and gives False.
            Return NormalizeRequired(required, state) OrElse IsIssueState(state) OrElse
                NormalizeHelperText(helperText).Length > 0
        End Function

        Friend Shared Function NormalizeText(value As String, fallback As String, maxLength As Integer) As String
            ' A null value is treated as empty and trimmed. If nothing remains, the trimmed
            ' fallback is used, so value "  " with fallback " Field " yields "Field".
            Dim normalized As String = (If(value, String.Empty)).Trim()
            If normalized.Length = 0 Then normalized = (If(fallback, String.Empty)).Trim()
            ' A maxLength of zero or less turns off truncation. Because the check runs after the
            ' fallback is chosen, a fallback longer than the limit is cut as well.
            If maxLength > 0 AndAlso normalized.Length > maxLength Then
                normalized = normalized.Substring(0, maxLength)
            End If
            Return normalized
        End Function
    End Class
End Namespace
