using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Dbasic;
using Dbasic.EnhancedControls;
using Xunit;

/// <summary>Starts the program as Main does (new b4p(args) on an STA thread) in this folder, with
/// a registry file of its own, and drives it through its registered subs and controls.</summary>
sealed class Shio : IDisposable
{
    public static readonly string Dir = Path.GetDirectoryName(typeof(b4p).Assembly.Location);
    public b4p P;
    public CEnhancedForm Main;
    public readonly string Registry = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".reg");
    public Exception Error;
    readonly Thread thread;

    /// <summary>Removes what earlier runs left beside the program.</summary>
    public static void Clean()
    {
        foreach (string f in new[] { "shio.ini", "lastdata.ini", "tide.png", "browser.log" })
            File.Delete(Path.Combine(Dir, f));
    }

    public Shio(bool waitForMain = true)
    {
        File.Copy(Path.Combine(Dir, "registry.txt"), Registry);
        Environment.SetEnvironmentVariable("COREDLL_REGISTRY", Registry);
        thread = new Thread(() =>
        {
            try { new b4p(new string[0]); }
            catch (Exception ex) { Error = ex; }
        });
        thread.SetApartmentState(ApartmentState.STA);
        thread.IsBackground = true;
        thread.Start();
        if (!waitForMain) return;
        Assert.True(Until(() => (Main = Forms().OfType<CEnhancedForm>().FirstOrDefault(f => f.name == "_frmmain" && f.Visible)) != null), "main form shown");
        P = (b4p)typeof(CEnhancedForm).GetField("b4p", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(Main);
    }

    /// <summary>The loopback port of the tide server stand-in; http_proxy points the program at it,
    /// and the browser stand-in is on PATH.</summary>
    public static readonly int Port = FreePort();

    static int FreePort()
    {
        System.Net.Sockets.TcpListener l = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
        l.Start();
        int port = ((System.Net.IPEndPoint)l.LocalEndpoint).Port;
        l.Stop();
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" + port);
        Environment.SetEnvironmentVariable("PATH", Path.GetFullPath(Path.Combine(Dir, "../../../../../stubs/browser")) + ":" + Environment.GetEnvironmentVariable("PATH"));
        return port;
    }

    /// <summary>Starts the tide server stand-in; disposing it stops it.</summary>
    public static IDisposable Server()
    {
        System.Diagnostics.Process p = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("mono", "TideServer.exe " + Port)
        { UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = Dir });
        Assert.StartsWith("tide server stand-in", p.StandardOutput.ReadLine());
        return new Stopper(p);
    }

    sealed class Stopper : IDisposable
    {
        readonly System.Diagnostics.Process p;
        public Stopper(System.Diagnostics.Process p) { this.p = p; }
        public void Dispose() { p.Kill(); p.WaitForExit(5000); }
    }

    public static Form[] Forms() { lock (Application.OpenForms) return Application.OpenForms.Cast<Form>().ToArray(); }

    public static bool Until(Func<bool> condition, int seconds = 10)
    {
        DateTime end = DateTime.Now.AddSeconds(seconds);
        while (DateTime.Now < end)
        {
            try { if (condition()) return true; } catch (InvalidOperationException) { }
            Thread.Sleep(20);
        }
        return false;
    }

    public bool Ended(int seconds = 10) { return thread.Join(seconds * 1000); }

    public T Get<T>(string field)
    {
        return (T)OnUi(() => typeof(b4p).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(P));
    }

    public object OnUi(Func<object> f) { return Main.Invoke(f); }

    /// <summary>Runs a sub of the program on its thread, as its events do.</summary>
    public object Sub(string name, params object[] args) { return OnUi(() => ((Delegate)P.htSubs[name]).DynamicInvoke(args)); }

    /// <summary>Starts a sub that shows a dialog; Wait ends it.</summary>
    public IAsyncResult Begin(string name, params object[] args)
    {
        return Main.BeginInvoke((Func<object>)(() => ((Delegate)P.htSubs[name]).DynamicInvoke(args)));
    }

    public void Wait(IAsyncResult r) { Assert.True(r.AsyncWaitHandle.WaitOne(10000), "sub ended"); }

    /// <summary>Waits for the program's message box and returns its text.</summary>
    public static Form Dialog(out string text)
    {
        Form box = null;
        Assert.True(Until(() => (box = Forms().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm" && f.Visible)) != null), "a message box");
        text = (string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box);
        return box;
    }

    /// <summary>Answers the program's message box with that button and returns its text.</summary>
    public static string Answer(string button)
    {
        string text;
        Form box = Dialog(out text);
        box.Invoke((Action)(() => box.Controls.OfType<Button>().First(b => b.Text == button).PerformClick()));
        Assert.True(Until(() => !box.Visible), "message box closed");
        return text;
    }

    public void Dispose()
    {
        if (thread.IsAlive && Main != null && !Main.IsDisposed)
        {
            try { Main.BeginInvoke((Action)(() => { P.quitFlag = true; Main.Close(); })); } catch (Exception) { }
        }
        Ended();
        Environment.SetEnvironmentVariable("COREDLL_REGISTRY", null);
        File.Delete(Registry);
    }
}
