' Holds localization facts as immutable value objects: culture entries with text direction and
' layout flow, per-key strings in three fixed languages, preformatted number, currency, percent
' and date samples, and source-versus-target text pairs for measuring text growth. Each entry
' trims its string inputs and turns Nothing into an empty string at construction, so the
' completeness checks only need to compare lengths. A snapshot copies four input sequences into
' read-only lists. It then combines counts, per-entry completeness and the RTL and mirroring flags
' into one readiness flag, which also requires its version number to equal the contract's current
' version.
Namespace Localization
''' <summary>
''' Defines the stable data contract for localization and RTL readiness.
''' It does not translate controls yet; the product layer can consume this facts-only model later.
''' </summary>
Friend NotInheritable Class DRAVOLIOLocalizationContractVersion
    ''' <summary>
    ''' The snapshot's readiness check compares its stored version against this value, so raising it
    ''' makes every snapshot built with the old number report not ready until it is rebuilt with the
    ''' new one.
    ''' </summary>
    Friend Const Current As Integer = 1
    ''' <summary>
    ''' The private constructor blocks instances; the class only carries the version constant.
    ''' </summary>
    Private Sub New()
    End Sub
End Class

''' <summary>
''' Immutable description of one culture; the six string fields are normalized once in the
''' constructor, while direction and layout flow are stored as passed.
''' </summary>
Friend NotInheritable Class DRAVOLIOLocalizationCultureEntry
    Private ReadOnly _CultureName As String
    Private ReadOnly _EnglishName As String
    Private ReadOnly _NativeName As String
    Private ReadOnly _DisplayName As String
    Private ReadOnly _TextDirection As DRAVOLIOLocalizationTextDirection
    Private ReadOnly _LayoutFlow As DRAVOLIOLocalizationLayoutFlow
    Private ReadOnly _DecimalSeparator As String
    Private ReadOnly _ShortDatePattern As String

    Friend Sub New(
        cultureName As String,
        englishName As String,
        nativeName As String,
        displayName As String,
        textDirection As DRAVOLIOLocalizationTextDirection,
        layoutFlow As DRAVOLIOLocalizationLayoutFlow,
        decimalSeparator As String,
        shortDatePattern As String)

        ' Every string goes through Normalize, so a Nothing or padded argument such as " ar " is
        ' stored as "" or "ar" and no getter ever returns Nothing.
        _CultureName = Normalize(cultureName)
        _EnglishName = Normalize(englishName)
        _NativeName = Normalize(nativeName)
        _DisplayName = Normalize(displayName)
        _TextDirection = textDirection
        _LayoutFlow = layoutFlow
        _DecimalSeparator = Normalize(decimalSeparator)
        _ShortDatePattern = Normalize(shortDatePattern)
    End Sub

    Friend ReadOnly Property CultureName As String
        Get
            Return _CultureName
        End Get
    End Property

    Friend ReadOnly Property EnglishName As String
        Get
            Return _EnglishName
        End Get
    End Property

    Friend ReadOnly Property NativeName As String
        Get
            Return _NativeName
        End Get
    End Property

    Friend ReadOnly Property DisplayName As String
        Get
            Return _DisplayName
        End Get
    End Property

    Friend ReadOnly Property TextDirection As DRAVOLIOLocalizationTextDirection
        Get
            Return _TextDirection
        End Get
    End Property

    Friend ReadOnly Property LayoutFlow As DRAVOLIOLocalizationLayoutFlow
        Get
            Return _LayoutFlow
        End Get
    End Property

    Friend ReadOnly Property DecimalSeparator As String
        Get
            Return _DecimalSeparator
        End Get
    End Property

    Friend ReadOnly Property ShortDatePattern As String
        Get
            Return _ShortDatePattern
        End Get
    End Property

    ''' <summary>
    ''' Derived only from TextDirection; it is independent of LayoutFlow, so a culture can be
    ''' right-to-left without a mirrored layout, and the snapshot checks the two flags separately.
    ''' </summary>
    Friend ReadOnly Property IsRightToLeft As Boolean
        Get
            Return TextDirection = DRAVOLIOLocalizationTextDirection.RightToLeft
        End Get
    End Property

    ''' <summary>
    ''' True only for the Mirrored layout flow value, whatever the text direction is.
    ''' </summary>
    Friend ReadOnly Property UsesMirroredLayout As Boolean
        Get
            Return LayoutFlow = DRAVOLIOLocalizationLayoutFlow.Mirrored
        End Get
    End Property

    ''' <summary>
    ''' Substitutes an empty string for Nothing before trimming, so Trim is never called on Nothing;
    ''' for example, Nothing becomes "" and "  de-DE " becomes "de-DE".
    ''' </summary>
    Private Shared Function Normalize(value As String) As String
        Return (If(value, String.Empty)).Trim()
    End Function
End Class

''' <summary>
''' Immutable translation row holding one key and exactly three language texts; adding a language
''' means adding a field, a constructor argument and a term in IsComplete.
''' </summary>
Friend NotInheritable Class DRAVOLIOLocalizationStringEntry
    Private ReadOnly _Key As String
    Private ReadOnly _EnglishText As String
    Private ReadOnly _GermanText As String
    Private ReadOnly _ArabicText As String

    Friend Sub New(key As String, englishText As String, germanText As String, arabicText As String)
        _Key = Normalize(key)
        _EnglishText = Normalize(englishText)
        _GermanText = Normalize(germanText)
        _ArabicText = Normalize(arabicText)
    End Sub

    Friend ReadOnly Property Key As String
        Get
            Return _Key
        End Get
    End Property

    Friend ReadOnly Property EnglishText As String
        Get
            Return _EnglishText
        End Get
    End Property

    Friend ReadOnly Property GermanText As String
        Get
            Return _GermanText
        End Get
    End Property

    Friend ReadOnly Property ArabicText As String
        Get
            Return _ArabicText
        End Get
    End Property

    ''' <summary>
    ''' Lengths are checked after trimming, so a whitespace-only translation counts as missing, just
    ''' like Nothing or "".
    ''' </summary>
    Friend ReadOnly Property IsComplete As Boolean
        Get
            Return Key.Length > 0 AndAlso
                   EnglishText.Length > 0 AndAlso
                   GermanText.Length > 0 AndAlso
                   ArabicText.Length > 0
        End Get
    End Property

    ''' <summary>
    ''' Same null-to-empty-then-trim rule as the culture entry, duplicated per class.
    ''' </summary>
    Private Shared Function Normalize(value As String) As String
        Return (If(value, String.Empty)).Trim()
    End Function
