' Renders a label and a small sorted data grid with a summary footer onto an offscreen Skia
' bitmap, once for each of three thread cultures. The gate fails if painting throws, or if the
' grid does not report the culture and text direction that were just set. Passes owns the thread
' culture: it switches it before each RenderProbe call and puts the caller's cultures back at the
' end. RenderProbe builds a fresh theme context, label and grid on every call.
Imports System.Globalization
Imports System.Threading
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.RuntimeEnvironment
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Quality
''' <summary>
''' Regression quality gate that renders representative DRAVOLIO surfaces while the
''' current culture and runtime environment stamp switch between Western and Arabic
''' cultures.  The goal is to catch InvalidCastException failures that only appear
''' after the stamp changes and a later non-invalidating paint pass formats values.
''' </summary>
Friend NotInheritable Class DRAVOLIOCultureRenderFaultRegressionGate

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        ' The caller's cultures are captured so the Finally block can restore them even when a
        ' probe fails early or throws.
        Dim previousCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Dim previousUiCulture As CultureInfo = Thread.CurrentThread.CurrentUICulture

        Try
            ' The order runs from a Western culture, through one with a comma decimal separator,
            ' to a right-to-left one, so each render follows a culture switch.
            Dim cultures As String() = {"en-US", "de-DE", "ar-SA"}
            For Each cultureName As String In cultures
                Dim culture As CultureInfo = CultureInfo.GetCultureInfo(cultureName)
                Thread.CurrentThread.CurrentCulture = culture
                Thread.CurrentThread.CurrentUICulture = culture

                ' The first failing culture ends the loop, and later cultures are not rendered.
                If Not RenderProbe(cultureName) Then
                    Return False
                End If
            Next

            Return True
        Catch ex As System.Exception
            ' Any exception, including a cast failure raised while painting, is passed to the
            ' diagnostic silencer and becomes a failed gate instead of propagating.
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                ex,
                NameOf(DRAVOLIOCultureRenderFaultRegressionGate),
                NameOf(Passes),
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIOCultureRenderFaultRegressionGate.vb",
                39)
            Return False
        Finally
            ' This block runs on every exit path, including the early Return False, so the thread
            ' is never left on a probe culture.
            Thread.CurrentThread.CurrentCulture = previousCulture
            Thread.CurrentThread.CurrentUICulture = previousUiCulture
        End Try
    End Function

    Private Shared Function RenderProbe(ByVal cultureName As String) As Boolean
        ' The theme must be initialized before CurrentCore is read into the context.
        ThemeManager.EnsureInitializedCore()

        Dim context = New DRAVOLIOThemeContext(
            1.0F,
            New DRAVOLIOTypography(1.0F),
            ThemeManager.CurrentCore,
            0)

        Using bitmap As New SKBitmap(520, 260, False)
            Using canvas As New SKCanvas(bitmap)
                canvas.Clear(SKColors.Transparent)

                ' The right-to-left culture gets Arabic-script text mixed with Latin, so the
                ' label's bidirectional text is painted. The other cultures get plain Latin text
                ' naming the culture.
                Dim labelText As String =
                    If(String.Equals(cultureName, "ar-SA", StringComparison.OrdinalIgnoreCase),
                       "مرحبا DRAVOLIO",
                       "DRAVOLIO culture probe " & cultureName)
                DRAVOLIOLabel.Create(labelText).RenderInternal(
                    canvas,
                    context,
                    New SKRect(4, 4, 500, 36))

                Dim grid = New DRAVOLIODataGrid()
                grid.DataView.AddColumn("id", "Id").ValueTypeCode = TypeCode.Int32
                Dim amount = grid.DataView.AddColumn("amount", "Amount")
                amount.ValueTypeCode = TypeCode.Decimal
                amount.FormatString = "N2"
                ' AddRow values follow column order: an Int32 id, then a Decimal amount that N2
                ' formats with the current culture's separators.
                grid.DataView.AddRow(1, 1.5D)
                grid.DataView.AddRow(2, 2.5D)
                ' Sorting and preparing the summary before painting means the paint pass meets a
                ' view that is already sorted and a summary footer that is already prepared.
                grid.DataView.SortByColumn("amount", DRAVOLIODataGridSortDirection.Descending)
                grid.SummaryFooterMode = DRAVOLIODataGridSummaryFooterMode.Always
                grid.DataView.PrepareVisibleSummarySnapshot()
                grid.RenderInternal(canvas, context, New SKRect(4, 44, 500, 240))

                ' Runtime culture keys in these gates take the form culture|uiculture. Both thread
                ' cultures were set alike, so the key must end with the name just set; for
                ' example, ar-SA|ar-SA ends with |ar-SA.
                If Not grid.DataView.RuntimeCultureKey.EndsWith("|" & cultureName, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If

                ' Only the Arabic culture is checked for right-to-left; the other two are not
                ' checked for left-to-right here.
                If String.Equals(cultureName, "ar-SA", StringComparison.OrdinalIgnoreCase) AndAlso
                   Not grid.DataView.IsRuntimeRightToLeft Then
                    Return False
                End If
            End Using
        End Using

        Return True
    End Function

End Class
End Namespace
