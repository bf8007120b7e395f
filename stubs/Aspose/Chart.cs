// Stand-in for Aspose.Chart (paid licence: not used): the members that 009 Print_Analisys_Export calls.
// Chart.BindXML takes the page's chart XML (namespace 'Aspose.Chart': SeriesCollection/Series[@ChartType,@Color,@Name]/
// DataPoints/DataPoint[@XValue,@YValues,@Color], Series/CustomAttributes[@IsBarStacked]) and Save draws the bound data
// with System.Drawing: Pie and Doughnut as a pie of the first series, Line and Area as lines, anything else as bars
// (grouped, or stacked with IsBarStacked), with a value axis, the category names and a legend.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Xml;

namespace Aspose.Chart
{
    /// <summary>No licence is read or checked: the stand-in stays unlicensed whether or not the file exists.</summary>
    public class License
    {
        /// <summary>
        /// Unlike the Aspose library, which throws when the licence file cannot be found or read,
        /// this call returns quietly for any path, including null.
        /// </summary>
        public void SetLicense(string licenseFile) { }
    }

    public class Chart
    {
        class Series
        {
            public string Name, Type;
            public Color Color;
            public List<string> X = new List<string>();
            public List<float> Y = new List<float>();
            public List<Color> Colors = new List<Color>();
        }

        public float Width = 400, Height = 300;
        float dpiX = 96, dpiY = 96;
        bool stacked;
        readonly List<Series> series = new List<Series>();

        public void SetResolution(float x, float y) { dpiX = x; dpiY = y; }

