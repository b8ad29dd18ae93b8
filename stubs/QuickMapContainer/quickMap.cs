// Stand-in for QuickMapContainer.quickMap, the in-house map renderer behind MapGenerator that is not to be had here:
// only RequestMaps and SetMapSetting. It draws each record's _GEOM (WKT) of a JFL onto a blank white JPG named
// <_FOID><SUFFIX>.JPG in the given folder; ZOOM is the ground width (in the geometry's units) shown across the map.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace QuickMapContainer
{
    public class quickMap
    {
        readonly Dictionary<string, string> _settings = new Dictionary<string, string>();

        public void SetMapSetting(string sSetting, string sVal) => _settings[sSetting] = sVal;

        string Setting(string key) => _settings.TryGetValue(key, out var v) ? v : "";

        /// <summary>A field of a JFL line, written key:"value" (the key may be quoted).</summary>
        static string Field(string line, string key)
        {
            var m = Regex.Match(line, "(?:^|[{,])\\s*\"?" + Regex.Escape(key) + "\"?\\s*:\\s*\"([^\"]*)\"");
            return m.Success ? m.Groups[1].Value : "";
        }

        /// <summary>The coordinate lists of a WKT: one per innermost bracket (a point, a line, a ring).</summary>
        static List<PointF[]> Parts(string wkt) =>
            Regex.Matches(wkt, "\\(([^()]*)\\)").Cast<Match>().Select(m => m.Groups[1].Value.Split(',')
                .Select(t => t.Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                .Where(c => c.Length >= 2)
                .Select(c => new PointF(float.Parse(c[0], CultureInfo.InvariantCulture), float.Parse(c[1], CultureInfo.InvariantCulture)))
                .ToArray()).Where(a => a.Length > 0).ToList();

        public bool RequestMaps(string sJFL, string sFolder, int iWid, int iHgt)
        {
            double.TryParse(Setting("ZOOM"), NumberStyles.Float, CultureInfo.InvariantCulture, out double zoom);
            Directory.CreateDirectory(sFolder);
            foreach (string line in File.ReadAllLines(sJFL))
            {
                string foid = Field(line, "_FOID"), geom = Field(line, "_GEOM").Trim().ToUpperInvariant();
                var parts = Parts(geom);
                if (foid == "" || parts.Count == 0) continue;
                var all = parts.SelectMany(p => p).ToList();
                float minX = all.Min(p => p.X), maxX = all.Max(p => p.X), minY = all.Min(p => p.Y), maxY = all.Max(p => p.Y);
                double span = zoom > 0 ? zoom : Math.Max(Math.Max(maxX - minX, (maxY - minY) * iWid / (double)iHgt) * 1.2, 1);
                double scale = iWid / span, cx = (minX + maxX) / 2.0, cy = (minY + maxY) / 2.0;
                Func<PointF, PointF> toPixel = p => new PointF((float)(iWid / 2.0 + (p.X - cx) * scale), (float)(iHgt / 2.0 - (p.Y - cy) * scale));
                using (var bmp = new Bitmap(iWid, iHgt))
                using (var g = Graphics.FromImage(bmp))
                using (var pen = new Pen(Color.Red, 3))
                {
                    g.Clear(Color.White);
                    foreach (var part in parts.Select(p => p.Select(toPixel).ToArray()))
                    {
                        if (geom.StartsWith("POLYGON") || geom.StartsWith("MULTIPOLYGON")) g.DrawPolygon(pen, part);
                        else if (part.Length > 1 && !geom.Contains("POINT")) g.DrawLines(pen, part);
                        else foreach (var p in part) g.FillEllipse(Brushes.Red, p.X - 6, p.Y - 6, 12, 12);
                    }
                    using (var fs = File.Create(Path.Combine(sFolder, foid + Setting("SUFFIX") + ".JPG"))) bmp.Save(fs, ImageFormat.Jpeg);
                }
            }
            return true;
        }
    }
}
