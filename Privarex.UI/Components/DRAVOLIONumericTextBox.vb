' Provides a numeric text input built on the Skia input box base, configured through chainable
' With, Allow and As methods that each return the same instance. Text filtering happens in the
' FilterIncomingText override, which passes the text to DRAVOLIONumericTextBoxPolicy along with
' the current negative, decimal and separator settings. Changing any of those settings re-filters
' the text already present. Values are read back by normalizing the separator and parsing the text
' in invariant culture, and are written through the policy's formatters. Up, Down, PageUp and
' PageDown step the value unless the box is read-only.
Imports System.Globalization
Imports System.Windows.Forms
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports Privarex.UI.TextInput

Namespace Components

    Public NotInheritable Class DRAVOLIONumericTextBox
        Inherits DRAVOLIOInputBoxSkiaBase

        ''' <summary>
        ''' Resolved once in the shared initializer, before the first instance exists, and shared by
        ''' all instances.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIONumericTextBox))

        Private _allowNegative As Boolean = True
        Private _allowDecimal As Boolean = False
        ''' <summary>
        ''' Starts as ',' when the current culture's decimal separator is exactly a comma and '.'
        ''' otherwise. Only these two characters are ever stored, because the setter goes through
        ''' the same policy.
        ''' </summary>
        Private _decimalSeparator As Char = DRAVOLIONumericTextBoxPolicy.ResolveDecimalSeparatorFromCulture(CultureInfo.CurrentCulture)

        Public Sub New()
            _decimalSeparator = DRAVOLIONumericTextBoxPolicy.ResolveDecimalSeparatorFromCulture(CultureInfo.CurrentCulture)
        End Sub

        ''' <summary>
        ''' The separator comes from the field initializer and decimal mode stays off, so the text
        ''' holds the invariant integer form; for example, -42 becomes "-42".
        ''' </summary>
        Public Sub New(value As Integer)
            SetIntegerValue(value)
        End Sub

        ''' <summary>
        ''' Decimal mode is switched on through the field rather than the AllowDecimal setter, so
        ''' the still-empty text is not re-filtered, and decimal mode is on before the value is
        ''' written.
        ''' </summary>
        Public Sub New(value As Double)
            _allowDecimal = True
            SetDoubleValue(value)
        End Sub

        Friend Shared Function [Default]() As DRAVOLIONumericTextBox
            Return New DRAVOLIONumericTextBox()
        End Function

        Public Shared Function Create() As DRAVOLIONumericTextBox
            Return New DRAVOLIONumericTextBox()
        End Function

        ''' <summary>
        ''' Converts position and size into edge coordinates: (10, 20, 100, 30) becomes left 10, top
        ''' 20, right 110, bottom 50.
        ''' </summary>
        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            SetLocalLayoutBoundsInternal(New SkiaSharp.SKRect(x, y, x + width, y + height))
        End Sub

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIONumericTextBox
            SetBounds(x, y, width, height)
            Return Me
        End Function

        ''' <summary>
        ''' Line breaks and tabs become spaces, other control characters are dropped, and the result
        ''' is trimmed, so a placeholder ending in a line break ends up without it.
        ''' </summary>
        Public Function WithPlaceholder(value As String) As DRAVOLIONumericTextBox
            Placeholder = DRAVOLIONumericTextBoxPolicy.NormalizePlaceholder(value)
            Return Me
        End Function

        ''' <summary>
        ''' Negative lengths are stored as 0; other values pass through unchanged.
        ''' </summary>
        Public Function WithMaxLength(value As Integer) As DRAVOLIONumericTextBox
            MaxLength = DRAVOLIONumericTextBoxPolicy.NormalizeMaxLength(value)
            Return Me
        End Function

        Public Function WithIntegerValue(value As Integer) As DRAVOLIONumericTextBox
            SetIntegerValue(value)
            Return Me
        End Function

        Public Function WithDoubleValue(value As Double) As DRAVOLIONumericTextBox
            SetDoubleValue(value)
            Return Me
        End Function

        Public Function AllowDecimalNumbers() As DRAVOLIONumericTextBox
            AllowDecimal = True
            Return Me
        End Function

        Public Function AllowOnlyInteger() As DRAVOLIONumericTextBox
            AllowDecimal = False
            Return Me
        End Function

        Public Function AllowNegativeNumbers() As DRAVOLIONumericTextBox
            AllowNegative = True
            Return Me
        End Function

        Public Function DisallowNegativeNumbers() As DRAVOLIONumericTextBox
            AllowNegative = False
            Return Me
        End Function

        Public Function WithDecimalSeparator(value As Char) As DRAVOLIONumericTextBox
            DecimalSeparator = value
            Return Me
        End Function

        Public Function AsReadOnly() As DRAVOLIONumericTextBox
            [ReadOnly] = True
            Return Me
        End Function

        Public Function AsEditable() As DRAVOLIONumericTextBox
            [ReadOnly] = False
            Return Me
        End Function

        Public Function WithValidation(state As DRAVOLIOTextValidationState, Optional message As String = Nothing) As DRAVOLIONumericTextBox
            SetValidation(state, message)
            Return Me
        End Function

        Public Function WithoutValidation() As DRAVOLIONumericTextBox
            ClearValidation()
            Return Me
        End Function

        Public Function ShowValidation(value As Boolean) As DRAVOLIONumericTextBox
            ShowValidationIndicator = value
            Return Me
        End Function

        ''' <summary>
        ''' The handler receives the text as it stands after the change. The wrapping lambda is not
        ''' kept, so this API offers no way to detach it again.
        ''' </summary>
        Friend Function OnTextChanged(handler As Action(Of String)) As DRAVOLIONumericTextBox

            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))

            AddHandler TextChanged, Sub(sender, e) handler(Me.Text)
            Return Me

        End Function

        ''' <summary>
        ''' Also hooks TextChanged, so the handler runs on every text change. It receives
        ''' DoubleValue, which is Nothing for empty, incomplete or unparsable text, for example
        ''' after typing only "-".
        ''' </summary>
        Friend Function OnValueChanged(handler As Action(Of Double?)) As DRAVOLIONumericTextBox

            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))

            AddHandler TextChanged, Sub(sender, e) handler(Me.DoubleValue)
            Return Me

        End Function

        Public Function FocusInput() As DRAVOLIONumericTextBox
            FocusText()
            Return Me
        End Function

        Public Function SelectTextAll() As DRAVOLIONumericTextBox
            SelectAll()
            Return Me
        End Function

        Public Function ClearValue() As DRAVOLIONumericTextBox
            Clear()
            Return Me
        End Function

        Public Property AllowNegative As Boolean
            Get
                Return _allowNegative
            End Get
            Set(value As Boolean)
                ' Returns before re-filtering when the value does not change.
                If _allowNegative = value Then Exit Property

                _allowNegative = DRAVOLIONumericTextBoxPolicy.NormalizeAllowNegative(value)

                ' Turning negatives off re-filters the existing text and drops the sign, so "-5"
                ' becomes "5".
                NormalizeCurrentText()
            End Set
        End Property

        Public Property AllowDecimal As Boolean
            Get
                Return _allowDecimal
            End Get
            Set(value As Boolean)
                If _allowDecimal = value Then Exit Property

                _allowDecimal = DRAVOLIONumericTextBoxPolicy.NormalizeAllowDecimal(value)

                ' Turning decimals off drops the separator but keeps the digits on both sides of
                ' it, so "1.5" becomes "15", not "1".
                NormalizeCurrentText()
            End Set
        End Property

        Public Property DecimalSeparator As Char
            Get
                Return _decimalSeparator
            End Get
            Set(value As Char)
                ' Anything other than '.' or ',' falls back to the culture's separator, so the
                ' comparison below sees the value that will actually be stored.
                Dim resolved = DRAVOLIONumericTextBoxPolicy.ResolveDecimalSeparator(
                    value,
                    CultureInfo.CurrentCulture
                )

                If _decimalSeparator = resolved Then Exit Property

                _decimalSeparator = resolved

                ' Re-filtering rewrites an existing separator into the new one, because the filter
                ' accepts either character on input: "1.5" becomes "1,5" after switching to ','.
                NormalizeCurrentText()
            End Set
        End Property

        Public ReadOnly Property IntegerValue As Integer?
            Get
                If String.IsNullOrWhiteSpace(Me.Text) Then Return Nothing
                ' A lone "-", a lone separator, and "-" followed by the separator count as
                ' incomplete and read as Nothing instead of reaching the parser.
                If DRAVOLIONumericTextBoxPolicy.IsIncompleteNumber(Me.Text, _decimalSeparator) Then Return Nothing

                Dim parsed As Integer
                ' NumberStyles.Integer accepts no fraction, so "1,5" (normalized to "1.5") yields
                ' Nothing here even though DoubleValue reads it as 1.5. Values beyond the Integer
                ' range also yield Nothing.
                If Integer.TryParse(
                    NormalizeForParsing(Me.Text),
                    NumberStyles.Integer,
                    CultureInfo.InvariantCulture,
                    parsed
                ) Then
                    Return parsed
                End If

                Return Nothing
            End Get
        End Property


        Public ReadOnly Property DoubleValue As Double?
            Get
                If String.IsNullOrWhiteSpace(Me.Text) Then Return Nothing
                If DRAVOLIONumericTextBoxPolicy.IsIncompleteNumber(Me.Text, _decimalSeparator) Then Return Nothing

                Dim parsed As Double
                ' Parsing uses the invariant culture because NormalizeForParsing has already
                ' turned a ',' separator into '.'; for example, "-0,25" reads as -0.25.
                If Double.TryParse(
                    NormalizeForParsing(Me.Text),
                    NumberStyles.Float,
                    CultureInfo.InvariantCulture,
                    parsed
                ) Then
                    Return parsed
                End If

                Return Nothing
            End Get
        End Property

        Public Sub SetIntegerValue(value As Integer)
            ' Formatted with the invariant culture, so the text never contains a separator and a
            ' negative value keeps a leading '-'.
            Me.Text = DRAVOLIONumericTextBoxPolicy.FormatIntegerValue(value, CultureInfo.CurrentCulture)
        End Sub

        Public Sub SetDoubleValue(value As Double)
            ' NaN and infinities produce empty text. Other values use the general format with the
            ' configured separator, so 1234.5 becomes "1234,5" when the separator is ','.
            Me.Text = DRAVOLIONumericTextBoxPolicy.FormatDoubleValue(
                value,
                _decimalSeparator,
                CultureInfo.CurrentCulture
            )
        End Sub

        Protected Overrides ReadOnly Property HasLeftIcon As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides ReadOnly Property RightReservedWidthDip As Single
            Get
                Return 0.0F
            End Get
        End Property

        Protected Overrides ReadOnly Property InteractionKindValue As Integer
            Get
                Return 16
            End Get
        End Property

        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            Dim delta As Double

            ' Stepping applies only when the box is editable and the key maps to a step. Such keys
            ' return True without reaching the base class; every other key is left to the base.
            If Not [ReadOnly] AndAlso DRAVOLIONumericTextBoxPolicy.TryResolveKeyboardStep(keyCode, delta) Then
                ApplyKeyboardStep(delta)
                Return True
            End If

            Return MyBase.OnKeyDown(ctx, keyCode)
        End Function

        ''' <summary>
        ''' Filters with the instance's current settings, which is why NormalizeCurrentText can
        ''' reuse this method after a setting changes.
        ''' </summary>
        Protected Overrides Function FilterIncomingText(value As String) As String
            Return DRAVOLIONumericTextBoxPolicy.NormalizeNumericText(
                value,
                _allowNegative,
                _allowDecimal,
                _decimalSeparator
            )
        End Function

        Friend Function CreateNumericTextBoxReadinessManifest() _
            As Components.Governance.DRAVOLIONumericTextBoxReadinessManifest
            Return Components.Governance.DRAVOLIONumericTextBoxReadinessManifest.CreateCurrent()
        End Function

#Region "Normalization Helpers"

        Private Sub NormalizeCurrentText()
            Dim filtered = FilterIncomingText(Me.Text)
            ' Assigns only when filtering changed something, so unchanged text is never written
            ' back.
            If Not String.Equals(Me.Text, filtered, StringComparison.Ordinal) Then
                Me.Text = filtered
            End If
        End Sub

        ''' <summary>
        ''' Stepping starts from the parsed value, or from 0 when the text is empty, incomplete or
        ''' unparsable. Results below 0 are clamped to 0 when negatives are off. In integer mode the
        ''' result is rounded away from zero, so 2.5 becomes 3 and -2.5 becomes -3, and a value
        ''' outside the Integer range is clamped to the nearest Integer limit.
        ''' </summary>
        Private Sub ApplyKeyboardStep(delta As Double)
            ' TryResolveKeyboardStep never reports a zero step, but a zero delta here leaves the
            ' text and selection untouched.
            If delta = 0 Then Exit Sub

            Dim current = 0.0R
            Dim existing = DoubleValue
            If existing.HasValue Then current = existing.Value

            ' Example: the text "-" reads as no value, so Down starts from 0 and gives -1, which
            ' becomes 0 when negatives are off.
            Dim [next] = current + delta
            If Not _allowNegative AndAlso [next] < 0 Then
                [next] = 0
            End If

            If Not _allowDecimal Then
                ' Rounding happens on the Double before the clamp, so CInt never receives a value
                ' outside the Integer range.
                SetIntegerValue(CInt(Math.Min(Integer.MaxValue, Math.Max(Integer.MinValue, Math.Round([next], MidpointRounding.AwayFromZero)))))
            Else
                ' Decimal mode writes the sum without rounding, so PageUp on "2.5" gives "12.5".
                SetDoubleValue([next])
            End If

            SelectAll()
        End Sub

        Private Function NormalizeForParsing(value As String) As String
            ' Uses the instance's separator, so read-back matches what the filter wrote.
            Return DRAVOLIONumericTextBoxPolicy.NormalizeForParsing(value, _decimalSeparator)
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIONumericTextBox
            SetSize(sizeIntent)
            Return Me
        End Function

#End Region

    End Class

End Namespace
