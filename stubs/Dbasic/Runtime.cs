// Stand-in for the runtime classes the program is compiled with (namespace Dbasic): outside code
// this machine lacks, replaced by a small working version over Windows Forms. Only what b4p.cs calls.
using System;
using System.Collections;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Text;

namespace Dbasic
{
    public interface IStream
    {
        void Close();
    }

    public interface IEnhancedControl
    {
        void AddRunTimeEvent(string eventName, string subName);
    }

    public class CStreamRandom : FileStream, IStream
    {
        public CStreamRandom(string path, FileMode mode, FileAccess access) : base(path, mode, access) { }
    }

    public class CStreamWriter : StreamWriter, IStream
    {
        public CStreamWriter(string path, bool append, Encoding encoding) : base(path, append, encoding) { }
    }

    public class CStreamReader : StreamReader, IStream
    {
        public CStreamReader(string path, Encoding encoding) : base(path, encoding) { }
    }

    /// <summary>An exponent: x * new DDouble(n) is x to the power n.</summary>
    public class DDouble
    {
        private readonly double exponent;
        public DDouble(double exponent) { this.exponent = exponent; }
        public static double operator *(double x, DDouble n) { return Math.Pow(x, n.exponent); }
    }

    public class CCompareNumbers { }

    public class Other
    {
        private readonly b4p b4p;
        public Other(b4p b4p) { this.b4p = b4p; }

        public void Shell(string file, string args)
        {
            Process.Start(new ProcessStartInfo(file, args) { UseShellExecute = false });
        }

        /// <summary>A Bitmap passes through; a string names a picture file in b4pdir, read without
        /// keeping the file open.</summary>
        public Bitmap GetBitmapFromString(object picture)
        {
            if (picture is Bitmap) return (Bitmap)picture;
            using (MemoryStream ms = new MemoryStream(File.ReadAllBytes(Path.Combine(b4p.b4pdir, (string)picture))))
            using (Image img = Image.FromStream(ms))
                return new Bitmap(img);
        }

        public Bitmap GetBitmapFromResource(string name)
        {
            using (Stream s = Assembly.GetExecutingAssembly().GetManifestResourceStream(name))
            using (Image img = Image.FromStream(s))
                return new Bitmap(img);
        }

        public string SubString(string s, int start, int count) { return s.Substring(start, count); }

        public long DateTimeParse(string s, string format) { return DateTime.ParseExact(s, format, b4p.cul).Ticks; }

        public string GetStringFromObject(object o) { return o == null ? "" : o.ToString(); }
    }

    /// <summary>Names the library objects and carries their events to the program's subs.</summary>
    public class CEnhancedObject
    {
        private readonly b4p b4p;
        public Hashtable htShemotAzamim = new Hashtable();
        private readonly Hashtable routes = new Hashtable();

        public CEnhancedObject(b4p b4p) { this.b4p = b4p; }

        /// <summary>The handler for library objects' events: sender is {object, "EventName"}.</summary>
        public void MetapelEruim(object sender, EventArgs e)
        {
            object[] pair = (object[])sender;
            string name = (string)htShemotAzamim[pair[0]];
            if (name == null) return;
            string eventName = ((string)pair[1]).ToLower(b4p.cul);
            string sub = (string)routes[name + "_" + eventName] ?? name + "_" + eventName;
            Sub.Run(b4p, name, sub);
        }

        public void AddRunTimeEvent(object obj, string name, string eventName, string subName)
        {
            routes[name + "_" + eventName.ToLower(b4p.cul)] = subName;
            EventInfo ev = obj.GetType().GetEvent(eventName, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
            if (ev != null && !htShemotAzamim.Contains(obj)) htShemotAzamim.Add(obj, name);
            if (ev != null) ev.AddEventHandler(obj, new EventHandler(MetapelEruim));
        }
    }

    /// <summary>Calls a sub of the program by its name, as the program's own calls do.</summary>
    internal static class Sub
    {
        public static void Run(b4p b4p, string sender, string subName, params string[] args)
        {
            Delegate d = b4p.htSubs[subName] as Delegate;
            if (d == null) return;
            object[] pass = new object[d.Method.GetParameters().Length];
            for (int i = 0; i < pass.Length; i++) pass[i] = i < args.Length ? args[i] : "";
            b4p.sender = sender;
            try
            {
                d.DynamicInvoke(pass);
            }
            catch (TargetInvocationException ex)
            {
                b4p.ShowError(ex.InnerException, subName);
            }
        }
    }
}
