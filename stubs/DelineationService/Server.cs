// Stands in for the outside point indexing and navigation delineation web services that 012's tools
// (IXDEZODelineate, IXDEZODelineateTopo) ask over HTTP. It answers on this machine only, from what each request asks:
//   .../PointIndexingService?pGeometry=POINT(x y)
//       -> {"output":{"ary_flowlines":[{"comid":C,"fmeasure":M}]},"status":{...}}; a point outside the covered
//          area (longitude -125..-66, latitude 24..50, in degrees) has no flowline: "output" is null and
//          status.status_message says so.
//   .../NavigationDelineationService?pStartComid=C&pStartMeasure=M&pMaxDistance=D[&optJSONPCallback=f]
//       -> {"output":{"shape":{"type":"Polygon","coordinates":[[[x,y],...]]}},"status":{...}}, wrapped as f(...)
//          when a callback is asked for. The comid names a 0.01 degree cell; the watershed is a square around the
//          cell's centre whose side grows with the distance asked for (1 km a side per 10 km, 0.5 to 20 km).
// Run: DelineationService.exe [prefix], default prefix http://127.0.0.1:8089/ ; Enter stops it.
using System;
using System.Globalization;
using System.Net;
using System.Text;
using System.Threading;

namespace DelineationService
{
    public sealed class Server : IDisposable
    {
        private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        private readonly HttpListener listener = new HttpListener();

        /// <summary>Each request's path and query, as asked.</summary>
        public readonly System.Collections.Concurrent.ConcurrentQueue<string> Requests = new System.Collections.Concurrent.ConcurrentQueue<string>();

        public Server(string prefix)
        {
            listener.Prefixes.Add(prefix);
            listener.Start();
            new Thread(Loop) { IsBackground = true }.Start();
        }

        public static int Main(string[] args)
        {
            var prefix = args.Length > 0 ? args[0] : "http://127.0.0.1:8089/";
            using (new Server(prefix))
            {
                Console.WriteLine("Answering at " + prefix + " (Enter stops).");
                Console.ReadLine();
            }
            return 0;
        }

        private void Loop()
        {
            while (listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = listener.GetContext(); } catch { return; }
                try
                {
                    Requests.Enqueue(ctx.Request.Url.PathAndQuery);
                    int status;
                    var body = Answer(ctx.Request.Url.AbsolutePath, ctx.Request.QueryString, out status);
                    var bytes = Encoding.UTF8.GetBytes(body);
                    ctx.Response.StatusCode = status;
                    ctx.Response.ContentType = "application/json";
                    ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                }
                catch { ctx.Response.StatusCode = 500; }
                finally { ctx.Response.Close(); }
            }
        }

        public static string Answer(string path, System.Collections.Specialized.NameValueCollection q, out int status)
        {
            status = 200;
            if (path.EndsWith("PointIndexingService", StringComparison.OrdinalIgnoreCase))
            {
                double x, y;
                if (!ReadPoint(q["pGeometry"], out x, out y))
                    return Status(null, 1, "pGeometry must be POINT(longitude latitude).");
                if (x < -125 || x > -66 || y < 24 || y > 50)
                    return Status(null, 1, "No flowline found near the point.");
                // Unlike a real index, which looks up a flowline near the point, this derives one
                // from the point itself. The comid packs the column and row of the point's 0.01
                // degree cell, and the measure is how far up its cell the point lies, scaled to
                // 0..100. For example, x=-90.123, y=40.456 gives col 8987, row 13045, comid
                // 898713045 and fmeasure 60.0.
                long col = (long)Math.Floor((x + 180) * 100), row = (long)Math.Floor((y + 90) * 100);
                double measure = Math.Round(((y + 90) * 100 - row) * 100, 5);
                return Status("{\"ary_flowlines\":[{\"comid\":" + (col * 100000 + row).ToString(Inv) +
                              ",\"fmeasure\":" + measure.ToString("0.0####", Inv) + "}]}", 0, null);
            }
            if (path.EndsWith("NavigationDelineationService", StringComparison.OrdinalIgnoreCase))
            {
                long comid; double dist;
                if (!long.TryParse(q["pStartComid"], NumberStyles.Integer, Inv, out comid) || comid <= 0)
                    return Wrap(q, Status(null, 1, "pStartComid is not a known flowline."));
                if (!double.TryParse(q["pMaxDistance"], NumberStyles.Float, Inv, out dist)) dist = 10;
                // This reverses the packing, so 898713045 gives the cell centre (-90.125, 40.455).
                // The value half is in degrees at 111 km per degree, so a distance of 10 gives a 1
                // km square with half = 0.0045.
                double cx = (comid / 100000) / 100.0 - 180 + 0.005, cy = (comid % 100000) / 100.0 - 90 + 0.005;
                double half = Math.Min(20, Math.Max(0.5, dist / 10)) / 2 / 111.0;
                var ring = string.Format(Inv, "[[{0},{1}],[{0},{3}],[{2},{3}],[{2},{1}],[{0},{1}]]",
                                         cx - half, cy - half, cx + half, cy + half);
                return Wrap(q, Status("{\"shape\":{\"type\":\"Polygon\",\"coordinates\":[" + ring + "]}}", 0, null));
            }
            status = 404;
            return Status(null, 1, "No such service.");
        }

        private static bool ReadPoint(string wkt, out double x, out double y)
        {
            x = y = 0;
            if (wkt == null) return false;
            var s = wkt.Trim();
            if (!s.StartsWith("POINT(", StringComparison.OrdinalIgnoreCase) || !s.EndsWith(")")) return false;
            var parts = s.Substring(6, s.Length - 7).Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            return parts.Length == 2 && double.TryParse(parts[0], NumberStyles.Float, Inv, out x)
                   && double.TryParse(parts[1], NumberStyles.Float, Inv, out y);
        }

        private static string Status(string output, int code, string message)
        {
            return "{\"output\":" + (output ?? "null") + ",\"status\":{\"status_code\":" + code +
                   ",\"status_message\":" + (message == null ? "null" : "\"" + message + "\"") + "}}";
        }

        private static string Wrap(System.Collections.Specialized.NameValueCollection q, string json)
        {
            var cb = q["optJSONPCallback"];
            return string.IsNullOrEmpty(cb) ? json : cb + "(" + json + ")";
        }

        public void Dispose() { listener.Close(); }
    }
}
