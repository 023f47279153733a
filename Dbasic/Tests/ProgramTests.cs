using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Dbasic.EnhancedControls;
using Xunit;

public class ProgramTests : IDisposable
{
    public ProgramTests() { Shio.Clean(); }
    public void Dispose() { Shio.Clean(); }

    static string Ini(string site, string ticker, string units, string zone, string glen)
    {
        return string.Join("\r\n", new[] { "2", site, "47.6", "-122.3", "720", ticker, units, zone, glen }) + "\r\n";
    }

    [Fact]
    public void FirstStartOpensSettingsAndLoadsSitesAndMoonPictures()
    {
        using (Shio s = new Shio())
        {
            Assert.True((bool)s.OnUi(() => s.Get<CEnhancedPanel>("_pansetting").Visible));
            Assert.Equal(9, s.Get<CEnhancedTable>("_tblsite").dataTable.Rows.Count);
            Assert.Equal("Anchorage, Alaska", s.Get<CEnhancedTable>("_tblsite").GetCell("Site", 0, true));
            Assert.Equal(30, s.Get<System.Collections.ArrayList>("_ilphase").Count);
            // The zone's offset in hours, also in a half-hour zone such as test.sh's.
            Assert.Equal(TimeZone.CurrentTimeZone.GetUtcOffset(DateTime.Now).TotalHours, double.Parse(s.Get<CEnhancedTextBox>("_txtzt").Text, System.Globalization.CultureInfo.InvariantCulture));
            Assert.False(s.Get<CEnhancedImageButton>("_buttnext").Enabled);
            Assert.True(s.Get<CEnhancedTimer>("_timerreg").Enabled);
            Assert.True(s.Get<CEnhancedTimer>("_timerbanner").Enabled);
            Assert.Contains("When online", s.Get<string>("var_banner"));
        }
    }

    [Fact]
    public void SavedSettingsAndLastDataAreRestored()
    {
        File.WriteAllText(Path.Combine(Shio.Dir, "shio.ini"), Ini("%53%65", "false", "0", "+09.00", "5"));
        File.WriteAllText(Path.Combine(Shio.Dir, "lastdata.ini"), "Seattle\r\nprediction\r\n47.6026° N, 122.3393° W\r\n2024-03-01  04:12 PST  3.10 m  High Tide\r\n");
        using (Shio s = new Shio())
        {
            Assert.False(s.Get<CEnhancedPanel>("_pansetting").Visible);
            Assert.Equal("+09.00", s.Get<CEnhancedTextBox>("_txtzt").Text);
            Assert.Equal(5m, s.Get<CEnhancedNumUpDown>("_numglen").Value);
            Assert.Equal("feet", s.Get<string>("var_unit"));
            Assert.Equal("%53%65", s.Get<string>("var_site"));
            Assert.False(s.Get<CEnhancedTimer>("_timerbanner").Enabled);
            Assert.Equal(4, s.Get<CEnhancedListBox>("_lstsmall").Items.Count);
            Assert.Equal(1, s.Get<CEnhancedListBox>("_lstlarge").Items.Count);
            Assert.True(s.Get<CEnhancedMenu>("_mnushowgoogle").Enabled);
            Assert.StartsWith(new string(' ', 20) + "Last saved data", s.Get<string>("var_banner"));
        }
    }

    [Fact]
    public void SettingsPanelUnitsAndZone()
    {
        using (Shio s = new Shio())
        {
            s.OnUi(() => { s.Get<CEnhancedPanel>("_pansetting").Visible = false; return null; });
            s.OnUi(() => { s.Main.Menu.MenuItems[0].MenuItems[4].PerformClick(); return null; });
            Assert.True(s.Get<CEnhancedPanel>("_pansetting").Visible);
            s.OnUi(() => { s.Get<CEnhancedCombo>("_cmbunits").SelectedIndex = 0; return null; });
            Assert.Equal("feet", s.Get<string>("var_unit"));
            s.OnUi(() => { s.Get<CEnhancedCombo>("_cmbunits").SelectedIndex = 1; return null; });
            Assert.Equal("meters", s.Get<string>("var_unit"));
            s.OnUi(() => { s.Get<CEnhancedTextBox>("_txtzt").Text = "-5"; s.Get<CEnhancedImageButton>("_buttpanel").GetType(); return null; });
            s.Sub("_buttpanel_click");
            Assert.Equal("-5", s.Get<string>("var_zt"));
            Assert.False(s.Get<CEnhancedPanel>("_pansetting").Visible);
        }
    }

    [Fact]
    public void SelectingASiteNamesItAndEncodesIt()
    {
        using (Shio s = new Shio())
        {
            s.Sub("_mnunewsite_click");
            CEnhancedForm select = s.Get<CEnhancedForm>("_frmselectsite");
            Assert.True(Shio.Until(() => select.Visible));
            s.OnUi(() => { s.Get<CEnhancedTable>("_tblsite").CurrentCell = new DataGridCell(1, 0); return null; });
            Assert.Equal("Boston, Massachusetts", s.Get<CEnhancedImageButton>("_buttselected").Text);
            Assert.Equal("%42%6f%73%74%6f%6e%2c%20%4d%61%73%73%61%63%68%75%73%65%74%74%73", s.Get<string>("var_site"));
            Assert.Equal("1", s.Get<string>("var_sitenum"));
            s.OnUi(() => { select.Close(); return null; });
            Assert.False(select.Visible);
            Assert.False(select.IsDisposed);
        }
    }

