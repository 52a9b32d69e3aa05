Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Globalization
Imports Privarex.UI.DataBinding

Namespace FormValidation
    ''' <summary>
    ''' Internal mutable field state used while a form session validates.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFormFieldState
        ''' <summary>
        ''' Read source for both the baseline taken at construction and the value re-read on each
        ''' Validate. It may be Nothing, and Validate then reports MissingFieldReader.
        ''' </summary>
        Private ReadOnly _target As DRAVOLIOViewModelBindingTarget
        ''' <summary>
        ''' Rules run in the order they were added. A required flag in the constructor puts the
        ''' Required rule first, ahead of any rule added later through AddRule.
        ''' </summary>
        Private ReadOnly _rules As New List(Of DRAVOLIOFormValidationRule)()
        ''' <summary>
        ''' Holds messages from the most recent Validate only, because Validate clears the list
        ''' before it checks anything.
        ''' </summary>
        Private ReadOnly _messages As New List(Of DRAVOLIOFormValidationMessage)()
        ''' <summary>
        ''' Baseline for IsDirty. It is set at construction and moved to the current value by
        ''' MarkClean; Validate never changes it.
        ''' </summary>
        Private _initialValue As Object
        Private _currentValue As Object
        ''' <summary>
        ''' Until the first Validate this is Ready and _lastFailure is empty, which IsValid treats
        ''' as valid.
        ''' </summary>
        Private _lastStatus As DRAVOLIOFormValidationStatus
        Private _lastFailure As String

        ''' <summary>
        ''' Key, path and label are trimmed, and Nothing becomes empty. An empty key is not rejected
        ''' here; instead every Validate fails with MissingField.
        ''' </summary>
        Friend Sub New(
    fieldKey As String,
    sourcePath As String,
    label As String,
    kind As DRAVOLIOFormFieldKind,
    target As DRAVOLIOViewModelBindingTarget,
    required As Boolean)

            Me.FieldKey = Normalize(fieldKey)
            Me.SourcePath = Normalize(sourcePath)
            Me.Label = Normalize(label)
            Me.Kind = kind
            _target = target

            If required Then
                AddRule(DRAVOLIOFormValidationRule.Required("This field is required."))
            End If

            ' The value is read once so that a new field starts clean: initial and current values
            ' are the same object, so IsDirty is False.
            CaptureInitialValue()
        End Sub

        Friend ReadOnly Property FieldKey As String

        Friend ReadOnly Property SourcePath As String

        Friend ReadOnly Property Label As String

        Friend ReadOnly Property Kind As DRAVOLIOFormFieldKind

        ''' <summary>
        ''' True whenever any rule of Required kind exists, whether it came from the constructor
        ''' flag or from AddRule.
        ''' </summary>
        Friend ReadOnly Property IsRequired As Boolean
            Get
                Return _rules.Any(Function(rule) rule.Kind = DRAVOLIOFormValidationRuleKind.Required)
            End Get
        End Property

        Friend ReadOnly Property RuleCount As Integer
            Get
                Return _rules.Count
            End Get
        End Property

        Friend ReadOnly Property MessageCount As Integer
            Get
                Return _messages.Count
            End Get
        End Property

        Friend ReadOnly Property CurrentValue As Object
            Get
                Return _currentValue
            End Get
        End Property

        Friend ReadOnly Property InitialValue As Object
            Get
                Return _initialValue
            End Get
        End Property

        Friend ReadOnly Property Status As DRAVOLIOFormValidationStatus
            Get
                Return _lastStatus
            End Get
        End Property

        Friend ReadOnly Property LastFailure As String
            Get
                Return _lastFailure
            End Get
        End Property

        Friend ReadOnly Property Messages As IReadOnlyList(Of DRAVOLIOFormValidationMessage)
            Get
                ' Returns a copy of the list, so a summary holding it is not changed when a later
                ' Validate clears and refills _messages.
                Return New ReadOnlyCollection(Of DRAVOLIOFormValidationMessage)(_messages.ToArray())
            End Get
        End Property

        Friend ReadOnly Property IsDirty As Boolean
            Get
                ' Values are compared as invariant-culture strings. For example, the integer 5 and
                ' the string "5" count as equal, so the field is not dirty.
                Return Not ValuesEqual(_initialValue, _currentValue)
            End Get
        End Property

        Friend ReadOnly Property IsValid As Boolean
            Get
                ' Ready counts as valid, so a field that has never been validated is not reported
                ' as invalid.
                Return _lastStatus = DRAVOLIOFormValidationStatus.Valid OrElse
               _lastStatus = DRAVOLIOFormValidationStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' A Nothing rule is ignored. The method returns Me so that calls can be chained.
        ''' </summary>
        Friend Function AddRule(rule As DRAVOLIOFormValidationRule) As DRAVOLIOFormFieldState
            If rule IsNot Nothing Then
                _rules.Add(rule)
            End If

            Return Me
        End Function

        ''' <summary>
        ''' This copies the value from the last successful read and does not read the target itself.
        ''' Call Validate first if the baseline must reflect the latest entry.
        ''' </summary>
        Friend Sub MarkClean()
            _initialValue = _currentValue
        End Sub

        Friend Function Validate() As Boolean
            _messages.Clear()

            ' Checks run in a fixed order: key, then reader, then read, then rules. Each
            ' structural failure adds one message and returns without running any rule.
            If FieldKey.Length = 0 Then
                _lastStatus = DRAVOLIOFormValidationStatus.MissingField
                _lastFailure = "A form field key is required."
                _messages.Add(New DRAVOLIOFormValidationMessage(
                FieldKey,
                Label,
                _lastFailure,
                DRAVOLIOFormValidationRuleKind.Custom,
                _lastStatus))
                Return False
            End If

            If _target Is Nothing OrElse Not _target.CanRead Then
                _lastStatus = DRAVOLIOFormValidationStatus.MissingFieldReader
                _lastFailure = "A form field target reader is required."
                _messages.Add(New DRAVOLIOFormValidationMessage(
                FieldKey,
                Label,
                _lastFailure,
                DRAVOLIOFormValidationRuleKind.Custom,
                _lastStatus))
                Return False
            End If

            Dim value As Object = Nothing
            Dim failure As String = String.Empty
            If Not _target.TryRead(value, failure) Then
                ' A failed read clears the current value, so IsDirty becomes True whenever the
                ' initial value was not Nothing.
                _currentValue = Nothing
                _lastStatus = DRAVOLIOFormValidationStatus.MissingFieldReader
                _lastFailure = failure
                ' The message falls back to generic text when the failure text is blank, but
                ' _lastFailure keeps the raw text, which may be empty.
                _messages.Add(New DRAVOLIOFormValidationMessage(
                FieldKey,
                Label,
                If(String.IsNullOrWhiteSpace(failure), "Unable to read field value.", failure),
                DRAVOLIOFormValidationRuleKind.Custom,
                _lastStatus))
                Return False
            End If

            _currentValue = value

            ' Every rule runs even after one fails, so all failing messages are collected. Nothing
            ' entries are skipped.
            For Each rule In _rules
                If rule Is Nothing OrElse rule.Validate(value) Then
                    Continue For
                End If

                _messages.Add(New DRAVOLIOFormValidationMessage(
                FieldKey,
                Label,
                rule.Message,
                rule.Kind,
                DRAVOLIOFormValidationStatus.Invalid))
            Next

            If _messages.Count > 0 Then
                _lastStatus = DRAVOLIOFormValidationStatus.Invalid
                ' LastFailure becomes the message of the earliest-added rule that failed.
                _lastFailure = _messages(0).Message
                Return False
            End If

            _lastStatus = DRAVOLIOFormValidationStatus.Valid
            _lastFailure = String.Empty

            Return True
        End Function

        ''' <summary>
        ''' If the reader is missing or fails, both values stay Nothing and the status stays Ready.
        ''' No message is recorded; the problem first shows up in Validate.
        ''' </summary>
        Private Sub CaptureInitialValue()
            _currentValue = Nothing
            _initialValue = Nothing
            _lastStatus = DRAVOLIOFormValidationStatus.Ready
            _lastFailure = String.Empty

            If _target Is Nothing OrElse Not _target.CanRead Then
                Return
            End If

            Dim value As Object = Nothing
            Dim failure As String = String.Empty
            If _target.TryRead(value, failure) Then
                _currentValue = value
                _initialValue = value
            End If
        End Sub

        ''' <summary>
        ''' The same reference, or both Nothing, counts as equal. Exactly one Nothing counts as
        ''' unequal. Otherwise the two values are compared as ordinal invariant-culture strings.
        ''' </summary>
        Private Shared Function ValuesEqual(left As Object, right As Object) As Boolean
            If Object.ReferenceEquals(left, right) Then
                Return True
            End If

            If left Is Nothing OrElse right Is Nothing Then
                Return False
            End If

            Return String.Equals(
            Convert.ToString(left, CultureInfo.InvariantCulture),
            Convert.ToString(right, CultureInfo.InvariantCulture),
            StringComparison.Ordinal)
        End Function

        Private Shared Function Normalize(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function
    End Class
End Namespace
