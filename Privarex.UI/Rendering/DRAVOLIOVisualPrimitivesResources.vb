' Creates seven painters together at construction and hands them out through read-only properties,
' so everything using one instance shares the same painter objects. Dispose releases them all
' once; the properties still return the same objects afterwards, so nothing should use them after
' disposal.
Imports Privarex.UI.Diagnostics

Namespace Rendering

    ''' <summary>Owns cooler visual primitive painters with deterministic disposal.</summary>
    Friend NotInheritable Class DRAVOLIOVisualPrimitivesResources
        Implements IDisposable

        ''' <summary>
        ''' Set before any painter is released, so a repeated Dispose returns at once and no painter
        ''' is disposed twice.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Each field is assigned once in the constructor and released in Dispose.
        ''' </summary>
        Private ReadOnly _coolAcrylic As DRAVOLIOAcrylicEffectPainter
        Private ReadOnly _chip As DRAVOLIOSoftChipChromePainter
        Private ReadOnly _actionChrome As DRAVOLIOActionChromePainter
        Private ReadOnly _inputField As DRAVOLIOInputFieldChromePainter
        Private ReadOnly _elevatedFill As DRAVOLIOElevatedSurfaceFillPainter
        Private ReadOnly _cardFrame As DRAVOLIOPremiumCardFramePainter
        Private ReadOnly _crystalIce As DRAVOLIOCrystalIceSurfacePainter

        Friend ReadOnly Property CoolAcrylic As DRAVOLIOAcrylicEffectPainter
            Get
                Return _coolAcrylic
            End Get
        End Property

        Friend ReadOnly Property Chip As DRAVOLIOSoftChipChromePainter
            Get
                Return _chip
            End Get
        End Property

        Friend ReadOnly Property ActionChrome As DRAVOLIOActionChromePainter
            Get
                Return _actionChrome
            End Get
        End Property

        Friend ReadOnly Property InputField As DRAVOLIOInputFieldChromePainter
            Get
                Return _inputField
            End Get
        End Property

        Friend ReadOnly Property ElevatedFill As DRAVOLIOElevatedSurfaceFillPainter
            Get
                Return _elevatedFill
            End Get
        End Property

        Friend ReadOnly Property CardFrame As DRAVOLIOPremiumCardFramePainter
            Get
                Return _cardFrame
            End Get
        End Property

        Friend ReadOnly Property CrystalIce As DRAVOLIOCrystalIceSurfacePainter
            Get
                Return _crystalIce
            End Get
        End Property

        ''' <summary>
        ''' All seven painters are built here, so every property returns a non-null painter from
        ''' construction on.
        ''' </summary>
        Friend Sub New()
            _coolAcrylic = New DRAVOLIOAcrylicEffectPainter()
            _chip = New DRAVOLIOSoftChipChromePainter()
            _actionChrome = New DRAVOLIOActionChromePainter()
            _inputField = New DRAVOLIOInputFieldChromePainter()
            _elevatedFill = New DRAVOLIOElevatedSurfaceFillPainter()
            _cardFrame = New DRAVOLIOPremiumCardFramePainter()
            _crystalIce = New DRAVOLIOCrystalIceSurfacePainter()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            _disposed = True

            ' Each painter is released in its own guarded call, so an exception from one does not
            ' stop the others from being disposed.
            SafeDisposeObject(_coolAcrylic)
            SafeDisposeObject(_chip)
            SafeDisposeObject(_actionChrome)
            SafeDisposeObject(_inputField)
            SafeDisposeObject(_elevatedFill)
            SafeDisposeObject(_cardFrame)
            SafeDisposeObject(_crystalIce)
        End Sub

        ''' <summary>
        ''' Skips null and hands any exception from Dispose to
        ''' DRAVOLIOExceptionSilencer.SwallowRenderFallback with the label SafeDisposeObject instead
        ''' of letting it leave Dispose.
        ''' </summary>
        Private Shared Sub SafeDisposeObject(obj As IDisposable)
            If obj Is Nothing Then
                Return
            End If
            Try
                obj.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, "SafeDisposeObject")
            End Try
        End Sub

    End Class

End Namespace
