' Wraps delegates supplied by the hosting control so that callers get a fallback value instead of
' an exception when the host cannot provide a float runtime, a surface size, a layout refresh,
' UI-thread posting or a motion frame clock. The two required getters are replaced with harmless
' defaults at construction. The three optional delegates stay Nothing when omitted, and each
' member that uses them checks first. When a delegate throws, the exception is passed to
' DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly and turned into Nothing, SKSizeI.Empty or False.
' The class holds no state beyond these read-only delegates.
Imports SkiaSharp
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Motion
Imports Privarex.UI.FloatRuntime

Namespace Controls
    Friend NotInheritable Class DRAVOLIOControlRuntimeServices
        Private ReadOnly _getFloatRuntime As Func(Of DRAVOLIOFloatRuntime)
        Private ReadOnly _getSurfaceSizePx As Func(Of SKSizeI)
        Private ReadOnly _requestSizeLayoutRefresh As Action(Of String)
        Private ReadOnly _postToUiThread As Func(Of Action, Boolean)
        Private ReadOnly _getMotionFrameClock As Func(Of DRAVOLIOMotionFrameClock)

        Friend Sub New(getFloatRuntime As Func(Of DRAVOLIOFloatRuntime),
                       getSurfaceSizePx As Func(Of SKSizeI),
                       Optional requestSizeLayoutRefresh As Action(Of String) = Nothing,
                       Optional postToUiThread As Func(Of Action, Boolean) = Nothing,
                       Optional getMotionFrameClock As Func(Of DRAVOLIOMotionFrameClock) = Nothing)
            ' Null getters become lambdas returning Nothing or SKSizeI.Empty, so the TryGet
            ' methods below can invoke them without a null check.
            _getFloatRuntime = If(getFloatRuntime, Function() Nothing)
            _getSurfaceSizePx = If(getSurfaceSizePx, Function() SKSizeI.Empty)
            ' The optional delegates are stored as given, possibly Nothing; their callers turn a
            ' missing delegate into a no-op, Nothing or False.
            _requestSizeLayoutRefresh = requestSizeLayoutRefresh
            _postToUiThread = postToUiThread
            _getMotionFrameClock = getMotionFrameClock
        End Sub

        Friend Function TryGetFloatRuntime() As DRAVOLIOFloatRuntime
            Try
                Return _getFloatRuntime()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOControlRuntimeServices.FloatRuntime", "TryGetFloatRuntime", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Controls\Core\Services\DRAVOLIOControlRuntimeServices.vb", 47)
                Return Nothing
            End Try
        End Function

        Friend Function TryGetSurfaceSizePx() As SKSizeI
            Try
                Dim resolvedSize As SKSizeI = _getSurfaceSizePx()
                ' A zero or negative side counts as no usable surface. For example, 800x0 returns
                ' SKSizeI.Empty, so callers only need to test for Empty.
                If resolvedSize.Width <= 0 OrElse resolvedSize.Height <= 0 Then
                    Return SKSizeI.Empty
                End If

                Return resolvedSize
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOControlRuntimeServices.SurfaceSize", "TryGetSurfaceSizePx", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Controls\Core\Services\DRAVOLIOControlRuntimeServices.vb", 65)
                Return SKSizeI.Empty
            End Try
        End Function

        Friend Sub RequestSizeLayoutRefresh(reason As String)
            If _requestSizeLayoutRefresh Is Nothing Then Return

            Try
                ' A null reason is normalized to an empty string, so the host delegate never
                ' receives Nothing.
                _requestSizeLayoutRefresh(If(reason, String.Empty))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOControlRuntimeServices.SizeLayoutRefresh", "RequestSizeLayoutRefresh", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Controls\Core\Services\DRAVOLIOControlRuntimeServices.vb", 81)
            End Try
        End Sub

        Friend Function TryGetMotionFrameClock() As DRAVOLIOMotionFrameClock
            If _getMotionFrameClock Is Nothing Then Return Nothing

            Try
                Return _getMotionFrameClock()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOControlRuntimeServices.MotionFrameClock", "TryGetMotionFrameClock", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Controls\Core\Services\DRAVOLIOControlRuntimeServices.vb", 97)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Shared and independent of any instance. The InvalidOperationException is only built to
        ''' carry the message into the diagnostic sink and is never thrown. A blank reason gets a
        ''' default message and a null diagnosticName gets a default category.
        ''' </summary>
        Friend Shared Sub ReportDroppedUiPostWithoutFallback(diagnosticName As String, reason As String)
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                New InvalidOperationException(If(String.IsNullOrWhiteSpace(reason), "UI post was dropped because no owning host dispatcher was available.", reason)),
                If(diagnosticName, "DRAVOLIOControlRuntimeServices.DroppedUiPost"),
                "ReportDroppedUiPostWithoutFallback",
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Controls\Core\Services\DRAVOLIOControlRuntimeServices.vb",
                109
            )
        End Sub

        Friend Function PostToUiThread(action As Action,
                                       Optional diagnosticName As String = Nothing) As Boolean
            ' False here means the action was not queued, either because there was nothing to run
            ' or because no posting delegate was supplied.
            If action Is Nothing Then Return False
            If _postToUiThread Is Nothing Then Return False

            Try
                ' The delegate's own Boolean is returned unchanged; if the delegate throws, the
                ' failure is reported and also yields False.
                Return _postToUiThread(action)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    If(diagnosticName, "DRAVOLIOControlRuntimeServices.PostToUiThread"),
                    "PostToUiThread",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Controls\Core\Services\DRAVOLIOControlRuntimeServices.vb",
                    127
                )
                Return False
            End Try
        End Function
    End Class
End Namespace
