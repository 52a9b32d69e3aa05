Namespace DataBinding
''' <summary>
''' Normalized agenda row backed by named fields.
''' Field names should match the bound DRAVOLIOAgendaSourceDefinition.
''' </summary>
Friend NotInheritable Class DRAVOLIOAgendaSourceRecord
  Private ReadOnly _fields As Dictionary(Of String, Object)

  ''' <summary>
  ''' Creates an empty agenda source record.
  ''' </summary>
  Friend Sub New()
    ' Field names compare case-insensitively, so "Title" and "title" share one slot and the later
    ' write wins.
    _fields = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
  End Sub

  ''' <summary>
  ''' Creates an agenda record with standard field aliases.
  ''' </summary>
  Friend Shared Function Create(ByVal eventKey As Object,
                                ByVal title As Object,
                                ByVal startTime As Object,
                                ByVal endTime As Object,
                                Optional ByVal detail As Object = Nothing,
                                Optional ByVal keyField As String = "key",
                                Optional ByVal titleField As String = "title",
                                Optional ByVal startField As String = "start",
                                Optional ByVal endField As String = "end",
                                Optional ByVal detailField As String = "detail") As DRAVOLIOAgendaSourceRecord
    Dim record As New DRAVOLIOAgendaSourceRecord()
    ' A blank field-name argument makes its SetField a no-op, so that value is dropped rather than
    ' stored. If two name arguments are equal ignoring case, the later one overwrites.
    record.SetField(keyField, eventKey)
    record.SetField(titleField, title)
    record.SetField(startField, startTime)
    record.SetField(endField, endTime)
    record.SetField(detailField, detail)
    Return record
  End Function

  ''' <summary>
  ''' Adds or changes a field value and returns the same record for chaining in caller code.
  ''' </summary>
  Friend Function WithField(ByVal fieldName As String, ByVal value As Object) As DRAVOLIOAgendaSourceRecord
    SetField(fieldName, value)
    Return Me
  End Function

  ''' <summary>
  ''' Sets a field value.
  ''' </summary>
  Friend Sub SetField(ByVal fieldName As String, ByVal value As Object)
    Dim normalizedFieldName As String = NormalizeFieldName(fieldName)
    ' Blank names are ignored without error. A Nothing value under a real name is stored, and
    ' TryGetField then returns True with Nothing.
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
    ' Returns a copy, so later SetField calls do not change a list already handed out.
    Return New List(Of String)(_fields.Keys).AsReadOnly()
  End Function

  ''' <summary>
  ''' Normalizes a field name for dictionary-based row lookup.
  ''' </summary>
  Private Shared Function NormalizeFieldName(ByVal value As String) As String
    ' The definition's normalizer, so both sides name a field alike.
    Return DRAVOLIOAgendaSourceDefinition.NormalizeFieldName(value)
  End Function
End Class
End Namespace
