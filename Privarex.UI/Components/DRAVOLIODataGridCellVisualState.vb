' Builds an immutable snapshot of how one grid cell should be drawn, so the painter gets display
' text, emptiness, read-only and modified flags, a type code and an optional boolean reading from
' one object. Resolve reads the cell value from the row by column key and decides emptiness first.
' It then picks a type code, preferring the column's declared one. Only non-empty cells with a
' Boolean type code are parsed as booleans. Every instance comes from Resolve or Empty, since the
' constructor is private.
Option Strict On
Option Explicit On

Namespace Components
''' <summary>
''' Kleiner interner Render-Zustand fuer wichtige DRAVOLIODataGrid-Zellen.
''' Haelt Typ-/Leerwert-/Boolean-Auswertung aus dem Painter heraus, ohne oeffentliche API einzufuehren.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridCellVisualState
    ''' <summary>
    ''' Never Nothing, because the constructor replaces Nothing with an empty string.
    ''' </summary>
    Private ReadOnly _displayText As String
    Private ReadOnly _isEmpty As Boolean
    Private ReadOnly _isReadOnly As Boolean
    Private ReadOnly _isModified As Boolean
    Private ReadOnly _isBoolean As Boolean
    ''' <summary>
    ''' Meaningful only when _isBoolean is True; otherwise it stays False.
    ''' </summary>
    Private ReadOnly _booleanValue As Boolean
    Private ReadOnly _valueTypeCode As TypeCode

    Private Sub New(displayText As String,
                    isEmpty As Boolean,
                    isReadOnly As Boolean,
                    isModified As Boolean,
                    isBoolean As Boolean,
                    booleanValue As Boolean,
                    valueTypeCode As TypeCode)
        _displayText = If(displayText, String.Empty)
        _isEmpty = isEmpty
        _isReadOnly = isReadOnly
        _isModified = isModified
        _isBoolean = isBoolean
        _booleanValue = booleanValue
        _valueTypeCode = valueTypeCode
    End Sub

    Friend ReadOnly Property DisplayText As String
        Get
            Return _displayText
        End Get
    End Property

    Friend ReadOnly Property IsEmpty As Boolean
        Get
            Return _isEmpty
        End Get
    End Property

    Friend ReadOnly Property IsReadOnly As Boolean
        Get
            Return _isReadOnly
        End Get
    End Property

    Friend ReadOnly Property IsModified As Boolean
        Get
            Return _isModified
        End Get
    End Property

    Friend ReadOnly Property IsBoolean As Boolean
        Get
            Return _isBoolean
        End Get
    End Property

    Friend ReadOnly Property BooleanValue As Boolean
        Get
            Return _booleanValue
        End Get
    End Property

    Friend ReadOnly Property ValueTypeCode As TypeCode
        Get
            Return _valueTypeCode
        End Get
    End Property

    ''' <summary>
    ''' Captures the current culture on every call; callers resolving many cells can pass one
    ''' snapshot to the other overload instead.
    ''' </summary>
    Friend Shared Function Resolve(row As DRAVOLIODataGridRow, column As DRAVOLIODataGridColumn) As DRAVOLIODataGridCellVisualState
        Return Resolve(row, column, DRAVOLIODataViewCultureSnapshot.CaptureCurrent())
    End Function

    Friend Shared Function Resolve(row As DRAVOLIODataGridRow, column As DRAVOLIODataGridColumn, culture As DRAVOLIODataViewCultureSnapshot) As DRAVOLIODataGridCellVisualState
        ' Without a column there is no read-only flag to read, so the placeholder state is not
        ' read-only.
        If column Is Nothing Then Return Empty(False)
        ' A missing row still reports the column's read-only flag.
        If row Is Nothing Then Return Empty(column.IsReadOnly)

        ' A Nothing culture falls back to the invariant snapshot, both here and for row.GetText.
        Dim cultureSnapshot = If(culture, DRAVOLIODataViewCultureSnapshot.Invariant)
        Dim value = row.GetValue(column.Key)
        Dim isEmptyValue = IsEmptyCellValue(value)
        Dim valueTypeCode = ResolveValueTypeCode(column, value)
        Dim isBoolean = False
        Dim booleanValue = False

        ' Boolean parsing runs only when the cell is non-empty and the type code is Boolean, so a
        ' Boolean column holding the string "ja" is parsed, while a String column holding "true"
        ' is not.
        If Not isEmptyValue AndAlso valueTypeCode = TypeCode.Boolean Then
            isBoolean = TryResolveBoolean(value, booleanValue, cultureSnapshot)
        End If

        ' Empty cells show the dash placeholder and skip row.GetText entirely.
        Dim displayText = If(isEmptyValue, "—", row.GetText(column, cultureSnapshot))
        Return New DRAVOLIODataGridCellVisualState(
            displayText,
            isEmptyValue,
            column.IsReadOnly,
            row.IsCellModified(column.Key),
            isBoolean,
            booleanValue,
            valueTypeCode)
    End Function

    Friend Shared Function Empty(isReadOnly As Boolean) As DRAVOLIODataGridCellVisualState
        Return New DRAVOLIODataGridCellVisualState(
            "—",
            True,
            isReadOnly,
            False,
            False,
            False,
            TypeCode.Empty)
    End Function

    Private Shared Function IsEmptyCellValue(value As Object) As Boolean
        ' Only Nothing, DBNull and a zero-length string count as empty; a string of spaces is
        ' treated as a value.
        If value Is Nothing OrElse Convert.IsDBNull(value) Then Return True

        Dim text = TryCast(value, String)
        Return text IsNot Nothing AndAlso text.Length = 0
    End Function

    Private Shared Function ResolveValueTypeCode(column As DRAVOLIODataGridColumn, value As Object) As TypeCode
        ' A declared column type wins over the runtime type, so a String value in a column
        ' declared Boolean yields TypeCode.Boolean.
        If column IsNot Nothing AndAlso column.ValueTypeCode <> TypeCode.Empty Then Return column.ValueTypeCode
        If value Is Nothing OrElse Convert.IsDBNull(value) Then Return TypeCode.Empty
        Return Type.GetTypeCode(value.GetType())
    End Function

    Private Shared Function TryResolveBoolean(value As Object, ByRef result As Boolean, culture As DRAVOLIODataViewCultureSnapshot) As Boolean
        If value Is Nothing OrElse Convert.IsDBNull(value) Then Return False

        If TypeOf value Is Boolean Then
            result = DirectCast(value, Boolean)
            Return True
        End If

        ' Non-Boolean values are first turned into text with the snapshot's format culture.
        Dim text = Convert.ToString(value, (If(culture, DRAVOLIODataViewCultureSnapshot.Invariant)).FormatCulture)
        If String.IsNullOrWhiteSpace(text) Then Return False

        ' Trimming and lower-casing make " Ja " match "ja", which sets result to True.
        Select Case text.Trim().ToLowerInvariant()
            Case "true", "yes", "ja", "1"
                result = True
                Return True
            Case "false", "no", "nein", "0"
                result = False
                Return True
            Case Else
                ' Text outside the known words goes to Boolean.TryParse, which returns False and
                ' sets result to False when it cannot parse the text.
                Return Boolean.TryParse(text, result)
        End Select
    End Function
End Class
End Namespace
