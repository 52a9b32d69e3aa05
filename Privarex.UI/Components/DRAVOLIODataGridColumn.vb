' Describes one grid column: its key, header, widths, alignment, value type, format string and its
' sort, resize and edit flags. Each public setter normalizes its input and returns early when the
' normalized value equals the stored one. Otherwise it stores the value and raises Changed, with
' flags that tell listeners whether row projection and summaries must be rebuilt. The constructor
' gives identifier-like columns narrower default widths and sets fields without raising events.
' SetWidthDipFromResize is the resize path: it stores the width without raising Changed and
' reports the change only through its return value.
Imports System.ComponentModel
Imports Privarex.UI.Controls

Namespace Components
Public NotInheritable Class DRAVOLIODataGridColumn

    Private _Key As String
    Private _HeaderText As String
    Private _WidthDip As Single
    Private _MinWidthDip As Single
    Private _IsReadOnly As Boolean
    ''' <summary>
    ''' Columns start visible, left-aligned, sortable and resizable, with no value type and no
    ''' format string.
    ''' </summary>
    Private _IsVisible As Boolean = True
    Private _TextAlignment As DRAVOLIOHorizontalAlignment = DRAVOLIOHorizontalAlignment.Left
    ''' <summary>
    ''' TypeCode.Empty is also the value NormalizeValueTypeCode stores for unsupported codes, so it
    ''' stands for no declared type.
    ''' </summary>
    Private _ValueTypeCode As TypeCode = TypeCode.Empty
    Private _FormatString As String = String.Empty
    Private _CanSort As Boolean = True
    Private _CanResize As Boolean = True

    Public Sub New(key As String, headerText As String)

        ' Fields are assigned directly, so no Changed event fires during construction. A blank or
        ' whitespace key becomes "Column", so key "  " yields Key = "Column".
        Me._Key = NormalizeKey(key)
        Me._HeaderText = If(headerText, String.Empty)
        ' Both defaults come from the normalized key and header. Key "Id" or header "#" gives
        ' width 64 and minimum 44; any other name gives 140 and 56.
        Me._WidthDip = ResolveDefaultWidthDip(Me._Key, Me._HeaderText)
        Me._MinWidthDip = ResolveDefaultMinWidthDip(Me._Key, Me._HeaderText)

    End Sub

    Public ReadOnly Property Key As String
        Get
            Return Me._Key
        End Get
    End Property
    Friend Event Changed As EventHandler(Of DRAVOLIODataGridColumnChangedEventArgs)

    ''' <summary>
    ''' The comparison ignores case, matching the case-insensitive row dictionaries, so changing
    ''' "name" to "Name" neither stores the new casing nor raises Changed. A real change sets both
    ''' flags, because cell lookups by key now resolve to different entries.
    ''' </summary>
    Friend Sub SetResolvedKey(value As String)
        Dim normalizedValue As String = NormalizeKey(value)
        If String.Equals(Me._Key, normalizedValue, StringComparison.OrdinalIgnoreCase) Then Return
        Me._Key = normalizedValue
        Me.RaiseChanged(affectsProjection:=True, affectsSummary:=True)
    End Sub

    Public Property HeaderText As String
        Get
            Return Me._HeaderText
        End Get

        Set(value As String)
            Dim normalizedValue As String = If(value, String.Empty)
            ' Null counts as empty, so setting Nothing on an empty header raises nothing. The
            ' comparison is case-sensitive, so a casing-only change does raise Changed.
            If String.Equals(Me._HeaderText, normalizedValue, StringComparison.Ordinal) Then Return
            Me._HeaderText = normalizedValue
            Me.RaiseChanged()
        End Set
    End Property

    Public Property WidthDip As Single
        Get
            Return Me._WidthDip
        End Get

        Set(value As Single)
            ' NaN, infinite, zero or negative input resets the width to 140, or to the minimum when that is larger.
            ' Valid input is raised to MinWidthDip: with a minimum of 56, setting 30 stores 56.
            Dim normalizedValue As Single = Math.Max(Me.MinWidthDip, If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F, 140.0F, value))
            ' Differences under 0.0001 count as equal and raise nothing, so tiny float drift does
            ' not fire Changed.
            If Math.Abs(Me._WidthDip - normalizedValue) < 0.0001F Then Return
            Me._WidthDip = normalizedValue
            Me.RaiseChanged()
        End Set
    End Property

    Public Property MinWidthDip As Single
        Get
            Return Me._MinWidthDip
        End Get

        Set(value As Single)
            ' Invalid input resets the minimum to 56; otherwise the floor is 24, so setting 10
            ' stores 24.
            Dim normalizedMin As Single = If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F, 56.0F, Math.Max(24.0F, value))
            Dim normalizedWidth As Single = Me._WidthDip
            ' The current width is pulled up to the new minimum. With width 64 and a new minimum
            ' of 100, both fields end at 100 and one Changed event covers both. Lowering the
            ' minimum never shrinks the width.
            If normalizedWidth < normalizedMin Then normalizedWidth = normalizedMin
            ' Returns early only when neither the minimum nor the width would change.
            If Math.Abs(Me._MinWidthDip - normalizedMin) < 0.0001F AndAlso Math.Abs(Me._WidthDip - normalizedWidth) < 0.0001F Then Return
            Me._MinWidthDip = normalizedMin
            Me._WidthDip = normalizedWidth
            Me.RaiseChanged()
        End Set
    End Property

    Public Property IsReadOnly As Boolean
        Get
            Return Me._IsReadOnly
        End Get

        Set(value As Boolean)
            If Me._IsReadOnly = value Then Return
            Me._IsReadOnly = value
            Me.RaiseChanged()
        End Set
    End Property

    Public Property IsVisible As Boolean
        Get
            Return Me._IsVisible
        End Get

        Set(value As Boolean)
            If Me._IsVisible = value Then Return
            Me._IsVisible = value
            ' Visibility decides which columns are projected and summarized, and the row's
            ' MatchesFilter also skips hidden columns, so both flags are set.
            Me.RaiseChanged(affectsProjection:=True, affectsSummary:=True)
        End Set
    End Property

    Public Property TextAlignment As DRAVOLIOHorizontalAlignment
        Get
            Return Me._TextAlignment
        End Get

        Set(value As DRAVOLIOHorizontalAlignment)
            Dim normalizedValue As DRAVOLIOHorizontalAlignment = NormalizeTextAlignment(value)
            If Me._TextAlignment = normalizedValue Then Return
            Me._TextAlignment = normalizedValue
            Me.RaiseChanged()
        End Set
    End Property

    Public Property ValueTypeCode As TypeCode
        Get
            Return Me._ValueTypeCode
        End Get

        Set(value As TypeCode)
            ' Unsupported codes such as Object or DBNull are stored as Empty.
            Dim normalizedTypeCode As TypeCode = NormalizeValueTypeCode(value)
            If Me._ValueTypeCode = normalizedTypeCode Then Return
            Me._ValueTypeCode = normalizedTypeCode
            Me.RaiseChanged(affectsProjection:=True, affectsSummary:=True)
        End Set
    End Property

    Public Property FormatString As String
        Get
            Return Me._FormatString
        End Get

        Set(value As String)
            ' The format is trimmed, so " N2 " is stored as "N2", and setting "N2" afterwards
            ' raises nothing.
            Dim normalizedValue As String = If(value, String.Empty).Trim()
            If String.Equals(Me._FormatString, normalizedValue, StringComparison.Ordinal) Then Return
            Me._FormatString = normalizedValue
            Me.RaiseChanged(affectsProjection:=True, affectsSummary:=True)
        End Set
    End Property

    Public Property CanSort As Boolean
        Get
            Return Me._CanSort
        End Get

        Set(value As Boolean)
            If Me._CanSort = value Then Return
            Me._CanSort = value
            ' Sortability affects projection only; summaries stay valid.
            Me.RaiseChanged(affectsProjection:=True, affectsSummary:=False)
        End Set
    End Property

    Public Property CanResize As Boolean
        Get
            Return Me._CanResize
        End Get

        Set(value As Boolean)
            If Me._CanResize = value Then Return
            Me._CanResize = value
            Me.RaiseChanged()
        End Set
    End Property

    ''' <summary>
    ''' Fluent helper that goes through the WidthDip setter, so the same normalization and Changed
    ''' event apply. It returns the same instance for chaining.
    ''' </summary>
    Public Function WithWidth(widthDip As Single) As DRAVOLIODataGridColumn
        Me.WidthDip = widthDip
        Return Me
    End Function

    Friend Function SetWidthDipFromResize(widthDip As Single) As Boolean
        ' Normalization and the change threshold come from DRAVOLIOResizeInteractionPolicy, which
        ' receives the current minimum and 140 as its fallback, instead of from the WidthDip
        ' setter.
        Dim normalizedWidthDip As Single = DRAVOLIOResizeInteractionPolicy.NormalizeWidthDip(widthDip, Me.MinWidthDip, 140.0F)
        If Not DRAVOLIOResizeInteractionPolicy.HasMeaningfulWidthChange(Me._WidthDip, normalizedWidthDip) Then
            Return False
        End If

        ' The width is stored directly without RaiseChanged. The True result is the only signal
        ' that the width moved, so callers must act on it themselves.
        Me._WidthDip = normalizedWidthDip
        Return True
    End Function

    ''' <summary>
    ''' Fluent helper that goes through the IsReadOnly setter and returns the same instance.
    ''' </summary>
    Public Function ReadOnlyColumn() As DRAVOLIODataGridColumn
        Me.IsReadOnly = True
        Return Me
    End Function

    Private Shared Function ResolveDefaultWidthDip(key As String, headerText As String) As Single
        Dim normalizedKey As String = (If(key, String.Empty)).Trim().ToLowerInvariant()
        Dim normalizedHeaderText As String = (If(headerText, String.Empty)).Trim().ToLowerInvariant()
        ' A key or header of "id" or "index", or a header of "#", marks an identifier column. This
        ' is the same test ResolveDefaultMinWidthDip uses.
        If String.Equals(normalizedKey, "id", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(normalizedHeaderText, "id", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(normalizedHeaderText, "#", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(normalizedKey, "index", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(normalizedHeaderText, "index", StringComparison.OrdinalIgnoreCase) Then Return 64.0F
        Return 140.0F
    End Function

    Private Shared Function ResolveDefaultMinWidthDip(key As String, headerText As String) As Single
        Dim normalizedKey As String = (If(key, String.Empty)).Trim().ToLowerInvariant()
        Dim normalizedHeaderText As String = (If(headerText, String.Empty)).Trim().ToLowerInvariant()
        If String.Equals(normalizedKey, "id", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(normalizedHeaderText, "id", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(normalizedHeaderText, "#", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(normalizedKey, "index", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(normalizedHeaderText, "index", StringComparison.OrdinalIgnoreCase) Then Return 44.0F
        Return 56.0F
    End Function

    ''' <summary>
    ''' Rows and row event args use this too, so every key lookup trims the same way. Empty or
    ''' whitespace keys all map to "Column" and therefore share one key.
    ''' </summary>
    Friend Shared Function NormalizeKey(value As String) As String
        Dim normalized As String = (If(value, String.Empty)).Trim()
        If normalized.Length = 0 Then Return "Column"
        Return normalized
    End Function

    Private Shared Function NormalizeTextAlignment(value As DRAVOLIOHorizontalAlignment) As DRAVOLIOHorizontalAlignment
        Select Case value
            ' Any value other than Left, Center or Right, such as an out-of-range cast integer,
            ' falls back to Left.
            Case DRAVOLIOHorizontalAlignment.Left, DRAVOLIOHorizontalAlignment.Center, DRAVOLIOHorizontalAlignment.Right
                Return value
            Case Else
                Return DRAVOLIOHorizontalAlignment.Left
        End Select
    End Function

    Private Shared Function NormalizeValueTypeCode(value As TypeCode) As TypeCode
        Select Case value
            Case TypeCode.Empty, TypeCode.Boolean, TypeCode.Char, TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal, TypeCode.DateTime, TypeCode.String
                Return value
            Case Else
                Return TypeCode.Empty
        End Select
    End Function

    ''' <summary>
    ''' Both flags default to False, which marks a display-only change such as header text, width,
    ''' alignment or the read-only and resize flags.
    ''' </summary>
    Private Sub RaiseChanged(Optional affectsProjection As Boolean = False, Optional affectsSummary As Boolean = False)
        RaiseEvent Changed(Me, New DRAVOLIODataGridColumnChangedEventArgs(affectsProjection, affectsSummary))
    End Sub

End Class
End Namespace
