' Holds immutable command data: a keyboard shortcut gesture that splits WinForms key data into a
' key code and a Ctrl/Shift/Alt modifier set, an execution context stamped with its dispatch
' source and creation time, and a catalog entry describing one command. Every gesture, whether
' built by the constructor, FromKeyData or Create, goes through the same two masks, so Matches can
' compare incoming keyData by plain equality. The context and the catalog entry both pass their
' command id through DRAVOLIOCommandRegistry.NormalizeCommandId and turn null strings into empty
' strings, so those strings can be read without null checks.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Privarex.UI.Timing

Namespace CommandActions

    ''' <summary>
    ''' Immutable once built: the three fields are set only in the constructor and exposed
    ''' read-only, so one instance can be shared, as Empty is.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandShortcutGesture
        Inherits Object

        ''' <summary>
        ''' Shared no-key gesture: its key code is None, so IsEmpty is True, Matches always returns
        ''' False and the resolved display text is empty.
        ''' </summary>
        Friend Shared ReadOnly Empty As DRAVOLIOCommandShortcutGesture = New DRAVOLIOCommandShortcutGesture(Keys.None, Keys.None, String.Empty)

        Private _KeyCode As Keys
        Private _Modifiers As Keys
        Private _DisplayText As String
#Region "Options"
        ' ═══════════════════════════════════════════════════════════════════════
        ' [O] OPTIONS
        ' ═══════════════════════════════════════════════════════════════════════
        ' Stores the command shortcut as a WinForms-neutral keyboard schema.
        ' Options only: this class never executes actions or depends on visual controls.

#End Region


#Region "Properties"
        ' ─── Properties ────────────────────────────────────────────
        Friend ReadOnly Property KeyCode As Keys
            Get
                Return _KeyCode
            End Get
        End Property

        Friend ReadOnly Property Modifiers As Keys
            Get
                Return _Modifiers
            End Get
        End Property

        Friend ReadOnly Property DisplayText As String
            Get
                Return _DisplayText
            End Get
        End Property

        Friend ReadOnly Property IsEmpty As Boolean
            Get
                ' Only the key code decides emptiness, so a modifier-only gesture such as
                ' FromKeyData(Keys.Control) is empty, because Keys.Control has no bits inside the
                ' Keys.KeyCode mask.
                Return KeyCode = Keys.None
            End Get
        End Property
#End Region

#Region "Methods"
        ' Creates a gesture from a WinForms key combination without coupling to UI visual managers.
        Friend Sub New(keyCode As Keys, modifiers As Keys, Optional displayText As String = "")
            ' The key code is masked, so modifier bits passed inside keyCode are dropped rather
            ' than merged into Modifiers: Create(Keys.S Or Keys.Control) yields key S with no
            ' modifiers.
            Me._KeyCode = NormalizeKeyCode(keyCode)
            Me._Modifiers = NormalizeModifiers(modifiers)
            ' Reads Me.KeyCode and Me.Modifiers, so the two lines above must run first; blank or
            ' whitespace-only text is replaced by generated text, and supplied text is trimmed.
            Me._DisplayText = If(String.IsNullOrWhiteSpace(displayText), ResolveDisplayText(Me.KeyCode, Me.Modifiers), displayText.Trim())
        End Sub
#End Region


#Region "Public Methods"
        ' ─── Public Methods ────────────────────────────────────────
        ' Exposes read-only command data and gesture matching rules only.
        ' Purpose: gesture matching compares the visible key and modifiers without shortcut side effects.
        ' Data flow: raw WinForms keyData -> normalized key/modifier pair.

        Friend Function Matches(keyData As Keys) As Boolean
            ' An empty gesture never matches, even when keyData is also Keys.None.
            If IsEmpty Then Return False

            ' keyData is split with the same masks the constructor used, so bits outside the key
            ' code and the three modifiers do not affect the result. Example: Keys.S Or
            ' Keys.Control gives key S with Control, matching Create(Keys.S, Keys.Control) but not
            ' Create(Keys.S, Keys.Control Or Keys.Shift).
            Dim normalizedKey As Keys = NormalizeKeyCode(keyData)
            Dim normalizedModifiers As Keys = NormalizeModifiers(keyData)
            Return normalizedKey = KeyCode AndAlso normalizedModifiers = Modifiers
        End Function

        ' Creates a gesture from combined WinForms key data.
        Friend Shared Function FromKeyData(keyData As Keys, Optional displayText As String = "") As DRAVOLIOCommandShortcutGesture
            ' The constructor masks again, which changes nothing; what matters is that one keyData
            ' value is split into its key and modifier parts.
            Return New DRAVOLIOCommandShortcutGesture(NormalizeKeyCode(keyData), NormalizeModifiers(keyData), displayText)
        End Function

        ' Creates a gesture from a key code and optional modifiers.
        Friend Shared Function Create(keyCode As Keys, Optional modifiers As Keys = Keys.None, Optional displayText As String = "") As DRAVOLIOCommandShortcutGesture
            Return New DRAVOLIOCommandShortcutGesture(keyCode, modifiers, displayText)
        End Function
#End Region

#Region "Private Calculations"
        Private Shared Function NormalizeKeyCode(keyData As Keys) As Keys
            ' Keys.KeyCode keeps the low key bits and removes the Shift, Control and Alt flags.
            Return keyData And Keys.KeyCode
        End Function

        Private Shared Function NormalizeModifiers(keyData As Keys) As Keys
            ' Keeps only the Shift, Control and Alt flags and discards every other bit.
            Return keyData And (Keys.Shift Or Keys.Control Or Keys.Alt)
        End Function

        ''' <summary>
        ''' Text is always ordered Ctrl, Shift, Alt, then the key name, however the modifiers were
        ''' combined. Example: key S with Shift Or Control gives "Ctrl+Shift+S"; F5 alone gives
        ''' "F5". Key names come from the enum's ToString, so digit keys read as D1 and so on.
        ''' </summary>
        Private Shared Function ResolveDisplayText(keyCode As Keys, modifiers As Keys) As String
            If keyCode = Keys.None Then Return String.Empty

            Dim tokens As List(Of String) = New List(Of String)()

            If (modifiers And Keys.Control) = Keys.Control Then tokens.Add("Ctrl")
            If (modifiers And Keys.Shift) = Keys.Shift Then tokens.Add("Shift")
            If (modifiers And Keys.Alt) = Keys.Alt Then tokens.Add("Alt")
            tokens.Add(keyCode.ToString())

            Return String.Join("+", tokens.ToArray())
        End Function
