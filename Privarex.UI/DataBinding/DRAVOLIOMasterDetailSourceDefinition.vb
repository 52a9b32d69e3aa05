Namespace DataBinding
''' <summary>
''' Declares source field names for master-detail binding.
''' </summary>
Friend NotInheritable Class DRAVOLIOMasterDetailSourceDefinition
  Private _KeyField As String
  Private _TitleField As String
  Private _SubtitleField As String
  Private _DetailTitleField As String
  Private _DetailTextField As String
  Private _BadgeTextField As String

  ''' <summary>
  ''' Creates a master-detail source definition.
  ''' </summary>
  Private Sub New(ByVal keyField As String,
                  ByVal titleField As String,
                  ByVal subtitleField As String,
                  ByVal detailTitleField As String,
                  ByVal detailTextField As String,
                  ByVal badgeTextField As String)
    ' Names are only trimmed and capped at 96 characters; inner whitespace is kept, unlike in the
    ' agenda, kanban and pivot definitions.
    _KeyField = NormalizeFieldName(keyField)
    _TitleField = NormalizeFieldName(titleField)
    _SubtitleField = NormalizeFieldName(subtitleField)
    _DetailTitleField = NormalizeFieldName(detailTitleField)
    _DetailTextField = NormalizeFieldName(detailTextField)
    _BadgeTextField = NormalizeFieldName(badgeTextField)
  End Sub

  ''' <summary>
  ''' Creates a master-detail source definition.
  ''' </summary>
  Friend Shared Function Create(Optional ByVal keyField As String = "key",
                                Optional ByVal titleField As String = "title",
                                Optional ByVal subtitleField As String = "subtitle",
                                Optional ByVal detailTitleField As String = "detailTitle",
                                Optional ByVal detailTextField As String = "detail",
                                Optional ByVal badgeTextField As String = "badge") As DRAVOLIOMasterDetailSourceDefinition
    ' The constructor is private, so this is the only way to build one. Its defaults match
    ' DRAVOLIOMasterDetailSourceRecord.Create, so Create() with no arguments reads records made with
    ' that factory's defaults.
    Return New DRAVOLIOMasterDetailSourceDefinition(keyField, titleField, subtitleField, detailTitleField,
                                               detailTextField, badgeTextField)
  End Function

  ''' <summary>
  ''' Field used as stable item key.
  ''' </summary>
  Friend ReadOnly Property KeyField As String
    Get
      Return _KeyField
    End Get
  End Property

  ''' <summary>
  ''' Field used as master title.
  ''' </summary>
  Friend ReadOnly Property TitleField As String
    Get
      Return _TitleField
    End Get
  End Property

  ''' <summary>
  ''' Field used as master subtitle.
  ''' </summary>
  Friend ReadOnly Property SubtitleField As String
    Get
      Return _SubtitleField
    End Get
  End Property

  ''' <summary>
  ''' Field used as detail title.
  ''' </summary>
  Friend ReadOnly Property DetailTitleField As String
    Get
      Return _DetailTitleField
    End Get
  End Property

  ''' <summary>
  ''' Field used as detail text.
  ''' </summary>
  Friend ReadOnly Property DetailTextField As String
    Get
      Return _DetailTextField
    End Get
  End Property

  ''' <summary>
  ''' Field used as optional detail badge.
  ''' </summary>
  Friend ReadOnly Property BadgeTextField As String
    Get
      Return _BadgeTextField
    End Get
  End Property

  ''' <summary>
  ''' True when a title or detail text field is defined.
  ''' </summary>
  Friend ReadOnly Property IsValid As Boolean
    Get
      ' Either a title or a detail text field is enough. Key, subtitle, detail title and badge may
      ' be empty. For example, passing "" for the title while keeping "detail" is still valid.
      Return TitleField.Length > 0 OrElse
             DetailTextField.Length > 0
    End Get
  End Property

  ''' <summary>
  ''' Normalizes a field name for dictionary-based row lookup.
  ''' </summary>
  Private Shared Function NormalizeFieldName(ByVal value As String) As String
    ' A Nothing name becomes an empty string, which marks the field as unused.
    Dim normalized As String = (If(value, String.Empty)).Trim()
    If normalized.Length > 96 Then normalized = normalized.Substring(0, 96)
    Return normalized
  End Function
End Class
End Namespace
