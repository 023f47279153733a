using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Dbasic.EnhancedControls;
using Xunit;

/// <summary>The jobs that reach the tide server and the browser, through their stand-ins.</summary>
public class OnlineTests : IDisposable
{
    public OnlineTests() { Shio.Clean(); }
    public void Dispose() { Shio.Clean(); }

    static void Pick(Shio s, int row, DateTime day)
    {
        s.Sub("_mnunewsite_click");
        s.OnUi(() => { s.Get<CEnhancedTable>("_tblsite").CurrentCell = new System.Windows.Forms.DataGridCell(row, 0); return null; });
        s.OnUi(() => { s.Get<CEnhancedDateTime>("_calendar").Value = day; return null; });
    }

    [Fact]
    public void GetPredictionsDrawsFillsPagesAndShowsDetails()
    {
        using (Shio.Server())
        using (Shio s = new Shio())
        {
            Pick(s, 7, new DateTime(2024, 3, 1));
            s.Wait(s.Begin("_imgbuttconnect_click"));
            using (Bitmap tide = new Bitmap(Path.Combine(Shio.Dir, "tide.png"))) Assert.Equal(new Size(720, 180), tide.Size);
            string[] small = s.Get<CEnhancedListBox>("_lstsmall").Items.Cast<string>().ToArray();
            Assert.Equal("Sydney, Australia", small[0]);
            Assert.Equal("33.8550° S, 151.2258° E", small[2]);
            Assert.Equal(small.Length - 3, s.Get<CEnhancedListBox>("_lstlarge").Items.Count);
            Assert.True(small.Length > 12);
            Assert.Matches(@"^2024-03-01  \d\d:\d\d AEST  \d\.\d\d m  (High|Low) Tide$", small[3]);
            Assert.Contains("    Sydney, Australia    |", s.Get<string>("var_banner"));
            Assert.Equal("-33.855", s.Get<string>("var_lat"));
            Assert.Equal("151.2258", s.Get<string>("var_lon"));
            Assert.True(s.Get<CEnhancedImageButton>("_buttnext").Enabled && s.Get<CEnhancedMenu>("_mnushowgoogle").Enabled);
            Assert.True(s.Get<CEnhancedTimer>("_timerbanner").Enabled);

            Assert.Equal("720", s.Get<string>("var_imgwidth"));
            string[] seen = Enumerable.Range(0, 3).Select(i => { s.Sub("_buttnext_click"); return s.Get<string>("var_imgleft"); }).ToArray();
            Assert.Equal(new[] { "-240", "-480", "0" }, seen);
            // A paged graph downloaded again for one day is shown from its start and pages within it.
            s.Sub("_buttnext_click");
            s.OnUi(() => s.Get<CEnhancedNumUpDown>("_numglen").Value = 1);
            s.Wait(s.Begin("_imgbuttconnect_click"));
            Assert.Equal("0", s.Get<string>("var_imgleft"));
            s.Sub("_buttnext_click");
            Assert.Equal("0", s.Get<string>("var_imgleft"));

            s.Sub("_buttud_click");
            Assert.True(Shio.Until(() => s.Get<CEnhancedForm>("_frmdetails").Visible));
            Assert.Equal(small[3], s.Get<CEnhancedListBox>("_lstlarge").SelectedItem);
            // 2024-03-01 is near last quarter: a moon age of about 20 days.
            Assert.Matches(@"^Moon age:\r\n(19|20|21)\.\d\d days$", s.Get<CEnhancedLabel>("_labage").Text);
        }
    }

    [Fact]
    public void FeetAreAskedForWhenEnglishUnitsAreSet()
    {
        using (Shio.Server())
        using (Shio s = new Shio())
        {
            s.OnUi(() => { s.Get<CEnhancedCombo>("_cmbunits").SelectedIndex = 0; return null; });
            Pick(s, 6, new DateTime(2024, 3, 1));
            s.Wait(s.Begin("_imgbuttconnect_click"));
            Assert.EndsWith(" feet  High Tide", s.Get<CEnhancedListBox>("_lstlarge").Items.Cast<string>().First(l => l.EndsWith("High Tide")));
            Assert.Equal("47.6026", s.Get<string>("var_lat"));
            Assert.Equal("-122.3393", s.Get<string>("var_lon"));
        }
    }

    [Fact]
    public void GoogleMapsAndDownloadCabOpenTheBrowser()
    {
        File.WriteAllText(Path.Combine(Shio.Dir, "shio.ini"), "6\r\nx\r\n47.6026\r\n-122.3393\r\n720\r\ntrue\r\n1\r\n0\r\n3\r\n");
        using (Shio s = new Shio())
        {
            Assert.True(s.Get<CEnhancedMenu>("_mnushowgoogle").Enabled);
            s.OnUi(() => { s.Get<CEnhancedMenu>("_mnushowgoogle").PerformClick(); return null; });
            s.Sub("_mnuupdatecab_click");
            string log = Path.Combine(Shio.Dir, "browser.log");
            Assert.True(Shio.Until(() => File.Exists(log) && File.ReadAllLines(log).Length == 2));
            Assert.Equal(new[]
            {
                "http://maps.google.com/?q=47.6026%2C-122.3393&iwloc=addr&ie=UTF8&om=&z=15&ll=47.6026%2C-122.3393",
                "http://www.maker.example/shio/shio.cab"
            }, File.ReadAllLines(log).OrderBy(l => l.Length > 50 ? 0 : 1).ToArray());
        }
    }