#End Region

    End Class


#Region "Options"
    ' ═══════════════════════════════════════════════════════════════════════
    ' [O] OPTIONS
    ' ═══════════════════════════════════════════════════════════════════════
#End Region
    ''' <summary>
    ''' Immutable record of one command dispatch: its source, its parameter and when the record was
    ''' made.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandExecutionContext
        Inherits Object

        Private _CommandId As String
        Private _SourceKind As DRAVOLIOCommandBindingSurfaceKind
        Private _SourceName As String
        Private _Parameter As Object
        Private _ExecutedAtUtc As Date


#Region "Constructors"
        ' ─── Constructors ──────────────────────────────────────────
        ' Purpose: creates a read-only execution context with source/origin.
        ' Data flow: caller dispatch path -> immutable execution metadata.
        ' Integration: command handlers can distinguish menu/button/toolstrip without binding directly to WinForms.

        Friend Sub New(commandId As String, sourceKind As DRAVOLIOCommandBindingSurfaceKind, sourceName As String, parameter As Object)
            ' The id goes through the same registry normalizer the catalog entry uses, so both
            ' hold ids in one form.
            Me._CommandId = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
            Me._SourceKind = sourceKind
            ' A null source name becomes empty; the parameter is stored as given and may be
            ' Nothing.
            Me._SourceName = If(sourceName, String.Empty)
            Me._Parameter = parameter
            ' The time comes from DRAVOLIOTimeProvider at construction, so ExecutedAtUtc is the
            ' creation time; the caller cannot supply it.
            Me._ExecutedAtUtc = DRAVOLIOTimeProvider.UtcNow()
        End Sub
#End Region


#Region "Properties"
        ' ─── Properties ────────────────────────────────────────────
        Friend ReadOnly Property CommandId As String
            Get
                Return _CommandId
            End Get
        End Property

        Friend ReadOnly Property SourceKind As DRAVOLIOCommandBindingSurfaceKind
            Get
                Return _SourceKind
            End Get
        End Property

        Friend ReadOnly Property SourceName As String
            Get
                Return _SourceName
            End Get
        End Property

        Friend ReadOnly Property Parameter As Object
            Get
                Return _Parameter
            End Get
        End Property

        Friend ReadOnly Property ExecutedAtUtc As Date
            Get
                Return _ExecutedAtUtc
            End Get
        End Property
#End Region

    End Class


#Region "Options"
    ' ═══════════════════════════════════════════════════════════════════════
    ' [O] OPTIONS
    ' ═══════════════════════════════════════════════════════════════════════
#End Region
    ''' <summary>
    ''' Describes one command for listing and binding; it records only whether execute and
    ''' can-execute handlers exist, not the handlers.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandCatalogEntry
        Inherits Object

        Private _CommandId As String
        Private _Text As String
        Private _Category As String
        Private _Description As String
        Private _ShortcutText As String
        Private _HasExecuteHandler As Boolean
        Private _HasCanExecuteHandler As Boolean


