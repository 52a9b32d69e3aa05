Namespace DataBinding
''' <summary>
''' Normalized pivot/report row backed by named fields.
''' Field names should match the bound DRAVOLIOPivotSourceDefinition.
''' </summary>
Friend NotInheritable Class DRAVOLIOPivotSourceRecord
  Private ReadOnly _fields As Dictionary(Of String, Object)

  ''' <summary>
  ''' Creates an empty pivot source record.
  ''' </summary>
  Friend Sub New()
    ' Case-insensitive keys: "Value" and "value" are one field.
    _fields = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
  End Sub

  ''' <summary>
  ''' Creates a pivot record with standard field aliases.
  ''' </summary>
  Friend Shared Function Create(ByVal rowValue As Object,
                                ByVal columnValue As Object,
                                ByVal numericValue As Object,
                                Optional ByVal rowField As String = "row",
                                Optional ByVal columnField As String = "column",
                                Optional ByVal valueField As String = "value") As DRAVOLIOPivotSourceRecord
    Dim record As New DRAVOLIOPivotSourceRecord()
    ' The defaults "row", "column" and "value" have no counterpart in
    ' DRAVOLIOPivotSourceDefinition.Create, so the definition must be given these names to read such
    ' records. numericValue is stored as passed, without conversion.
    record.SetField(rowField, rowValue)
    record.SetField(columnField, columnValue)
    record.SetField(valueField, numericValue)
    Return record
  End Function

  ''' <summary>
  ''' Adds or changes a field value and returns the same record for chaining in caller code.
  ''' </summary>
  Friend Function WithField(ByVal fieldName As String, ByVal value As Object) As DRAVOLIOPivotSourceRecord
    SetField(fieldName, value)
    Return Me
  End Function

  ''' <summary>
  ''' Sets a field value.
  ''' </summary>
  Friend Sub SetField(ByVal fieldName As String, ByVal value As Object)
    Dim normalizedFieldName As String = NormalizeFieldName(fieldName)
    ' Blank names are ignored without error.
    If normalizedFieldName.Length = 0 Then Return
    _fields(normalizedFieldName) = value
  End Sub

  ''' <summary>
  ''' Tries to read a field value.
  ''' </summary>
  Friend Function TryGetField(ByVal fieldName As String, ByRef value As Object) As Boolean
    value = Nothing
    Dim normalizedFieldName As String = NormalizeFieldName(fieldName)
    If normalizedFieldName.Length = 0 Then Return False
    Return _fields.TryGetValue(normalizedFieldName, value)
  End Function

  ''' <summary>
  ''' Gets all field names present on this record.
  ''' </summary>
  Friend Function GetFieldNames() As IReadOnlyList(Of String)
    Return New List(Of String)(_fields.Keys).AsReadOnly()
  End Function

  ''' <summary>
  ''' Normalizes a field name for dictionary-based row lookup.
  ''' </summary>
  Private Shared Function NormalizeFieldName(ByVal value As String) As String
    ' DRAVOLIOPivotSourceDefinition's normalizer, so both sides name a field alike.
    Return DRAVOLIOPivotSourceDefinition.NormalizeFieldName(value)
  End Function
End Class
End Namespace
