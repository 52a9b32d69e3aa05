Namespace DataBinding
''' <summary>
''' Normalized master detail row backed by named fields.
''' Field names should match the bound DRAVOLIOMasterDetailSourceDefinition.
''' </summary>
Friend NotInheritable Class DRAVOLIOMasterDetailSourceRecord
  Private ReadOnly _fields As Dictionary(Of String, Object)

  ''' <summary>
  ''' Creates an empty master-detail source record.
  ''' </summary>
  Friend Sub New()
    ' Case-insensitive keys, so lookups match the definition's names regardless of case.
    _fields = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
  End Sub

  ''' <summary>
  ''' Creates a master-detail record with standard field aliases.
  ''' </summary>
  Friend Shared Function Create(ByVal title As Object,
                                Optional ByVal key As Object = Nothing,
                                Optional ByVal subtitle As Object = Nothing,
                                Optional ByVal detailTitle As Object = Nothing,
                                Optional ByVal detail As Object = Nothing,
                                Optional ByVal badgeText As Object = Nothing,
                                Optional ByVal titleField As String = "title",
                                Optional ByVal keyField As String = "key",
                                Optional ByVal subtitleField As String = "subtitle",
                                Optional ByVal detailTitleField As String = "detailTitle",
                                Optional ByVal detailTextField As String = "detail",
                                Optional ByVal badgeTextField As String = "badge") As DRAVOLIOMasterDetailSourceRecord
    Dim record As New DRAVOLIOMasterDetailSourceRecord()
    ' Title is the only required value. The others default to Nothing but are still stored under
    ' their names, so TryGetField returns True with Nothing for them. Names equal ignoring case
    ' let the later value win.
    record.SetField(titleField, title)
    record.SetField(keyField, key)
    record.SetField(subtitleField, subtitle)
    record.SetField(detailTitleField, detailTitle)
    record.SetField(detailTextField, detail)
    record.SetField(badgeTextField, badgeText)
    Return record
  End Function

  ''' <summary>
  ''' Adds or changes a field value and returns the same record for chaining in caller code.
  ''' </summary>
  Friend Function WithField(ByVal fieldName As String, ByVal value As Object) As DRAVOLIOMasterDetailSourceRecord
    SetField(fieldName, value)
    Return Me
  End Function

  ''' <summary>
  ''' Sets a field value.
  ''' </summary>
  Friend Sub SetField(ByVal fieldName As String, ByVal value As Object)
    Dim normalizedFieldName As String = NormalizeFieldName(fieldName)
    ' Blank names are dropped silently rather than stored under an empty key.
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
    ' Returns a copy that does not track later writes.
    Return New List(Of String)(_fields.Keys).AsReadOnly()
  End Function

  ''' <summary>
  ''' Normalizes a field name for dictionary-based row lookup.
  ''' </summary>
  Private Shared Function NormalizeFieldName(ByVal value As String) As String
    ' Names longer than 96 characters are cut, so two long names sharing their first 96 characters
    ' collide.
    Dim normalized As String = (If(value, String.Empty)).Trim()
    If normalized.Length > 96 Then normalized = normalized.Substring(0, 96)
    Return normalized
  End Function
End Class
End Namespace
