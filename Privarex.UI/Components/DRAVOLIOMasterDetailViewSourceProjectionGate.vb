' Checks that a master-detail view projects its items from a bound list source and stays in step
' with it. Three records are wrapped in a list source keyed by ResolveProbeKey and bound to a view
' through a definition naming the key, title and detail fields. The view must show three projected
' keys. Adding a record to the source must appear in the view while the selected key "b" is kept.
' A manual AddItem must detach the source but keep the five items already shown. Any exception is
' logged and yields False.
Imports System.Collections.Generic
Imports System.Globalization
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics

Namespace Components

Friend NotInheritable Class DRAVOLIOMasterDetailViewSourceProjectionGate

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Try
            If Not DRAVOLIOMasterDetailViewPolicy.HasDataSourceProjectionPath() Then Return False

            ' Each record passes six values followed by six field names in the same order. The
            ' selection checks on "b" and "d" rely on the second value being stored under the
            ' "key" field.
            Dim source = DRAVOLIOListItemsSource.FromEnumerable(New List(Of Object) From {
                DRAVOLIOMasterDetailSourceRecord.Create("Alpha", "a", "First", "Alpha detail", "Alpha body", "A", "title", "key", "subtitle", "detailTitle", "detail", "badge"),
                DRAVOLIOMasterDetailSourceRecord.Create("Beta", "b", "Second", "Beta detail", "Beta body", "B", "title", "key", "subtitle", "detailTitle", "detail", "badge"),
                DRAVOLIOMasterDetailSourceRecord.Create("Gamma", "g", "Third", "Gamma detail", "Gamma body", "G", "title", "key", "subtitle", "detailTitle", "detail", "badge")
            }, AddressOf ResolveProbeKey)

            Dim definition = DRAVOLIOMasterDetailSourceDefinition.Create("key", "title", "subtitle", "detailTitle", "detail", "badge")
            Dim view = DRAVOLIOMasterDetailView.Create("Source master detail")
            ' The final argument names this gate as the caller binding the source.
            view.SetMasterDetailSource(source, definition, "DRAVOLIOMasterDetailViewSourceProjectionGate")

            If Not view.HasMasterDetailSource Then Return False
            If view.MasterDetailSourceRevision < 0 Then Return False
            If view.ItemCount <> 3 Then Return False
            If view.GetProjectedMasterDetailKeys().Count <> 3 Then Return False
            If Not view.SelectItem("b") Then Return False

            ' The view must pick up the source change without being rebound, which the count of 4
            ' and the kept selection confirm.
            source.Add(DRAVOLIOMasterDetailSourceRecord.Create("Delta", "d", "Fourth", "Delta detail", "Delta body", "D", "title", "key", "subtitle", "detailTitle", "detail", "badge"))
            If view.ItemCount <> 4 Then Return False
            If view.SelectedItemKey <> "b" Then Return False
            If Not view.SelectItem("d") Then Return False

            view.AddItem("manual", "Manual", "Manual subtitle", "Manual detail", "Manual body", "M")
            ' A manual AddItem must end source mode, yet the count of 5 shows the projected items
            ' are kept rather than cleared.
            If view.HasMasterDetailSource Then Return False
            If view.ItemCount <> 5 Then Return False
            If Not view.SelectItem("manual") Then Return False

            Return True
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOMasterDetailViewSourceProjectionGate", "Passes", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\MasterDetailView\Governance\DRAVOLIOMasterDetailViewSourceProjectionGate.vb", 58)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the record's "key" field as an invariant-culture string. A non-record item or a
    ''' missing field yields an empty key.
    ''' </summary>
    Private Shared Function ResolveProbeKey(item As Object) As String
        Dim record = TryCast(item, DRAVOLIOMasterDetailSourceRecord)
        If record Is Nothing Then Return String.Empty

        Dim value As Object = Nothing
        If record.TryGetField("key", value) Then Return Convert.ToString(value, CultureInfo.InvariantCulture)
        Return String.Empty
    End Function

End Class

End Namespace
