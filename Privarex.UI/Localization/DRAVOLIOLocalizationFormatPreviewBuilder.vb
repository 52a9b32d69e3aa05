' Formats the same fixed number, currency amount, percentage and date under each catalog culture,
' so the previews differ only by culture conventions. It produces one sample per usable culture,
' in input order.
Imports System.Globalization

#Region "DRAVOLIOLocalizationFormatPreviewBuilder"

Namespace Localization

    ''' <summary>
    ''' Creates culture format preview samples for numbers, currency, percentages, and dates.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLocalizationFormatPreviewBuilder

        #Region "Constructors"

        Private Sub New()
        End Sub

        #End Region

        #Region "Methods"

        ''' <summary>
        ''' A null sequence yields an empty list. Null entries and blank culture names are skipped,
        ''' which can leave fewer samples than cultures and trigger the readiness gate's format
        ''' check. Example: 12345.67 with N2 gives 12,345.67 under en-US and 12.345,67 under de-DE.
        ''' </summary>
        Friend Shared Function CreateSamples(ByVal cultures As IEnumerable(Of DRAVOLIOLocalizationCultureEntry)) As IReadOnlyList(Of DRAVOLIOLocalizationFormatSample)

            Dim result As New List(Of DRAVOLIOLocalizationFormatSample)()
            If cultures Is Nothing Then Return result.AsReadOnly()
            
            Dim sampleNumber As Decimal = 12345.67D
            Dim sampleCurrency As Decimal = 1234.5D
            Dim samplePercent As Double = 0.275R
            Dim sampleDate As New Date(2026, 6, 13)
            
            For Each cultureDefinition As DRAVOLIOLocalizationCultureEntry In cultures
                If cultureDefinition Is Nothing OrElse String.IsNullOrWhiteSpace(cultureDefinition.CultureName) Then Continue For

                ' GetCultureInfo throws CultureNotFoundException for an unknown name, which ends
                ' the whole call with no partial list returned.
                Dim cultureInfo As CultureInfo = CultureInfo.GetCultureInfo(cultureDefinition.CultureName)
                result.Add(New DRAVOLIOLocalizationFormatSample(cultureDefinition.CultureName, sampleNumber.ToString("N2", cultureInfo), sampleCurrency.ToString("C", cultureInfo), samplePercent.ToString("P0", cultureInfo), sampleDate.ToString("d", cultureInfo)))
            Next

            Return result.AsReadOnly()
        End Function

        #End Region

    End Class

End Namespace

#End Region
