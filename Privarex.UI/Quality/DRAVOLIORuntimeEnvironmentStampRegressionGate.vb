' Builds runtime environment stamps from extreme inputs, checks that their revisions stay
' positive, and checks that equal inputs give equal stamps. Passes runs three culture probes, then
' a probe with very long culture keys, then a conversion to a virtualization stamp with
' Int32.MaxValue inputs, stopping at the first failure. Any exception is logged and fails the
' gate.
Imports System.Globalization
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.RuntimeEnvironment
Imports Privarex.UI.Virtualization

Namespace Quality
Friend NotInheritable Class DRAVOLIORuntimeEnvironmentStampRegressionGate

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Try
            If Not ProbeCultureStamp("en-US|en-US", False) Then Return False
            If Not ProbeCultureStamp("de-DE|de-DE", False) Then Return False
            If Not ProbeCultureStamp("ar-SA|ar-SA", True) Then Return False
            If Not ProbeLongCultureKeyDoesNotOverflow() Then Return False
            If Not ProbeVirtualizationStampConversionDoesNotOverflow() Then Return False
            Return True
        Catch ex As System.Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                ex,
                NameOf(DRAVOLIORuntimeEnvironmentStampRegressionGate),
                NameOf(Passes),
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIORuntimeEnvironmentStampRegressionGate.vb",
                31)
            Return False
        End Try
    End Function

    Private Shared Function ProbeCultureStamp(ByVal cultureKey As String, ByVal isRtl As Boolean) As Boolean
        ' Every revision is set to Int32.MaxValue, so any arithmetic that combines them starts at
        ' its upper limit. The text direction revision is 1 only for RTL.
        Dim stamp = DRAVOLIORuntimeEnvironmentStampBuilder.Create() _
            .WithCultureName(cultureKey) _
            .WithRightToLeft(isRtl) _
            .WithThemeRevision(Int32.MaxValue) _
            .WithDpiRevision(Int32.MaxValue) _
            .WithDensityRevision(Int32.MaxValue) _
            .WithFontRevision(Int32.MaxValue) _
            .WithTextDirectionRevision(If(isRtl, 1, 0)) _
            .Build()

        ' The localization revision must be positive for any culture key, and the RTL revision
        ' must be positive when RTL is set. The culture name must come back unchanged apart from
        ' case.
        If stamp Is Nothing OrElse
           stamp.LocalizationRevision <= 0 OrElse
           stamp.IsRightToLeft <> isRtl OrElse
           (isRtl AndAlso stamp.RtlRevision <= 0) OrElse
           Not String.Equals(stamp.CultureName, cultureKey, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' A second stamp built from identical inputs must compare equal through SameAs, so
        ' building a stamp must be deterministic.
        Dim same = DRAVOLIORuntimeEnvironmentStampBuilder.Create() _
            .WithCultureName(cultureKey) _
            .WithRightToLeft(isRtl) _
            .WithThemeRevision(Int32.MaxValue) _
            .WithDpiRevision(Int32.MaxValue) _
            .WithDensityRevision(Int32.MaxValue) _
            .WithFontRevision(Int32.MaxValue) _
            .WithTextDirectionRevision(If(isRtl, 1, 0)) _
            .Build()

        Return stamp.SameAs(same)
    End Function

    Private Shared Function ProbeLongCultureKeyDoesNotOverflow() As Boolean
        ' Each key is 8,193 characters before the index suffix: 4,096 x characters, a bar, and
        ' 4,096 y characters.
        Dim longKey = New String("x"c, 4096) & "|" & New String("y"c, 4096)
        ' This builds 65 keys, indices 0 to 64, that differ only in their suffix; even indices are
        ' RTL and odd ones are not.
        For index = 0 To 64
            Dim cultureKey = longKey & index.ToString(CultureInfo.InvariantCulture)
            Dim stamp = DRAVOLIORuntimeEnvironmentStampBuilder.Create() _
                .WithCultureName(cultureKey) _
                .WithRightToLeft(index Mod 2 = 0) _
                .Build()

            ' Only a positive localization revision is required here; the RTL revision is not
            ' checked for these keys.
            If stamp Is Nothing OrElse stamp.LocalizationRevision <= 0 Then
                Return False
            End If
        Next

        Return True
    End Function

    Private Shared Function ProbeVirtualizationStampConversionDoesNotOverflow() As Boolean
        ' The text direction and RTL revisions, and both integer arguments of the conversion, are
        ' Int32.MaxValue, so any arithmetic ToVirtualizationStamp does on them starts at the upper
        ' limit.
        Dim stamp = DRAVOLIORuntimeEnvironmentStampBuilder.Create() _
            .WithCultureName("ar-SA|ar-SA") _
            .WithRightToLeft(True) _
            .WithTextDirectionRevision(Int32.MaxValue) _
            .WithRtlRevision(Int32.MaxValue) _
            .Build() _
            .ToVirtualizationStamp(Int32.MaxValue, Int32.MaxValue, 123456.0F)

        ' The converted stamp must be valid with no negative revision, and its RTL revision must
        ' stay strictly positive because RTL was set.
        If stamp Is Nothing OrElse
           Not stamp.IsValid OrElse
           stamp.LocalizationRevision < 0 OrElse
           stamp.RtlRevision < 0 Then
            Return False
        End If

        If stamp.RtlRevision <= 0 Then
            Return False
        End If

        Return True
    End Function

End Class
End Namespace
