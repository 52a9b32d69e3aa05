' Provides a multi-line text input built on DRAVOLIOInputBoxSkiaBase, plus a static policy class
' that cleans every string before it reaches the base. The constructors, the fluent With* setters
' and the FilterIncomingText override each pass their value through
' DRAVOLIOMultilineTextBoxTextPolicy, so callers never set Text, Placeholder, MaxLength or word
' wrap on the base directly. Every fluent method returns the same instance, so calls can be
' chained after Create. Text keeps its line breaks and tabs, while placeholders are flattened to a
' single trimmed line.
Imports Privarex.UI.Controls
Imports Privarex.UI.Components.Governance
Imports Privarex.UI.Layout
Imports Privarex.UI.TextInput

Namespace Components

    ''' <summary>
    ''' Multi-line input box on the shared Skia input base. Text from the constructor, WithText and
    ''' incoming input (FilterIncomingText) all passes through DRAVOLIOMultilineTextBoxTextPolicy, so
    ''' stored line breaks are always a single LF.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOMultilineTextBox
        Inherits DRAVOLIOInputBoxSkiaBase

        ''' <summary>
        ''' Resolved once per type, the first time the class is used; if ResolveContractOrThrow
        ''' throws, type initialization fails and no instance can be created.
        ''' </summary>
        Private Shared ReadOnly _contract As Architecture.DRAVOLIOResolvedComponentContract = Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOMultilineTextBox))

        Public Sub New()
            MyBase.New()
            ' Both multiline flags are set here because every other constructor and factory chains
            ' to this one, so each instance starts from the same mode.
            MyBase.Multiline = True
            MyBase.MultilineWordWrap = DRAVOLIOMultilineTextBoxTextPolicy.NormalizeWordWrap(True)
        End Sub

        Public Sub New(ByVal text As String)
            ' Chaining to New() first means multiline mode is already on when the normalized text
            ' is assigned; for example "a" CR LF "b" is stored as "a" LF "b".
            Me.New()
            MyBase.Text = DRAVOLIOMultilineTextBoxTextPolicy.NormalizeMultilineText(text)
        End Sub

        Friend Shared Function [Default]() As DRAVOLIOMultilineTextBox
            Return New DRAVOLIOMultilineTextBox()
        End Function

        Public Shared Function Create(Optional ByVal text As String = Nothing) As DRAVOLIOMultilineTextBox
            ' The text is normalized here and again in the constructor, and because normalization
            ' is idempotent the second pass changes nothing; a Nothing argument ends up as an
            ' empty string.
            Return New DRAVOLIOMultilineTextBox(DRAVOLIOMultilineTextBoxTextPolicy.NormalizeMultilineText(text))
        End Function

        Friend Sub SetBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
            ' Converts position and size into the left, top, right, bottom form that SKRect
            ' expects: (10, 20, 100, 30) becomes a rect from (10, 20) to (110, 50).
            SetLocalLayoutBoundsInternal(New SkiaSharp.SKRect(x, y, x + width, y + height))
        End Sub

        Friend Function WithBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As DRAVOLIOMultilineTextBox
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithText(ByVal value As String) As DRAVOLIOMultilineTextBox
            MyBase.Text = DRAVOLIOMultilineTextBoxTextPolicy.NormalizeMultilineText(value)
            Return Me
        End Function

        Public Function WithPlaceholder(ByVal value As String) As DRAVOLIOMultilineTextBox
            ' Placeholders use the stricter placeholder rule, so line breaks and tabs become
            ' single spaces and the result is trimmed.
            MyBase.Placeholder = DRAVOLIOMultilineTextBoxTextPolicy.NormalizePlaceholder(value)
            Return Me
        End Function

        Public Function WithWordWrap(ByVal value As Boolean) As DRAVOLIOMultilineTextBox
            MyBase.MultilineWordWrap = DRAVOLIOMultilineTextBoxTextPolicy.NormalizeWordWrap(value)
            Return Me
        End Function

        Public Function WithMaxLength(ByVal value As Integer) As DRAVOLIOMultilineTextBox
            ' Negative lengths are clamped before they reach the base, so -5 becomes 0, while 0
            ' and positive values pass through unchanged.
            MyBase.MaxLength = DRAVOLIOMultilineTextBoxTextPolicy.NormalizeMaxLength(value)
            Return Me
        End Function

        Public Function AsReadOnly() As DRAVOLIOMultilineTextBox
            MyBase.ReadOnly = True
            Return Me
        End Function

        Public Function AsEditable() As DRAVOLIOMultilineTextBox
            MyBase.ReadOnly = False
            Return Me
        End Function

        Public Function WithValidation(ByVal state As DRAVOLIOTextValidationState,
                                       Optional ByVal message As String = Nothing) As DRAVOLIOMultilineTextBox
            SetValidation(state, message)
            Return Me
        End Function

        Friend Function OnTextChanged(ByVal handler As Action(Of String)) As DRAVOLIOMultilineTextBox
            If handler Is Nothing Then
                Throw New ArgumentNullException(NameOf(handler))
            End If

            ' The handler receives the control's Text as read when the event fires, not anything
            ' from the event arguments; each call adds one more subscription, and a null handler
            ' throws above.
            AddHandler TextChanged, Sub(sender, e) handler(Text)
            Return Me
        End Function

        Public Function FocusInput() As DRAVOLIOMultilineTextBox
            FocusText()
            Return Me
        End Function

        ''' <summary>
        ''' Reports to the base layout that there is no left icon and, in the next property, no
        ''' reserved width on the right.
        ''' </summary>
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
        ''' Keeps incoming text on the same rule as Text set through the API: CR and CRLF become LF,
        ''' and control characters other than LF and tab are removed.
        ''' </summary>
        Protected Overrides Function FilterIncomingText(ByVal value As String) As String
            Return DRAVOLIOMultilineTextBoxTextPolicy.NormalizeMultilineText(value)
        End Function

        Friend Function CreateReadinessManifest() As DRAVOLIOMultilineTextBoxReadinessManifest
            ' Delegates to the manifest type's CreateCurrent; nothing from this instance is passed
            ' in.
            Return DRAVOLIOMultilineTextBoxReadinessManifest.CreateCurrent()
        End Function

        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOMultilineTextBox
            SetSize(sizeIntent)
            Return Me
        End Function

    End Class

    Friend NotInheritable Class DRAVOLIOMultilineTextBoxTextPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Order matters: CRLF must be replaced before a lone CR, otherwise each CRLF would become
        ''' two LFs. "a" CR LF "b" CR "c" becomes "a" LF "b" LF "c".
        ''' </summary>
        Friend Shared Function NormalizeMultilineText(ByVal value As String) As String
            Dim text As String = If(value, String.Empty)
            text = text.Replace(vbCrLf, vbLf).Replace(ChrW(13), vbLf)
            Return RemoveUnsupportedControlCharactersPreservingMultiline(text)
        End Function

        Friend Shared Function NormalizePlaceholder(ByVal value As String) As String
            ' Starts from the multi-line rule, then turns LF and tab into spaces, collapses every
            ' whitespace run to one space and trims, so " Hi" LF LF "there" TAB becomes "Hi
            ' there".
            Return CollapseSpaces(NormalizeMultilineText(value).Replace(ChrW(10), " ").Replace(ChrW(9), " ")).Trim()
        End Function

        Friend Shared Function NormalizeMaxLength(ByVal value As Integer) As Integer
            Return If(value < 0, 0, value)
        End Function

        Friend Shared Function NormalizeWordWrap(ByVal value As Boolean) As Boolean
            ' Returns the value unchanged; both the constructor and WithWordWrap still route word
            ' wrap through it.
            Return value
        End Function

        Friend Shared Function HasOfficialMultilineTextInputBaseRoute() As Boolean
            ' These three route checks always return True and read no state.
            Return True
        End Function

        Friend Shared Function HasNoNativeMultilineTextBoxRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoParallelEditorRoute() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Keeps LF and tab but drops every other character that Char.IsControl reports, such as
        ''' NUL, escape or DEL; no CR reaches this point from NormalizeMultilineText because it was
        ''' already converted.
        ''' </summary>
        Private Shared Function RemoveUnsupportedControlCharactersPreservingMultiline(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return String.Empty
            End If

            ' The output is never longer than the input, so the input length is enough capacity.
            Dim builder As New System.Text.StringBuilder(value.Length)
            For Each ch As Char In value
                If Not Char.IsControl(ch) OrElse ch = ChrW(10) OrElse ch = ChrW(9) Then
                    builder.Append(ch)
                End If
            Next

            Return builder.ToString()
        End Function

        Private Shared Function CollapseSpaces(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return String.Empty
            End If

            Dim builder As New System.Text.StringBuilder(value.Length)
            Dim previousWasSpace As Boolean = False

            ' Any Char.IsWhiteSpace character, including a non-breaking space, counts; a run of
            ' them becomes one ASCII space, so "a   b" becomes "a b", and leading or trailing runs
            ' stay as single spaces for the caller to trim.
            For Each ch As Char In value
                If Char.IsWhiteSpace(ch) Then
                    If Not previousWasSpace Then
                        builder.Append(" "c)
                    End If
                    previousWasSpace = True
                Else
                    builder.Append(ch)
                    previousWasSpace = False
                End If
            Next

            Return builder.ToString()
        End Function
    End Class

End Namespace
