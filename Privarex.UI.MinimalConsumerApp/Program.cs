/*
 * Starts the app by running MainForm on the Windows Forms message loop.
 */
using System;
using System.Windows.Forms;

namespace Privarex.UI.MinimalConsumerApp
{
    internal static class Program
    {
        /// <summary>
        /// Windows Forms needs a single-threaded apartment on its UI thread.
        /// </summary>
        [STAThread]
        private static void Main()
        {
            System.Windows.Forms.Application.Run(new MainForm());
        }
    }
}
