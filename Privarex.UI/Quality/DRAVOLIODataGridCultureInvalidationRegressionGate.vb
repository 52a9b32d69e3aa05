' Drives one data view through a series of culture stamps and checks that each switch re-evaluates
' what depends on culture: date filter parsing, decimal formatting, the summary snapshot and the
' RTL flag. CreateProbeView builds the view once, and it is then carried through en-US, de-DE,
' en-US again and ar-SY. Each step therefore sees the filter, sort and grouping state left by the
' step before. Any exception is logged through the diagnostic silencer and fails the gate.
Imports System.Globalization
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.RuntimeEnvironment

Namespace Quality
''' <summary>
''' Focused regression quality gate for the official DRAVOLIO culture/runtime-stamp
''' invalidation contract.
'''
''' The gate verifies that culture/RTL stamp coordination is a typed official DRAVOLIO
''' lifecycle event rather than an accidental component-local refresh or an
''' exception-hiding mechanism.
'''
''' The gate intentionally avoids historical phase/session naming so that future
''' quality phases remain isolated and auditable without forcing old public gate
''' contracts to move forward.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridCultureInvalidationRegressionGate

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Try
            Dim view = CreateProbeView()
            ' Columns(1) is amount, the second column CreateProbeView adds.
            Dim amountColumn = view.Columns(1)

            Dim enUs = DRAVOLIORuntimeEnvironmentStampBuilder.Create() _
                .WithCultureName("en-US|en-US") _
                .WithRightToLeft(False) _
                .Build()

            ' The return of this first stamp is not checked. It sets a known starting point, so
            ' the de-DE stamp below is a change and must return True.
            view.ApplyRuntimeEnvironmentStamp(enUs)

            Dim deDe = DRAVOLIORuntimeEnvironmentStampBuilder.Create() _
                .WithCultureName("de-DE|de-DE") _
                .WithRightToLeft(False) _
                .Build()

            If Not view.ApplyRuntimeEnvironmentStamp(deDe) Then
                Return False
            End If

            If view.IsRuntimeRightToLeft Then
                Return False
            End If

            If Not String.Equals(view.RuntimeCultureKey, "de-DE|de-DE", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            ' The filter is written in de-DE day.month.year form. Against the dates from
            ' CreateProbeView it keeps ids 2 and 3, whose due dates fall after 31 December 2025.
            view.SetFilterText("due>31.12.2025")
            ' Sorting amount in descending order puts 3.5 ahead of 2.5, so the first visible row
            ' must have id 3.
            view.SortByColumn("amount", DRAVOLIODataGridSortDirection.Descending)

            ' Both remaining rows have category A, so grouping must report an active snapshot over
            ' 2 rows.
            If Not view.SetColumnMenuGrouping("category") Then
                Return False
            End If

            If view.VisibleRowCount <> 2 Then
                Return False
            End If

            Dim firstVisibleRow = view.GetVisibleRow(0)
            If firstVisibleRow Is Nothing OrElse
               Convert.ToInt32(firstVisibleRow.GetValue("id"), CultureInfo.InvariantCulture) <> 3 Then
                Return False
            End If

            If Not view.GroupingSnapshot.IsActive OrElse view.GroupingSnapshot.TotalRowCount <> 2 Then
                Return False
            End If

            ' N2 under de-DE uses a comma decimal separator; for example, 1.5 reads 1,50.
            If view.Rows(0).GetText(amountColumn, view.CultureSnapshot).IndexOf(","c) < 0 Then
                Return False
            End If

            ' PrepareVisibleSummarySnapshot builds the summary while ReadVisibleSummarySnapshot
            ' only reads it, so later reads show whether the prepared snapshot survived.
            Dim summarySnapshot = view.PrepareVisibleSummarySnapshot()
            If summarySnapshot Is Nothing OrElse Not summarySnapshot.IsReady Then
                Return False
            End If

            ' Cell 1 is the amount column's summary cell and must also carry the de-DE comma.
            Dim sumCell = summarySnapshot.Row.GetCell(1)
            If sumCell Is Nothing OrElse sumCell.Text.IndexOf(","c) < 0 Then
                Return False
            End If

            If Not view.ReadVisibleSummarySnapshot().IsReady Then
                Return False
            End If

            Dim enUsAgain = DRAVOLIORuntimeEnvironmentStampBuilder.Create() _
                .WithCultureName("en-US|en-US") _
                .WithRightToLeft(False) _
                .Build()

            If Not view.ApplyRuntimeEnvironmentStamp(enUsAgain) Then
                Return False
            End If

            ' Switching back to en-US must discard the summary prepared under de-DE, so reading it
            ' without preparing it again must no longer be ready.
            If view.ReadVisibleSummarySnapshot().IsReady Then
                Return False
            End If

            ' A count of 2 fails the gate here, because the unchanged filter text must give a
            ' different result once the date is read with en-US rules.
            If view.VisibleRowCount = 2 Then
                Return False
            End If

            ' Clearing the filter must bring back all three rows.
            view.SetFilterText(String.Empty)

            If view.VisibleRowCount <> 3 Then
                Return False
            End If

            ' Under en-US the N2 amount uses a period, for example 1.50.
            If view.Rows(0).GetText(amountColumn, view.CultureSnapshot).IndexOf("."c) < 0 Then
                Return False
            End If

            ' ar-SY is paired with an explicit right-to-left flag, and the view must adopt both
            ' the flag and the culture key.
            Dim arSy = DRAVOLIORuntimeEnvironmentStampBuilder.Create() _
                .WithCultureName("ar-SY|ar-SY") _
                .WithRightToLeft(True) _
                .Build()

            If Not view.ApplyRuntimeEnvironmentStamp(arSy) Then
                Return False
            End If

            If Not view.IsRuntimeRightToLeft Then
                Return False
            End If

            Return String.Equals(view.RuntimeCultureKey, "ar-SY|ar-SY", StringComparison.OrdinalIgnoreCase)
        Catch ex As System.Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                ex,
                NameOf(DRAVOLIODataGridCultureInvalidationRegressionGate),
                NameOf(Passes),
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIODataGridCultureInvalidationRegressionGate.vb",
                81)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a deterministic grid view with numeric, decimal, date, and category data
    ''' so that culture-affected formatting and sorting can be verified and re-verified
    ''' across a series of official stamp swaps.
    ''' </summary>
    Private Shared Function CreateProbeView() As DRAVOLIODataView
        ' Later code relies on this column order: index 1 is amount, and AddRow values follow id,
        ' amount, category, due.
        Dim view = New DRAVOLIODataView()
        view.AddColumn("id", "Id").ValueTypeCode = TypeCode.Int32
        Dim amount = view.AddColumn("amount", "Amount")
        amount.ValueTypeCode = TypeCode.Decimal
        amount.FormatString = "N2"
        view.AddColumn("category", "Category")
        Dim due = view.AddColumn("due", "Due")
        due.ValueTypeCode = TypeCode.DateTime
        ' The short date pattern d depends on culture, so the displayed due dates change with each
        ' stamp.
        due.FormatString = "d"
        ' One due date falls on 31 December 2025 and two fall after it, so a strict greater-than
        ' filter on that date separates row 1 from rows 2 and 3.
        view.AddRow(1, 1.5D, "B", New Date(2025, 12, 31))
        view.AddRow(2, 2.5D, "A", New Date(2026, 1, 1))
        view.AddRow(3, 3.5D, "A", New Date(2026, 1, 2))
        Return view
    End Function

End Class
End Namespace