    [Fact]
    public void PagingWrapsAcrossTheGraph()
    {
        using (Bitmap b = new Bitmap(720, 180)) b.Save(Path.Combine(Shio.Dir, "tide.png"));
        File.WriteAllText(Path.Combine(Shio.Dir, "shio.ini"), Ini("x", "true", "1", "0", "3"));
        using (Shio s = new Shio())
        {
            Assert.True(s.Get<CEnhancedImageButton>("_buttnext").Enabled);
            string[] seen = Enumerable.Range(0, 3).Select(i => { s.Sub("_buttnext_click"); return s.Get<string>("var_imgleft"); }).ToArray();
            Assert.Equal(new[] { "-240", "-480", "0" }, seen);
            s.Sub("_buttprev_click");
            Assert.Equal("-480", s.Get<string>("var_imgleft"));
            s.Sub("_butttoday_click");
            Assert.Equal("0", s.Get<string>("var_imgleft"));
        }
    }

    [Fact]
    public void DetailsShowTheMoonAgeOfTheChosenTide()
    {
        File.WriteAllText(Path.Combine(Shio.Dir, "shio.ini"), Ini("x", "true", "1", "0", "3"));
        File.WriteAllText(Path.Combine(Shio.Dir, "lastdata.ini"), "Site\r\nline\r\n1.0° N, 2.0° E\r\n2000-01-06  18:14 UTC  1.00 m  High Tide\r\n2000-01-21  04:40 UTC  1.00 m  Low Tide\r\n");
        using (Shio s = new Shio())
        {
            s.Sub("_buttud_click");
            Assert.True(Shio.Until(() => s.Get<CEnhancedForm>("_frmdetails").Visible));
            Assert.Equal(0, s.Get<CEnhancedListBox>("_lstlarge").SelectedIndex);
            // New moon on 2000-01-06 18:14 UT: an age near zero.
            string age = s.Get<CEnhancedLabel>("_labage").Text;
            Assert.StartsWith("Moon age:\r\n", age);
            double days = double.Parse(age.Split('\n')[1].Split(' ')[0], System.Globalization.CultureInfo.InvariantCulture);
            Assert.True(days < 0.5 || days > 29.0, age);
            s.OnUi(() => { s.Get<CEnhancedListBox>("_lstlarge").SelectedIndex = 1; return null; });
            Assert.StartsWith("Moon age:\r\n14.", s.Get<CEnhancedLabel>("_labage").Text);
            // The days, on the second line that the label's 25 pixels do not hold whole, are drawn.
            using (Bitmap b = new Bitmap(70, 25))
            {
                s.OnUi(() => { s.Get<CEnhancedLabel>("_labage").DrawToBitmap(b, new Rectangle(0, 0, 70, 25)); return null; });
                Assert.True(Enumerable.Range(0, 70).Any(x => Enumerable.Range(14, 11).Any(y => b.GetPixel(x, y).ToArgb() != Color.Black.ToArgb())), "days drawn");
            }
        }
    }

    [Fact]
    public void DetailsWithoutDataAskForADownload()
    {
        using (Shio s = new Shio())
        {
            IAsyncResult r = s.Begin("_buttud_click");
            Assert.Equal("Please download tide prediction data first.", Shio.Answer("OK"));
            s.Wait(r);
            Assert.False(s.Get<CEnhancedForm>("_frmdetails").Visible);
        }
    }

    [Fact]
    public void TickerScrollsAndToggles()
    {
        using (Shio s = new Shio())
        {
            string before = s.Get<string>("var_banner");
            s.Sub("_timerbanner_tick");
            Assert.Equal(before.Substring(1) + before[0], s.Get<string>("var_banner"));
            Assert.Equal(s.Get<string>("var_banner"), s.Get<CEnhancedTextBox>("_labban").Text);
            s.Sub("_mnuticker_click");
            Assert.False(s.Get<CEnhancedTimer>("_timerbanner").Enabled);
            Assert.False(s.Get<CEnhancedMenu>("_mnuticker").Checked);
            s.Sub("_mnuticker_click");
            Assert.True(s.Get<CEnhancedTimer>("_timerbanner").Enabled);
        }
    }

    [Fact]
    public void AboutShowsVersionAndNetVersion()
    {
        using (Shio s = new Shio())
        {
            // After a modal dialog, as the reminder brings to every user, forms still open.
            IAsyncResult r = s.Begin("_timerreg_tick");
            Shio.Answer("OK");
            s.Wait(r);
            s.Sub("_mnuabout_click");
            Assert.True(Shio.Until(() => s.Get<CEnhancedForm>("_frmabout").Visible));
            string text = s.Get<CEnhancedLabel>("_lababout").Text;
            Assert.StartsWith("Shio for the Desktop\r\nVer 1.01", text);
            Assert.Contains(".NET Ver " + Environment.Version, text);
            Assert.StartsWith("Do not use", s.Get<CEnhancedLabel>("_labterm").Text);
        }
    }

