/*
 * Hosts a DRAVOLIO application inside a WinForms window and builds a small page with one label and
 * four buttons, each exercising one library service: toasts and dialogs, the output capability
 * catalog, a PNG visual capture export, and a PDF export that is expected to be refused. The
 * constructor creates the application, then the window bound to this form, and only then calls
 * BuildUi, which relies on both fields. The three output handlers share one label and write each
 * result into it through BuildOutputStatusText. Closing the form disposes the window before the
 * application.
 */
using System;
using System.Globalization;
using System.IO;
using System.Windows.Forms;
using Privarex.UI;
using Privarex.UI.Application;
using Privarex.UI.Controls;
using Privarex.UI.Layout;
using Privarex.UI.Output;

namespace Privarex.UI.MinimalConsumerApp
{
    internal sealed class MainForm : Form
    {
        private readonly DRAVOLIOApplication _application;
        private readonly DRAVOLIOApplicationWindow _window;

        public MainForm()
        {
            Text = "Privarex UI Minimal Consumer App";
            Width = 1000;
            Height = 700;
            StartPosition = FormStartPosition.CenterScreen;

            System.Reflection.Assembly assembly = System.Reflection.Assembly.Load("Privarex.UI");
            if (assembly == null)
                throw new InvalidOperationException("Privarex UI assembly was not loaded.");

            _application = DRAVOLIOApplication.Create();
            // The window is attached to this form and docked to fill it. It must exist before
            // BuildUi runs, because every control except the first button is added through
            // _window.Controls.
            _window = _application.CreateWindow(this, DockStyle.Fill, true, true, null);
            BuildUi();
        }

        private void BuildUi()
        {
            var button = DRAVOLIOButton.Create("Click me");
            button.SetSize(DRAVOLIOSize.Default);

            // This label is shared by the three output buttons, and each click replaces its text
            // with the status of the latest operation.
            var outputLabel = _window.Controls.AddLabel("Output facade not exercised yet.", null);
            outputLabel.LabelVariant = DRAVOLIOLabelVariant.Body;
            outputLabel.TextRole = DRAVOLIOLabelTextRole.Muted;
            outputLabel.MultiLine = true;
            outputLabel.WordWrap = true;
            outputLabel.WithSize(DRAVOLIOSize.FillWidth);

            var catalogButton = _window.Controls.AddButton("Read Output catalog", null);
            var captureButton = _window.Controls.AddButton("Export visual capture", null);
            var pdfButton = _window.Controls.AddButton("Check PDF unsupported", null);

            // This button comes from DRAVOLIOButton.Create rather than _window.Controls, so it only
            // appears once the layout page places it.
            button.Click += delegate
            {
                _window.Services.Toasts.Success("Privarex UI is working", "Consumer Test");
                _window.Services.Dialogs.Information("Dialog service is working.", "Privarex UI", "", "DRAVOLIO.Application.Dialogs", null);
            };

            catalogButton.Click += delegate
            {
                // A null catalog shows as "unavailable" in the label, but the success toast is
                // still raised in either case.
                DRAVOLIOOutputCapabilityCatalog catalog = _application.Output.GetCapabilityCatalog();
                outputLabel.Text = "Output catalog: " + (catalog == null ? "unavailable" : catalog.Summary);
                _window.Services.Toasts.Success("Output catalog read through DRAVOLIOApplication.Output.", "Output consumer");
            };

            captureButton.Click += delegate
            {
                // The file name is fixed, so each export writes to the same path in the user's
                // temp folder.
                string path = Path.Combine(Path.GetTempPath(), "Privarex.UI.MinimalConsumer.VisualCapture.png");
                DRAVOLIOOutputResult result = _application.Output.ExportVisualCapturePng(
                    DRAVOLIOOutputTarget.File(path),
                    DRAVOLIOOutputOptions.ForVisualCapture("showcase-real-buttons-light-1x", null, 100, true, true));
                outputLabel.Text = BuildOutputStatusText("Visual capture", result);
                // The label has already been updated by this point, so only the toast depends on
                // Succeeded.
                if (result.Succeeded)
                {
                    _window.Services.Toasts.Success("Visual capture exported to " + path, "Output consumer");
                    return;
                }

                _window.Services.Toasts.Warning("Visual capture was not exported.", "Output consumer");
            };

            pdfButton.Click += delegate
            {
                // The request targets memory and passes no options. Unsupported is the expected
                // outcome here, so any other status, including a successful one, produces a
                // warning.
                DRAVOLIOOutputResult result = _application.Output.Export(new DRAVOLIOOutputRequest(
                    DRAVOLIOOutputArtifactKind.Document,
                    DRAVOLIOOutputFormat.Pdf,
                    DRAVOLIOOutputTarget.Memory(),
                    null));
                outputLabel.Text = BuildOutputStatusText("PDF", result);
                if (result.Status == DRAVOLIOOutputOperationStatus.Unsupported)
                {
                    _window.Services.Toasts.Success("PDF is explicitly unsupported, not falsely certified.", "Output consumer");
                    return;
                }

                _window.Services.Toasts.Warning("PDF returned an unexpected status.", "Output consumer");
            };

            // Items are placed in the order given: the first button, the label, and then the three
            // output buttons as one centred group with equal widths.
            _window.Controls.LayoutPage(delegate(DRAVOLIOApplicationLayoutPageBuilder page)
            {
                page.Padding(DRAVOLIOLayoutSpacing.Default);
                page.Spacing(DRAVOLIOLayoutSpacing.Small);
                page.FullWidth(button, DRAVOLIOSize.Default);
                page.FullWidth(outputLabel, DRAVOLIOSize.FillWidth);
                page.ActionGroup(delegate(DRAVOLIOApplicationActionGroupLayoutBuilder actions)
                {
                    actions.AlignCenter()
                        .EqualItemWidth()
                        .Add(catalogButton, DRAVOLIOSize.Default)
                        .Add(captureButton, DRAVOLIOSize.Default)
                        .Add(pdfButton, DRAVOLIOSize.Default);
                });
            });
        }

        /// <summary>
        /// Builds one status line and picks a single payload description. For example, a PDF result
        /// with status Unsupported, zero bytes, empty Content and ArtifactPath, and summary S
        /// produces "PDF: Unsupported | no payload | S".
        /// </summary>
        private static string BuildOutputStatusText(string operationName, DRAVOLIOOutputResult result)
        {
            if (result == null)
                return operationName + ": no result returned.";

            string payload;
            // Precedence is byte count, then text length, then artifact path. A result with both
            // bytes and a path reports only the bytes.
            if (result.ContentByteCount > 0)
                payload = result.ContentByteCount.ToString(CultureInfo.InvariantCulture) + " bytes";
            else if (result.Content.Length > 0)
                payload = result.Content.Length.ToString(CultureInfo.InvariantCulture) + " chars";
            else if (result.ArtifactPath.Length > 0)
                payload = result.ArtifactPath;
            else
                payload = "no payload";

            return operationName + ": " + result.Status.ToString() + " | " + payload + " | " + result.Summary;
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            // The window is disposed before the application that created it, and base.OnFormClosed
            // runs last.
            if (_window != null)
                _window.Dispose();

            if (_application != null)
                _application.Dispose();

            base.OnFormClosed(e);
        }
    }
}
