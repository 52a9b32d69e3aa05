Imports System.IO
Imports SkiaSharp
Imports Privarex.UI.Application
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports Privarex.UI.Output

Namespace Tests

    ''' <summary>
    ''' The consumer app's jobs, through the calls its MainForm makes (Privarex.UI.MinimalConsumerApp).
    ''' </summary>
    Public Class ConsumerAppTests

        ''' <summary>
        ''' Every window test runs inside a shown 1000 by 700 form with a window filling it. The
        ''' window and then the app are disposed in Finally even when the body throws, and the
        ''' window must report itself disposed afterwards.
        ''' </summary>
        Friend Shared Sub WithWindow(body As Action(Of DRAVOLIOApplication, DRAVOLIOApplicationWindow))
            Using form As New Form() With {.Width = 1000, .Height = 700}
                Dim app = DRAVOLIOApplication.Create()
                Dim window = app.CreateWindow(form, DockStyle.Fill, True, True, Nothing)
                Try
                    form.Show()
                    body(app, window)
                Finally
                    window.Dispose()
                    app.Dispose()
                End Try
                Assert.True(window.IsDisposed)
            End Using
        End Sub

        ''' <summary>
        ''' Runs a message loop until the condition holds, for at most five seconds. Under Mono,
        ''' DoEvents did not return here while the window kept repainting.
        ''' </summary>
        Friend Shared Function PumpUntil(condition As Func(Of Boolean)) As Boolean
            Dim watch = Stopwatch.StartNew()
            ' A private ApplicationContext gives the loop an exit point that the timer can call,
            ' independent of any open form.
            Using pump As New ApplicationContext(), timer As New Windows.Forms.Timer() With {.Interval = 20}
                ' Every 20 ms the tick checks the condition and the deadline; either one ends the
                ' loop through ExitThread.
                AddHandler timer.Tick, Sub() If condition() OrElse watch.ElapsedMilliseconds > 5000 Then pump.ExitThread()
                timer.Start()
                Windows.Forms.Application.Run(pump)
            End Using
            ' The condition is evaluated once more after the loop, so a timeout returns False, not
            ' True.
            Return condition()
        End Function

        <Fact>
        Public Sub PageLaysOutFullWidthItemsAndACentredEqualWidthActionGroup()
            WithWindow(
                Sub(app, window)
                    ' This button is created on its own rather than added through the window's
                    ' controls; the page layout places it.
                    Dim button = DRAVOLIOButton.Create("Click me")
                    Dim label = window.Controls.AddLabel("Output facade not exercised yet.", Nothing)
                    Dim first = window.Controls.AddButton("Read Output catalog", Nothing)
                    Dim second = window.Controls.AddButton("Export visual capture", Nothing)
                    Dim third = window.Controls.AddButton("Check PDF unsupported", Nothing)

                    Assert.True(window.Controls.LayoutPage(
                        Sub(page)
                            page.Padding(DRAVOLIOLayoutSpacing.Default)
                            page.Spacing(DRAVOLIOLayoutSpacing.Small)
                            page.FullWidth(button, DRAVOLIOSize.Default)
                            page.FullWidth(label, DRAVOLIOSize.FillWidth)
                            page.ActionGroup(Sub(actions) actions.AlignCenter().EqualItemWidth().Add(first, DRAVOLIOSize.Default).Add(second, DRAVOLIOSize.Default).Add(third, DRAVOLIOSize.Default))
                        End Sub))

                    ' Bounds are logical, so the surface's pixel width is divided by Dpi before it
                    ' is compared with them.
                    Dim width = window.SurfaceSizePx.Width / window.Dpi
                    Dim full = button.BoundsLogical
                    Assert.True(full.Left > 0.0F)
                    ' The right edge mirrors the left padding: for example, a left edge at 16 on a
                    ' width of 1000 requires a right edge at 984.
                    Assert.Equal(width - full.Left, full.Right, 0)
                    Assert.Equal(full.Width, label.BoundsLogical.Width, 1)
                    Assert.True(label.BoundsLogical.Top >= full.Bottom)
                    ' EqualItemWidth makes the first and third buttons equally wide, even though
                    ' their captions differ in length.
                    Assert.Equal(first.BoundsLogical.Width, third.BoundsLogical.Width, 1)
                    ' Centring the group means the gap from the page's left content edge to the
                    ' first button equals the gap from the last button to the right edge.
                    Assert.Equal(first.BoundsLogical.Left - full.Left, full.Right - third.BoundsLogical.Right, 0)
                End Sub)
        End Sub

        <Fact>
        Public Sub NavigatingInOtherLetterCaseKeepsTheRegisteredPageId()
            WithWindow(
                Sub(app, window)
                    window.Pages.RegisterPage("home", "Home", Sub(page) Return)
                    window.Pages.RegisterPage("settings", "Settings", Sub(page) Return)

                    ' The id is matched regardless of letter case, but CurrentPageId reports the
                    ' id as it was registered.
                    window.Pages.NavigateTo("SETTINGS")
                    Assert.Equal("settings", window.Pages.CurrentPageId)
                End Sub)
        End Sub

        <Fact>
        Public Sub ClickMeShowsASuccessToastAndADialogThatCloses()
            WithWindow(
                Sub(app, window)
                    ' On a fresh window the first toast returns 1.
                    Assert.Equal(1, window.Services.Toasts.Success("Privarex UI is working", "Consumer Test"))
                    Dim dialog = window.Services.Dialogs.Information("Dialog service is working.", "Privarex UI", "", "DRAVOLIO.Application.Dialogs", Nothing)
                    ' Either Opening or Open is accepted, since the dialog may still be in its
                    ' opening phase when this line runs.
                    Assert.Contains(dialog.State, {DRAVOLIOApplicationSurfaceState.Opening, DRAVOLIOApplicationSurfaceState.Open})
                    Assert.True(dialog.Close(DRAVOLIOApplicationCloseReason.Programmatic))
                    ' Close returns True, and the dialog may not have finished closing yet, so
                    ' Closing is accepted as well as Closed.
                    Assert.Contains(dialog.State, {DRAVOLIOApplicationSurfaceState.Closing, DRAVOLIOApplicationSurfaceState.Closed})
                End Sub)
        End Sub

        <Fact>
        Public Sub OutputCatalogSummaryComesFromTheOutputRuntime()
            ' The catalog comes from the application alone; no window is needed.
            Using app = DRAVOLIOApplication.Create()
                Dim catalog As DRAVOLIOOutputCapabilityCatalog = app.Output.GetCapabilityCatalog()
                Assert.StartsWith("Output capability catalog: ", catalog.Summary)
                ' The summary must contain the actual number of capabilities followed by " total",
                ' so it is tied to the catalog's contents.
                Assert.Contains(catalog.Capabilities.Count.ToString() & " total", catalog.Summary)
            End Using
        End Sub

        <Fact>
        Public Sub VisualCaptureExportWritesAPngOfTheButtonShowcase()
            ' A GUID in the file name keeps runs apart, and Finally deletes the file.
            Dim path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "Privarex.UI.Tests.VisualCapture." & Guid.NewGuid().ToString("N") & ".png")
            Using app = DRAVOLIOApplication.Create()
                Try
                    Dim result = app.Output.ExportVisualCapturePng(DRAVOLIOOutputTarget.File(path),
                                                                   DRAVOLIOOutputOptions.ForVisualCapture("showcase-real-buttons-light-1x", Nothing, 100, True, True))
                    Assert.True(result.Succeeded, result.Summary)
                    Dim bytes = File.ReadAllBytes(path)
                    ' The reported byte count must match the bytes actually written to disk.
                    Assert.Equal(CLng(bytes.Length), result.ContentByteCount)
                    ' The file's first eight bytes are compared with a fixed sequence.
                    Assert.Equal(New Byte() {137, 80, 78, 71, 13, 10, 26, 10}, bytes.Take(8).ToArray())
                    Using image = SKBitmap.Decode(bytes)
                        ' The decoded image must be 900 by 380 pixels for this capture.
                        Assert.Equal(900, image.Width)
                        Assert.Equal(380, image.Height)
                    End Using
                Finally
                    File.Delete(path)
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub PdfDocumentRequestIsUnsupportedAndReportsItsTarget()
            Using app = DRAVOLIOApplication.Create()
                ' A document request in PDF format, aimed at a file.
                Dim result = app.Output.Export(New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.Document, DRAVOLIOOutputFormat.Pdf, DRAVOLIOOutputTarget.File("report.pdf"), Nothing))
                Assert.Equal(DRAVOLIOOutputOperationStatus.Unsupported, result.Status)
                Assert.False(result.Succeeded)
                ' The target kind is still reported when the request is unsupported.
                Assert.Equal(DRAVOLIOOutputTargetKind.File, result.TargetKind)
            End Using
        End Sub

    End Class

End Namespace
