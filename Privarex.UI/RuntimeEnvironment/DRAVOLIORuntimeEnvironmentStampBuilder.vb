Option Strict On
Option Explicit On

Imports Privarex.UI.Localization
Imports Privarex.UI.Theming

Namespace RuntimeEnvironment

    ''' <summary>
    ''' Builds runtime environment stamps. Without an explicit localization revision the culture
    ''' name seeds a stable positive one, and a right-to-left stamp always has a positive RTL
    ''' revision, so culture and direction changes always show in the stamp.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORuntimeEnvironmentStampBuilder

        ''' <summary>
        ''' Build copies each field into the stamp. The With methods store values without checks,
        ''' and the stamp constructor raises negative revisions to 0.
        ''' </summary>
        Private _cultureName As String = String.Empty
        Private _isRightToLeft As Boolean
        Private _themeRevision As Integer
        Private _dpiRevision As Integer
        Private _densityRevision As Integer
        Private _fontRevision As Integer
        Private _textDirectionRevision As Integer
        ''' <summary>
        ''' Zero or negative means there is no explicit revision, so Build derives one from the
        ''' culture name. None of the With methods sets this field; only FromThemeContext does.
        ''' </summary>
        Private _localizationRevision As Integer
        Private _rtlRevision As Integer

        Private Sub New()
        End Sub

        Friend Shared Function Create() As DRAVOLIORuntimeEnvironmentStampBuilder
            Return New DRAVOLIORuntimeEnvironmentStampBuilder()
        End Function

        ''' <summary>
        ''' The current runtime culture (its culture key), direction and revisions, the theme
        ''' stamp of the context and its DPI as a percentage.
        ''' </summary>
        Friend Shared Function FromThemeContext(ctx As DRAVOLIOThemeContext) As DRAVOLIORuntimeEnvironmentStampBuilder
            Dim builder As New DRAVOLIORuntimeEnvironmentStampBuilder()
            ' When no snapshot comes back, the culture fields keep their defaults: an empty name,
            ' left-to-right and revision 0. Build turns that revision 0 into 17.
            Dim culture As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot = DRAVOLIOLocalizationRuntimeEnvironmentCoordinator.GetCurrentSnapshot()
            If culture IsNot Nothing Then
                ' The culture key wins when it is not empty. Unlike WithCultureName, this value is
                ' stored without trimming.
                builder._cultureName = If(culture.CultureKey.Length > 0, culture.CultureKey, culture.CultureName)
                builder._isRightToLeft = culture.IsRightToLeft
                builder._localizationRevision = culture.LocalizationRevision
                builder._rtlRevision = culture.RtlRevision
            End If
            If ctx IsNot Nothing Then
                builder._themeRevision = ctx.ThemeStamp
                ' Dpi is clamped to 0..1000 and scaled by 100. So a Dpi of 1.25 becomes revision
                ' 125, and anything above 1000 gives 100000.
                builder._dpiRevision = CInt(Math.Round(Math.Max(0.0F, Math.Min(1000.0F, ctx.Dpi)) * 100.0F))
            End If
            Return builder
        End Function

        ''' <summary>FromThemeContext with text direction revision 1 for right-to-left text and 0 otherwise.</summary>
        Friend Shared Function FromThemeContextAndTextDirection(ctx As DRAVOLIOThemeContext, isRightToLeftText As Boolean) As DRAVOLIORuntimeEnvironmentStampBuilder
            Return FromThemeContext(ctx).WithTextDirectionRevision(If(isRightToLeftText, 1, 0))
        End Function

        Friend Function WithCultureName(cultureName As String) As DRAVOLIORuntimeEnvironmentStampBuilder
            ' Only the name changes here. A positive localization revision already taken from the
            ' snapshot still wins in Build, so the new name then has no effect on it.
            _cultureName = If(cultureName, String.Empty).Trim()
            Return Me
        End Function

        Friend Function WithRightToLeft(isRightToLeft As Boolean) As DRAVOLIORuntimeEnvironmentStampBuilder
            _isRightToLeft = isRightToLeft
            Return Me
        End Function

        Friend Function WithThemeRevision(revision As Integer) As DRAVOLIORuntimeEnvironmentStampBuilder
            _themeRevision = revision
            Return Me
        End Function

        Friend Function WithDpiRevision(revision As Integer) As DRAVOLIORuntimeEnvironmentStampBuilder
            _dpiRevision = revision
            Return Me
        End Function

        Friend Function WithDensityRevision(revision As Integer) As DRAVOLIORuntimeEnvironmentStampBuilder
            _densityRevision = revision
            Return Me
        End Function

        Friend Function WithFontRevision(revision As Integer) As DRAVOLIORuntimeEnvironmentStampBuilder
            _fontRevision = revision
            Return Me
        End Function

        Friend Function WithTextDirectionRevision(revision As Integer) As DRAVOLIORuntimeEnvironmentStampBuilder
            _textDirectionRevision = revision
            Return Me
        End Function

        Friend Function WithRtlRevision(revision As Integer) As DRAVOLIORuntimeEnvironmentStampBuilder
            _rtlRevision = revision
            Return Me
        End Function

        Friend Function Build() As DRAVOLIORuntimeEnvironmentStamp
            ' An explicit positive revision wins; otherwise the revision is the hash of the name.
            ' Two builds with the same culture name therefore get equal revisions and SameAs stays
            ' true.
            Dim localizationRevision As Integer = If(_localizationRevision > 0, _localizationRevision, CultureRevision(_cultureName))
            Dim rtlRevision As Integer = Math.Max(0, _rtlRevision)
            ' Raised to 1 so a right-to-left stamp never has RTL revision 0. For example, -3
            ' becomes 0 through Math.Max and then 1, while a left-to-right 0 stays 0.
            If _isRightToLeft AndAlso rtlRevision = 0 Then rtlRevision = 1
            Return New DRAVOLIORuntimeEnvironmentStamp(_cultureName, _isRightToLeft, _themeRevision, _dpiRevision, _densityRevision, _fontRevision, _textDirectionRevision, localizationRevision, rtlRevision)
        End Function

        ''' <summary>A stable hash of the culture name in 1..2147483646; an empty name gives 17.</summary>
        Private Shared Function CultureRevision(cultureName As String) As Integer
            Dim hash As Long = 17L
            ' Upper-casing first makes "en-us" and "EN-US" hash alike, which matches the
            ' case-insensitive culture compare in SameAs. For "a" the code is 65, so the hash is
            ' (17*31) Xor 65 = 527 Xor 65 = 590.
            For Each ch As Char In cultureName.ToUpperInvariant()
                hash = ((hash * 31L) Xor AscW(ch)) Mod 2147483647L
                If hash < 0L Then hash += 2147483647L
            Next
            ' A zero hash becomes 1, so a derived revision is never 0.
            Return CInt(If(hash = 0L, 1L, hash))
        End Function

    End Class

End Namespace
