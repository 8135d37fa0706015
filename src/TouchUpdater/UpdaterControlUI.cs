/*
 * Drives a software update through a single button whose caption serves as the current step:
 * "Check update", then "Download", then "Install". Clicks call into an UpdaterControl, and its
 * progress, item and install events update the caption, the button's enabled state and the text
 * blocks. The debug text block gets a line for each step started and its outcome.
 */
using System;
using System.Threading;
using System.Windows.Controls;
using System.Windows;

namespace TouchUpdater
{
    /// <summary>
    /// Interaction logic for UpdaterControlUI.xaml
    /// </summary>
    public partial class UpdaterControlUI : UserControl
    {
        /// <summary>
        /// Results of the private step methods; the caption of button1, not a field of this type,
        /// holds the actual step.
        /// </summary>
        private enum State
        {
            NO_UPDATE,
            NEED_UPDATE,
            DOWNLOAD_SUCESS,
            DOWNLOADING,
            DOWNLOAD_FAIL,
            NEED_INSTALL,
            INSTALL_FINISH,
        }

        private UpdaterControl updaterControl;
        public UpdaterControlUI(System.Windows.Threading.Dispatcher Dispatcher)
        {
            InitializeComponent();
            // Passes the caller's dispatcher to UpdaterControl, with an empty string as the second
            // argument.
            updaterControl = new UpdaterControl(Dispatcher, "");
            updaterControl.ProgressEvent += new UpdaterControl.ProgressEventHandler(updaterControl_ProgressEvent);
            updaterControl.DownloadItemEvent += new UpdaterControl.ProgressEventHandler(updaterControl_DownloadItemEvent);
            updaterControl.InstallEvent += new UpdaterControl.InstallerEventHandler(updaterControl_InstallEvent);
            // If an install is already pending, the button starts at "Install" and skips checking
            // and downloading.
            if (UpdaterControl.isNeedInstall() == UpdaterControl.UpdaterMessage.NeedInstall)
            {
                this.button1.Content = "Install";
            }
            else
            {
                this.button1.Content = "Check update";
            }
        }

        void updaterControl_InstallEvent(object sender, UpdaterControl.InstallerEventArgs e)
        {
            // Queued through BeginInvoke so that the button changes run on the UI thread.
            // Re-enabling the button ends the lockout set in button1_Click, and the caption is
            // re-read from isNeedInstall.
            Dispatcher.BeginInvoke(new ThreadStart(() =>
            {
                this.button1.IsEnabled = true;

                if (UpdaterControl.isNeedInstall() == UpdaterControl.UpdaterMessage.NeedInstall)
                {
                    this.button1.Content = "Install";
                }
                else
                {
                    this.button1.Content = "Check update";
                }
            }));
        }

        void updaterControl_DownloadItemEvent(object sender, UpdaterControl.ProgressEventArgs e)
        {
            // Switches to "Install" only on the last item, for example item 3 of 3, and only when
            // at least one installer was counted.
            if (e.TotalItem == e.CurrentItem && e.TotalInstaller > 0)
            {
                this.button1.Content = "Install";
            }
        }

        void updaterControl_ProgressEvent(object sender, UpdaterControl.ProgressEventArgs e)
        {
            // Shows the percentage as a bare number, with no "%" sign.
            textBlock1.Text = e.TransferredPercent.ToString();
        }

        private void button1_Click(object sender, RoutedEventArgs e)
        {
            // Branches on the exact caption strings, so they must match those set elsewhere in
            // this class.
            if (button1.Content.Equals("Check update"))
            {
                if (CheckUpdate() == State.NEED_UPDATE)
                    button1.Content = "Download";
            }
            else if (button1.Content.Equals("Download"))
            {
                // Download yields only DOWNLOADING or DOWNLOAD_FAIL, so the caption changes to
                // "Install" through updaterControl_DownloadItemEvent once the last item arrives.
                if (Download() == State.DOWNLOAD_SUCESS)
                    button1.Content = "Install";
            }
            else if (button1.Content.Equals("Install") && button1.IsEnabled)
            {
                // Stays disabled until updaterControl_InstallEvent runs, which blocks a second
                // Install while one is in progress.
                button1.IsEnabled = false;
                Install();
            }
        }

        private State CheckUpdate()
        {
            debugTextBlock.Text += "Start Check Update-------\n";
            if (updaterControl.GetXMLAndParser() == UpdaterControl.UpdaterMessage.NeedUpdate)
            {
                debugTextBlock.Text += "Need Update\n";
                return State.NEED_UPDATE;
            }
            else
            {
                debugTextBlock.Text += "No Update\n";
                return State.NO_UPDATE;
            }
        }

        private State Download()
        {
            debugTextBlock.Text += "Start Download-------\n";
            if (updaterControl.DownloadItem() == UpdaterControl.UpdaterMessage.Downloading)
            {
                debugTextBlock.Text += "Downloading\n";
                return State.DOWNLOADING;
            }
            else
            {
                debugTextBlock.Text += "Download Fail\n";
                return State.DOWNLOAD_FAIL;
            }
        }

        private State Install()
        {
            debugTextBlock.Text += "Start Install-------\n";
            updaterControl.Install();
            // Reports INSTALL_FINISH whatever happened inside updaterControl.Install, and
            // button1_Click ignores the result.
            return State.INSTALL_FINISH;
        }

        private void StopDownload()
        {
            debugTextBlock.Text += "Stop Download-------\n";
            updaterControl.StopDownload();
        }

        private void button2_Click(object sender, RoutedEventArgs e)
        {
            StopDownload();
        }

        private void button3_Click(object sender, RoutedEventArgs e)
        {
            // Bound to a third button that calls SortListTest on the updater directly.
            updaterControl.SortListTest();
        }
    }
}
