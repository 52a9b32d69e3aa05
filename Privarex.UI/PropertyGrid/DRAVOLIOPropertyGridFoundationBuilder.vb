Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.ComponentModel

Namespace PropertyGrid

    ''' <summary>
    ''' Builds the sample the property grid's readiness is judged on: a small developer-tool
    ''' settings object run through the real inspector, with one text and one boolean edit applied.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPropertyGridFoundationBuilder

        Private Sub New()
        End Sub

        Private NotInheritable Class SampleToolSettings
            <Category("General")>
            Public Property ToolName As String = "Inspector"

            <Category("General")>
            Public Property Enabled As Boolean = True

            <Category("Layout")>
            Public Property PanelWidth As Integer = 320
        End Class

        ''' <summary>
        ''' Inspects the sample and edits it through the entries. An entry whose edit fails is left
        ''' out of the snapshot, so a broken edit path shows as missing editing.
        ''' </summary>
        Friend Shared Function BuildSampleDeveloperToolSnapshot() As DRAVOLIOPropertyGridSnapshot
            Dim sample As New SampleToolSettings()
            Dim entries As New List(Of DRAVOLIOPropertyGridPropertyState)()

            For Each entry As DRAVOLIOPropertyGridPropertyState In DRAVOLIOPropertyGridObjectInspector.Inspect(sample)
                Select Case entry.Kind
                    Case DRAVOLIOPropertyGridValueKind.Text
                        If Not entry.TrySetValueText("Inspector (sample)").Success OrElse sample.ToolName <> "Inspector (sample)" Then Continue For
                    Case DRAVOLIOPropertyGridValueKind.BooleanValue
                        If Not entry.TrySetValue(False).Success OrElse sample.Enabled Then Continue For
                End Select

                entries.Add(entry)
            Next

            Return New DRAVOLIOPropertyGridSnapshot(entries)
        End Function

    End Class

End Namespace
