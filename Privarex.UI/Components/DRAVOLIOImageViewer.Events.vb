' Raises the viewer's four public events. Each raiser wraps its event so that an exception thrown
' by a subscriber goes to DRAVOLIOExceptionSilencer and does not reach the drawing, input or
' export code that triggered it.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports System.Windows.Forms
Imports Privarex.UI.Diagnostics

Namespace Components
    Partial Public NotInheritable Class DRAVOLIOImageViewer

        ''' <summary>
        ''' Handler exceptions go to DRAVOLIOExceptionSilencer and are not rethrown. A failing subscriber
        ''' therefore cannot break rendering, input handling or a caller of SetImage.
        ''' </summary>
        Private Sub RaiseImageChangedSafe()
            Try : RaiseEvent ImageChanged(Me, EventArgs.Empty) : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOImageViewer.ImageChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly) : End Try
        End Sub

        ''' <summary>
        ''' Unlike the other three raisers, subscriber failures here go to SwallowInputBoundary with
        ''' no category argument. ViewChanged is raised from pointer, keyboard and view-command
        ''' paths.
        ''' </summary>
        Private Sub RaiseViewChangedSafe()
            Try : RaiseEvent ViewChanged(Me, EventArgs.Empty) : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOImageViewer.ViewChanged") : End Try
        End Sub

        ''' <summary>
        ''' Raised before ExportTransformedImage encodes, and also when the Export toolbar button is
        ''' released.
        ''' </summary>
        Private Sub RaiseExportRequestedSafe()
            Try : RaiseEvent ExportRequested(Me, EventArgs.Empty) : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOImageViewer.ExportRequested", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly) : End Try
        End Sub

        ''' <summary>
        ''' Raised only after the export file stream has been written and closed.
        ''' </summary>
        Private Sub RaiseImageExportedSafe()
            Try : RaiseEvent ImageExported(Me, EventArgs.Empty) : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOImageViewer.ImageExported", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly) : End Try
        End Sub

    End Class
End Namespace
