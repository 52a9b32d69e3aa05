Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.ComponentModel
Imports Privarex.UI.Diagnostics

Namespace PropertyGrid

    ''' <summary>
    ''' Reads an object's browsable properties into grid entries, ordered by category and then
    ''' display name, so the entries of one category sit together as the grid requires.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPropertyGridObjectInspector

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Properties marked Browsable(False) and properties whose getter throws are left out.
        ''' Nothing gives an empty list.
        ''' </summary>
        Friend Shared Function Inspect(source As Object) As IReadOnlyList(Of DRAVOLIOPropertyGridPropertyState)
            Dim entries As New List(Of DRAVOLIOPropertyGridPropertyState)()
            If source Is Nothing Then Return entries

            For Each descriptor As PropertyDescriptor In TypeDescriptor.GetProperties(source)
                If descriptor Is Nothing OrElse Not descriptor.IsBrowsable Then Continue For

                Try
                    entries.Add(DRAVOLIOPropertyGridPropertyState.CreateFromDescriptor(source, descriptor))
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIOPropertyGridObjectInspector." & descriptor.Name)
                End Try
            Next

            entries.Sort(Function(a, b)
                             Dim byCategory As Integer = StringComparer.OrdinalIgnoreCase.Compare(a.Category, b.Category)
                             If byCategory <> 0 Then Return byCategory
                             Return StringComparer.OrdinalIgnoreCase.Compare(a.DisplayName, b.DisplayName)
                         End Function)
            Return entries
        End Function

    End Class

End Namespace
