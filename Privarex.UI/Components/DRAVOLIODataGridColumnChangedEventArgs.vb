' Carries a column change to listeners and tells them whether projected rows and summaries need
' rebuilding or only the display changed.
Namespace Components
Friend NotInheritable Class DRAVOLIODataGridColumnChangedEventArgs
    Inherits EventArgs

    Friend Sub New(affectsProjection As Boolean, affectsSummary As Boolean)
        Me._AffectsProjection = affectsProjection
        Me._AffectsSummary = affectsSummary
    End Sub


    Friend ReadOnly Property AffectsProjection As Boolean


    Friend ReadOnly Property AffectsSummary As Boolean

End Class
End Namespace
