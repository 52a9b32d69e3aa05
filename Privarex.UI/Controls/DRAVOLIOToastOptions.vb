Imports Privarex.UI.Rendering

Namespace Controls

    ''' <summary>
    ''' What one toast says and how it behaves: tone, lifetime (0 keeps it until dismissed),
    ''' whether it can be closed, an optional action or undo button and the surface material.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOToastOptions

        ''' <summary>
        ''' The 4500 ms lifetime that every new options object starts with, including those from the
        ''' factory methods.
        ''' </summary>
        Friend Const DefaultDurationMs As Integer = 4500

        Public Property Title As String = String.Empty
        Public Property Message As String = String.Empty
        Public Property Tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Neutral
        ''' <summary>
        ''' 0 or less keeps the toast until it is dismissed; DRAVOLIOToastItem clamps negative
        ''' values to 0.
        ''' </summary>
        Public Property DurationMs As Integer = DefaultDurationMs
        Public Property Dismissible As Boolean = True
        Public Property ShowLifetimeBar As Boolean = True
        Public Property ActionText As String = String.Empty
        Public Property ActionCallback As Action
        Public Property UndoCallback As Action
        ''' <summary>
        ''' Setting this directly stores the text unchanged; only WithSurfaceMaterial normalizes it.
        ''' </summary>
        Public Property SurfaceMaterial As String = "auto"

        ''' <summary>
        ''' These factories set only tone, message and title; every other property keeps its
        ''' default, such as the 4500 ms lifetime.
        ''' </summary>
        Public Shared Function Info(message As String, Optional title As String = "") As DRAVOLIOToastOptions
            Return Create(DRAVOLIOToastTone.Info, message, title)
        End Function

        Public Shared Function Success(message As String, Optional title As String = "") As DRAVOLIOToastOptions
            Return Create(DRAVOLIOToastTone.Success, message, title)
        End Function

        Public Shared Function Warning(message As String, Optional title As String = "") As DRAVOLIOToastOptions
            Return Create(DRAVOLIOToastTone.Warning, message, title)
        End Function

        Public Shared Function Danger(message As String, Optional title As String = "") As DRAVOLIOToastOptions
            Return Create(DRAVOLIOToastTone.Danger, message, title)
        End Function

        ''' <summary>
        ''' Blank keys select "auto", the application's current material.
        ''' </summary>
        Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOToastOptions
            Dim normalized = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey)
            ' A normalized key of length zero is stored as "auto"; any other result is stored as
            ' normalized.
            SurfaceMaterial = If(normalized.Length = 0, "auto", normalized)
            ' Returns the same instance so calls can chain, for example
            ' Success("Saved").WithSurfaceMaterial(key).
            Return Me
        End Function

        ''' <summary>
        ''' A Nothing message or title becomes an empty string.
        ''' </summary>
        Private Shared Function Create(tone As DRAVOLIOToastTone, message As String, title As String) As DRAVOLIOToastOptions
            Return New DRAVOLIOToastOptions() With {
                .Tone = tone,
                .Message = If(message, String.Empty),
                .Title = If(title, String.Empty)
            }
        End Function

    End Class

End Namespace