    [Fact]
    public void RegistrationReminderWrongAndEmptyKeys()
    {
        using (Shio s = new Shio())
        {
            Assert.Equal(60000, s.Get<CEnhancedTimer>("_timerreg").Interval);
            IAsyncResult r = s.Begin("_timerreg_tick");
            Assert.StartsWith("Please register Shio", Shio.Answer("OK"));
            s.Wait(r);
            Assert.True(s.Get<CEnhancedTimer>("_timerreg").Enabled);

            r = s.Begin("_mnuregister_click");
            TypeIntoInputBox("not-the-key", "OK");
            Assert.Equal("Wrong registration key!", Shio.Answer("OK"));
            s.Wait(r);
            Assert.True(s.Get<CEnhancedTimer>("_timerreg").Enabled);
            Assert.True(s.Get<CEnhancedMenu>("_mnuregister").Enabled);

            r = s.Begin("_mnuregister_click");
            TypeIntoInputBox("ignored", "Cancel");
            s.Wait(r);
            Assert.False(Shio.Forms().Any(f => f.GetType().Name == "MessageBoxForm" && f.Visible));
            Assert.True(s.Get<CEnhancedTimer>("_timerreg").Enabled);
        }
    }

    static void TypeIntoInputBox(string text, string button)
    {
        Form box = null;
        Assert.True(Shio.Until(() => (box = Shio.Forms().FirstOrDefault(f => f.Text == "Registration" && f.Visible)) != null), "input box");
        box.Invoke((Action)(() =>
        {
            foreach (Control c in All(box)) if (c is TextBox) c.Text = text;
            All(box).OfType<Button>().First(b => b.Text == button).PerformClick();
        }));
    }

    static System.Collections.Generic.IEnumerable<Control> All(Control c)
    {
        foreach (Control child in c.Controls)
        {
            yield return child;
            foreach (Control grand in All(child)) yield return grand;
        }
    }

    [Fact]
    public void ExitAsksAndNoKeepsTheProgram()
    {
        using (Shio s = new Shio())
        {
            IAsyncResult r = s.Begin("_mnuexit_click");
            Assert.Equal("Sure to close Shio?", Shio.Answer("No"));
            s.Wait(r);
            Assert.True(s.Main.Visible);
            Assert.False(File.Exists(Path.Combine(Shio.Dir, "shio.ini")));
        }
    }

    [Fact]
    public void ExitWithYesSavesSettingsAndThePath()
    {
        using (Shio s = new Shio())
        {
            s.OnUi(() => { s.Get<CEnhancedCombo>("_cmbunits").SelectedIndex = 0; s.Get<CEnhancedTextBox>("_txtzt").Text = "+02.00"; return null; });
            s.Main.BeginInvoke((Action)(() => s.Main.Close()));
            Assert.Equal("Sure to close Shio?", Shio.Answer("Yes"));
            Assert.True(s.Ended(), "program ended");
            string[] ini = File.ReadAllLines(Path.Combine(Shio.Dir, "shio.ini"));
            Assert.Equal(30, ini.Length);
            Assert.Equal(new[] { "0", "", "0", "0", "", "true", "0", "+02.00", "3" }, ini.Take(9).ToArray());
            Assert.False(File.Exists(Path.Combine(Shio.Dir, "lastdata.ini")));
            Registry.Registry reg = new Registry.Registry();
            reg.RootKey(Registry.Registry.rtCurrentUser);
            Assert.Equal(Shio.Dir + "\\shio.exe", reg.GetString(@"Software\ZalroVia\Shio", "Path"));
            Assert.Null(reg.GetValue(@"Software\ZalroVia\Shio", "Owner"));
        }
    }

    [Fact]
    public void DamagedIniClosesTheProgram()
    {
        File.WriteAllText(Path.Combine(Shio.Dir, "shio.ini"), "1\r\nsite\r\n");
        using (Shio s = new Shio(false))
        {
            Assert.Equal("Initialization error. Please delete 'shio.ini' and try again.", Shio.Answer("OK"));
            Assert.True(s.Ended(), "program ended");
            Assert.Null(s.Error);
        }
    }

    [Fact]
    public void CalendarWarnsOutsideItsYearsAndKeepsTheDate()
    {
        using (Shio s = new Shio())
        {
            DateTime date = new DateTime(2030, 5, 1);
            IAsyncResult r = s.Main.BeginInvoke((Action)(() => s.Get<CEnhancedDateTime>("_calendar").Value = date));
            Assert.Equal("Tide predictions are limited to a period between 1970 and 2025.", Shio.Answer("OK"));
            s.Wait(r);
            Assert.Equal(date, s.Get<CEnhancedDateTime>("_calendar").Value);
            s.OnUi(() => s.Get<CEnhancedDateTime>("_calendar").Value = new DateTime(2020, 5, 1));
            Assert.False(Shio.Forms().Any(f => f.GetType().Name == "MessageBoxForm" && f.Visible));
        }
    }
}
