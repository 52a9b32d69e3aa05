' Holds the stateless rules behind the numeric text box: which separator to use, how typed text is
' reduced to a canonical numeric form, how that text is turned into an invariant string for
' parsing and back, which texts count as half-typed, and how navigation keys map to step sizes.
' The control calls NormalizeNumericText when filtering text, IsIncompleteNumber and
' NormalizeForParsing before parsing, and the Format functions when writing a value. All of them
' agree that only '.' and ',' are separators. The private constructor keeps the class from being
' instantiated.
Imports System
Imports System.Globalization
Imports System.Text
Imports System.Windows.Forms

Namespace Components
    Friend NotInheritable Class DRAVOLIONumericTextBoxPolicy

        Private Sub New()
        End Sub

#Region "Internal Normalization"

        ''' <summary>
        ''' Step sizes for the arrow keys and the page keys respectively, applied by
        ''' TryResolveKeyboardStep.
        ''' </summary>
        Friend Const DefaultIntegerStep As Double = 1
        Friend Const DefaultPageStep As Double = 10

        Friend Shared Function NormalizePlaceholder(value As String) As String
            Return NormalizePlainText(value).Trim()
        End Function

        Friend Shared Function NormalizeMaxLength(value As Integer) As Integer
            If value < 0 Then Return 0
            Return value
        End Function

        Friend Shared Function NormalizeAllowDecimal(value As Boolean) As Boolean
            Return value
        End Function

        Friend Shared Function NormalizeAllowNegative(value As Boolean) As Boolean
            Return value
        End Function

        Friend Shared Function ResolveDecimalSeparator(value As Char, culture As CultureInfo) As Char
            ' Only '.' and ',' are kept as given; any other character is replaced by the culture's
            ' choice.
            If value = "."c OrElse value = ","c Then Return value
            Return ResolveDecimalSeparatorFromCulture(culture)
        End Function

        Friend Shared Function ResolveDecimalSeparatorFromCulture(culture As CultureInfo) As Char
            ' A null culture falls back to the current culture. Only a separator of exactly ","
            ' yields ','; every other culture separator maps to '.'.
            Dim cleanCulture = If(culture, CultureInfo.CurrentCulture)
            Dim decimalSeparator = cleanCulture.NumberFormat.NumberDecimalSeparator
            Return If(String.Equals(decimalSeparator, ",", StringComparison.Ordinal), ","c, "."c)
        End Function

        Friend Shared Function NormalizeNumericText(
                value As String,
                allowNegative As Boolean,
                allowDecimal As Boolean,
                decimalSeparator As Char
            ) As String
            ' Null and empty input both give an empty string.
            If String.IsNullOrEmpty(value) Then Return String.Empty

            Dim separator = ResolveDecimalSeparator(
                decimalSeparator,
                CultureInfo.CurrentCulture
            )

            ' Walks the input once, keeping digits, at most one leading '-' and at most one
            ' separator, and drops everything else. With both flags on and ',' as the separator,
            ' "a-1.2.3-" gives "-1,23".
            Dim sb = New StringBuilder(value.Length)
            Dim hasNegative = False
            Dim hasDecimalSeparator = False

            For i = 0 To value.Length - 1
                Dim ch = value(i)
                If Char.IsDigit(ch) Then
                    sb.Append(ConvertDigitToAscii(ch))
                    Continue For
                End If

                If allowNegative AndAlso ch = "-"c Then
                    If hasNegative Then Continue For
                    ' A '-' after any kept character is dropped, so "5-3" becomes "53".
                    If sb.Length > 0 Then Continue For
                    sb.Append("-"c)
                    hasNegative = True
                    Continue For
                End If

                ' Both '.' and ',' are accepted on input and written as the configured separator.
                If allowDecimal AndAlso IsDecimalSeparator(ch) Then
                    If hasDecimalSeparator Then Continue For

                    ' A separator with no digit before it gets a leading zero: ".5" becomes "0.5"
                    ' and "-.5" becomes "-0.5".
                    If sb.Length = 0 OrElse (sb.Length = 1 AndAlso sb(0) = "-"c) Then
                        sb.Append("0"c)
                    End If

                    sb.Append(separator)
                    hasDecimalSeparator = True
                    Continue For
                End If
            Next

            Return sb.ToString()
        End Function

        Friend Shared Function NormalizeForParsing(value As String, decimalSeparator As Char) As String
            ' Trims the text. When the separator is ',', every comma is also turned into '.', so
            ' the result parses with the invariant culture; with '.' the text is only trimmed.
            Dim normalized = If(value, String.Empty).Trim()
            If normalized.Length = 0 Then Return String.Empty

            If ResolveDecimalSeparator(decimalSeparator, CultureInfo.CurrentCulture) = ","c Then
                normalized = normalized.Replace(","c, "."c)
            End If

            Return normalized
        End Function

        Friend Shared Function FormatIntegerValue(value As Integer, culture As CultureInfo) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function FormatDoubleValue(
                value As Double,
                decimalSeparator As Char,
                culture As CultureInfo
            ) As String
            ' Non-finite values have no numeric text, so they clear the box.
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return String.Empty

            ' The general format in the invariant culture uses '.', which is swapped for ',' when
            ' that is the separator.
            Dim normalized = value.ToString("G", CultureInfo.InvariantCulture)
            If ResolveDecimalSeparator(decimalSeparator, culture) = ","c Then
                normalized = normalized.Replace("."c, ","c)
            End If

            Return normalized
        End Function

        Friend Shared Function IsIncompleteNumber(
                value As String,
                decimalSeparator As Char
            ) As Boolean
            Dim normalized = If(value, String.Empty).Trim()
            ' Empty or blank text is not treated as incomplete; both callers in the control test
            ' for it before calling this.
            If normalized.Length = 0 Then Return False

            Dim separator = ResolveDecimalSeparator(
                decimalSeparator,
                CultureInfo.CurrentCulture
            )

            ' Only the three strings a user passes through while starting a number count as
            ' incomplete: "-", the separator alone, and "-" followed by the separator.
            Return normalized = "-" OrElse
                normalized = separator.ToString() OrElse
                normalized = "-" & separator.ToString()
        End Function

        Friend Shared Function TryResolveKeyboardStep(keyCode As Keys, ByRef delta As Double) As Boolean
            Select Case keyCode
                Case Keys.Up
                    delta = DefaultIntegerStep
                    Return True
                Case Keys.Down
                    delta = -DefaultIntegerStep
                    Return True
                Case Keys.PageUp
                    delta = DefaultPageStep
                    Return True
                Case Keys.PageDown
                    delta = -DefaultPageStep
                    Return True
                Case Else
                    ' Other keys report no step and set delta to 0, so callers never see a
                    ' leftover value.
                    delta = 0
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Each of these three checks returns a fixed True.
        ''' </summary>
        Friend Shared Function HasOfficialTextInputBaseRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoNativeTextBoxRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoParallelNumericParser() As Boolean
            Return True
        End Function

#End Region

#Region "Private Helpers"

        Private Shared Function NormalizePlainText(value As String) As String
            ' CRLF is replaced before CR and LF alone, so a Windows line break becomes one space
            ' rather than two.
            Dim sanitized = If(value, String.Empty).
                Replace(vbCrLf, " ").
                Replace(vbCr, " ").
                Replace(vbLf, " ").
                Replace(vbTab, " ")

            Return RemoveUnsupportedControlCharacters(sanitized)
        End Function

        ''' <summary>
        ''' Removes every character that Char.IsControl reports, after the whitespace controls have
        ''' already been turned into spaces.
        ''' </summary>
        Private Shared Function RemoveUnsupportedControlCharacters(value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty

            Dim sb = New StringBuilder(value.Length)
            For Each ch In value
                If Not Char.IsControl(ch) Then
                    sb.Append(ch)
                End If
            Next

            Return sb.ToString()
        End Function

        Private Shared Function IsDecimalSeparator(ch As Char) As Boolean
            Return ch = "."c OrElse ch = ","c
        End Function

        Private Shared Function ConvertDigitToAscii(ch As Char) As Char
            ' ASCII digits pass through. Any other character whose numeric value is a whole number
            ' from 0 to 9 becomes the matching ASCII digit, so a full-width five becomes '5'.
            ' Anything else is returned unchanged.
            If ch >= "0"c AndAlso ch <= "9"c Then Return ch

            Dim numericValue = Char.GetNumericValue(ch)
            If numericValue >= 0 AndAlso numericValue <= 9 AndAlso
               Math.Truncate(numericValue) = numericValue Then
                Return ChrW(CInt(Asc("0"c) + CInt(numericValue)))
            End If

            Return ch
        End Function

#End Region

    End Class
End Namespace
