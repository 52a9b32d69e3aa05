' Groups the four settings a grid copy-to-clipboard needs into fixed, immutable presets: the
' delimiter, raw or formatted values, whether a header row is written, and whether hidden columns
' are left out. The constructor is private, so callers choose one of the shared instances instead
' of building their own combinations, and each preset is created once and reused.
Namespace Components

    Friend NotInheritable Class DRAVOLIODataGridClipboardProfile

        Private ReadOnly _delimiter As DRAVOLIODataGridClipboardDelimiter
        Private ReadOnly _valueMode As DRAVOLIODataGridClipboardValueMode
        Private ReadOnly _includeHeaders As Boolean
        Private ReadOnly _visibleColumnsOnly As Boolean

        ''' <summary>
        ''' Tab-separated formatted values with no header row; every preset below also limits output
        ''' to visible columns.
        ''' </summary>
        Friend Shared ReadOnly Property FormattedTsv As New DRAVOLIODataGridClipboardProfile(
            DRAVOLIODataGridClipboardDelimiter.Tab,
            DRAVOLIODataGridClipboardValueMode.Formatted,
            includeHeaders:=False,
            visibleColumnsOnly:=True)

        Friend Shared ReadOnly Property FormattedTsvWithHeaders As New DRAVOLIODataGridClipboardProfile(
            DRAVOLIODataGridClipboardDelimiter.Tab,
            DRAVOLIODataGridClipboardValueMode.Formatted,
            includeHeaders:=True,
            visibleColumnsOnly:=True)

        ''' <summary>
        ''' The only preset that copies raw values instead of formatted text.
        ''' </summary>
        Friend Shared ReadOnly Property RawTsvWithHeaders As New DRAVOLIODataGridClipboardProfile(
            DRAVOLIODataGridClipboardDelimiter.Tab,
            DRAVOLIODataGridClipboardValueMode.Raw,
            includeHeaders:=True,
            visibleColumnsOnly:=True)

        ''' <summary>
        ''' The only preset that uses a comma instead of a tab.
        ''' </summary>
        Friend Shared ReadOnly Property FormattedCsvWithHeaders As New DRAVOLIODataGridClipboardProfile(
            DRAVOLIODataGridClipboardDelimiter.Comma,
            DRAVOLIODataGridClipboardValueMode.Formatted,
            includeHeaders:=True,
            visibleColumnsOnly:=True)

        ''' <summary>
        ''' Private, so the set of profiles stays limited to the shared presets above; a new
        ''' combination needs another shared property here.
        ''' </summary>
        Private Sub New(delimiter As DRAVOLIODataGridClipboardDelimiter,
                        valueMode As DRAVOLIODataGridClipboardValueMode,
                        includeHeaders As Boolean,
                        visibleColumnsOnly As Boolean)
            _delimiter = delimiter
            _valueMode = valueMode
            _includeHeaders = includeHeaders
            _visibleColumnsOnly = visibleColumnsOnly
        End Sub

        Friend ReadOnly Property Delimiter As DRAVOLIODataGridClipboardDelimiter
            Get
                Return _delimiter
            End Get
        End Property

        Friend ReadOnly Property ValueMode As DRAVOLIODataGridClipboardValueMode
            Get
                Return _valueMode
            End Get
        End Property

        Friend ReadOnly Property IncludeHeaders As Boolean
            Get
                Return _includeHeaders
            End Get
        End Property

        Friend ReadOnly Property VisibleColumnsOnly As Boolean
            Get
                Return _visibleColumnsOnly
            End Get
        End Property

    End Class

End Namespace
