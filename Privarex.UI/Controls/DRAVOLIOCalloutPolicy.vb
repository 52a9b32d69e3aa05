' Supplies the rules the callout control uses for its text and placement: collapsing whitespace,
' default wording, checking the enum, spotting right-to-left scripts, and wrapping words to a line
' limit with a trailing ellipsis. The control stores text through the Normalize functions, whose
' fallback is empty, and reads it back through the Resolve functions, whose fallback is the
' default wording. BuildWrappedLines fills lines greedily and calls FitLineWithEllipsis when words
' are left over. The readiness manifest class only carries the fixed values that CreateCurrent
' passes in.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text
Imports SkiaSharp
Imports Privarex.UI.Rendering
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Values.Color
Imports Privarex.UI.Values.Color.Surfaces

Namespace Controls

''' <summary>
''' Shared text and placement rules for DRAVOLIOCallout. It holds no state, and the private constructor
''' keeps it from being instantiated.
''' </summary>
Friend NotInheritable Class DRAVOLIOCalloutVisualPolicy

  Friend Const DefaultTitleText As String = "Information"
  Friend Const DefaultBodyText As String = "Additional context"
  Friend Const MaxTitleLines As Integer = 2
  Friend Const MaxBodyLines As Integer = 4

  Private Sub New()
  End Sub

  Friend Shared Function NormalizeTitle(value As String) As String
    Return NormalizeText(value, String.Empty)
  End Function

  Friend Shared Function NormalizeBody(value As String) As String
    Return NormalizeText(value, String.Empty)
  End Function

  ''' <summary>
  ''' Tab, line feed, carriage return and other whitespace runs collapse to one space; other control
  ''' characters are dropped; the result is trimmed. For example, tab, "a", line feed, space, "b"
  ''' becomes "a b". A result that is empty falls back to the given fallback.
  ''' </summary>
  Friend Shared Function NormalizeText(value As String, fallback As String) As String
    Dim rawText As String = If(value, String.Empty)
    If rawText.Length = 0 Then Return If(fallback, String.Empty)

    Dim builder As New StringBuilder(rawText.Length)
    Dim previousWasWhitespace As Boolean = False
    For Each ch As Char In rawText
      If Char.IsControl(ch) Then
        If ch = Chr(9) OrElse ch = Chr(10) OrElse ch = Chr(13) Then
          If previousWasWhitespace = False Then
            builder.Append(" "c)
            previousWasWhitespace = True
          End If
        End If
      ElseIf Char.IsWhiteSpace(ch) Then
        If previousWasWhitespace = False Then
          builder.Append(" "c)
          previousWasWhitespace = True
        End If
      Else
        builder.Append(ch)
        previousWasWhitespace = False
      End If
    Next

    Dim text As String = builder.ToString().Trim()
    Return If(text.Length = 0, If(fallback, String.Empty), text)
  End Function

  Friend Shared Function ResolveTitleText(value As String) As String
    Return NormalizeText(value, DefaultTitleText)
  End Function

  Friend Shared Function ResolveBodyText(value As String) As String
    Return NormalizeText(value, DefaultBodyText)
  End Function

  Friend Shared Function NormalizePlacement(value As DRAVOLIOCalloutPlacement) As DRAVOLIOCalloutPlacement
    ' Values outside the declared enum members become Auto, which draws no arrow.
    If [Enum].IsDefined(GetType(DRAVOLIOCalloutPlacement), value) Then
      Return value
    End If

    Return DRAVOLIOCalloutPlacement.Auto
  End Function

  Friend Shared Function ResolveArrowPlacement(value As DRAVOLIOCalloutPlacement) As DRAVOLIOCalloutPlacement
    Dim placement As DRAVOLIOCalloutPlacement = NormalizePlacement(value)
    If placement = DRAVOLIOCalloutPlacement.Auto Then
      Return DRAVOLIOCalloutPlacement.Auto
    End If

    Return placement
  End Function

  Friend Shared Function ResolveTextIsRtl(title As String, body As String) As Boolean
    Return ContainsRtlText(title) OrElse ContainsRtlText(body)
  End Function

  Friend Shared Function BuildWrappedLines(text As String,
                                           paint As SKPaint,
                                           maxWidthPx As Single,
                                           maxLines As Integer) As List(Of String)
    Dim lines As New List(Of String)()
    If paint Is Nothing OrElse
       maxWidthPx <= 1F OrElse
       maxLines <= 0 Then
      Return lines
    End If

    Dim rawText As String = NormalizeText(text, String.Empty)
    If rawText.Length = 0 Then Return lines

    Dim words As String() = rawText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
    If words.Length = 0 Then Return lines

    Dim current As String = String.Empty
    For Each word As String In words
      ' Greedy fill: a word joins the current line if the line still fits, and a word that starts
      ' an empty line is always accepted, so one overlong word takes its own line unbroken.
      Dim candidate As String = If(current.Length = 0, word, current & " " & word)
      If DRAVOLIOShapedText.MeasureWidth(candidate, paint) <= maxWidthPx OrElse
         current.Length = 0 Then
        current = candidate
      Else
        lines.Add(current)
        current = word
        ' Once the line limit is reached, the remaining words are not placed.
        If lines.Count >= maxLines Then Exit For
      End If
    Next

    ' Leftover words are added as a final line only if room remains.
    If lines.Count < maxLines AndAlso current.Length > 0 Then
      lines.Add(current)
    End If

    If lines.Count > maxLines Then
      lines.RemoveRange(maxLines, lines.Count - maxLines)
    End If

    ' Truncation is detected by counting placed words. With two lines and "aa bb cc dd ee", where
    ' two words fit per line, the lines are "aa bb" and "cc dd"; "ee" is dropped, 4 < 5, so the
    ' last line becomes "cc dd..." or is shortened further.
    If lines.Count = maxLines AndAlso words.Length > 0 Then
      Dim renderedWordCount As Integer = 0
      For Each line As String In lines
        renderedWordCount += line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).Length
      Next
      If renderedWordCount < words.Length Then
        lines(lines.Count - 1) = FitLineWithEllipsis(lines(lines.Count - 1), paint, maxWidthPx)
      End If
    End If

    Return lines
  End Function

  Friend Shared Function HasArrowPlacementPolicy() As Boolean
    Return True
  End Function

  Friend Shared Function HasActionBoundary() As Boolean
    Return True
  End Function

  Friend Shared Function HasNoDuplicatePopoverRoute() As Boolean
    Return True
  End Function

  Private Shared Function FitLineWithEllipsis(value As String,
                                              paint As SKPaint,
                                              maxWidthPx As Single) As String
    Dim current As String = (If(value, String.Empty)).Trim()
    If current.Length = 0 Then Return String.Empty
    ' The whole line with "..." added is tried first; if "..." alone is wider than the space, the
    ' line becomes empty.
    If DRAVOLIOShapedText.MeasureWidth(current & "...", paint) <= maxWidthPx Then Return current & "..."

    If DRAVOLIOShapedText.MeasureWidth("...", paint) > maxWidthPx Then
      Return String.Empty
    End If

    Do While current.Length > 0 AndAlso
             DRAVOLIOShapedText.MeasureWidth(current & "...", paint) > maxWidthPx
      ' One character is removed at a time, and trailing spaces are trimmed so no space comes
      ' before the ellipsis: "cc dd" can shrink to "cc d..." and then to "cc...".
      current = current.Substring(0, current.Length - 1).TrimEnd()
    Loop

    Return If(current.Length = 0, "...", current & "...")
  End Function

  ''' <summary>
  ''' Any character in the Hebrew and Arabic Unicode blocks (U+0590 to U+08FF) or their presentation
  ''' forms (U+FB1D to U+FDFF, U+FE70 to U+FEFE) counts. One such character in either string is
  ''' enough to right-align both title and body.
  ''' </summary>
  Private Shared Function ContainsRtlText(value As String) As Boolean
    If String.IsNullOrEmpty(value) Then Return False

    For Each ch As Char In value
      ' AscW yields one UTF-16 unit, so characters outside the Basic Multilingual Plane are
      ' checked as surrogate halves, and those never fall in these ranges.
      Dim code As Integer = AscW(ch)
      If (code >= &H590 AndAlso code <= &H8FF) OrElse
         (code >= &HFB1D AndAlso code <= &HFDFF) OrElse
         (code >= &HFE70 AndAlso code < &HFEFF) Then
        Return True
      End If
    Next

    Return False
  End Function
