using System;
using System.Windows.Forms;

namespace Privarex.UI.MinimalConsumerApp
{
    internal static class Program
    {
        [STAThread]
        private static void Main()
        {
            Application.Run(new MainForm());
        }
    }
}
