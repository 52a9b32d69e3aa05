' Wraps a change record as event data for item-source change notifications.
Namespace DataBinding
    Friend NotInheritable Class DRAVOLIOItemsSourceChangedEventArgs
        Inherits EventArgs

        Private ReadOnly _Change As DRAVOLIODataSourceChangeRecord

        Friend Sub New(change As DRAVOLIODataSourceChangeRecord)
            ' A null record is replaced by a Reset with a fixed reason, so handlers never get
            ' Nothing from Change.
            _Change = If(change, DRAVOLIODataSourceChangeRecord.Reset("Unspecified item-source change."))
        End Sub

        Friend ReadOnly Property Change As DRAVOLIODataSourceChangeRecord
            Get
                Return _Change
            End Get
        End Property
    End Class
End Namespace