    [Fact]
    public void ExitWithYesKeepsTheDownloadForTheNextStart()
    {
        string[] small;
        using (Shio.Server())
        using (Shio s = new Shio())
        {
            Pick(s, 6, new DateTime(2024, 3, 1));
            s.Wait(s.Begin("_imgbuttconnect_click"));
            small = s.Get<CEnhancedListBox>("_lstsmall").Items.Cast<string>().ToArray();
            s.Main.BeginInvoke((Action)(() => s.Main.Close()));
            Shio.Answer("Yes");
            Assert.True(s.Ended());
        }
        Assert.Equal(small, File.ReadAllLines(Path.Combine(Shio.Dir, "lastdata.ini")));
        using (Shio s = new Shio())
        {
            Assert.Equal(small, s.Get<CEnhancedListBox>("_lstsmall").Items.Cast<string>().ToArray());
            Assert.Equal("6", s.Get<string>("var_sitenum"));
            Assert.Equal("47.6026", s.Get<string>("var_lat"));
            Assert.True(s.Get<CEnhancedImageButton>("_buttnext").Enabled);
        }
    }

    [Fact]
    public void PictureCutOffMidwayStillLetsExitSaveTheSettings()
    {
        // Serves the graph page, then a picture that breaks off after its first bytes.
        TcpListener server = new TcpListener(IPAddress.Loopback, Shio.Port);
        server.Start();
        new Thread(() =>
        {
            try
            {
                for (int n = 0; ; n++)
                    using (TcpClient c = server.AcceptTcpClient())
                    {
                        StreamReader r = new StreamReader(c.GetStream());
                        while (r.ReadLine() != "") { }
                        byte[] head = Encoding.ASCII.GetBytes(n == 0 ? "HTTP/1.0 200 OK\r\nConnection: close\r\n\r\n<p><img src=\"p.png\" alt=\"\">" : "HTTP/1.1 200 OK\r\nTransfer-Encoding: chunked\r\n\r\n2000\r\n");
                        c.GetStream().Write(head, 0, head.Length);
                        if (n == 0) continue;
                        c.GetStream().Write(new byte[5000], 0, 5000);
                        Thread.Sleep(500);
                        c.LingerState = new LingerOption(true, 0);
                    }
            }
            catch (Exception) { } // the listener was stopped
        }) { IsBackground = true }.Start();
        try
        {
            using (Shio s = new Shio())
            {
                Pick(s, 6, new DateTime(2024, 3, 1));
                IAsyncResult r = s.Begin("_imgbuttconnect_click");
                Assert.StartsWith("An error occurred on sub _downloadfile.", Shio.Answer("Yes"));
                Assert.Equal("Connection error or device is offline.", Shio.Answer("OK"));
                s.Wait(r);
                s.Main.BeginInvoke((Action)(() => s.Main.Close()));
                Assert.Equal("Sure to close Shio?", Shio.Answer("Yes"));
                Assert.True(s.Ended(), "program ended");
            }
            Assert.Equal(30, File.ReadAllLines(Path.Combine(Shio.Dir, "shio.ini")).Length);
        }
        finally { server.Stop(); }
    }

    [Fact]
    public void UnknownSiteEndsInTheConnectionMessage()
    {
        File.WriteAllText(Path.Combine(Shio.Dir, "shio.ini"), "0\r\n%4e%6f%77%68%65%72%65\r\n0\r\n0\r\n720\r\ntrue\r\n1\r\n0\r\n3\r\n");
        using (Shio.Server())
        using (Shio s = new Shio())
        {
            IAsyncResult r = s.Begin("_imgbuttconnect_click");
            Assert.Equal("Connection error or device is offline.", Shio.Answer("OK"));
            s.Wait(r);
            Assert.Equal("false", s.Get<string>("var_hasdata"));
        }
    }

    [Fact]
    public void ServerNotRunningEndsInTheConnectionMessage()
    {
        using (Shio s = new Shio())
        {
            Pick(s, 6, new DateTime(2024, 3, 1));
            IAsyncResult r = s.Begin("_imgbuttconnect_click");
            Assert.Equal("Connection error or device is offline.", Shio.Answer("OK"));
            s.Wait(r);
            Assert.True(s.Get<CEnhancedTimer>("_timerbanner").Enabled);
            Assert.Empty(s.Get<CEnhancedListBox>("_lstlarge").Items);
        }
    }
}