End Class

''' <summary>
''' Stores already formatted sample strings exactly as given after trimming; nothing is parsed or
''' formatted here, so the values are not checked against the culture they name.
''' </summary>
Friend NotInheritable Class DRAVOLIOLocalizationFormatSample
    Private ReadOnly _CultureName As String
    Private ReadOnly _NumberSample As String
    Private ReadOnly _CurrencySample As String
    Private ReadOnly _PercentSample As String
    Private ReadOnly _DateSample As String

    Friend Sub New(
        cultureName As String,
        numberSample As String,
        currencySample As String,
        percentSample As String,
        dateSample As String)

        _CultureName = Normalize(cultureName)
        _NumberSample = Normalize(numberSample)
        _CurrencySample = Normalize(currencySample)
        _PercentSample = Normalize(percentSample)
        _DateSample = Normalize(dateSample)
    End Sub

    Friend ReadOnly Property CultureName As String
        Get
            Return _CultureName
        End Get
    End Property

    Friend ReadOnly Property NumberSample As String
        Get
            Return _NumberSample
        End Get
    End Property

    Friend ReadOnly Property CurrencySample As String
        Get
            Return _CurrencySample
        End Get
    End Property

    Friend ReadOnly Property PercentSample As String
        Get
            Return _PercentSample
        End Get
    End Property

    Friend ReadOnly Property DateSample As String
        Get
            Return _DateSample
        End Get
    End Property

    ''' <summary>
    ''' All five fields, including the culture name, must be non-empty after trimming for the sample
    ''' to count toward snapshot readiness.
    ''' </summary>
    Friend ReadOnly Property IsComplete As Boolean
        Get
            Return CultureName.Length > 0 AndAlso
                   NumberSample.Length > 0 AndAlso
                   CurrencySample.Length > 0 AndAlso
                   PercentSample.Length > 0 AndAlso
                   DateSample.Length > 0
        End Get
    End Property

    Private Shared Function Normalize(value As String) As String
        Return (If(value, String.Empty)).Trim()
    End Function
End Class