#Region "Constructors"
        ' ─── Constructors ──────────────────────────────────────────
        ' Purpose: creates one immutable command catalog entry.
        ' Data flow: raw registry metadata -> immutable entry.

        Friend Sub New(commandId As String, text As String, category As String, description As String, shortcutText As String, hasExecuteHandler As Boolean, hasCanExecuteHandler As Boolean)
            Me._CommandId = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
            ' Null strings become empty, so ReadyForBinding and display code can read Length
            ' without a null check.
            Me._Text = If(text, String.Empty)
            Me._Category = If(category, String.Empty)
            Me._Description = If(description, String.Empty)
            Me._ShortcutText = If(shortcutText, String.Empty)
            Me._HasExecuteHandler = hasExecuteHandler
            Me._HasCanExecuteHandler = hasCanExecuteHandler
        End Sub
#End Region


#Region "Properties"
        ' ─── Properties ────────────────────────────────────────────
        Friend ReadOnly Property CommandId As String
            Get
                Return _CommandId
            End Get
        End Property

        Friend ReadOnly Property Text As String
            Get
                Return _Text
            End Get
        End Property

        Friend ReadOnly Property Category As String
            Get
                Return _Category
            End Get
        End Property

        Friend ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property

        Friend ReadOnly Property ShortcutText As String
            Get
                Return _ShortcutText
            End Get
        End Property

        Friend ReadOnly Property HasExecuteHandler As Boolean
            Get
                Return _HasExecuteHandler
            End Get
        End Property

        Friend ReadOnly Property HasCanExecuteHandler As Boolean
            Get
                Return _HasCanExecuteHandler
            End Get
        End Property

        Friend ReadOnly Property ReadyForBinding As Boolean
            Get
                ' Needs a non-empty id, non-empty text and an execute handler; a missing
                ' can-execute handler does not block binding. Text of only spaces still passes,
                ' because only its length is checked.
                Return CommandId.Length > 0 AndAlso Me.Text.Length > 0 AndAlso HasExecuteHandler
            End Get
        End Property
#End Region

    End Class

End Namespace
