' Marker type with a private constructor, so it cannot be instantiated and holds no state.
Imports Privarex.UI.Architecture

Namespace Rendering
    ' DRAVOLIOPanelShellContract
    ' Panel を「シェルコンテナ」として読む場合の概念モデルをコード内に残すためのクラス。
    ' このクラスは幾何量を保有しない。
    Friend NotInheritable Class DRAVOLIOPanelShellContract
        Implements IMASArchitecturalComponent
        Private Sub New()
        End Sub
    End Class
End Namespace
