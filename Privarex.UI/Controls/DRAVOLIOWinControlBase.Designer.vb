Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming

Namespace Controls

    Partial Class DRAVOLIOWinControlBase

        Protected Overrides Sub Dispose(disposing As Boolean)
            If _disposed Then
                MyBase.Dispose(disposing)
                Return
            End If

            If disposing Then
                Try
                    RemoveHandler ThemeManager.CurrentChangedCore, AddressOf OnThemeManagerCurrentChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Controls\WinForms\DRAVOLIOWinControlBase.vb", 386)
                End Try
                Try
                    DetachFromParentThemeSource()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Controls\WinForms\DRAVOLIOWinControlBase.vb", 392)
                End Try
                Try
                    _themeHost.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Controls\WinForms\DRAVOLIOWinControlBase.vb", 398)
                End Try
            End If

            _disposed = True
            MyBase.Dispose(disposing)
        End Sub

        Private Sub InitializeComponent()
            SuspendLayout()
            Name = "DRAVOLIOWinControlBase"
            ResumeLayout(False)
        End Sub

    End Class

End Namespace
