' Assembles one localization snapshot from the culture and string catalogs. The format samples are
' generated from the same culture list, so the readiness gate can compare the sample count with
' the culture count directly.
#Region "DRAVOLIOLocalizationSnapshotBuilder"

Namespace Localization

    ''' <summary>
    ''' Builds shared localization snapshots for preview and readiness-gate consumers.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLocalizationSnapshotBuilder

        #Region "Constructors"

        Private Sub New()
        End Sub

        #End Region

        #Region "Methods"

        Friend Shared Function Build() As DRAVOLIOLocalizationSnapshot

            Dim cultures As IReadOnlyList(Of DRAVOLIOLocalizationCultureEntry) = DRAVOLIOLocalizationCultureCatalog.CreateCultures()
            Dim strings As IReadOnlyList(Of DRAVOLIOLocalizationStringEntry) = DRAVOLIOLocalizationStringCatalog.CreateStrings()
            Dim formatSamples As IReadOnlyList(Of DRAVOLIOLocalizationFormatSample) = DRAVOLIOLocalizationFormatPreviewBuilder.CreateSamples(cultures)
            Dim expansionSamples As IReadOnlyList(Of DRAVOLIOLocalizationExpansionSample) = DRAVOLIOLocalizationStringCatalog.CreateExpansionSamples()
            ' Version 1 must match the value DRAVOLIOLocalizationReadinessGate.Evaluate expects;
            ' any other number produces a ContractVersion Error.
            Return New DRAVOLIOLocalizationSnapshot(1, cultures, strings, formatSamples, expansionSamples)
        End Function

        #End Region

    End Class

End Namespace

#End Region
