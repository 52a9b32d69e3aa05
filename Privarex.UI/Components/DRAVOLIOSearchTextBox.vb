' Defines the search box control on the Skia input base, with fluent configuration methods, a
' search icon, and key and mouse routing into suggestions and commit.
' `DRAVOLIOSearchTextBoxPolicy` holds the static rules: text normalization, key mapping and the
' suggestion limits. Text entering through the constructor, `WithText`, `Create`, the binding
' target or `FilterIncomingText` passes through `NormalizeSearchText`. Enter commits, Escape
' closes the suggestions, and Down or F4 opens them; any other key goes to the base input
' handling. Focus is requested on every key, text and left-click event before the base sees it.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components.Governance
Imports Privarex.UI.Components.ListPopup
Imports Privarex.UI.Controls
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.Layout
Imports Privarex.UI.SearchBoxSystem
Imports Privarex.UI.TextInput
Imports Privarex.UI.Theming
Imports SkiaSharp
Imports System.Windows.Forms

Namespace Components
    ''' <summary>
    ''' Public DRAVOLIO SearchTextBox component.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOSearchTextBox
        Inherits DRAVOLIOInputBoxSkiaBase
        Implements IMASControlRuntimeServicesConsumer

        ''' <summary>
        ''' Resolved once for the type when the class is first used, and shared by all instances.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOSearchTextBox))

        ''' <summary>
        ''' Created per instance and never replaced. The other advanced fields are filled by
        ''' `InitializeAdvancedSearchBox`, by runtime binding, or by grid binding.
        ''' </summary>
        Private ReadOnly _advancedSearchState As New DRAVOLIOSearchBoxAdvancedState()
        Private _advancedDropDownService As DropDownService
        Private _advancedRuntimeServices As DRAVOLIOControlRuntimeServices
        Private _advancedBoundDataGrid As DRAVOLIODataGrid
        Private _advancedSuggestionPopupOpen As Boolean

        ''' <summary>
        ''' Every other constructor chains here, so each instance gets the default placeholder and
        ''' the `TextChanged` handler wired by `InitializeAdvancedSearchBox`.
        ''' </summary>
        Public Sub New()
            Placeholder = DRAVOLIOSearchTextBoxPolicy.ResolveDefaultPlaceholder()
            InitializeAdvancedSearchBox()
        End Sub

        Public Sub New(text As String)
            Me.New()
            Me.Text = DRAVOLIOSearchTextBoxPolicy.NormalizeSearchText(text)
        End Sub

        Friend Shared Function [Default]() As DRAVOLIOSearchTextBox
            Return New DRAVOLIOSearchTextBox()
        End Function

        Public Shared Function Create(Optional text As String = Nothing) As DRAVOLIOSearchTextBox
            ' `Nothing` becomes an empty string. Normalizing again in the constructor leaves the
            ' text unchanged.
            Return New DRAVOLIOSearchTextBox(DRAVOLIOSearchTextBoxPolicy.NormalizeSearchText(text))
        End Function

        ''' <summary>
        ''' Converts position and size to left/top/right/bottom; (10, 20, 200, 32) becomes (10, 20,
        ''' 210, 52).
        ''' </summary>
        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
        End Sub

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOSearchTextBox
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithText(value As String) As DRAVOLIOSearchTextBox
            Text = DRAVOLIOSearchTextBoxPolicy.NormalizeSearchText(value)
            Return Me
        End Function

        Public Function WithPlaceholder(value As String) As DRAVOLIOSearchTextBox
            Placeholder = DRAVOLIOSearchTextBoxPolicy.NormalizePlaceholder(value)
            Return Me
        End Function

        Public Function WithMaxLength(value As Integer) As DRAVOLIOSearchTextBox
            ' Negative lengths are clamped to 0.
            MaxLength = DRAVOLIOSearchTextBoxPolicy.NormalizeMaxLength(value)
            Return Me
        End Function

        Public Function AsReadOnly() As DRAVOLIOSearchTextBox
            [ReadOnly] = True
            Return Me
        End Function

        Public Function AsEditable() As DRAVOLIOSearchTextBox
            [ReadOnly] = False
            Return Me
        End Function

        Public Function WithValidation(state As DRAVOLIOTextValidationState, Optional message As String = Nothing) As DRAVOLIOSearchTextBox
            SetValidation(state, message)
            Return Me
        End Function

        Public Function WithoutValidation() As DRAVOLIOSearchTextBox
            ClearValidation()
            Return Me
        End Function

        Public Function ShowValidation(value As Boolean) As DRAVOLIOSearchTextBox
            ShowValidationIndicator = value
            Return Me
        End Function

        ''' <summary>
        ''' Throws on `Nothing`. The handler receives the current `Text`, not the sender. Because it
        ''' is attached as an anonymous lambda, it cannot be detached later.
        ''' </summary>
        Friend Function OnTextChanged(handler As Action(Of String)) As DRAVOLIOSearchTextBox
            If handler Is Nothing Then
                Throw New ArgumentNullException(NameOf(handler))
            End If

            AddHandler TextChanged, Sub(sender, e) handler(Text)
            Return Me
        End Function

        Friend Function OnSearchChanged(handler As Action(Of String)) As DRAVOLIOSearchTextBox
            Return OnTextChanged(handler)
        End Function

        Public Function FocusInput() As DRAVOLIOSearchTextBox
            FocusText()
            Return Me
        End Function

        Public Function SelectTextAll() As DRAVOLIOSearchTextBox
            SelectAll()
            Return Me
        End Function

        ''' <summary>
        ''' The popup is closed after `Clear`, so it ends closed even if clearing caused suggestions
        ''' to be shown while focused.
        ''' </summary>
        Public Function ClearSearch() As DRAVOLIOSearchTextBox
            Clear()
            CloseAdvancedSuggestionPopup()
            Return Me
        End Function

        Protected Overrides ReadOnly Property HasLeftIcon As Boolean
            Get
                Return True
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
        ''' Skips drawing for a rectangle of 1 px or less, or when no input theme exists. It uses
        ''' the placeholder colour at alpha 210 when enabled and the disabled colour at alpha 180
        ''' otherwise, and draws the icon 1.28 times larger around the same centre.
        ''' </summary>
        Protected Overrides Sub DrawLeftIcon(canvas As SKCanvas, iconRect As SKRect, dpi As Single)
            If canvas Is Nothing OrElse iconRect.Width <= 1.0F OrElse iconRect.Height <= 1.0F Then
                Return
            End If

            Dim ctx = TryGetContext()
            If ctx Is Nothing OrElse ctx.InputTheme Is Nothing Then
                Return
            End If

            Dim color = If(Enabled, ctx.InputTheme.Text.Placeholder.WithAlpha(210), ctx.InputTheme.Text.Disabled.WithAlpha(180))
            DRAVOLIOIconPainter.Draw(New DRAVOLIOIconDrawContext(canvas, GrowCentered(iconRect, 1.28F), PixelSnap.SafeDpi(dpi), color, DRAVOLIOIconStyle.Outline, Nothing), DRAVOLIOIconKind.Search)
        End Sub

        ''' <summary>
        ''' A left click requests focus before base handling, so the base processes it on a focused
        ''' box. Suggestions are shown after the base has handled the click, using the context
        ''' passed to this method.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button = CInt(MouseButtons.Left) Then
                RequestFocus()
            End If

            Dim handled = MyBase.OnMouseDown(ctx, ptPx, button)
            If button = CInt(MouseButtons.Left) Then
                ShowAdvancedSuggestions(ctx)
            End If

            Return handled
        End Function


        ''' <summary>
        ''' Commit, close and open keys return `True` and never reach the base, so Enter, Escape,
        ''' Down and F4 have no base editing effect here.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            RequestFocus()
            If DRAVOLIOSearchTextBoxPolicy.ShouldCommitFromKey(keyCode) Then
                CommitSearch()
                Return True
            End If

            If DRAVOLIOSearchTextBoxPolicy.ShouldCloseSuggestionsFromKey(keyCode) Then
                CloseAdvancedSuggestionPopup()
                Return True
            End If

            If DRAVOLIOSearchTextBoxPolicy.ShouldOpenSuggestionsFromKey(keyCode) Then
                ShowAdvancedSuggestions(ctx)
                Return True
            End If

            Return MyBase.OnKeyDown(ctx, keyCode)
        End Function

        Protected Overrides Function OnKeyUp(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            RequestFocus()
            Return MyBase.OnKeyUp(ctx, keyCode)
        End Function

        Protected Overrides Function OnTextInput(ctx As DRAVOLIOThemeContext, text As String) As Boolean
            RequestFocus()
            Return MyBase.OnTextInput(ctx, text)
        End Function

        ''' <summary>
        ''' Applies the same normalization to typed and pasted text as to programmatic text, so line
        ''' breaks, tabs and control characters never enter the box.
        ''' </summary>
        Protected Overrides Function FilterIncomingText(value As String) As String
            Return DRAVOLIOSearchTextBoxPolicy.NormalizeSearchText(value)
        End Function

        Friend Function CreateSearchTextBoxReadinessManifest() As DRAVOLIOSearchTextBoxReadinessManifest
            Return DRAVOLIOSearchTextBoxReadinessManifest.CreateCurrent()
        End Function

        ''' <summary>
        ''' A scale of zero or less is treated as 1. For a 20×20 rectangle at the origin with scale
        ''' 1.28, the result is (-2.8, -2.8, 22.8, 22.8), which is 25.6 wide with the same centre.
        ''' </summary>
        Private Shared Function GrowCentered(r As SKRect, scale As Single) As SKRect
            If scale <= 0F Then
                scale = 1.0F
            End If

            Dim width = r.Width * scale
            Dim height = r.Height * scale
            Return New SKRect(r.MidX - width / 2.0F, r.MidY - height / 2.0F, r.MidX + width / 2.0F, r.MidY + height / 2.0F)
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOSearchTextBox
            SetSize(sizeIntent)
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' Static rules only; the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSearchTextBoxPolicy
        Private Const DefaultSuggestionLimit As Integer = 8
        Private Const MaximumSuggestionLimit As Integer = 20
        Private Const DefaultSuggestionOwnerKey As String = "DRAVOLIO.SearchTextBox.AdvancedSuggestions"

        Private Sub New()
        End Sub

        Friend Shared Function NormalizeSearchText(value As String) As String
            ' CRLF is replaced as a pair before lone CR and LF. Removing control characters comes
            ' after these replacements, so line breaks and tabs become spaces instead of
            ' vanishing. For example, "a", CRLF, tab, "b", two spaces, "c" gives "a b c". Leading
            ' and trailing spaces are not trimmed.
            Dim text = If(value, String.Empty).Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")
            text = RemoveUnsupportedControlCharacters(text)
            Return CollapseSpaces(text)
        End Function

        ''' <summary>
        ''' Unlike search text, placeholders are also trimmed.
        ''' </summary>
        Friend Shared Function NormalizePlaceholder(value As String) As String
            Return NormalizeSearchText(value).Trim()
        End Function

        Friend Shared Function NormalizeMaxLength(value As Integer) As Integer
            Return Math.Max(0, value)
        End Function

        Friend Shared Function ResolveDefaultPlaceholder() As String
            Return "Search..."
        End Function

        Friend Shared Function ShouldCommitFromKey(keyCode As Keys) As Boolean
            Return keyCode = Keys.Enter
        End Function

        Friend Shared Function ShouldCloseSuggestionsFromKey(keyCode As Keys) As Boolean
            Return keyCode = Keys.Escape
        End Function

        Friend Shared Function ShouldOpenSuggestionsFromKey(keyCode As Keys) As Boolean
            Return keyCode = Keys.Down OrElse keyCode = Keys.F4
        End Function

        ''' <summary>
        ''' Zero or negative values give the default of 8; others are clamped to 1–20. For example,
        ''' 50 gives 20 and 5 stays 5.
        ''' </summary>
        Friend Shared Function NormalizeSuggestionPopupLimit(value As Integer) As Integer
            If value <= 0 Then
                Return DefaultSuggestionLimit
            End If

            Return Math.Max(1, Math.Min(MaximumSuggestionLimit, value))
        End Function

        ''' <summary>
        ''' Zero items give zero rows; otherwise the result is capped at 6, so longer lists are
        ''' limited to six visible rows.
        ''' </summary>
        Friend Shared Function ResolveVisibleSuggestionRows(itemCount As Integer) As Integer
            If itemCount <= 0 Then
                Return 0
            End If

            Return Math.Max(1, Math.Min(6, itemCount))
        End Function

        ''' <summary>
        ''' A blank or `Nothing` key gives the default owner key; any other key is trimmed.
        ''' </summary>
        Friend Shared Function ResolveSuggestionOwnerKey(ownerKey As String) As String
            Return If(String.IsNullOrWhiteSpace(ownerKey), DefaultSuggestionOwnerKey, ownerKey.Trim())
        End Function

        Friend Shared Function HasOfficialSuggestionFloatRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoParallelSearchPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoNativeTextBoxRoute() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Drops every character for which `Char.IsControl` is true. `Nothing` or empty input gives
        ''' `String.Empty`.
        ''' </summary>
        Private Shared Function RemoveUnsupportedControlCharacters(value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return String.Empty
            End If

            Dim buffer As New System.Text.StringBuilder(value.Length)
            For Each item In value
                If Not Char.IsControl(item) Then
                    buffer.Append(item)
                End If
            Next

            Return buffer.ToString()
        End Function

        ''' <summary>
        ''' Each run of whitespace, including non-ASCII whitespace, becomes one ASCII space. Runs at
        ''' the ends are kept as single spaces, not removed.
        ''' </summary>
        Private Shared Function CollapseSpaces(value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return String.Empty
            End If

            Dim buffer As New System.Text.StringBuilder(value.Length)
            Dim previousWasSpace As Boolean
            For Each item In value
                If Char.IsWhiteSpace(item) Then
                    If Not previousWasSpace Then
                        buffer.Append(" "c)
                    End If
                    previousWasSpace = True
                Else
                    buffer.Append(item)
                    previousWasSpace = False
                End If
            Next

            Return buffer.ToString()
        End Function
    End Class
End Namespace
