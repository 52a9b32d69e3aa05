' Provides a single-line text input on DRAVOLIOInputBoxSkiaBase together with a static policy that
' flattens any string to one line before it reaches the base. The constructors, the fluent With*
' and validation methods and the FilterIncomingText override all act on the same instance, with
' text, placeholder and max length going through DRAVOLIOTextBoxTextPolicy first. Line breaks and
' tabs become spaces and other control characters are removed, so stored text never contains a
' break.
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports Privarex.UI.TextInput

Namespace Components

    Public NotInheritable Class DRAVOLIOTextBox
        Inherits DRAVOLIOInputBoxSkiaBase

        ''' <summary>
        ''' Resolved once per type, the first time the class is used; if ResolveContractOrThrow
        ''' throws, type initialization fails and no instance can be created.
        ''' </summary>
        Private Shared ReadOnly _contract As Architecture.DRAVOLIOResolvedComponentContract = Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTextBox))

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal text As String)
            MyBase.New()
            ' Unlike the multi-line box, no mode flags are set; the constructor only normalizes,
            ' so "a" LF "b" is stored as "a b".
            MyBase.Text = DRAVOLIOTextBoxTextPolicy.NormalizeSingleLineText(text)
        End Sub

        Friend Shared Function [Default]() As DRAVOLIOTextBox
            Return New DRAVOLIOTextBox()
        End Function

        Public Shared Function Create(Optional ByVal text As String = Nothing) As DRAVOLIOTextBox
            ' Normalizing both here and inside the constructor gives the same result because the
            ' rule is idempotent; Nothing becomes an empty string.
            Return New DRAVOLIOTextBox(DRAVOLIOTextBoxTextPolicy.NormalizeSingleLineText(text))
        End Function

        Friend Sub SetBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
            ' Converts (x, y, width, height) to left, top, right, bottom: (0, 0, 200, 32) gives a
            ' rect from (0, 0) to (200, 32).
            SetLocalLayoutBoundsInternal(New SkiaSharp.SKRect(x, y, x + width, y + height))
        End Sub

        Friend Function WithBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As DRAVOLIOTextBox
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithText(ByVal value As String) As DRAVOLIOTextBox
            MyBase.Text = DRAVOLIOTextBoxTextPolicy.NormalizeSingleLineText(value)
            Return Me
        End Function

        Public Function WithPlaceholder(ByVal value As String) As DRAVOLIOTextBox
            ' Placeholder text is flattened like Text and then trimmed, but inner runs of spaces
            ' are kept: " a" LF LF "b " becomes "a  b" with two spaces.
            MyBase.Placeholder = DRAVOLIOTextBoxTextPolicy.NormalizePlaceholder(value)
            Return Me
        End Function

        Public Function WithMaxLength(ByVal value As Integer) As DRAVOLIOTextBox
            ' Negative values are clamped to 0; 0 and positive values pass through unchanged.
            MyBase.MaxLength = DRAVOLIOTextBoxTextPolicy.NormalizeMaxLength(value)
            Return Me
        End Function

        Public Function AsReadOnly() As DRAVOLIOTextBox
            MyBase.ReadOnly = True
            Return Me
        End Function

        Public Function AsEditable() As DRAVOLIOTextBox
            MyBase.ReadOnly = False
            Return Me
        End Function

        Public Function WithValidation(ByVal state As DRAVOLIOTextValidationState,
                                       Optional ByVal message As String = Nothing) As DRAVOLIOTextBox
            SetValidation(state, message)
            Return Me
        End Function

        ''' <summary>
        ''' WithoutValidation clears the state set through WithValidation, while ShowValidation only
        ''' switches the base's indicator flag.
        ''' </summary>
        Public Function WithoutValidation() As DRAVOLIOTextBox
            ClearValidation()
            Return Me
        End Function

        Public Function ShowValidation(ByVal value As Boolean) As DRAVOLIOTextBox
            MyBase.ShowValidationIndicator = value
            Return Me
        End Function

        Friend Function OnTextChanged(ByVal handler As Action(Of String)) As DRAVOLIOTextBox
            If handler Is Nothing Then
                Throw New ArgumentNullException(NameOf(handler))
            End If

            ' Passes the current Text when the event fires; each call adds another subscription,
            ' and a null handler throws above.
            AddHandler TextChanged, Sub(sender, e) handler(Text)
            Return Me
        End Function

        Public Function FocusInput() As DRAVOLIOTextBox
            FocusText()
            Return Me
        End Function

        Public Function SelectTextAll() As DRAVOLIOTextBox
            SelectAll()
            Return Me
        End Function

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

        ''' <summary>
        ''' Incoming text follows the same flattening as Text set through the API, so text that
        ''' contains breaks arrives as one line.
        ''' </summary>
        Protected Overrides Function FilterIncomingText(ByVal value As String) As String
            Return DRAVOLIOTextBoxTextPolicy.NormalizeSingleLineText(value)
        End Function

        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOTextBox
            SetSize(sizeIntent)
            Return Me
        End Function

    End Class

    Friend NotInheritable Class DRAVOLIOTextBoxTextPolicy
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeSingleLineText(ByVal value As String) As String
            Dim text As String = If(value, String.Empty)
            ' CRLF is replaced first so that it becomes a single space rather than two. Runs of
            ' spaces are not collapsed, so "a" LF LF "b" gives "a  b" with two spaces, and "x" CR
            ' LF "y" TAB "z" gives "x y z".
            text = text.Replace(vbCrLf, " ").Replace(ChrW(13), " ").Replace(ChrW(10), " ").Replace(ChrW(9), " ")
            Return RemoveUnsupportedControlCharacters(text)
        End Function

        Friend Shared Function NormalizePlaceholder(ByVal value As String) As String
            ' Trim removes only leading and trailing whitespace after flattening.
            Return NormalizeSingleLineText(value).Trim()
        End Function

        Friend Shared Function NormalizeMaxLength(ByVal value As Integer) As Integer
            Return If(value < 0, 0, value)
        End Function

        ''' <summary>
        ''' These route checks always return True and read no state.
        ''' </summary>
        Friend Shared Function HasOfficialTextInputBaseRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoNativeTextBoxRoute() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' After the replacements in NormalizeSingleLineText no CR, LF or tab remains, so this step
        ''' removes only other control characters, such as NUL or DEL.
        ''' </summary>
        Private Shared Function RemoveUnsupportedControlCharacters(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return String.Empty
            End If

            Dim builder As New System.Text.StringBuilder(value.Length)
            For Each ch As Char In value
                If Not Char.IsControl(ch) Then
                    builder.Append(ch)
                End If
            Next

            Return builder.ToString()
        End Function
    End Class

End Namespace
