' Checks that a data view takes its formatting and text direction from the runtime environment
' stamp applied to it, not from the thread culture. One case walks a view through en-US, de-DE, a
' repeat of de-DE, and ar-SY. The other applies de-DE, switches the process culture to en-US, and
' checks that filtering and Refresh still follow the stamp. Passes runs them in that order and
' stops at the first failure.
Imports System.Globalization
Imports Privarex.UI.Components
Imports Privarex.UI.RuntimeEnvironment

Namespace Quality
Friend NotInheritable Class DRAVOLIODataGridRuntimeCultureIntegrationGate

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Return PassesStampDrivenFormattingAndRtl() AndAlso
               RefreshPreservesOfficialRuntimeCultureStamp()
    End Function

    Private Shared Function PassesStampDrivenFormattingAndRtl() As Boolean
        Dim grid = New DRAVOLIODataView()
        grid.AddColumn("id", "Id").ValueTypeCode = TypeCode.Int32
        Dim amount = grid.AddColumn("amount", "Amount")
        amount.ValueTypeCode = TypeCode.Decimal
        amount.FormatString = "N2"

        grid.AddRow(1, 1.5D)
        grid.AddRow(2, 2.5D)

        Dim enUs = DRAVOLIORuntimeEnvironmentStampBuilder.Create() _
            .WithCultureName("en-US|en-US") _
            .WithRightToLeft(False) _
            .Build()

        ' Applying en-US first makes the following de-DE stamp a real change, so its True return
        ' can be required.
        grid.ApplyRuntimeEnvironmentStamp(enUs)

        Dim deDe = DRAVOLIORuntimeEnvironmentStampBuilder.Create() _
            .WithCultureName("de-DE|de-DE") _
            .WithRightToLeft(False) _
            .Build()

        If Not grid.ApplyRuntimeEnvironmentStamp(deDe) Then
            Return False
        End If

        If Not String.Equals(grid.RuntimeCultureKey, "de-DE|de-DE", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        If grid.IsRuntimeRightToLeft Then
            Return False
        End If

        ' N2 under de-DE turns 1.5 into 1,50, so a comma must appear.
        If grid.Rows(0).GetText(amount, grid.CultureSnapshot).IndexOf(",", StringComparison.Ordinal) < 0 Then
            Return False
        End If

        Dim summarySnapshot = grid.PrepareVisibleSummarySnapshot()
        If summarySnapshot Is Nothing OrElse summarySnapshot.Row Is Nothing Then
            Return False
        End If

        ' Cell 1 of the summary row belongs to the amount column and must be formatted with the
        ' same culture.
        Dim sumCell = summarySnapshot.Row.GetCell(1)
        If sumCell Is Nothing OrElse sumCell.Text.IndexOf(",", StringComparison.Ordinal) < 0 Then
            Return False
        End If

        ' Re-applying an identical stamp must report no change by returning False.
        If grid.ApplyRuntimeEnvironmentStamp(deDe) Then
            Return False
        End If

        Dim arSy = DRAVOLIORuntimeEnvironmentStampBuilder.Create() _
            .WithCultureName("ar-SY|ar-SY") _
            .WithRightToLeft(True) _
            .Build()

        If Not grid.ApplyRuntimeEnvironmentStamp(arSy) Then
            Return False
        End If

        If Not grid.IsRuntimeRightToLeft Then
            Return False
        End If

        Return String.Equals(grid.RuntimeCultureKey, "ar-SY|ar-SY", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function RefreshPreservesOfficialRuntimeCultureStamp() As Boolean
        ' The process cultures are saved because this case changes them, and Finally restores them
        ' on every exit.
        Dim previousCulture = CultureInfo.CurrentCulture
        Dim previousUiCulture = CultureInfo.CurrentUICulture

        Try
            Dim grid = New DRAVOLIODataView()
            grid.AddColumn("id", "Id").ValueTypeCode = TypeCode.Int32
            Dim amount = grid.AddColumn("amount", "Amount")
            amount.ValueTypeCode = TypeCode.Decimal
            amount.FormatString = "N2"
            grid.AddRow(1, 1.5D)
            grid.AddRow(2, 2.5D)

            Dim deDe = DRAVOLIORuntimeEnvironmentStampBuilder.Create() _
                .WithCultureName("de-DE|de-DE") _
                .WithRightToLeft(False) _
                .Build()

            grid.ApplyRuntimeEnvironmentStamp(deDe)

            ' The process culture now disagrees with the stamp, so anything taken from the thread
            ' culture would show up as en-US behaviour.
            CultureInfo.CurrentCulture = CultureInfo.GetCultureInfo("en-US")
            CultureInfo.CurrentUICulture = CultureInfo.GetCultureInfo("en-US")

            ' Here 1,50 is a decimal value under de-DE rules. One visible row means the filter
            ' read it with the stamp culture and matched the 1.5 row.
            grid.SetFilterText("amount=1,50")

            If grid.VisibleRowCount <> 1 Then
                Return False
            End If

            ' Refresh must keep the de-DE stamp instead of picking up the en-US thread culture,
            ' which preserves the key, the one-row filter result and the comma formatting checked
            ' next.
            grid.Refresh()

            If Not String.Equals(grid.RuntimeCultureKey, "de-DE|de-DE", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            If grid.VisibleRowCount <> 1 Then
                Return False
            End If

            Return grid.GetVisibleRow(0).GetText(amount, grid.CultureSnapshot).IndexOf(",", StringComparison.Ordinal) >= 0
        Finally
            CultureInfo.CurrentCulture = previousCulture
            CultureInfo.CurrentUICulture = previousUiCulture
        End Try
    End Function

End Class
End Namespace
