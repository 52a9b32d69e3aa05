Imports SkiaSharp
Imports Privarex.UI.RuntimeEnvironment

Namespace TextInput
    ''' <summary>
    ''' Keeps the last layout snapshot of a text box and hands it out again while none of its
    ''' inputs changed: state version, shown text, paint, content rectangle, scroll offsets, mode,
    ''' crisp flag and runtime environment stamp.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputLayoutCache
        Private _snapshot As DRAVOLIOTextInputLayoutSnapshot

        ''' <summary>
        ''' Drops the snapshot after a change the inputs above do not show (an edit or scroll).
        ''' </summary>
        Friend Sub InvalidateLayout()
            _snapshot = Nothing
        End Sub

        ''' <summary>
        ''' Drops the snapshot after a font, size or rendering change.
        ''' </summary>
        Friend Sub InvalidateTheme()
            _snapshot = Nothing
        End Sub

        Friend Function GetOrBuild(state As DRAVOLIOTextInputState,
                                   engine As DRAVOLIOTextInputLayoutEngine,
                                   paint As SKPaint,
                                   contentR As SKRect,
                                   scrollOffsetPx As Single,
                                   isMultiline As Boolean,
                                   wordWrap As Boolean,
                                   verticalScrollOffsetPx As Single,
                                   crispRendering As Boolean,
                                   environmentStamp As DRAVOLIORuntimeEnvironmentStamp) As DRAVOLIOTextInputLayoutSnapshot
            Dim cached As DRAVOLIOTextInputLayoutSnapshot = _snapshot
            If cached IsNot Nothing AndAlso state IsNot Nothing AndAlso
               cached.StateVersion = state.Version AndAlso
               String.Equals(cached.DisplayText, state.DisplayText, StringComparison.Ordinal) AndAlso
               Object.ReferenceEquals(cached.Paint, paint) AndAlso
               String.Equals(cached.PaintSignature, DRAVOLIOTextInputLayoutSnapshotBuilder.CreatePaintSignature(paint), StringComparison.Ordinal) AndAlso
               cached.ContentRect = contentR AndAlso
               cached.ScrollOffsetPx = scrollOffsetPx AndAlso
               cached.IsMultiline = isMultiline AndAlso
               cached.WordWrap = wordWrap AndAlso
               cached.VerticalScrollOffsetPx = verticalScrollOffsetPx AndAlso
               cached.CrispRendering = crispRendering AndAlso
               cached.EnvironmentStamp.SameAs(If(environmentStamp, DRAVOLIORuntimeEnvironmentStamp.Empty)) Then
                Return cached
            End If

            _snapshot = DRAVOLIOTextInputLayoutSnapshotBuilder.Build(state, engine, paint, contentR, scrollOffsetPx, isMultiline,
                                                                     wordWrap, verticalScrollOffsetPx, crispRendering, environmentStamp)
            Return _snapshot
        End Function
    End Class
End Namespace
