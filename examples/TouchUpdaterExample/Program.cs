using System;
using System.Windows;
using TouchUpdater;

namespace TouchUpdaterExample
{
    /// <summary>
    /// Hosts the update control in a window, as a program would.
    /// </summary>
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Window window = new Window { Title = "TouchUpdater", SizeToContent = SizeToContent.WidthAndHeight };
            window.Content = new UpdaterControlUI(window.Dispatcher);
            new Application().Run(window);
        }
    }
}
