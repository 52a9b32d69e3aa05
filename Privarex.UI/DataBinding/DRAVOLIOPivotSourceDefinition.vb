Namespace DataBinding
''' <summary>
''' Declares source field names and aggregation for pivot binding.
''' </summary>
Friend NotInheritable Class DRAVOLIOPivotSourceDefinition
  Private _RowField As String
  Private _ColumnField As String
  Private _ValueField As String
  Private _AggregateKind As DRAVOLIOPivotAggregateKind

  ''' <summary>
  ''' Creates a pivot source definition.
  ''' </summary>
  Friend Sub New(ByVal rowField As String,
                 ByVal columnField As String,
                 ByVal valueField As String,
                 Optional ByVal aggregateKind As DRAVOLIOPivotAggregateKind = DRAVOLIOPivotAggregateKind.Sum)
    _RowField = NormalizeFieldName(rowField)
    _ColumnField = NormalizeFieldName(columnField)
    _ValueField = NormalizeFieldName(valueField)
    ' The aggregate kind is stored as given, without a range check.
    _AggregateKind = aggregateKind
  End Sub

  ''' <summary>
  ''' Field used for row grouping.
  ''' </summary>
  Friend ReadOnly Property RowField As String
    Get
      Return _RowField
    End Get
  End Property

  ''' <summary>
  ''' Field used for column grouping.
  ''' </summary>
  Friend ReadOnly Property ColumnField As String
    Get
      Return _ColumnField
    End Get
  End Property

  ''' <summary>
  ''' Field aggregated for the intersection cell.
  ''' </summary>
  Friend ReadOnly Property ValueField As String
    Get
      Return _ValueField
    End Get
  End Property

  ''' <summary>
  ''' Aggregation operation.
  ''' </summary>
  Friend ReadOnly Property AggregateKind As DRAVOLIOPivotAggregateKind
    Get
      Return _AggregateKind
    End Get
  End Property

  ''' <summary>
  ''' True when at least row and column fields are defined.
  ''' </summary>
  Friend ReadOnly Property IsValid As Boolean
    Get
      If RowField.Length = 0 Then Return False
      If ColumnField.Length = 0 Then Return False
      ' The value field is needed only for aggregates other than Count. Example: Create("region",
      ' "quarter", "", DRAVOLIOPivotAggregateKind.Count) is valid, but the same call with Sum is not.
      If AggregateKind <> DRAVOLIOPivotAggregateKind.Count AndAlso ValueField.Length = 0 Then Return False
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Creates a pivot source definition.
  ''' </summary>
  Friend Shared Function Create(ByVal rowField As String,
                                ByVal columnField As String,
                                ByVal valueField As String,
                                Optional ByVal aggregateKind As DRAVOLIOPivotAggregateKind = DRAVOLIOPivotAggregateKind.Sum) As DRAVOLIOPivotSourceDefinition
    Return New DRAVOLIOPivotSourceDefinition(rowField, columnField, valueField, aggregateKind)
  End Function

  ''' <summary>
  ''' Normalizes a field name for dictionary-based row lookup.
  ''' </summary>
  Friend Shared Function NormalizeFieldName(ByVal value As String) As String
    ' This normalizer trims, turns CR/LF/tab into spaces, collapses repeated spaces and caps at 96
    ' characters. Pivot records normalize their field names the same way.
    Dim normalized As String = (If(value, String.Empty)).Trim()
    normalized = normalized.Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c).Replace(ControlChars.Tab, " "c)
    Do While normalized.Contains("  ")
      normalized = normalized.Replace("  ", " ")
    Loop
    If normalized.Length > 96 Then normalized = normalized.Substring(0, 96)
    Return normalized
  End Function
End Class
End Namespace
