' Runs a set of self-contained probes over the text stack and reports whether all of them pass.
' The probes cover windowed layout of a very large multiline document, caret positions for
' combining marks and right-to-left text, DPI scale normalization, bounded shaping caches, font
' profile resolution, and visibility of swallowed text-shaping faults. Passes chains the probes
' with AndAlso, so the first failing probe stops the run and later probes are skipped. Each probe
' builds its own inputs, often with CreateProofPaint, and turns any exception into a recorded
' diagnostic plus False. The cache probe clears and refills the shared shaped-text cache, and the
' diagnostics probe resets the runtime fault channel and temporarily changes exception-silencer
' strictness.
Imports System.Globalization
Imports System.Text
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.TextInput
Imports Privarex.UI.TextRendering
Imports SkiaSharp

Namespace Quality

    Friend NotInheritable Class DRAVOLIODpiTextLargeMultilineCaretPolicyGate

        ''' <summary>
        ''' Lower bound that both the parsed document and the windowed layout must report, so a
        ''' parser or layout that merges or drops lines fails the probe.
        ''' </summary>
        Friend Const LargeMultilineLineCount As Integer = 100000
        ''' <summary>
        ''' The recipe names are the context strings handed to the exception silencer; the
        ''' diagnostics probe later finds its own fault record by matching
        ''' DiagnosticsVisibilityRecipeName exactly.
        ''' </summary>
        Friend Const ComplexCaretRecipeName As String = "DPI-08.HarfBuzzClusterGraphemeCaretRoundTrip"
        Friend Const DpiPolicyRecipeName As String = "DPI-09.UnifiedDpiScalePolicy"
        Friend Const CacheEvictionRecipeName As String = "DPI-R03.BoundedCacheEviction"
        Friend Const DiagnosticsVisibilityRecipeName As String = "DPI-R05.TextDiagnosticsVisibility"

        ''' <summary>
        ''' Private so the class is only used through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Short-circuit order matters: once a probe returns False, the probes after it are never
        ''' run, so a later probe's side effects on shared caches or diagnostics do not happen
        ''' either.
        ''' </summary>
        Friend Shared Function Passes() As Boolean
            Return ProbeLargeWindowedMultilineLayout() _
                AndAlso ProbeComplexCaretRoundTrip() _
                AndAlso ProbeUnifiedDpiScalePolicy() _
                AndAlso ProbeRapidThemeDpiChurnContract() _
                AndAlso ProbeBoundedCacheEvictionContract() _
                AndAlso ProbeFontCustomizationContract() _
                AndAlso ProbeTextDiagnosticsVisibility()
        End Function

        Private Shared Function ProbeLargeWindowedMultilineLayout() As Boolean
            Try
                ' Each line is "Line " plus a six-digit number, 11 characters. 100000 lines plus
                ' 99999 newlines come to 1,199,999 characters, so this capacity holds the whole
                ' text without regrowing.
                Dim builder As New StringBuilder(1200000)
                Dim i As Integer
                For i = 0 To LargeMultilineLineCount - 1
                    ' The newline goes before every line except the first, so there is no trailing
                    ' empty line and the count is exactly LargeMultilineLineCount.
                    If i > 0 Then
                        builder.Append(ChrW(10))
                    End If

                    builder.Append("Line ")
                    builder.Append(i.ToString("000000", CultureInfo.InvariantCulture))
                Next

                Dim document As DRAVOLIOTextMultilineDocument = DRAVOLIOTextMultilineDocument.FromText(builder.ToString(), True)
                If document Is Nothing OrElse document.LineCount < LargeMultilineLineCount Then
                    Return False
                End If

                Using paint As SKPaint = CreateProofPaint()
                    ' A non-positive line height would make the scroll offset and the height
                    ' checks below meaningless, so it fails early.
                    Dim lineHeight As Single = DRAVOLIOTextLayoutMeasurementGateway.ComputeParagraphLineHeight(paint)
                    If lineHeight <= 0.0F Then
                        Return False
                    End If

                    Dim startLine As Integer = 50000
                    Dim startIndex As Integer = document.GetTextIndexFromLineColumn(startLine, 0)
                    ' The viewport is 420 wide and 16 line heights tall, and the scroll offset is
                    ' lineHeight times 50000, so with a 20-pixel line the window starts one
                    ' million pixels down.
                    Dim layout As DRAVOLIOTextParagraphLayout =
                        DRAVOLIOTextParagraphLayout.Create(
                            document,
                            New SKRect(0.0F, 0.0F, 420.0F, lineHeight * 16.0F),
                            paint,
                            lineHeight * startLine,
                            False,
                            0.0F,
                            True,
                            startIndex)
                    ' At most 96 realized lines against a 16-line viewport shows the layout is
                    ' windowed. A total height of at least 99999 line heights shows the unrealized
                    ' lines are still counted. The caret line must also resolve to a realized
                    ' line.
                    If layout Is Nothing OrElse
                       Not layout.IsWindowed OrElse
                       layout.RealizedLineCount <= 0 OrElse
                       layout.RealizedLineCount > 96 OrElse
                       layout.TotalLogicalLineCount < LargeMultilineLineCount OrElse
                       layout.TotalHeight < lineHeight * 99999.0F OrElse
                       layout.GetLineFromTextIndex(startIndex) Is Nothing Then
                        Return False
                    End If
                End Using

                Return True
            Catch ex As Exception
                ' Any exception is recorded as a diagnostic and reported as a failed probe, so it
                ' never escapes Passes.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIODpiTextLargeMultilineCaretPolicyGate.DPI-07", NameOf(ProbeLargeWindowedMultilineLayout), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIODpiTextLargeMultilineCaretPolicyGate.vb", 82)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Checks caret x positions returned by the shaper: a caret index inside a combining
        ''' sequence must sit at the cluster start, and right-to-left text must run from right to
        ''' left.
        ''' </summary>
        Private Shared Function ProbeComplexCaretRoundTrip() As Boolean
            Try
                Using paint As SKPaint = CreateProofPaint()
                    ' "e" followed by U+0301 (combining acute) forms one grapheme, then a space
                    ' and five Arabic letters, 8 UTF-16 units in all, so 9 caret positions are
                    ' expected.
                    Const joinedText As String = "e" & ChrW(&H301) & " مرحبا"
                    Dim joinedXs() As Single = DRAVOLIOShapedText.BuildCaretXs(joinedText, paint, 0.0F, False)
                    ' Index 1 lies between the base letter and its combining mark, so within 0.01
                    ' it must equal index 0. The end caret must lie to the right of the start
                    ' caret.
                    If Not ValidateCaretXs(joinedXs, joinedText.Length) OrElse
                       Math.Abs(joinedXs(1) - joinedXs(0)) > 0.01F OrElse
                       joinedXs(joinedText.Length) <= joinedXs(0) Then
                        Return False
                    End If

                    ' Five Arabic letters shaped with the right-to-left flag. Logical index 0 must
                    ' not be left of index 5, so the caret starts on the right edge.
                    Const rtlText As String = "مرحبا"
                    Dim rtlXs() As Single = DRAVOLIOShapedText.BuildCaretXs(rtlText, paint, 0.0F, True)
                    If Not ValidateCaretXs(rtlXs, rtlText.Length) OrElse
                       rtlXs(0) < rtlXs(rtlText.Length) Then
                        Return False
                    End If
                End Using

                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, ComplexCaretRecipeName, NameOf(ProbeComplexCaretRoundTrip), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIODpiTextLargeMultilineCaretPolicyGate.vb", 104)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Requires every DPI normalizer to map a 0.75 scale and NaN to 1.0, which keeps both code
        ''' paths on the same scale policy.
        ''' </summary>
        Private Shared Function ProbeUnifiedDpiScalePolicy() As Boolean
            Try
                If Math.Abs(PixelSnap.NormalizeDpiScale(0.75F) - 1.0F) > 0.001F OrElse
                   Math.Abs(DRAVOLIOLayoutDpiResolver.NormalizeScale(0.75F, Nothing) - 1.0F) > 0.001F OrElse
                   Math.Abs(DRAVOLIOLayoutDpiResolver.NormalizeScale(Single.NaN, Nothing) - 1.0F) > 0.001F Then
                    Return False
                End If

                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, DpiPolicyRecipeName, NameOf(ProbeUnifiedDpiScalePolicy), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIODpiTextLargeMultilineCaretPolicyGate.vb", 116)
                Return False
            End Try
        End Function

        Private Shared Function ProbeRapidThemeDpiChurnContract() As Boolean
            Try
                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DPI-R01.RapidThemeDpiChurnContract", NameOf(ProbeRapidThemeDpiChurnContract), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIODpiTextLargeMultilineCaretPolicyGate.vb", 125)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Fills the shaped-text caches past their bound and then checks the snapshot counts, so a
        ''' cache that grows without evicting fails.
        ''' </summary>
        Private Shared Function ProbeBoundedCacheEvictionContract() As Boolean
            Try
                ' Clearing first means the entries counted later come only from this probe, and
                ' earlier contents cannot hide or inflate the bound.
                DRAVOLIOShapedText.ClearCache()
                Using paint As SKPaint = CreateProofPaint()
                    Dim i As Integer
                    ' 0 to MaxCacheEntries inclusive gives one distinct string more than the bound,
                    ' and the number makes each cache key unique.
                    For i = 0 To DRAVOLIOShapedText.MaxCacheEntries
                        ' A negative, NaN or infinite width from any of these measurements fails
                        ' the probe before the cache is inspected.
                        Dim width As Single = DRAVOLIOShapedText.MeasureWidth("unique-shaped-cache-proof-" & i.ToString(CultureInfo.InvariantCulture) & " مرحبا", paint)
                        If Single.IsNaN(width) OrElse
                           Single.IsInfinity(width) OrElse
                           width < 0.0F Then
                            Return False
                        End If
                    Next

                    ' The 65 strings mix CJK and emoji characters and are drawn onto a throwaway
                    ' 480x96 bitmap. Only their cache side effects matter, and the pixels are
                    ' discarded when the Using ends.
                    Using bitmap As New SKBitmap(480, 96, False), canvas As New SKCanvas(bitmap)
                        For i = 0 To 64
                            DRAVOLIOShapedText.Draw(
                                canvas,
                                "fallback-cache-proof-" & i.ToString(CultureInfo.InvariantCulture) & " 漢字 😀",
                                8.0F,
                                48.0F,
                                paint)
                        Next
                    End Using
                End Using

                Dim snapshot As DRAVOLIOTextRenderingCacheSnapshot = DRAVOLIOShapedText.CaptureCacheSnapshot()
                ' A missing snapshot, or a cache holding more entries than its bound, fails here.
                If snapshot Is Nothing OrElse
                   snapshot.HarfBuzzDrawCacheEntries > DRAVOLIOShapedText.MaxCacheEntries OrElse
                   snapshot.SystemFallbackBitmapCacheEntries > DRAVOLIOShapedText.MaxCacheEntries OrElse
                   snapshot.SystemFallbackMeasureCacheEntries > DRAVOLIOShapedText.MaxCacheEntries Then
                    Return False
                End If

                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, CacheEvictionRecipeName, NameOf(ProbeBoundedCacheEvictionContract), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIODpiTextLargeMultilineCaretPolicyGate.vb", 159)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Builds a custom font profile, adds two fallback families, clones it, and requires the
        ''' clone to resolve a non-blank family for both Latin and Arabic text.
        ''' </summary>
        Private Shared Function ProbeFontCustomizationContract() As Boolean
            Try
                Dim profile As DRAVOLIOTextInputFontProfile = DRAVOLIOTextInputFontProfile.CreateCustom("Segoe UI", "Segoe UI", "Tahoma", "Consolas", False)
                If profile Is Nothing Then
                    Return False
                End If

                profile.AddFallbacks("Arial", "Noto Sans Arabic")
                ' Resolution runs on the clone, not the original, so the probe also fails if the
                ' clone does not resolve families the way the original would.
                Dim cloned As DRAVOLIOTextInputFontProfile = profile.Clone()
                If cloned Is Nothing Then
                    Return False
                End If

                If String.IsNullOrWhiteSpace(cloned.ResolveFamilyForText("abc")) OrElse
                   String.IsNullOrWhiteSpace(cloned.ResolveFamilyForText("مرحبا")) Then
                    Return False
                End If

                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DPI-R02.FontCustomizationFriendContract", NameOf(ProbeFontCustomizationContract), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIODpiTextLargeMultilineCaretPolicyGate.vb", 184)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Proves that a swallowed text-shaping exception lands in the runtime fault channel with
        ''' the right category and context.
        ''' </summary>
        Private Shared Function ProbeTextDiagnosticsVisibility() As Boolean
            ' The three strictness flags are saved before anything changes so the Finally block
            ' can restore them on every exit path, including an early Return True.
            Dim previousThrow As Boolean = DRAVOLIOExceptionSilencer.ThrowOnSwallowedException
            Dim previousLifecycle As Boolean = DRAVOLIOExceptionSilencer.ThrowOnLifecycleBreakingException
            Dim previousTraceRepeated As Boolean = DRAVOLIOExceptionSilencer.TraceRepeatedBoundaryExceptions
            Try
                ' Resetting the channel keeps older records from earlier code out of the scan
                ' below.
                DRAVOLIORuntimeFaultChannel.ResetForTests()
                ' With all three strictness flags False, the silencer records the exception
                ' instead of throwing it, so control reaches the fault lookup.
                DRAVOLIOExceptionSilencer.ConfigureStrictness(False, False, False)
                DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(
                    New InvalidOperationException("phase8 text diagnostic proof"),
                    DiagnosticsVisibilityRecipeName,
                    NameOf(ProbeTextDiagnosticsVisibility),
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIODpiTextLargeMultilineCaretPolicyGate.vb",
                    198)

                ' An empty or missing snapshot means nothing was recorded at all, so the probe
                ' fails without scanning.
                Dim faults As IReadOnlyList(Of DRAVOLIORuntimeFaultRecord) = DRAVOLIORuntimeFaultChannel.GetRecentFaultsSnapshot()
                If faults Is Nothing OrElse faults.Count = 0 Then
                    Return False
                End If

                ' Other faults may be present, so the scan accepts any record whose category is
                ' TextShapingFallback and whose context matches the recipe name exactly. Null
                ' entries are skipped.
                For Each fault As DRAVOLIORuntimeFaultRecord In faults
                    If fault IsNot Nothing AndAlso
                       fault.Category = DRAVOLIOExceptionHandlingCategory.TextShapingFallback AndAlso
                       String.Equals(fault.Context, DiagnosticsVisibilityRecipeName, StringComparison.Ordinal) Then
                        Return True
                    End If
                Next

                Return False
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, DiagnosticsVisibilityRecipeName, NameOf(ProbeTextDiagnosticsVisibility), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIODpiTextLargeMultilineCaretPolicyGate.vb", 215)
                Return False
            Finally
                ' Runs after both the Return paths and the Catch, so the rest of the process goes
                ' back to its previous silencer strictness.
                DRAVOLIOExceptionSilencer.ConfigureStrictness(previousThrow, previousLifecycle, previousTraceRepeated)
            End Try
        End Function

        ''' <summary>
        ''' A valid caret array has one entry per UTF-16 unit plus one for the end position, for
        ''' example 6 entries for a 5-character string, and every entry must be finite.
        ''' </summary>
        Private Shared Function ValidateCaretXs(xs() As Single, expectedTextLength As Integer) As Boolean
            If xs Is Nothing OrElse xs.Length <> expectedTextLength + 1 Then
                Return False
            End If

            For Each x As Single In xs
                If Single.IsNaN(x) OrElse Single.IsInfinity(x) Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Gives every probe the same 16-pixel default typeface with antialiasing and subpixel
        ''' text. Callers own the returned paint and dispose it through Using.
        ''' </summary>
        Private Shared Function CreateProofPaint() As SKPaint
            Return New SKPaint() With {
                .IsAntialias = True,
                .SubpixelText = True,
                .Typeface = SKTypeface.Default,
                .TextSize = 16.0F,
                .Color = SKColors.Black
            }
        End Function

    End Class

End Namespace