        public void BindXML(string xml)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xml);
            XmlNamespaceManager ns = new XmlNamespaceManager(doc.NameTable);
            ns.AddNamespace("c", "Aspose.Chart");
            series.Clear();
            stacked = false;
            foreach (XmlElement s in doc.SelectNodes("c:Chart/c:SeriesCollection/c:Series", ns))
            {
                Series sr = new Series { Name = s.GetAttribute("Name"), Type = s.GetAttribute("ChartType"), Color = ParseColor(s.GetAttribute("Color"), Color.Empty) };
                foreach (XmlElement p in s.SelectNodes("c:DataPoints/c:DataPoint", ns))
                {
                    float y;
                    float.TryParse(p.GetAttribute("YValues"), NumberStyles.Float, CultureInfo.CurrentCulture, out y);
                    sr.X.Add(p.GetAttribute("XValue"));
                    sr.Y.Add(float.IsNaN(y) || float.IsInfinity(y) ? 0 : y);
                    sr.Colors.Add(ParseColor(p.GetAttribute("Color"), sr.Color));
                }
                if (((XmlElement)s.SelectSingleNode("c:CustomAttributes", ns) ?? doc.CreateElement("x")).GetAttribute("IsBarStacked") == "true")
                    stacked = true;
                series.Add(sr);
            }
        }

        public void Save(Stream stream, ImageFormat format)
        {
            using (Bitmap bmp = new Bitmap(Math.Max(50, (int)Width), Math.Max(50, (int)Height)))
            {
                bmp.SetResolution(dpiX, dpiY);
                using (Graphics g = Graphics.FromImage(bmp))
                {
                    g.SmoothingMode = SmoothingMode.HighQuality;
                    g.Clear(Color.White);
                    Draw(g, bmp.Width, bmp.Height);
                }
                bmp.Save(stream, format);
            }
        }

        static Color ParseColor(string s, Color dflt)
        {
            // "#RRGGBB"; the page puts "#" before theme colours that may carry their own
            int rgb;
            if (int.TryParse(s.TrimStart('#'), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out rgb))
                return Color.FromArgb(rgb | unchecked((int)0xFF000000));
            return dflt.IsEmpty ? Color.SteelBlue : dflt;
        }

        void Draw(Graphics g, int w, int h)
        {
            float fs = Math.Max(6, h / 45f);
            using (Font font = new Font(FontFamily.GenericSansSerif, fs, GraphicsUnit.Pixel))
            {
                bool pie = series.Count > 0 && (series[0].Type == "Pie" || series[0].Type == "Doughnut");
                // legend: the series, or the points of a pie / a single series
                List<KeyValuePair<string, Color>> legend = new List<KeyValuePair<string, Color>>();
                if (pie || series.Count == 1)
                    for (int i = 0; series.Count > 0 && i < series[0].X.Count; i++) legend.Add(new KeyValuePair<string, Color>(series[0].X[i], series[0].Colors[i]));
                else
                    foreach (Series s in series) legend.Add(new KeyValuePair<string, Color>(s.Name, s.Colors.Count > 0 ? s.Colors[0] : s.Color));
                float legendW = w / 4f;
                for (int i = 0; i < legend.Count; i++)
                {
                    float y = 10 + i * (fs + 4);
                    using (Brush b = new SolidBrush(legend[i].Value)) g.FillRectangle(b, w - legendW, y, fs, fs);
                    g.DrawString(legend[i].Key, font, Brushes.Black, new RectangleF(w - legendW + fs + 4, y - 1, legendW - fs - 8, fs + 4));
                }
                RectangleF area = new RectangleF(fs * 5, 10, w - legendW - fs * 6, h - 10 - fs * 8);
                if (area.Width < 10 || area.Height < 10) return;
                if (pie) DrawPie(g, area, series[0]);
                else DrawXY(g, area, font);
            }
        }

        static void DrawPie(Graphics g, RectangleF area, Series s)
        {
            float total = 0;
            foreach (float y in s.Y) total += Math.Abs(y);
            if (total == 0) return;
            float d = Math.Min(area.Width, area.Height), start = -90;
            RectangleF r = new RectangleF(area.X + (area.Width - d) / 2, area.Y + (area.Height - d) / 2, d, d);
            for (int i = 0; i < s.Y.Count; i++)
            {
                float sweep = 360 * Math.Abs(s.Y[i]) / total;
                using (Brush b = new SolidBrush(s.Colors[i])) g.FillPie(b, r.X, r.Y, r.Width, r.Height, start, sweep);
                start += sweep;
            }
        }

        void DrawXY(Graphics g, RectangleF area, Font font)
        {
            List<string> cats = new List<string>();
            foreach (Series s in series)
                foreach (string x in s.X)
                    if (!cats.Contains(x)) cats.Add(x);
            if (cats.Count == 0) return;
            List<Series> bars = series.FindAll(s => s.Type != "Line" && s.Type != "Area");
            // value range, with stacked bars summed per category
            float min = 0, max = 0;
            foreach (string c in cats)
            {
                float pos = 0, neg = 0;
                foreach (Series s in series)
                {
                    int i = s.X.IndexOf(c);
                    if (i < 0) continue;
                    float y = s.Y[i];
                    if (stacked && bars.Contains(s)) { if (y > 0) pos += y; else neg += y; }
                    else { max = Math.Max(max, y); min = Math.Min(min, y); }
                }
                max = Math.Max(max, pos); min = Math.Min(min, neg);
            }
            if (max == min) max = min + 1;
            Func<float, float> ty = v => area.Bottom - (v - min) / (max - min) * area.Height;
            // value axis
            for (int t = 0; t <= 5; t++)
            {
                float v = min + (max - min) * t / 5, y = ty(v);
                g.DrawLine(Pens.LightGray, area.Left, y, area.Right, y);
                g.DrawString(v.ToString("0.##"), font, Brushes.Black, 2, y - font.Size / 2);
            }
            g.DrawLine(Pens.Black, area.Left, area.Top, area.Left, area.Bottom);
            g.DrawLine(Pens.Black, area.Left, ty(0), area.Right, ty(0));
            float slot = area.Width / cats.Count;
            for (int c = 0; c < cats.Count; c++)
            {
                GraphicsState st = g.Save();
                g.TranslateTransform(area.Left + slot * c + slot / 2 - font.Size / 2, area.Bottom + 4);
                g.RotateTransform(90);
                g.DrawString(cats[c], font, Brushes.Black, new RectangleF(0, -font.Size, font.Size * 7, font.Size * 2));
                g.Restore(st);
            }
            // bars
            float bw = slot * 0.8f / (stacked ? 1 : Math.Max(1, bars.Count));
            for (int c = 0; c < cats.Count; c++)
            {
                float pos = 0, neg = 0;
                for (int k = 0; k < bars.Count; k++)
                {
                    int i = bars[k].X.IndexOf(cats[c]);
                    if (i < 0) continue;
                    float y = bars[k].Y[i], from = 0;
                    if (stacked) { from = y > 0 ? pos : neg; if (y > 0) pos += y; else neg += y; }
                    float x = area.Left + slot * c + slot * 0.1f + (stacked ? 0 : k * bw);
                    float top = ty(Math.Max(from, from + y)), bottom = ty(Math.Min(from, from + y));
                    using (Brush b = new SolidBrush(bars[k].Colors[i])) g.FillRectangle(b, x, top, bw, Math.Max(1, bottom - top));
                }
            }
            // lines and areas
            foreach (Series s in series)
            {
                if (bars.Contains(s)) continue;
                List<PointF> pts = new List<PointF>();
                for (int i = 0; i < s.X.Count; i++)
                    pts.Add(new PointF(area.Left + slot * cats.IndexOf(s.X[i]) + slot / 2, ty(s.Y[i])));
                if (pts.Count < 2) continue;
                using (Pen p = new Pen(s.Color.IsEmpty ? s.Colors[0] : s.Color, 2)) g.DrawLines(p, pts.ToArray());
                if (s.Type == "Area")
                {
                    pts.Add(new PointF(pts[pts.Count - 1].X, ty(0)));
                    pts.Add(new PointF(pts[0].X, ty(0)));
                    using (Brush b = new SolidBrush(Color.FromArgb(128, s.Color.IsEmpty ? s.Colors[0] : s.Color))) g.FillPolygon(b, pts.ToArray());
                }
            }
        }
    }
}
