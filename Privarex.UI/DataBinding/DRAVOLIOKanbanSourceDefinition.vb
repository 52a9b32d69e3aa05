Namespace DataBinding
''' <summary>
''' Declares source field names for kanban binding.
''' </summary>
Friend NotInheritable Class DRAVOLIOKanbanSourceDefinition
  Private _ColumnKeyField As String
  Private _ColumnTitleField As String
  Private _CardKeyField As String
  Private _CardTitleField As String
  Private _CardDetailField As String
  Private _BadgeTextField As String

  ''' <summary>
  ''' Creates a kanban source definition.
  ''' </summary>
  Friend Sub New(ByVal columnKeyField As String,
                 ByVal cardTitleField As String,
                 Optional ByVal columnTitleField As String = Nothing,
                 Optional ByVal cardKeyField As String = Nothing,
                 Optional ByVal cardDetailField As String = Nothing,
                 Optional ByVal badgeTextField As String = Nothing)
    ' Omitted optional names arrive as Nothing and are stored as empty strings, so Length = 0
    ' marks an unused field.
    _ColumnKeyField = NormalizeFieldName(columnKeyField)
    _ColumnTitleField = NormalizeFieldName(columnTitleField)
    _CardKeyField = NormalizeFieldName(cardKeyField)
    _CardTitleField = NormalizeFieldName(cardTitleField)
    _CardDetailField = NormalizeFieldName(cardDetailField)
    _BadgeTextField = NormalizeFieldName(badgeTextField)
  End Sub

  ''' <summary>
  ''' Field used for column key.
  ''' </summary>
  Friend ReadOnly Property ColumnKeyField As String
    Get
      Return _ColumnKeyField
    End Get
  End Property

  ''' <summary>
  ''' Field used for column title.
  ''' </summary>
  Friend ReadOnly Property ColumnTitleField As String
    Get
      Return _ColumnTitleField
    End Get
  End Property

  ''' <summary>
  ''' Field used for card key.
  ''' </summary>
  Friend ReadOnly Property CardKeyField As String
    Get
      Return _CardKeyField
    End Get
  End Property

  ''' <summary>
  ''' Field used for card title.
  ''' </summary>
  Friend ReadOnly Property CardTitleField As String
    Get
      Return _CardTitleField
    End Get
  End Property

  ''' <summary>
  ''' Field used for card detail.
  ''' </summary>
  Friend ReadOnly Property CardDetailField As String
    Get
      Return _CardDetailField
    End Get
  End Property

  ''' <summary>
  ''' Field used for optional badge/priority text.
  ''' </summary>
  Friend ReadOnly Property BadgeTextField As String
    Get
      Return _BadgeTextField
    End Get
  End Property

  ''' <summary>
  ''' True when at least column and card title fields are defined.
  ''' </summary>
  Friend ReadOnly Property IsValid As Boolean
    Get
      ' Column title, card key, detail and badge may all be empty; only the column key and card
      ' title are required.
      Return ColumnKeyField.Length > 0 AndAlso CardTitleField.Length > 0
    End Get
  End Property

  ''' <summary>
  ''' Creates a kanban source definition.
  ''' </summary>
  Friend Shared Function Create(ByVal columnKeyField As String,
                                ByVal cardTitleField As String,
                                Optional ByVal columnTitleField As String = Nothing,
                                Optional ByVal cardKeyField As String = Nothing,
                                Optional ByVal cardDetailField As String = Nothing,
                                Optional ByVal badgeTextField As String = Nothing) As DRAVOLIOKanbanSourceDefinition
    ' DRAVOLIOKanbanSourceRecord.Create defaults to "column" and "title", but this factory has no
    ' defaults for the required names. Callers must pass names that match the record's keys.
    Return New DRAVOLIOKanbanSourceDefinition(columnKeyField, cardTitleField, columnTitleField,
                                         cardKeyField, cardDetailField, badgeTextField)
  End Function

  ''' <summary>
  ''' Normalizes a field name for dictionary-based row lookup.
  ''' </summary>
  Friend Shared Function NormalizeFieldName(ByVal value As String) As String
    ' Example: "Due" & vbCrLf & "Date" becomes "Due Date". CR and LF each turn into a space, and
    ' the resulting double space collapses to one. The result is then capped at 96 characters.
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