End Class

''' <summary>
''' Holds a fixed set of readiness flags for the callout; none of the values is measured at run
''' time.
''' </summary>
Friend NotInheritable Class DRAVOLIOCalloutReadinessManifest

  Friend Sub New(status As DRAVOLIOCalloutReadinessStatus,
                 hasVisualPolicy As Boolean,
                 hasArrowPlacementPolicy As Boolean,
                 hasRtlTextPolicy As Boolean,
                 hasActionBoundary As Boolean,
                 duplicatePopoverRouteAbsent As Boolean)
    Me.Status = status
    Me.HasVisualPolicy = hasVisualPolicy
    Me.HasArrowPlacementPolicy = hasArrowPlacementPolicy
    Me.HasRtlTextPolicy = hasRtlTextPolicy
    Me.HasActionBoundary = hasActionBoundary
    Me.DuplicatePopoverRouteAbsent = duplicatePopoverRouteAbsent
  End Sub

  Friend ReadOnly Property Status As DRAVOLIOCalloutReadinessStatus
  Friend ReadOnly Property HasVisualPolicy As Boolean
  Friend ReadOnly Property HasArrowPlacementPolicy As Boolean
  Friend ReadOnly Property HasRtlTextPolicy As Boolean
  Friend ReadOnly Property HasActionBoundary As Boolean
  Friend ReadOnly Property DuplicatePopoverRouteAbsent As Boolean

  ''' <summary>
  ''' Every flag is True and the status is Ready, whatever the callout's current state.
  ''' </summary>
  Friend Shared Function CreateCurrent() As DRAVOLIOCalloutReadinessManifest
    Return New DRAVOLIOCalloutReadinessManifest(DRAVOLIOCalloutReadinessStatus.Ready,
                                           True,
                                           True,
                                           True,
                                           True,
                                           True)
  End Function

End Class

End Namespace
