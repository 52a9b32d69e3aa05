' Supplies the fixed UI strings in English, German and Arabic and picks one by key and culture
' name. ResolveText finds the entry through ResolveEntry, which scans a freshly built list from
' CreateStrings on every call. It then chooses the text by culture prefix. CreateExpansionSamples
' pairs each English text with each translation.
Imports System.Collections.Generic

Namespace Localization
    Friend NotInheritable Class DRAVOLIOLocalizationStringCatalog

        Private Sub New()
        End Sub

        Friend Shared Function CreateStrings() As IReadOnlyList(Of DRAVOLIOLocalizationStringEntry)
            Return New List(Of DRAVOLIOLocalizationStringEntry) From {
                New DRAVOLIOLocalizationStringEntry("Product.Button.Apply", "Apply", "Anwenden", "تطبيق"),
                New DRAVOLIOLocalizationStringEntry("Product.Button.Cancel", "Cancel", "Abbrechen", "إلغاء"),
                New DRAVOLIOLocalizationStringEntry("Product.Theme.Current", "Current theme", "Aktuelles Design", "الثيم الحالي"),
                New DRAVOLIOLocalizationStringEntry("Product.DataGrid.Empty", "No rows to display", "Keine Zeilen zum Anzeigen", "لا توجد صفوف لعرضها"),
                New DRAVOLIOLocalizationStringEntry("Product.Localization.Direction", "Layout direction", "Layoutrichtung", "اتجاه التخطيط")
            }.AsReadOnly()
        End Function


        ''' <summary>
        ''' A blank or unknown key gives Nothing, which ResolveText turns into fallback text.
        ''' </summary>
        Friend Shared Function ResolveEntry(ByVal key As String) As DRAVOLIOLocalizationStringEntry
            Dim safeKey As String = If(key, String.Empty).Trim()
            If safeKey.Length = 0 Then
                Return Nothing
            End If

            For Each candidate As DRAVOLIOLocalizationStringEntry In CreateStrings()
                If candidate IsNot Nothing AndAlso
                   String.Equals(candidate.Key, safeKey, StringComparison.OrdinalIgnoreCase) Then
                    Return candidate
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Language is chosen by prefix, not by catalog membership: "de-AT" gives German and
        ''' "ar-EG" gives Arabic. "fr-FR", or a bare "de" without a hyphen, gives English, and a
        ''' blank culture name is treated as en-US.
        ''' </summary>
        Friend Shared Function ResolveText(ByVal key As String,
                                           ByVal cultureName As String,
                                           ByVal fallbackText As String) As String
            Dim entry As DRAVOLIOLocalizationStringEntry = ResolveEntry(key)
            If entry Is Nothing Then
                Return NormalizeFallback(key, fallbackText)
            End If

            Dim safeCultureName As String = If(cultureName, String.Empty).Trim()
            If safeCultureName.Length = 0 Then
                safeCultureName = "en-US"
            End If

            If String.Equals(safeCultureName, "de-DE", StringComparison.OrdinalIgnoreCase) OrElse
               safeCultureName.StartsWith("de-", StringComparison.OrdinalIgnoreCase) Then
                Return entry.GermanText
            End If

            If String.Equals(safeCultureName, "ar-SY", StringComparison.OrdinalIgnoreCase) OrElse
               safeCultureName.StartsWith("ar-", StringComparison.OrdinalIgnoreCase) Then
                Return entry.ArabicText
            End If

            Return entry.EnglishText
        End Function

        ''' <summary>
        ''' Uses the trimmed fallback text, or the trimmed key when the fallback is blank, so this
        ''' path never returns Nothing.
        ''' </summary>
        Private Shared Function NormalizeFallback(ByVal key As String,
                                                  ByVal fallbackText As String) As String
            Dim safeFallback As String = If(fallbackText, String.Empty).Trim()
            If safeFallback.Length > 0 Then
                Return safeFallback
            End If

            Return If(key, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Produces two samples per string, en-US to de-DE and en-US to ar-SY, in catalog order, so
        ''' the five entries give ten samples.
        ''' </summary>
        Friend Shared Function CreateExpansionSamples() As IReadOnlyList(Of DRAVOLIOLocalizationExpansionSample)
            Dim samples As New List(Of DRAVOLIOLocalizationExpansionSample)()

            For Each entry As DRAVOLIOLocalizationStringEntry In CreateStrings()
                samples.Add(New DRAVOLIOLocalizationExpansionSample(entry.Key, "en-US", "de-DE", entry.EnglishText, entry.GermanText))
                samples.Add(New DRAVOLIOLocalizationExpansionSample(entry.Key, "en-US", "ar-SY", entry.EnglishText, entry.ArabicText))
            Next

            Return samples.AsReadOnly()
        End Function
    End Class
End Namespace