''' <summary>
''' Pairs a source text with its translation so the growth in character count can be measured for
''' one key between two cultures.
''' </summary>
Friend NotInheritable Class DRAVOLIOLocalizationExpansionSample
    Private ReadOnly _Key As String
    Private ReadOnly _SourceCultureName As String
    Private ReadOnly _TargetCultureName As String
    Private ReadOnly _SourceText As String
    Private ReadOnly _TargetText As String

    Friend Sub New(
        key As String,
        sourceCultureName As String,
        targetCultureName As String,
        sourceText As String,
        targetText As String)

        _Key = Normalize(key)
        _SourceCultureName = Normalize(sourceCultureName)
        _TargetCultureName = Normalize(targetCultureName)
        _SourceText = Normalize(sourceText)
        _TargetText = Normalize(targetText)
    End Sub

    Friend ReadOnly Property Key As String
        Get
            Return _Key
        End Get
    End Property

    Friend ReadOnly Property SourceCultureName As String
        Get
            Return _SourceCultureName
        End Get
    End Property

    Friend ReadOnly Property TargetCultureName As String
        Get
            Return _TargetCultureName
        End Get
    End Property

    Friend ReadOnly Property SourceText As String
        Get
            Return _SourceText
        End Get
    End Property

    Friend ReadOnly Property TargetText As String
        Get
            Return _TargetText
        End Get
    End Property

    ''' <summary>
    ''' Derived value: captures text growth so layout can be flexible without hard-coded width.
    ''' </summary>
    Friend ReadOnly Property ExpansionRatio As Double
        Get
            ' An empty source yields 0 instead of dividing by zero, which also means such a sample
            ' is never flagged as needing a flexible layout.
            If SourceText.Length = 0 Then Return 0.0
            ' The ratio compares UTF-16 character counts of the trimmed texts, not rendered
            ' widths; for example, a 4-character source with a 9-character target gives 2.25.
            Return CDbl(TargetText.Length) / CDbl(SourceText.Length)
        End Get
    End Property

    ''' <summary>
    ''' Derived flag: marks when the target text needs layout flexibility in the future product layer.
    ''' </summary>
    Friend ReadOnly Property RequiresFlexibleLayout As Boolean
        Get
            ' The threshold is inclusive: a 20-character source with a 27-character target gives
            ' exactly 1.35 and is flagged, while 26 characters gives 1.3 and is not.
            Return ExpansionRatio >= 1.35
        End Get
    End Property

    Private Shared Function Normalize(value As String) As String
        Return (If(value, String.Empty)).Trim()
    End Function
End Class

