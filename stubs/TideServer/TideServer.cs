// Stand-in for the tide server the program downloads its predictions from (the address in
// _getgraphurl and _gettableurl), which this machine cannot reach. Listens on 127.0.0.1 only, on the
// port its command line names; the program reaches it through http_proxy. Each answer is computed
// for the request from a plain tide model (two semidiurnal terms a station) over a small station
// table: the graph page names a picture, the picture plots the water level, the table page lists
// the station, its coordinates and the high and low waters (the model's turning points).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

/// <summary>
/// One tide station. Offset is its hours from UTC, used both ways between local and UTC times. Zone
/// is only printed in the table. M2 and S2 are amplitudes in meters, and their phases are in
/// degrees. Mean is the level the curve swings around.
/// </summary>
class Station
{
    public string Name, Zone;
    public double Lat, Lon, Offset, M2, S2, PhaseM2, PhaseS2, Mean;
    public Station(string name, double lat, double lon, double offset, string zone, double m2, double s2, double phaseM2, double phaseS2, double mean)
    {
        Name = name; Lat = lat; Lon = lon; Offset = offset; Zone = zone;
        M2 = m2; S2 = s2; PhaseM2 = phaseM2; PhaseS2 = phaseS2; Mean = mean;
    }

    /// <summary>
    /// Both phases are measured from this instant, so Level depends only on the hours elapsed since
    /// it.
    /// </summary>
    static readonly DateTime Epoch = new DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc);

    /// <summary>Water level in meters at a UTC time.</summary>
    public double Level(DateTime utc)
    {
        // Level is the sum of the mean and two cosines. The M2 term repeats every 12.4206012 hours
        // and the S2 term every 12 hours. It always stays within Mean ± (M2 + S2); for Boston that
        // is 1.55 ± 1.60, so from -0.05 to 3.15 meters.
        double h = (utc - Epoch).TotalHours;
        return Mean + M2 * Math.Cos(2 * Math.PI * h / 12.4206012 - PhaseM2 * Math.PI / 180)
                    + S2 * Math.Cos(2 * Math.PI * h / 12.0 - PhaseS2 * Math.PI / 180);
    }
}

