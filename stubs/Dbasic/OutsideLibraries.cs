// Stand-ins for outside libraries the program calls and this machine lacks: System.Hardware (the
// handheld's backlight and Today screen are a device, so those calls only print what the device
// would do), ControlsExDevice.InputBox and NotifyIconNS.NotifyIcon (device mode only).
using System;
using System.Drawing;

namespace System
{
    public class Hardware
    {
        public void GCCollect() { GC.Collect(); }
        public string NetVersion { get { return Environment.Version.ToString(); } }
        public void BackLightOn() { Console.WriteLine("Hardware: backlight forced on"); }
        public void BackLightNormal() { Console.WriteLine("Hardware: backlight back to normal"); }
        public void ShowTodayScreen() { Console.WriteLine("Hardware: Today screen shown, program minimized"); }
    }
}

namespace ControlsExDevice
{
    public class InputBox
    {
        /// <summary>The text typed, "" on Cancel; x and y of -1 center the box.</summary>
        public string Show(string prompt, string title, string defaultText, int x, int y)
        {
            return Microsoft.VisualBasic.Interaction.InputBox(prompt, title, defaultText, x, y);
        }
    }
}

namespace NotifyIconNS
{
    public class NotifyIcon : IDisposable
    {
        private readonly System.Windows.Forms.NotifyIcon icon = new System.Windows.Forms.NotifyIcon();
        /// <summary>Raised with the sender {this, "Click"}, as the runtime's event handler expects.</summary>
        public event EventHandler Click;

        public NotifyIcon()
        {
            icon.Click += delegate { if (Click != null) Click(new object[] { this, "Click" }, EventArgs.Empty); };
        }

        public void Add()
        {
            icon.Icon = SystemIcons.Application;
            icon.Visible = true;
        }

        public void Dispose() { icon.Dispose(); }
    }
}