''' <summary>
''' Aggregates the four entry kinds behind read-only lists and derives counts and readiness from
''' them; the lists are filled once in the constructor and never changed afterwards.
''' </summary>
Friend NotInheritable Class DRAVOLIOLocalizationSnapshot
    Private ReadOnly _ContractVersion As Integer
    Private ReadOnly _Cultures As IReadOnlyList(Of DRAVOLIOLocalizationCultureEntry)
    Private ReadOnly _LocalizedStrings As IReadOnlyList(Of DRAVOLIOLocalizationStringEntry)
    Private ReadOnly _FormatSamples As IReadOnlyList(Of DRAVOLIOLocalizationFormatSample)
    Private ReadOnly _ExpansionSamples As IReadOnlyList(Of DRAVOLIOLocalizationExpansionSample)

    Friend Sub New(
        contractVersion As Integer,
        cultures As IEnumerable(Of DRAVOLIOLocalizationCultureEntry),
        localizedStrings As IEnumerable(Of DRAVOLIOLocalizationStringEntry),
        formatSamples As IEnumerable(Of DRAVOLIOLocalizationFormatSample),
        expansionSamples As IEnumerable(Of DRAVOLIOLocalizationExpansionSample))

        _ContractVersion = contractVersion
        ' Each Copy helper builds a new list, so later changes to the caller's collection do not
        ' reach the snapshot; a Nothing argument becomes an empty list rather than a null
        ' property.
        _Cultures = CopyCultures(cultures)
        _LocalizedStrings = CopyStrings(localizedStrings)
        _FormatSamples = CopyFormatSamples(formatSamples)
        _ExpansionSamples = CopyExpansionSamples(expansionSamples)
    End Sub

    Friend ReadOnly Property ContractVersion As Integer
        Get
            Return _ContractVersion
        End Get
    End Property

    Friend ReadOnly Property Cultures As IReadOnlyList(Of DRAVOLIOLocalizationCultureEntry)
        Get
            Return _Cultures
        End Get
    End Property

    Friend ReadOnly Property LocalizedStrings As IReadOnlyList(Of DRAVOLIOLocalizationStringEntry)
        Get
            Return _LocalizedStrings
        End Get
    End Property

    Friend ReadOnly Property FormatSamples As IReadOnlyList(Of DRAVOLIOLocalizationFormatSample)
        Get
            Return _FormatSamples
        End Get
    End Property

    Friend ReadOnly Property ExpansionSamples As IReadOnlyList(Of DRAVOLIOLocalizationExpansionSample)
        Get
            Return _ExpansionSamples
        End Get
    End Property

    Friend ReadOnly Property CultureCount As Integer
        Get
            Return Cultures.Count
        End Get
    End Property

    Friend ReadOnly Property LocalizedStringCount As Integer
        Get
            Return LocalizedStrings.Count
        End Get
    End Property

    Friend ReadOnly Property FormatSampleCount As Integer
        Get
            Return FormatSamples.Count
        End Get
    End Property

    Friend ReadOnly Property ExpansionSampleCount As Integer
        Get
            Return ExpansionSamples.Count
        End Get
    End Property

    ''' <summary>
    ''' Derived flag: confirms RTL support is present in the culture catalog.
    ''' </summary>
    Friend ReadOnly Property HasRightToLeftCulture As Boolean
        Get
            ' Null entries, which the copy helpers keep, are skipped instead of throwing; an empty
            ' culture list yields False.
            Return Cultures.Any(Function(culture) culture IsNot Nothing AndAlso culture.IsRightToLeft)
        End Get
    End Property

    ''' <summary>
    ''' Derived flag: confirms at least one culture can drive mirrored layout decisions.
    ''' </summary>
    Friend ReadOnly Property HasMirroredLayoutCulture As Boolean
        Get
            ' Same null-skipping scan as the RTL check, but keyed on the layout flow.
            Return Cultures.Any(Function(culture) culture IsNot Nothing AndAlso culture.UsesMirroredLayout)
        End Get
    End Property

    ''' <summary>
    ''' Derived flag: declares whether the localization data can feed the future product layer.
    ''' </summary>
    Friend ReadOnly Property ReadyForProductLayer As Boolean
        Get
            ' Every condition must hold. For example, three cultures with one right-to-left and
            ' mirrored, three complete strings and three expansion samples still fail with only
            ' two format samples, because format samples must number at least as many as cultures.
            ' Expansion samples are only counted, and cultures are not checked for completeness.
            Return ContractVersion = DRAVOLIOLocalizationContractVersion.Current AndAlso
                   CultureCount >= 3 AndAlso
                   LocalizedStringCount >= 3 AndAlso
                   FormatSampleCount >= CultureCount AndAlso
                   ExpansionSampleCount >= 3 AndAlso
                   HasRightToLeftCulture AndAlso
                   HasMirroredLayoutCulture AndAlso
                   LocalizedStrings.All(Function(entry) entry IsNot Nothing AndAlso entry.IsComplete) AndAlso
                   FormatSamples.All(Function(sample) sample IsNot Nothing AndAlso sample.IsComplete)
        End Get
    End Property

    ''' <summary>
    ''' AddRange copies the element references, nulls included, and AsReadOnly wraps the new list so
    ''' callers cannot add or remove items through the returned interface.
    ''' </summary>
    Private Shared Function CopyCultures(items As IEnumerable(Of DRAVOLIOLocalizationCultureEntry)) As IReadOnlyList(Of DRAVOLIOLocalizationCultureEntry)
        Dim result As New List(Of DRAVOLIOLocalizationCultureEntry)()
        If items IsNot Nothing Then result.AddRange(items)
        Return result.AsReadOnly()
    End Function

    Private Shared Function CopyStrings(items As IEnumerable(Of DRAVOLIOLocalizationStringEntry)) As IReadOnlyList(Of DRAVOLIOLocalizationStringEntry)
        Dim result As New List(Of DRAVOLIOLocalizationStringEntry)()
        If items IsNot Nothing Then result.AddRange(items)
        Return result.AsReadOnly()
    End Function

    Private Shared Function CopyFormatSamples(items As IEnumerable(Of DRAVOLIOLocalizationFormatSample)) As IReadOnlyList(Of DRAVOLIOLocalizationFormatSample)
        Dim result As New List(Of DRAVOLIOLocalizationFormatSample)()
        If items IsNot Nothing Then result.AddRange(items)
        Return result.AsReadOnly()
    End Function

    Private Shared Function CopyExpansionSamples(items As IEnumerable(Of DRAVOLIOLocalizationExpansionSample)) As IReadOnlyList(Of DRAVOLIOLocalizationExpansionSample)
        Dim result As New List(Of DRAVOLIOLocalizationExpansionSample)()
        If items IsNot Nothing Then result.AddRange(items)
        Return result.AsReadOnly()
    End Function
End Class
End Namespace
