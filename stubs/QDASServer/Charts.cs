// Stand-in for the Q-DAS web service: the statistics of a characteristic's values and its charts,
// drawn with System.Drawing and sent as <Graphic><Image Format=".." Width=".." Height="..">base64
// of the image</Image></Graphic>. Output formats: 0 BMP, 1 PNG, 2 JPEG. Graphics: 3100 value
// chart, 3300 histogram, 5203 form sheet (figures and value chart), 7100 box plot, 7210
// capability (Cp and Cpk against 1.33).
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace QDASServerStandIn
{
    class Stats
    {
        public readonly int N, Below, Above;
        public readonly double Mean, Sd, Cp, Cpk, Min, Max;

        public Stats(Char c, double[] v)
        {
            N = v.Length;
            Mean = N == 0 ? double.NaN : v.Average();
            Sd = N < 2 ? double.NaN : Math.Sqrt(v.Sum(x => (x - Mean) * (x - Mean)) / (N - 1));
            Min = N == 0 ? double.NaN : v.Min();
            Max = N == 0 ? double.NaN : v.Max();
            Below = c.Lower.HasValue ? v.Count(x => x < c.Lower) : 0;
            Above = c.Upper.HasValue ? v.Count(x => x > c.Upper) : 0;
            Cp = c.Lower.HasValue && c.Upper.HasValue ? (c.Upper.Value - c.Lower.Value) / (6 * Sd) : double.NaN;
            Cpk = Math.Min(c.Upper.HasValue ? (c.Upper.Value - Mean) / (3 * Sd) : double.PositiveInfinity, c.Lower.HasValue ? (Mean - c.Lower.Value) / (3 * Sd) : double.PositiveInfinity);
            if (double.IsInfinity(Cpk) && !(Sd == 0)) Cpk = double.NaN;
        }

        public static string Format(double d) => double.IsNaN(d) ? "" : d.ToString("0.####", CultureInfo.InvariantCulture);
    }

    static class Charts
    {
        static readonly Font Font = new Font(FontFamily.GenericSansSerif, 9f);
        static readonly Pen Limit = new Pen(Color.Red, 2), Nominal = new Pen(Color.Green), Data = new Pen(Color.Navy, 1.5f), MeanPen = new Pen(Color.Blue) { DashPattern = new[] { 4f, 3f } };

        public static string Render(int id, Part part, Char c, double[] v, int width, int height, int format)
        {
            ImageFormat imageFormat = format == 0 ? ImageFormat.Bmp : format == 1 ? ImageFormat.Png : format == 2 ? ImageFormat.Jpeg : null;
            if (imageFormat == null || width < 50 || height < 50 || !new[] { 3100, 3300, 5203, 7100, 7210 }.Contains(id)) return null;
            var st = new Stats(c, v);
            using (var bmp = new Bitmap(width, height))
            using (Graphics g = Graphics.FromImage(bmp))
            {
                g.Clear(Color.White);
                g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
                var area = new Rectangle(50, 25, width - 65, height - 55);
                g.DrawString((string)c.Data.Attribute("K2002") + " (" + (string)part.Data.Attribute("K1001") + ")", Font, Brushes.Black, 5, 5);
                switch (id)
                {
                    case 3100: ValueChart(g, area, c, v, st); break;
                    case 3300: Histogram(g, area, c, v); break;
                    case 5203:
                        string[] lines =
                        {
                            "Part: " + (string)part.Data.Attribute("K1001") + " " + (string)part.Data.Attribute("K1002"),
                            "Characteristic: " + (string)c.Data.Attribute("K2001") + " " + (string)c.Data.Attribute("K2002"),
                            "Nominal: " + c.Nominal + "   Lower limit: " + c.Lower + "   Upper limit: " + c.Upper,
                            "n: " + st.N + "   Mean: " + Stats.Format(st.Mean) + "   s: " + Stats.Format(st.Sd),
                            "Cp: " + Stats.Format(st.Cp) + "   Cpk: " + Stats.Format(st.Cpk) + "   Below: " + st.Below + "   Above: " + st.Above
                        };
                        for (int i = 0; i < lines.Length; i++) g.DrawString(lines[i], Font, Brushes.Black, 10, 30 + 18 * i);
                        ValueChart(g, new Rectangle(area.X, 30 + 18 * lines.Length + 10, area.Width, area.Bottom - (30 + 18 * lines.Length + 10)), c, v, st);
                        break;
                    case 7100: BoxPlot(g, area, c, v); break;
                    case 7210: Capability(g, area, st); break;
                }
                var bytes = new MemoryStream();
                bmp.Save(bytes, imageFormat);
                return new XElement("Graphic", new XElement("Image", new XAttribute("Format", imageFormat.ToString().ToLowerInvariant()),
                    new XAttribute("Width", width), new XAttribute("Height", height), Convert.ToBase64String(bytes.ToArray()))).ToString(SaveOptions.DisableFormatting);
            }
        }

        /// <summary>The value range to show: the values and the limits, with a margin.</summary>
        static Func<double, float> Scale(double[] v, Char c, float from, float to)
        {
            var all = v.Concat(new[] { c.Lower, c.Upper, c.Nominal }.Where(x => x.HasValue).Select(x => x.Value)).DefaultIfEmpty(0).ToArray();
            double lo = all.Min(), hi = all.Max(), pad = hi > lo ? (hi - lo) * 0.1 : 1;
            lo -= pad; hi += pad;
            return x => (float)(from + (x - lo) / (hi - lo) * (to - from));
        }

        static void Limits(Graphics g, Rectangle a, Char c, Func<double, float> y, bool vertical)
        {
            foreach (var line in new[] { Tuple.Create(c.Lower, Limit, "LSL"), Tuple.Create(c.Upper, Limit, "USL"), Tuple.Create(c.Nominal, Nominal, "Nom") }.Where(t => t.Item1.HasValue))
            {
                float p = y(line.Item1.Value), shift = line.Item2 == Nominal ? 13 : 0;
                if (vertical) { g.DrawLine(line.Item2, p, a.Top, p, a.Bottom); g.DrawString(line.Item3, Font, Brushes.Black, p - 10, a.Bottom + 3 + shift); }
                else { g.DrawLine(line.Item2, a.Left, p, a.Right, p); g.DrawString(line.Item3, Font, Brushes.Black, 5, p - 7 + shift); }
            }
        }

        static void ValueChart(Graphics g, Rectangle a, Char c, double[] v, Stats st)
        {
            g.DrawRectangle(Pens.Gray, a);
            var y = Scale(v, c, a.Bottom, a.Top);
            Limits(g, a, c, y, false);
            if (v.Length == 0) return;
            g.DrawLine(MeanPen, a.Left, y(st.Mean), a.Right, y(st.Mean));
            var points = v.Select((x, i) => new PointF(a.Left + (i + 0.5f) * a.Width / v.Length, y(x))).ToArray();
            if (points.Length > 1) g.DrawLines(Data, points);
            for (int i = 0; i < points.Length; i++)
                g.FillEllipse(v[i] < c.Lower || v[i] > c.Upper ? Brushes.Red : Brushes.Navy, points[i].X - 3, points[i].Y - 3, 6, 6);
        }

        static void Histogram(Graphics g, Rectangle a, Char c, double[] v)
        {
            g.DrawRectangle(Pens.Gray, a);
            var x = Scale(v, c, a.Left, a.Right);
            Limits(g, a, c, x, true);
            if (v.Length == 0) return;
            int bins = Math.Max(5, (int)Math.Ceiling(Math.Sqrt(v.Length)));
            double lo = v.Min(), width = (v.Max() - lo) / bins;
            int[] counts = new int[bins];
            foreach (double d in v) counts[width > 0 ? Math.Min(bins - 1, (int)((d - lo) / width)) : 0]++;
            for (int i = 0; i < bins; i++)
            {
                float left = x(lo + i * width), right = width > 0 ? x(lo + (i + 1) * width) : left + 8, h = (float)counts[i] / counts.Max() * (a.Height - 10);
                g.FillRectangle(Brushes.SteelBlue, left, a.Bottom - h, Math.Max(1, right - left - 1), h);
            }
        }

        static void BoxPlot(Graphics g, Rectangle a, Char c, double[] v)
        {
            g.DrawRectangle(Pens.Gray, a);
            var y = Scale(v, c, a.Bottom, a.Top);
            Limits(g, a, c, y, false);
            if (v.Length == 0) return;
            double[] s = v.OrderBy(d => d).ToArray();
            Func<double, double> q = p => { double i = p * (s.Length - 1); int k = (int)i; return k + 1 < s.Length ? s[k] + (i - k) * (s[k + 1] - s[k]) : s[k]; };
            float mid = a.Left + a.Width / 2f, half = a.Width / 6f;
            g.DrawLine(Pens.Black, mid, y(s[0]), mid, y(s[s.Length - 1]));
            g.FillRectangle(Brushes.LightSteelBlue, mid - half, y(q(0.75)), 2 * half, Math.Max(1, y(q(0.25)) - y(q(0.75))));
            g.DrawRectangle(Pens.Black, mid - half, y(q(0.75)), 2 * half, Math.Max(1, y(q(0.25)) - y(q(0.75))));
            g.DrawLine(Data, mid - half, y(q(0.5)), mid + half, y(q(0.5)));
            foreach (double end in new[] { s[0], s[s.Length - 1] }) g.DrawLine(Pens.Black, mid - half / 2, y(end), mid + half / 2, y(end));
        }

        static void Capability(Graphics g, Rectangle a, Stats st)
        {
            g.DrawRectangle(Pens.Gray, a);
            double top = Math.Max(2, new[] { st.Cp, st.Cpk }.Where(d => !double.IsNaN(d) && !double.IsInfinity(d)).DefaultIfEmpty(0).Max() * 1.2);
            Func<double, float> x = d => a.Left + (float)(Math.Max(0, Math.Min(d, top)) / top * a.Width);
            var bars = new[] { Tuple.Create("Cp", st.Cp), Tuple.Create("Cpk", st.Cpk) };
            for (int i = 0; i < bars.Length; i++)
            {
                double d = bars[i].Item2;
                float y0 = a.Top + a.Height * (0.15f + 0.45f * i), h = a.Height * 0.3f;
                g.DrawString(bars[i].Item1, Font, Brushes.Black, 5, y0 + h / 2 - 7);
                if (!double.IsNaN(d)) g.FillRectangle(d >= 1.33 ? Brushes.SeaGreen : d >= 1 ? Brushes.Orange : Brushes.Firebrick, a.Left, y0, x(d) - a.Left, h);
                g.DrawString(Stats.Format(d), Font, Brushes.Black, Math.Min(x(d) + 3, a.Right - 40), y0 + h / 2 - 7);
            }
            g.DrawLine(Limit, x(1.33), a.Top, x(1.33), a.Bottom);
            g.DrawString("1.33", Font, Brushes.Black, x(1.33) - 12, a.Bottom + 3);
        }
    }
}
