// Stand-in for the Chart.BarGraph library, which no package registry serves: only the members that ZalteRexWebGUI's
// TimeEntryBarChart page calls. It draws a plain bar chart with System.Drawing (libgdiplus under Mono).
namespace Chart
{
    using System;
    using System.Collections;
    using System.Drawing;
    using System.Globalization;

    public class BarGraph
    {
        private readonly Color background;
        private readonly Hashtable colors = new Hashtable();
        private string[] labels = new string[0];
        private float[] values = new float[0];

        public BarGraph(Color background) { this.background = background; }

        public int MaxLabelWidth { get; set; }
        public int VerticalTickCount { get; set; }
        public bool ShowLegend { get; set; }
        public bool ShowData { get; set; }
        public int TopBuffer { get; set; }
        public int BottomBuffer { get; set; }
        public Color FontColor { get; set; }
        public int Width { get; set; }
        public int Height { get; set; }

        public void SetColor(int index, Color color) { colors[index] = color; }

        // Labels and values are paired by position; a value that is no number counts as 0.
        public void CollectDataPoints(string[] labels, string[] values)
        {
            this.labels = labels;
            this.values = new float[labels.Length];
            for (int i = 0; i < labels.Length && i < values.Length; i++)
            {
                float v;
                float.TryParse(values[i], NumberStyles.Float, CultureInfo.InvariantCulture, out v);
                this.values[i] = v;
            }
        }

        public Bitmap Draw()
        {
            Bitmap bmp = new Bitmap(Math.Max(Width, 1), Math.Max(Height, 1));
            using (Graphics g = Graphics.FromImage(bmp))
            using (Font font = new Font(FontFamily.GenericSansSerif, 7f))
            using (Brush text = new SolidBrush(FontColor))
            using (Pen axis = new Pen(FontColor))
            {
                g.Clear(background);
                float max = 0;
                foreach (float v in values) max = Math.Max(max, v);
                if (max <= 0) max = 1;
                float left = 25, top = TopBuffer + font.Height, bottom = Height - BottomBuffer;
                float plot = Math.Max(bottom - top, 1), slot = (Width - left) / Math.Max(values.Length, 1);
                for (int t = 0; t <= VerticalTickCount && VerticalTickCount > 0; t++)
                {
                    float y = bottom - plot * t / VerticalTickCount;
                    g.DrawLine(axis, left - 3, y, left, y);
                    g.DrawString((max * t / VerticalTickCount).ToString("0.#", CultureInfo.InvariantCulture), font, text, 0, y - font.Height / 2f);
                }
                g.DrawLine(axis, left, top, left, bottom);
                g.DrawLine(axis, left, bottom, Width, bottom);
                for (int i = 0; i < values.Length; i++)
                {
                    float h = plot * values[i] / max, x = left + slot * i + slot * 0.15f;
                    using (Brush bar = new SolidBrush(colors[i] is Color ? (Color)colors[i] : Color.SteelBlue))
                        g.FillRectangle(bar, x, bottom - h, slot * 0.7f, h);
                    if (ShowData)
                        g.DrawString(values[i].ToString("0.##", CultureInfo.InvariantCulture), font, text, x, bottom - h - font.Height);
                    g.DrawString(labels[i], font, text, x, bottom + 1);
                }
            }
            return bmp;
        }
    }
}
