' Captures a format culture, a UI culture, a combined key and a right-to-left flag once, and
' routes formatting, parsing, searching and text comparison through the captured format culture.
' Instances come from CaptureCurrent, from FromRuntimeCultureKey, or from the shared Invariant
' instance, because the constructor is private. A built key has the form "ui|format", which SameAs
' compares and FromRuntimeCultureKey can read back to rebuild a snapshot. Reads of the thread
' cultures go through guarded helpers that end at the invariant culture when nothing can be read.
Imports System.Globalization
Imports Privarex.UI.Diagnostics

Namespace Components

    Friend NotInheritable Class DRAVOLIODataViewCultureSnapshot

        ''' <summary>
        ''' Shared fallback used wherever a snapshot argument is Nothing; both cultures are
        ''' invariant and the flag is off.
        ''' </summary>
        Private Shared ReadOnly _invariant As New DRAVOLIODataViewCultureSnapshot(
        CultureInfo.InvariantCulture,
        CultureInfo.InvariantCulture,
        String.Empty,
        False)

        ' Keeps one render/interaction pass pinned to one culture.
        Private ReadOnly _formatCulture As CultureInfo
        ''' <summary>
        ''' Exposed only through UICulture; the formatting, parsing and comparison methods here all
        ''' use _formatCulture instead.
        ''' </summary>
        Private ReadOnly _uiCulture As CultureInfo
        ''' <summary>
        ''' Compared case-insensitively by SameAs, together with the right-to-left flag.
        ''' </summary>
        Private ReadOnly _cultureKey As String
        Private ReadOnly _isRightToLeft As Boolean

        Private Sub New(
        ByVal formatCulture As CultureInfo,
        ByVal uiCulture As CultureInfo,
        ByVal cultureKey As String,
        ByVal isRightToLeft As Boolean)

            ' A missing format culture becomes invariant, and a missing UI culture copies the
            ' format culture, so neither field is ever Nothing.
            _formatCulture = If(formatCulture, CultureInfo.InvariantCulture)
            _uiCulture = If(uiCulture, _formatCulture)
            _cultureKey = If(cultureKey, String.Empty).Trim()
            _isRightToLeft = isRightToLeft

        End Sub

        Friend Shared ReadOnly Property Invariant As DRAVOLIODataViewCultureSnapshot
            Get
                Return _invariant
            End Get
        End Property

        ''' <summary>
        ''' The snapshot is right-to-left when either culture is, for example an Arabic UI culture
        ''' paired with an English format culture.
        ''' </summary>
        Friend Shared Function CaptureCurrent() As DRAVOLIODataViewCultureSnapshot

            Dim ui_culture As CultureInfo = SafeCurrentUICulture()
            Dim format_culture As CultureInfo = SafeCurrentCulture()

            Return New DRAVOLIODataViewCultureSnapshot(
            format_culture,
            ui_culture,
            BuildCultureKey(ui_culture, format_culture),
            IsRtl(ui_culture) OrElse IsRtl(format_culture))

        End Function

        Friend Shared Function FromRuntimeCultureKey(
        ByVal cultureKey As String,
        ByVal isRightToLeft As Boolean) As DRAVOLIODataViewCultureSnapshot

            Dim text As String = If(cultureKey, String.Empty).Trim()
            ' A blank key carries no stored culture, so the current thread cultures are captured
            ' instead.
            If text.Length = 0 Then Return CaptureCurrent()

            Dim ui_part As String = String.Empty
            Dim format_part As String = text
            ' Text before the first bar names the UI culture and text after it the format culture;
            ' a key without a bar, such as "de-DE", is read as a format name only, and the UI
            ' culture comes from the thread.
            Dim cut As Integer = text.IndexOf("|"c)

            If cut >= 0 Then
                ui_part = text.Substring(0, cut)
                format_part = text.Substring(cut + 1)
            End If

            Dim ui_culture As CultureInfo = ResolveCulture(ui_part, SafeCurrentUICulture())
            ' An empty or unknown format name falls back to the resolved UI culture, so "fr-FR|"
            ' gives fr-FR for both.
            Dim format_culture As CultureInfo = ResolveCulture(format_part, If(ui_culture, SafeCurrentCulture()))
            ' The caller's flag can only add right-to-left; it cannot clear it for a culture that
            ' is right-to-left.
            Dim is_rtl As Boolean = isRightToLeft OrElse IsRtl(ui_culture) OrElse IsRtl(format_culture)

            ' The key is rebuilt from the resolved cultures, so an unknown name in the input is
            ' replaced by the name of its fallback.
            Return New DRAVOLIODataViewCultureSnapshot(
            format_culture,
            ui_culture,
            BuildCultureKey(ui_culture, format_culture),
            is_rtl)

        End Function

        Friend ReadOnly Property FormatCulture As CultureInfo
            Get
                Return _formatCulture
            End Get
        End Property

        Friend ReadOnly Property UICulture As CultureInfo
            Get
                Return _uiCulture
            End Get
        End Property

        Friend ReadOnly Property CultureKey As String
            Get
                Return _cultureKey
            End Get
        End Property

        Friend ReadOnly Property IsRightToLeft As Boolean
            Get
                Return _isRightToLeft
            End Get
        End Property

        ''' <summary>
        ''' A Nothing argument is compared against the invariant snapshot; two snapshots match only
        ''' when the key (ignoring case) and the right-to-left flag both agree.
        ''' </summary>
        Friend Function SameAs(ByVal other As DRAVOLIODataViewCultureSnapshot) As Boolean

            Dim target As DRAVOLIODataViewCultureSnapshot = If(other, Invariant)

            Return _isRightToLeft = target._isRightToLeft _
        AndAlso String.Equals(_cultureKey, target._cultureKey, StringComparison.OrdinalIgnoreCase)

        End Function

        Friend Function ContainsText(
        ByVal source As String,
        ByVal value As String) As Boolean

            Dim haystack As String = If(source, String.Empty)
            Dim needle As String = If(value, String.Empty)

            ' An empty search text matches any source, including a Nothing source.
            If needle.Length = 0 Then Return True

            ' This is a culture-aware, case-insensitive search, so matches follow the format
            ' culture's casing rules rather than ordinal comparison.
            Return _formatCulture.CompareInfo.IndexOf(
            haystack,
            needle,
            CompareOptions.IgnoreCase) >= 0

        End Function

        Friend Function CompareText(
        ByVal left As String,
        ByVal right As String) As Integer

            ' Nothing compares as an empty string, and the True argument ignores case under the
            ' format culture, so "apple" and "APPLE" compare equal.
            Return String.Compare(
            If(left, String.Empty),
            If(right, String.Empty),
            True,
            _formatCulture)

        End Function

        Friend Function FormatValue(ByVal value As Object) As String

            If value Is Nothing Then Return String.Empty
            Return Convert.ToString(value, _formatCulture)

        End Function

        Friend Function FormatValue(
        ByVal value As Object,
        ByVal formatString As String) As String

            If value Is Nothing Then Return String.Empty

            Dim formattable As IFormattable = TryCast(value, IFormattable)
            Dim format_text As String = If(formatString, String.Empty).Trim()

            ' The format string is applied only to IFormattable values with a non-blank format;
            ' all other values are converted with the culture alone.
            If formattable IsNot Nothing AndAlso format_text.Length > 0 Then
                Try
                    Return formattable.ToString(format_text, _formatCulture)
                Catch ex As FormatException
                    Return Convert.ToString(value, _formatCulture)
                End Try
            End If

            Return Convert.ToString(value, _formatCulture)

        End Function

        Friend Function TryConvertDecimal(
        ByVal value As Object,
        ByRef result As Decimal) As Boolean

            ' result is reset before any other step, so every false return leaves 0.
            result = 0D
            If value Is Nothing Then Return False

            Try
                If TypeOf value Is Single Then
                    Dim f As Single = DirectCast(value, Single)
                    ' NaN and infinities are refused before conversion because Decimal has no
                    ' value for them.
                    If Single.IsNaN(f) OrElse Single.IsInfinity(f) Then Return False
                ElseIf TypeOf value Is Double Then
                    Dim d As Double = DirectCast(value, Double)
                    If Double.IsNaN(d) OrElse Double.IsInfinity(d) Then Return False
                End If

                ' Strings are parsed with the format culture, so "1,5" under de-DE gives 1.5; a
                ' Double of 1e30 is beyond the Decimal range and ends in the OverflowException
                ' branch.
                result = Convert.ToDecimal(value, _formatCulture)
                Return True
            Catch ex As InvalidCastException
                Return False
            Catch ex As FormatException
                Return False
            Catch ex As OverflowException
                Return False
            End Try

        End Function

        Friend Function TryConvertDateTime(
        ByVal value As Object,
        ByRef result As DateTime) As Boolean

            result = DateTime.MinValue
            If value Is Nothing Then Return False

            Try
                ' Strings are parsed with the format culture's date patterns; only cast and format
                ' failures are caught here.
                result = Convert.ToDateTime(value, _formatCulture)
                Return True
            Catch ex As InvalidCastException
                Return False
            Catch ex As FormatException
                Return False
            End Try

        End Function

        Friend Function TryConvertBoolean(
        ByVal value As Object,
        ByRef result As Boolean) As Boolean

            result = False
            If value Is Nothing Then Return False

            Try
                ' Numbers convert as nonzero = True, and strings must read "True" or "False" in
                ' any casing, so "yes" fails with FormatException.
                result = Convert.ToBoolean(value, _formatCulture)
                Return True
            Catch ex As InvalidCastException
                Return False
            Catch ex As FormatException
                Return False
            End Try

        End Function

        Private Shared Function SafeCurrentCulture() As CultureInfo

            Try
                ' A Nothing culture or an InvalidOperationException, which is logged for
                ' diagnostics only, both end at the invariant culture.
                If CultureInfo.CurrentCulture IsNot Nothing Then
                    Return CultureInfo.CurrentCulture
                End If
            Catch ex As InvalidOperationException
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
              ex,
              "DRAVOLIODataViewCultureSnapshot.SafeCurrentCulture",
              "SafeCurrentCulture",
              "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\DataGrid\Model\DRAVOLIODataViewCultureSnapshot.vb",
              182)
                'no active culture can be resolved on the current thread
            End Try
            Return CultureInfo.InvariantCulture

        End Function

        Private Shared Function SafeCurrentUICulture() As CultureInfo

            Try
                If CultureInfo.CurrentUICulture IsNot Nothing Then
                    Return CultureInfo.CurrentUICulture
                End If
            Catch ex As InvalidOperationException
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
              ex,
              "DRAVOLIODataViewCultureSnapshot.SafeCurrentUICulture",
              "SafeCurrentUICulture",
              "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\DataGrid\Model\DRAVOLIODataViewCultureSnapshot.vb",
              191)
                'no active ui culture can be resolved on the current thread
            End Try
            ' The UI lookup falls back through the current culture and then the invariant culture.
            Return SafeCurrentCulture()

        End Function

        Private Shared Function ResolveCulture(
        ByVal name As String,
        ByVal fallback As CultureInfo) As CultureInfo

            Dim text As String = If(name, String.Empty).Trim()
            ' Blank names and names the runtime does not recognize both return the fallback, or
            ' the invariant culture when the fallback is Nothing.
            If text.Length = 0 Then Return If(fallback, CultureInfo.InvariantCulture)

            Try
                Return CultureInfo.GetCultureInfo(text)
            Catch ex As CultureNotFoundException
                Return If(fallback, CultureInfo.InvariantCulture)
            End Try

        End Function

        Private Shared Function BuildCultureKey(
        ByVal ui As CultureInfo,
        ByVal current As CultureInfo) As String

            ' A Nothing culture contributes an empty name, so a built key always contains the bar.
            Dim ui_name As String = If(ui IsNot Nothing, If(ui.Name, String.Empty), String.Empty)
            Dim runtime_name As String = If(current IsNot Nothing, If(current.Name, String.Empty), String.Empty)

            Return ui_name & "|" & runtime_name

        End Function

        Private Shared Function IsRtl(ByVal culture As CultureInfo) As Boolean

            ' A missing culture or TextInfo counts as left-to-right.
            Return culture IsNot Nothing _
        AndAlso culture.TextInfo IsNot Nothing _
        AndAlso culture.TextInfo.IsRightToLeft

        End Function

    End Class

End Namespace
