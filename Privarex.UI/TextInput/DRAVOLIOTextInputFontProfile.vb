Imports SkiaSharp

Namespace TextInput

    ''' <summary>
    ''' Font families a text box uses: one for Latin text, one for Arabic-script text, a monospace
    ''' family and a default, plus an ordered fallback list tried when a family is not installed.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputFontProfile

        ''' <summary>
        ''' Appended after each profile's own families, so these are tried last by ApplyToPaint.
        ''' </summary>
        Private Shared ReadOnly StandardFallbacks As String() = {"Segoe UI", "Tahoma", "Arial", "Noto Sans", "Noto Sans Arabic"}
        ''' <summary>
        ''' Shared by every profile and guarded by SyncLock in GetTypeface. Entries are only ever
        ''' added, and a Nothing result from FromFamilyName is stored like any other, so a family is
        ''' looked up once per style.
        ''' </summary>
        Private Shared ReadOnly _typefaces As New Dictionary(Of String, SKTypeface)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Ordered, case-insensitively unique family names; the order is the order ApplyToPaint
        ''' tries them after the resolved family.
        ''' </summary>
        Private ReadOnly _fallbacks As New List(Of String)()

        ''' <summary>
        ''' Instances come only from the factory methods and Clone.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Property DefaultFamily As String = String.Empty
        Friend Property LatinFamily As String = String.Empty
        Friend Property ArabicFamily As String = String.Empty
        Friend Property MonospaceFamily As String = String.Empty
        Friend Property PreferMonospace As Boolean

#Region "Factories"
        Friend Shared Function CreateDefault() As DRAVOLIOTextInputFontProfile
            ' Passes the same arguments as CreateLatinModern, so both give equal profiles.
            Return CreateCustom("Segoe UI", "Segoe UI", "Segoe UI", "Consolas", False)
        End Function

        ''' <summary>
        ''' Blank Latin or Arabic families take the default family; a blank monospace family takes
        ''' Consolas. The fallback list starts with the given families, then the standard ones.
        ''' </summary>
        Friend Shared Function CreateCustom(defaultFamily As String,
                                            latinFamily As String,
                                            arabicFamily As String,
                                            monospaceFamily As String,
                                            preferMonospace As Boolean) As DRAVOLIOTextInputFontProfile
            ' Blank or Nothing input ends up as "Segoe UI", so DefaultFamily is never blank right
            ' after creation.
            Dim cleanDefault As String = Clean(defaultFamily)
            If cleanDefault.Length = 0 Then cleanDefault = "Segoe UI"
            ' Example: CreateCustom(" ", "", "Noto Naskh Arabic", Nothing, False) gives Segoe UI
            ' for default and Latin, Noto Naskh Arabic for Arabic and Consolas for monospace.
            Dim profile As New DRAVOLIOTextInputFontProfile() With {
                .DefaultFamily = cleanDefault,
                .LatinFamily = If(Clean(latinFamily).Length = 0, cleanDefault, Clean(latinFamily)),
                .ArabicFamily = If(Clean(arabicFamily).Length = 0, cleanDefault, Clean(arabicFamily)),
                .MonospaceFamily = If(Clean(monospaceFamily).Length = 0, "Consolas", Clean(monospaceFamily)),
                .PreferMonospace = preferMonospace
            }
            ' The profile's own families go first so they win over the standard list, and repeats
            ' collapse. For the example above the list becomes Segoe UI, Noto Naskh Arabic,
            ' Tahoma, Arial, Noto Sans, Noto Sans Arabic. The monospace family is not added.
            profile.AddFallbacks(profile.DefaultFamily, profile.LatinFamily, profile.ArabicFamily)
            profile.AddFallbacks(StandardFallbacks)
            Return profile
        End Function

        Friend Shared Function CreateArabicModern() As DRAVOLIOTextInputFontProfile
            Return CreateCustom("Segoe UI", "Segoe UI", "Noto Sans Arabic", "Consolas", False)
        End Function

        Friend Shared Function CreateArabicReading() As DRAVOLIOTextInputFontProfile
            Return CreateCustom("Segoe UI", "Segoe UI", "Noto Naskh Arabic", "Consolas", False)
        End Function

        Friend Shared Function CreateArabicClassic() As DRAVOLIOTextInputFontProfile
            Return CreateCustom("Segoe UI", "Times New Roman", "Traditional Arabic", "Consolas", False)
        End Function

        Friend Shared Function CreateLatinModern() As DRAVOLIOTextInputFontProfile
            Return CreateCustom("Segoe UI", "Segoe UI", "Segoe UI", "Consolas", False)
        End Function

        Friend Shared Function CreateLatinSerif() As DRAVOLIOTextInputFontProfile
            Return CreateCustom("Georgia", "Georgia", "Times New Roman", "Consolas", False)
        End Function

        Friend Shared Function CreateLatinCode() As DRAVOLIOTextInputFontProfile
            Return CreateCustom("Consolas", "Consolas", "Courier New", "Consolas", True)
        End Function
#End Region

#Region "Fallbacks"
        ''' <summary>
        ''' Appends the non-blank families not already in the list, keeping their order.
        ''' </summary>
        Friend Sub AddFallbacks(ParamArray families As String())
            If families Is Nothing Then Return
            For Each family As String In families
                Dim cleanFamily As String = Clean(family)
                If cleanFamily.Length = 0 Then Continue For
                ' The comparison is case-insensitive like the typeface cache, so "arial" is not
                ' added after "Arial".
                If _fallbacks.Exists(Function(existing) String.Equals(existing, cleanFamily, StringComparison.OrdinalIgnoreCase)) Then Continue For
                _fallbacks.Add(cleanFamily)
            Next
        End Sub

        ''' <summary>
        ''' This drops the standard fallbacks as well. An empty or Nothing array leaves no
        ''' fallbacks, and ApplyToPaint then tries only the resolved family.
        ''' </summary>
        Friend Sub ResetFallbacks(families As String())
            _fallbacks.Clear()
            AddFallbacks(families)
        End Sub

        Friend Function Clone() As DRAVOLIOTextInputFontProfile
            Dim copy As New DRAVOLIOTextInputFontProfile() With {
                .DefaultFamily = DefaultFamily,
                .LatinFamily = LatinFamily,
                .ArabicFamily = ArabicFamily,
                .MonospaceFamily = MonospaceFamily,
                .PreferMonospace = PreferMonospace
            }
            ' The names go into the copy's own list, so later AddFallbacks or ResetFallbacks on
            ' either profile leaves the other unchanged. Cached typefaces stay shared.
            copy._fallbacks.AddRange(_fallbacks)
            Return copy
        End Function
