Namespace DataBinding
''' <summary>
''' Normalized kanban row backed by named fields.
''' Field names should match the bound DRAVOLIOKanbanSourceDefinition.
''' </summary>
Friend NotInheritable Class DRAVOLIOKanbanSourceRecord
  Private ReadOnly _fields As Dictionary(Of String, Object)

  ''' <summary>
  ''' Creates an empty kanban source record.
  ''' </summary>
  Friend Sub New()
    ' Case-insensitive keys: "Badge" and "badge" name the same field.
    _fields = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
  End Sub

  ''' <summary>
  ''' Creates a kanban record with standard field aliases.
  ''' </summary>
  Friend Shared Function Create(ByVal columnKey As Object,
                                ByVal cardTitle As Object,
                                Optional ByVal columnTitle As Object = Nothing,
                                Optional ByVal cardKey As Object = Nothing,
                                Optional ByVal detail As Object = Nothing,
                                Optional ByVal badgeText As Object = Nothing,
                                Optional ByVal columnKeyField As String = "column",
                                Optional ByVal cardTitleField As String = "title",
                                Optional ByVal columnTitleField As String = "columnTitle",
                                Optional ByVal cardKeyField As String = "key",
                                Optional ByVal detailField As String = "detail",
                                Optional ByVal badgeTextField As String = "badge") As DRAVOLIOKanbanSourceRecord
    Dim record As New DRAVOLIOKanbanSourceRecord()
    ' Omitted values are still stored as Nothing under their default names, so TryGetField finds
    ' every default name and returns True for it. If two name arguments are equal ignoring case,
    ' the later SetField overwrites the earlier value.
    record.SetField(columnKeyField, columnKey)
    record.SetField(cardTitleField, cardTitle)
    record.SetField(columnTitleField, columnTitle)
    record.SetField(cardKeyField, cardKey)
    record.SetField(detailField, detail)
    record.SetField(badgeTextField, badgeText)
    Return record
  End Function

  ''' <summary>
  ''' Adds or changes a field value and returns the same record for chaining in caller code.
  ''' </summary>
  Friend Function WithField(ByVal fieldName As String, ByVal value As Object) As DRAVOLIOKanbanSourceRecord
    SetField(fieldName, value)
    Return Me
  End Function

  ''' <summary>
  ''' Sets a field value.
  ''' </summary>
  Friend Sub SetField(ByVal fieldName As String, ByVal value As Object)
    Dim normalizedFieldName As String = NormalizeFieldName(fieldName)
    ' A blank or whitespace-only name is dropped without error.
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
    ' Returns a copy of the names; later writes do not show up in it.
    Return New List(Of String)(_fields.Keys).AsReadOnly()
  End Function

  ''' <summary>
  ''' Normalizes a field name for dictionary-based row lookup.
  ''' </summary>
  Private Shared Function NormalizeFieldName(ByVal value As String) As String
    ' DRAVOLIOKanbanSourceDefinition's normalizer, so both sides name a field alike.
    Return DRAVOLIOKanbanSourceDefinition.NormalizeFieldName(value)
  End Function
End Class
End Namespace
