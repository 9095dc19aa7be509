// Stand-in for the Avalon library's NotifyIcon (Avalon.Windows.Controls, AvalonLibrary.dll),
// which no registry serves: a WPF element with the members that 011's NamaAlert window calls,
// shown through Windows Forms' NotifyIcon while the element is loaded.
using System;
using System.Drawing;
using System.Windows;

namespace Avalon.Windows.Controls
{
    public class NotifyIcon : FrameworkElement
    {
        private readonly System.Windows.Forms.NotifyIcon icon = new System.Windows.Forms.NotifyIcon { Icon = SystemIcons.Application };

        public event RoutedEventHandler BalloonTipClosed;
        public event RoutedEventHandler Click;

        public NotifyIcon()
        {
            icon.BalloonTipClosed += (sender, e) => BalloonTipClosed?.Invoke(this, new RoutedEventArgs());
            icon.Click += (sender, e) => Click?.Invoke(this, new RoutedEventArgs());
            Loaded += (sender, e) => icon.Visible = true;
            Unloaded += (sender, e) => icon.Visible = false;
            Dispatcher.ShutdownStarted += (sender, e) => icon.Dispose();
        }

        public string Text
        {
            get { return icon.Text; }
            set { icon.Text = value; }
        }

        public string BalloonTipTitle
        {
            get { return icon.BalloonTipTitle; }
            set { icon.BalloonTipTitle = value; }
        }

        public string BalloonTipText
        {
            get { return icon.BalloonTipText; }
            set { icon.BalloonTipText = value; }
        }

        /// <summary>Shows the balloon for timeout milliseconds.</summary>
        public void ShowBalloonTip(int timeout)
        {
            icon.ShowBalloonTip(timeout);
        }
    }
}
