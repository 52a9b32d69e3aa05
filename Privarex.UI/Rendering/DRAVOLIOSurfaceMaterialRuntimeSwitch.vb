Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' The application surface material in force while a render pass runs. The host opens a scope
    ''' with the application key; while an explicit material is in force, default ("auto") surfaces
    ''' are drawn with that material instead of the plain theme frame.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialRuntimeSwitch

        Private Const PlatformDefaultKey As String = "surface.material.platform-default"

        Private Shared ReadOnly _sync As New Object()
        Private Shared ReadOnly _scopes As New List(Of String)()

        Private Sub New()
        End Sub

        ''' <summary>
        ''' True while the innermost open scope carries an explicit (non-default) material.
        ''' </summary>
        Friend Shared ReadOnly Property IsActive As Boolean
            Get
                Return ActiveMaterialKey.Length > 0
            End Get
        End Property

        ''' <summary>The explicit material of the innermost scope, or empty.</summary>
        Friend Shared ReadOnly Property ActiveMaterialKey As String
            Get
                SyncLock _sync
                    If _scopes.Count = 0 Then Return String.Empty
                    Return _scopes(_scopes.Count - 1)
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Blank, "auto" and the platform default all mean "the current default", which the switch
        ''' may replace.
        ''' </summary>
        Friend Shared Function IsSwitchableDefaultMaterialKey(materialKey As String) As Boolean
            Dim normalized As String = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey)
            Return normalized.Length = 0 OrElse
                   String.Equals(normalized, "auto", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(normalized, PlatformDefaultKey, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Opens a scope for the application material; disposing the result closes it. A default
        ''' key opens a scope that keeps the switch inactive.
        ''' </summary>
        Friend Shared Function BeginMaterialScope(materialKey As String) As IDisposable
            Dim key As String = If(IsSwitchableDefaultMaterialKey(materialKey),
                                   String.Empty,
                                   DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey))
            SyncLock _sync
                _scopes.Add(key)
            End SyncLock
            Return New MaterialScope()
        End Function

        ''' <summary>Closes every open scope.</summary>
        Friend Shared Sub Reset()
            SyncLock _sync
                _scopes.Clear()
            End SyncLock
        End Sub

        Private NotInheritable Class MaterialScope
            Implements IDisposable

            Private _closed As Boolean

            Public Sub Dispose() Implements IDisposable.Dispose
                If _closed Then Return
                _closed = True
                SyncLock _sync
                    ' A Reset may already have cleared the scope.
                    If _scopes.Count > 0 Then _scopes.RemoveAt(_scopes.Count - 1)
                End SyncLock
            End Sub
        End Class

    End Class

End Namespace