#End Region

#Region "Resolution"
        ''' <summary>
        ''' The monospace family when preferred; otherwise the Arabic family for text holding
        ''' Arabic-script characters, the Latin family for text holding Latin letters, and the
        ''' default family for anything else. A blank choice falls back to the first fallback.
        ''' </summary>
        Friend Function ResolveFamilyForText(text As String) As String
            Dim family As String
            ' Monospace preference beats script detection, and Arabic beats Latin. Mixed text such
            ' as "abc ب" resolves to ArabicFamily.
            If PreferMonospace Then
                family = MonospaceFamily
            ElseIf ContainsArabicScript(text) Then
                family = ArabicFamily
            ElseIf ContainsLatin(text) Then
                family = LatinFamily
            Else
                family = DefaultFamily
            End If

            family = Clean(family)
            ' These steps only matter when the public properties were set to blanks after
            ' creation, because CreateCustom never leaves them blank.
            If family.Length = 0 Then family = Clean(DefaultFamily)
            If family.Length = 0 AndAlso _fallbacks.Count > 0 Then family = _fallbacks(0)
            Return family
        End Function

        ''' <summary>
        ''' Sets the paint's typeface to the family resolved for the text, keeping the paint's
        ''' weight and slant. When that family is not installed, the first installed fallback is
        ''' used; when none is, the system's match for the resolved family.
        ''' </summary>
        Friend Sub ApplyToPaint(paint As SKPaint, text As String)
            If paint Is Nothing Then Return
            ' Taking the style from the current typeface keeps bold or italic when the family is
            ' swapped; with no typeface the Normal style is used.
            Dim style As SKFontStyle = If(paint.Typeface Is Nothing, SKFontStyle.Normal, paint.Typeface.FontStyle)
            Dim resolved As String = ResolveFamilyForText(text)

            ' The resolved family may appear again among the fallbacks; trying it twice is
            ' harmless because the second lookup comes from the cache.
            Dim candidates As New List(Of String)()
            If resolved.Length > 0 Then candidates.Add(resolved)
            candidates.AddRange(_fallbacks)

            Dim chosen As SKTypeface = Nothing
            For Each family As String In candidates
                Dim typeface As SKTypeface = GetTypeface(family, style)
                ' SkiaSharp may substitute another family when the requested one is not installed,
                ' so the family-name comparison is what proves the family is really present.
                If typeface IsNot Nothing AndAlso String.Equals(typeface.FamilyName, family, StringComparison.OrdinalIgnoreCase) Then
                    chosen = typeface
                    Exit For
                End If
            Next
            ' When no candidate matched by name, the substitute for the resolved family is used
            ' anyway. If the resolved family is blank and nothing matched, the paint keeps its
            ' typeface.
            If chosen Is Nothing AndAlso resolved.Length > 0 Then chosen = GetTypeface(resolved, style)
            If chosen IsNot Nothing Then paint.Typeface = chosen
        End Sub

        Private Shared Function GetTypeface(family As String, style As SKFontStyle) As SKTypeface
            ' Weight, width and slant are all part of the key, so bold and regular faces of one
            ' family are cached separately.
            Dim key As String = family & "|" & style.Weight.ToString() & "|" & style.Width.ToString() & "|" & style.Slant.ToString()
            SyncLock _typefaces
                Dim typeface As SKTypeface = Nothing
                If Not _typefaces.TryGetValue(key, typeface) Then
                    typeface = SKTypeface.FromFamilyName(family, style)
                    _typefaces(key) = typeface
                End If
                Return typeface
            End SyncLock
        End Function

        Private Shared Function ContainsArabicScript(text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            For Each ch As Char In text
                ' This tests UTF-16 code units one at a time, so only characters below U+10000 can
                ' match. The ranges are the Arabic, Arabic Supplement, Arabic Extended-A and
                ' Arabic Presentation Forms blocks, with U+FEFF itself excluded.
                Dim code As Integer = AscW(ch) And &HFFFF
                If (code >= &H600 AndAlso code <= &H6FF) OrElse (code >= &H750 AndAlso code <= &H77F) OrElse
                   (code >= &H8A0 AndAlso code <= &H8FF) OrElse (code >= &HFB50 AndAlso code <= &HFDFF) OrElse
                   (code >= &HFE70 AndAlso code < &HFEFF) Then
                    Return True
                End If
            Next
            Return False
        End Function

        Private Shared Function ContainsLatin(text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            For Each ch As Char In text
                ' This accepts ASCII letters plus U+00C0 to U+024F, so accented Latin such as "é"
                ' counts as Latin, but digits and punctuation alone resolve to DefaultFamily.
                If (ch >= "A"c AndAlso ch <= "Z"c) OrElse (ch >= "a"c AndAlso ch <= "z"c) OrElse
                   ((AscW(ch) And &HFFFF) >= &HC0 AndAlso (AscW(ch) And &HFFFF) <= &H24F) Then
                    Return True
                End If
            Next
            Return False
        End Function

        Private Shared Function Clean(value As String) As String
            ' Because Nothing becomes empty and whitespace is trimmed, " Arial " and "Arial" are
            ' treated as the same family everywhere.
            Return If(value, String.Empty).Trim()
        End Function
#End Region

    End Class

End Namespace
