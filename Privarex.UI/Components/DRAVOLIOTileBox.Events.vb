' Declares the two notifications the tile box raises: SelectionChanged, raised by selection
' setters and clicks, and ItemClicked, which carries the index of the tile that was pressed and
' released.
Imports System
Imports SkiaSharp
Imports Privarex.UI.Controls

Namespace Components
Partial Public NotInheritable Class DRAVOLIOTileBox
    Inherits DRAVOLIOControlBase

#Region "Events"
    Public Event SelectionChanged As EventHandler
    Public NotInheritable Class DRAVOLIOTileClickedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Index As Integer

        Friend Sub New(i As Integer)
            Index = i
        End Sub
    End Class
    Public Event ItemClicked As EventHandler(Of DRAVOLIOTileClickedEventArgs)

#End Region
End Class
End Namespace