static class TideServer
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    /// <summary>
    /// Stations are looked up by exact, case-sensitive name from the site parameter.
    /// </summary>
    static readonly Station[] Stations =
    {
        new Station("Anchorage, Alaska", 61.2383, -149.8900, -9, "AKST", 3.90, 1.10, 140, 190, 4.40),
        new Station("Boston, Massachusetts", 42.3539, -71.0503, -5, "EST", 1.38, 0.22, 110, 150, 1.55),
        new Station("Charleston, South Carolina", 32.7808, -79.9236, -5, "EST", 0.77, 0.13, 20, 45, 0.90),
        new Station("Honolulu, Hawaii", 21.3067, -157.8670, -10, "HST", 0.17, 0.06, 250, 270, 0.35),
        new Station("Key West, Florida", 24.5508, -81.8081, -5, "EST", 0.18, 0.05, 300, 320, 0.30),
        new Station("San Francisco, California", 37.8063, -122.4659, -8, "PST", 0.58, 0.13, 230, 240, 1.00),
        new Station("Seattle, Washington", 47.6026, -122.3393, -8, "PST", 1.07, 0.26, 140, 160, 2.00),
        new Station("Sydney, Australia", -33.8550, 151.2258, 10, "AEST", 0.50, 0.12, 250, 280, 0.95),
        new Station("Yokohama, Japan", 35.4500, 139.6333, 9, "JST", 0.50, 0.23, 150, 180, 1.10),
    };

    static void Main(string[] args)
    {
        // The port comes from the first argument, so a missing or non-numeric argument throws
        // before anything listens.
        TcpListener listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0], Inv));
        listener.Start();
        Console.WriteLine("tide server stand-in on 127.0.0.1:" + args[0]);
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            // The client variable is declared inside the loop body, so each queued delegate
            // captures its own connection.
            ThreadPool.QueueUserWorkItem(delegate { Serve(client); });
        }
    }

    static void Serve(TcpClient client)
    {
        using (client)
        using (NetworkStream stream = client.GetStream())
        {
            StreamReader reader = new StreamReader(stream, Encoding.ASCII);
            string requestLine = reader.ReadLine() ?? "";
            // Headers are read up to the blank line and discarded. No request body is ever read.
            for (string line = reader.ReadLine(); !string.IsNullOrEmpty(line); line = reader.ReadLine()) { }
            string[] parts = requestLine.Split(' ');
            string target = parts.Length > 1 ? parts[1] : "/";
            if (target.StartsWith("http://")) target = target.Substring(target.IndexOf('/', 7) < 0 ? target.Length : target.IndexOf('/', 7));
            string status = "200 OK", type = "text/html; charset=utf-8";
            byte[] body;
            try
            {
                body = Answer(target, ref type);
            }
            catch (Exception ex)
            {
                status = "400 Bad Request";
                type = "text/plain; charset=utf-8";
                body = Encoding.UTF8.GetBytes(ex.Message);
            }
            // Answer returns null for an unknown path or an unknown type value. The response is
            // then 404, with whatever type is current.
            if (body == null)
            {
                status = "404 Not Found";
                body = Encoding.UTF8.GetBytes("<html><body>Not found</body></html>");
            }
            // The response is sent as HTTP/1.0 with an exact length and Connection: close. The
            // using blocks close the socket once the body is written.
            byte[] head = Encoding.ASCII.GetBytes("HTTP/1.0 " + status + "\r\nContent-Type: " + type + "\r\nContent-Length: " + body.Length + "\r\nConnection: close\r\n\r\n");
            stream.Write(head, 0, head.Length);
            stream.Write(body, 0, body.Length);
        }
    }

    /// <summary>
    /// Answer returns the body, or null for not found, and changes the content type through the ref
    /// parameter only for pictures.
    /// </summary>
    static byte[] Answer(string target, ref string type)
    {
        int q = target.IndexOf('?');
        string path = q < 0 ? target : target.Substring(0, q);
        if (path == "/tide/" || path == "/tide")
            return Page("<h2>Tide stations</h2><pre>" + string.Join("\n", Array.ConvertAll(Stations, s => s.Name)) + "</pre>");
        if (path != "/tide/tideshow.cgi") return null;
        Dictionary<string, string> query = new Dictionary<string, string>();
        // Pairs are separated by ';', not '&'. Only values are unescaped. A repeated key keeps its
        // last value, and pairs without a key before '=' are skipped. With no '?', q is -1 and the
        // whole target is scanned, which yields no pairs.
        foreach (string pair in target.Substring(q + 1).Split(';'))
        {
            int eq = pair.IndexOf('=');
            if (eq > 0) query[pair.Substring(0, eq)] = Uri.UnescapeDataString(pair.Substring(eq + 1));
        }
        Station station = Array.Find(Stations, s => s.Name == Get(query, "site"));
        string kind = Get(query, "type");
        // The station check comes before any number is parsed, so an unknown or missing site gives
        // a 200 page rather than 400.
        if (station == null)
            return Page("<h2>" + WebUtility.HtmlEncode(Get(query, "site")) + "</h2><p>No such station.</p>");
        // The start is local midnight of the given day. year, month, day and glen must all parse
        // even for the graph page, because Get gives "" for a missing key and int.Parse("")
        // throws.
        DateTime localStart = new DateTime(int.Parse(Get(query, "year"), Inv), int.Parse(Get(query, "month"), Inv), int.Parse(Get(query, "day"), Inv));
        // Subtracting the offset turns local time into UTC. At offset +10, local midnight becomes
        // 14:00 UTC on the previous day.
        DateTime utcStart = DateTime.SpecifyKind(localStart.AddHours(-station.Offset), DateTimeKind.Utc);
        int days = int.Parse(Get(query, "glen"), Inv);
        bool feet = Get(query, "units") == "feet";
        if (kind == "graph")
            return Page("<h2>" + station.Name + "</h2>\n<img src=\"tideshow.cgi?" + target.Substring(q + 1).Replace("type=graph", "type=png") + "\" alt=\"Tide graph\">");
        if (kind == "png")
        {
            type = "image/png";
            // gx and gy are the picture's width and height in pixels.
            return Graph(station, utcStart, days, int.Parse(Get(query, "gx"), Inv), int.Parse(Get(query, "gy"), Inv));
        }
        if (kind == "table")
            return Page("<font size='+0'><pre><h2>" + station.Name + "</h2>\n" + Table(station, localStart, utcStart, days, feet) + "</pre></font>");
        return null;
    }

    static string Get(Dictionary<string, string> query, string key)
    {
        string value;
        return query.TryGetValue(key, out value) ? value : "";
    }

    static byte[] Page(string content)
    {
        return Encoding.UTF8.GetBytes("<html><head><title>Tide</title></head><body>\n" + content + "\n</body></html>\n");
    }

    /// <summary>The description, the coordinates and a line each high or low water.</summary>
    static string Table(Station s, DateTime localStart, DateTime utcStart, int days, bool feet)
    {
        StringBuilder sb = new StringBuilder();
        sb.Append("Predictions from " + localStart.ToString("yyyy-MM-dd", Inv) + " for " + days + " days, plain two-term model\n");
        sb.Append(Math.Abs(s.Lat).ToString("0.0000", Inv) + "° " + (s.Lat < 0 ? "S" : "N") + ", "
                + Math.Abs(s.Lon).ToString("0.0000", Inv) + "° " + (s.Lon < 0 ? "W" : "E") + "\n");
        // The level is sampled each minute. previous starts one minute before the start, so a
        // turning point in the first minute is still found.
        double previous = s.Level(utcStart.AddMinutes(-1)), current = s.Level(utcStart);
        for (int minute = 1; minute <= days * 1440; minute++)
        {
            DateTime t = utcStart.AddMinutes(minute);
            double next = s.Level(t);
            // The strict comparison with the earlier minute and the non-strict one with the later
            // minute make a flat top or bottom of equal minutes report only its first minute.
            bool high = current > previous && current >= next, low = current < previous && current <= next;
            if (high || low)
            {
                // current is the level at t minus one minute, so that minute is reported, shifted
                // to local time by adding the offset.
                DateTime local = t.AddMinutes(-1).AddHours(s.Offset);
                // 3.28084 is the number of feet in a meter. A glen of 0 or less skips the loop,
                // leaving only the two header lines.
                double height = feet ? current * 3.28084 : current;
                sb.Append(local.ToString("yyyy-MM-dd  HH:mm ", Inv) + s.Zone + "  " + height.ToString("0.00", Inv) + (feet ? " feet" : " meters") + (high ? "  High Tide\n" : "  Low Tide\n"));
            }
            previous = current;
            current = next;
        }
        return sb.ToString();
    }

    /// <summary>The water level over the days, a day each 240 pixels, on a picture of width x height.</summary>
    static byte[] Graph(Station s, DateTime utcStart, int days, int width, int height)
    {
        // A width or height of zero or less makes Bitmap throw, which Serve reports as 400.
        using (Bitmap bmp = new Bitmap(width, height))
        using (Graphics g = Graphics.FromImage(bmp))
        using (MemoryStream ms = new MemoryStream())
        {
            g.Clear(Color.SkyBlue);
            double low = s.Mean - s.M2 - s.S2, range = 2 * (s.M2 + s.S2);
            // The model's extremes are mapped to a 10-pixel margin top and bottom. With height
            // 200, the lowest level draws at y=190, the highest at 10 and Mean at 100.
            Func<double, float> y = level => (float)(height - 10 - (level - low) / range * (height - 20));
            g.DrawLine(Pens.Yellow, 0, y(s.Mean), width, y(s.Mean));
            PointF[] curve = new PointF[width];
            for (int x = 0; x < width; x++)
                curve[x] = new PointF(x, y(s.Level(utcStart.AddMinutes(x * 1440.0 / 240))));
            g.DrawLines(new Pen(Color.Blue, 2), curve);
            for (int d = 0; d <= days; d++)
            {
                g.DrawLine(Pens.Red, d * 240, 0, d * 240, height);
                // utcStart plus the offset is local midnight again, so each label is a local date.
                // Day lines at d × 240 beyond the width fall outside the picture.
                g.DrawString(utcStart.AddHours(s.Offset).AddDays(d).ToString("yyyy-MM-dd", Inv), SystemFonts.DefaultFont, Brushes.Black, d * 240 + 4, 2);
            }
            bmp.Save(ms, ImageFormat.Png);
            // ToArray copies the PNG bytes before the using blocks dispose the stream.
            return ms.ToArray();
        }
    }
}
