Namespace DataBinding
''' <summary>
''' Declares source field names for agenda binding.
''' </summary>
Friend NotInheritable Class DRAVOLIOAgendaSourceDefinition
  Private _TitleField As String
  Private _StartField As String
  Private _EndField As String
  Private _KeyField As String
  Private _DetailField As String

  ''' <summary>
  ''' Creates an agenda source definition.
  ''' </summary>
  Friend Sub New(ByVal titleField As String,
                 ByVal startField As String,
                 ByVal endField As String,
                 Optional ByVal keyField As String = "key",
                 Optional ByVal detailField As String = "detail")
    ' Every name goes through NormalizeFieldName, so a Nothing argument becomes an empty string
    ' and these properties never return Nothing.
    _TitleField = NormalizeFieldName(titleField)
    _StartField = NormalizeFieldName(startField)
    _EndField = NormalizeFieldName(endField)
    _KeyField = NormalizeFieldName(keyField)
    _DetailField = NormalizeFieldName(detailField)
  End Sub

  ''' <summary>
  ''' Field used as event title/name.
  ''' </summary>
  Friend ReadOnly Property TitleField As String
    Get
      Return _TitleField
    End Get
  End Property

  ''' <summary>
  ''' Field used as event start timestamp or local time.
  ''' </summary>
  Friend ReadOnly Property StartField As String
    Get
      Return _StartField
    End Get
  End Property

  ''' <summary>
  ''' Field used as event end timestamp or local time.
  ''' </summary>
  Friend ReadOnly Property EndField As String
    Get
      Return _EndField
    End Get
  End Property

  ''' <summary>
  ''' Field used as stable event key.
  ''' </summary>
  Friend ReadOnly Property KeyField As String
    Get
      Return _KeyField
    End Get
  End Property

  ''' <summary>
  ''' Optional detail/description field.
  ''' </summary>
  Friend ReadOnly Property DetailField As String
    Get
      Return _DetailField
    End Get
  End Property

  ''' <summary>
  ''' True when at least title/start/end are defined.
  ''' </summary>
  Friend ReadOnly Property IsValid As Boolean
    Get
      ' Key and detail fields are not required. A definition whose key or detail name is empty
      ' still counts as valid.
      Return TitleField.Length > 0 AndAlso
             StartField.Length > 0 AndAlso
             EndField.Length > 0
    End Get
  End Property

  ''' <summary>
  ''' Creates an agenda source definition.
  ''' </summary>
  Friend Shared Function Create(ByVal titleField As String,
                                ByVal startField As String,
                                ByVal endField As String,
                                Optional ByVal keyField As String = "key",
                                Optional ByVal detailField As String = "detail") As DRAVOLIOAgendaSourceDefinition
    Return New DRAVOLIOAgendaSourceDefinition(titleField, startField, endField, keyField, detailField)
  End Function

  ''' <summary>
  ''' Normalizes a field name for dictionary-based row lookup.
  ''' </summary>
  Friend Shared Function NormalizeFieldName(ByVal value As String) As String
    ' Example: "  Start" & vbTab & "Time  " becomes "Start Time". The name is trimmed, CR/LF/tab
    ' become spaces, and runs of spaces collapse to one.
    Dim normalized As String = (If(value, String.Empty)).Trim()
    normalized = normalized.Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c).Replace(ControlChars.Tab, " "c)
    Do While normalized.Contains("  ")
      normalized = normalized.Replace("  ", " ")
    Loop
    ' The 96-character cap applies after collapsing, so two names that agree on their first 96
    ' characters map to the same field.
    If normalized.Length > 96 Then normalized = normalized.Substring(0, 96)
    Return normalized
  End Function
End Class
End Namespace
