/*
 * Exercises the chart control by painting it to a bitmap and finding pixels near a series colour,
 * and by reading its protected state through subclasses. Probe and FlagProbe expose the series,
 * legend boxes, axis labels, zoom window and the value-to-pixel mapping. Probe also feeds mouse
 * events straight to the handlers, and Stand builds proxy IDE objects for the help-file lookup.
 * Most tests paint with Shot before reading labels or mappings. They then compare label Marking
 * positions or pixel rows with values mapped by PixelX and PixelY.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using System.Reflection;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Windows.Forms;
using Chart;
using Xunit;
using ChartControl = Chart.Chart;
using Point = System.Drawing.Point;

namespace ChartTests
{
    // Reads the chart's protected state and raises the mouse events as the window does.
    class Probe : ChartControl
    {
        public List<CSeries> All => Series;
        public List<CheckBox> Boxes => CheckBox;
        public List<TextMarking> LabelsX => TextMarkingX;
        public List<TextMarking> LabelsY => TextMarkingY;
        public (int, int, double, double) Zoom => (MinZoomX, MaxZoomX, MinZoomY, MaxZoomY);
        /// <summary>
        /// Screen Y grows downward, so a value is measured up from the bottom edge less the border.
        /// MinY lands near row 375 in a 400-high chart, and each unit above it rises by YCoef
        /// pixels.
        /// </summary>
        public double PixelY(double v) => GraphicsHeight - SpForSmallBorder - (v - MinY) * YCoef;
        /// <summary>
        /// X runs left to right from the plot's left edge PixelRectWidth1, so MinX maps there and
        /// each unit adds XCoef pixels.
        /// </summary>
        public double PixelX(double v) => PixelRectWidth1 + (v - MinX) * XCoef;
        /// <summary>
        /// Raises the handlers in the order a press, drag and release would: down first when asked,
        /// then a move every time, then up. Passing neither flag gives a plain move.
        /// </summary>
        public void Mouse(MouseButtons b, int x, int y, bool down = false, bool up = false)
        {
            var e = new MouseEventArgs(b, 1, x, y, 0);
            if (down) OnMouseDown(e);
            OnMouseMove(e);
            if (up) OnMouseUp(e);
        }
    }

    /// <summary>
    /// Gives the same protected reads for the flag chart; only the X mapping is exposed, as flag
    /// levels are checked by pixel row.
    /// </summary>
    class FlagProbe : ChartFlag
    {
        public List<TextMarking> LabelsX => TextMarkingX;
        public double PixelX(double v) => PixelRectWidth1 + (v - MinX) * XCoef;
    }

    // An IDE object whose every member answers as the function says (by member name).
    class Stand<T> : RealProxy
    {
        /// <summary>
        /// Maps a method name to the value returned; property getters arrive as get_Name, as
        /// get_Count below shows.
        /// </summary>
        readonly Func<string, object> _answer;
        Stand(Func<string, object> answer) : base(typeof(T)) { _answer = answer; }
        /// <summary>
        /// Every member call on the transparent proxy is routed to Invoke, which is what lets the
        /// cast to the IDE interface T work.
        /// </summary>
        public static T Of(Func<string, object> answer) => (T)new Stand<T>(answer).GetTransparentProxy();
        public override IMessage Invoke(IMessage msg)
        {
            var call = (IMethodCallMessage)msg;
            // Returns the answer with no out arguments. Members are told apart only by name, so
            // overloads share one answer.
            return new ReturnMessage(_answer(call.MethodName), null, 0, call.LogicalCallContext, call);
        }
    }

    public class ChartTests
    {
        const int W = 600, H = 400; // plot: x from the Y labels to 450, y 25..375

        /// <summary>
        /// Every control gets the 600×400 size that the pixel ranges in the tests assume.
        /// </summary>
        static T New<T>() where T : ChartControl, new() => new T { Width = W, Height = H, Smoothing = false };

        static Bitmap Shot(IChart c)
        {
            // DrawToBitmap paints at the given size into a new bitmap. Tests that need labels or
            // coefficients call Shot even when they ignore the image.
            c.DrawToBitmap(W, H, out Bitmap bmp);
            return bmp;
        }

        // Pixels near the colour, in the plot area left of the legend unless a region is given.
        static List<Point> Pixels(Bitmap b, Color c, Rectangle? region = null)
        {
            // The default region stops at x 455, so the legend to the right of the plot and its
            // colours are not counted.
            var r = region ?? new Rectangle(0, 0, 455, H);
            var found = new List<Point>();
            for (int x = r.Left; x < r.Right; x++)
                for (int y = r.Top; y < r.Bottom; y++)
                {
                    Color p = b.GetPixel(x, y);
                    // A pixel matches when the summed R, G and B differences stay under 100, so
                    // near shades count but distinct colours do not.
                    if (Math.Abs(p.R - c.R) + Math.Abs(p.G - c.G) + Math.Abs(p.B - c.B) < 100)
                        found.Add(new Point(x, y));
                }
            return found;
        }

        static Probe WithSeries(params double[] ys)
        {
            var c = New<Probe>();
            c.CreateSeries("a", Color.Green);
            // X is the index times 10, so n values span 0 to 10(n-1); for example, four values run
            // from 0 to 30.
            c.Add("a", ys.Select((y, i) => new Chart.Point { X = i * 10, Y = y }).ToArray());
            return c;
        }

        [Fact]
        public void ANewChartDrawsItsSeriesOverTheWholePlot()
        {
            // Under auto range, values 10 to 80 fill the plot. The line should therefore reach the
            // top (y 25) and the bottom (y 375) and span most of the width up to 450.
            var c = WithSeries(10, 50, 30, 80);
            Assert.True(c.AxisYAutoRange);
            var p = Pixels(Shot(c), Color.Green);
            Assert.InRange(p.Min(q => q.Y), 24, 30); // the frame covers the end at the top corner
            Assert.InRange(p.Max(q => q.Y), 373, 376);
            Assert.InRange(p.Max(q => q.X) - p.Min(q => q.X), 350, 430);
        }

        [Fact]
        public void PointsAreAddedInsertedAndDeleted()
        {
            var c = New<Probe>();
            c.CreateSeries("a", Color.Green);
            c.CreateSeries("b", Color.Blue);
            // Plain int values get X from their position, here 0, 1 and 2.
            Assert.True(c.Add("a", new[] { 5, 6, 7 }));
            // Inserts at index 1, giving Y 5, 9, 8, 6, 7 at X 0 to 4.
            Assert.True(c.SetVariable("a", 1, new[] { 9, 8 }));
            Assert.Equal(new[] { 0, 1, 2, 3, 4 }, c.All[0].SeriesData.Select(p => p.X));
            Assert.Equal(new double[] { 5, 9, 8, 6, 7 }, c.All[0].SeriesData.Select(p => p.Y));
            // Series can also be addressed by index; explicit points keep their own X.
            Assert.True(c.Add(1, new[] { new Chart.Point { X = 0, Y = 1 }, new Chart.Point { X = 20, Y = 3 } }));
            // Inserting (10,2) between (0,1) and (20,3) gives Y 1, 2, 3.
            Assert.True(c.SetVariable("b", 1, new[] { new Chart.Point { X = 10, Y = 2 } }));
            Assert.Equal(new double[] { 1, 2, 3 }, c.All[1].SeriesData.Select(p => p.Y));
            Assert.Equal(5, c.GetPointCountMax());
            // Removes two points from index 1 (9 and 8), leaving Y 5, 6, 7 at X 0, 3, 4, as the
            // final X check bears out.
            Assert.True(c.DelPoint("a", 2, 1));
            Assert.Equal(new double[] { 5, 6, 7 }, c.All[0].SeriesData.Select(p => p.Y));
            // DelFirstPoint drops X 0 from a. DelAllSeries(1) then takes one point from each
            // series, leaving a with only X 4 and b with two points.
            Assert.True(c.DelFirstPoint("a", 1));
            Assert.True(c.DelAllSeries(1));
            Assert.Equal(1, c.GetSeriePointCount("a"));
            Assert.Equal(2, c.GetSeriePointCount(1));
            Assert.True(c.Add("a", new[] { 4 }));
            Assert.Equal(new[] { 4, 5 }, c.All[0].SeriesData.Select(p => p.X)); // X goes on past the deleted points
        }

        [Fact]
        public void SeriesAreClearedAndRemovedByNameAndIndex()
        {
            var c = WithSeries(1, 2);
            c.CreateSeries("b", Color.Blue);
            c.Add("b", new[] { 1, 2, 3 });
            // ClearSerie empties b but keeps it, so index 1 still exists with no points.
            c.ClearSerie("b");
            Assert.Equal(0, c.GetSeriePointCount(1));
            Assert.Equal(2, c.GetSeriePointCount(0));
            c.ClearAllSeries();
            Assert.Equal(0, c.GetPointCountMax());
            // Once a is removed, b moves to index 0 and its legend box moves up to the first row.
            Assert.True(c.RemoveSeries("a"));
            Assert.Equal("b", c.All.Single().Name);
            Assert.Equal(5, c.Boxes[0].Location.Y); // the legend row where CreateSeries puts the first
            // Index 3 is past the last series, so nothing is removed.
            Assert.False(c.RemoveSeries(3));
            c.RemoveAllSeries();
            Assert.Empty(c.All);
        }

        [Fact]
        public void AnUnknownNameActsOnNoSeries()
        {
            var c = WithSeries(1, 2);
            c.CreateSeries("b", Color.Blue);
            Assert.True(c.Add("b", new[] { 1 }));
            // An unknown name returns false and affects no series; the names and b's single point
            // below confirm nothing changed.
            Assert.False(c.Add("typo", new[] { 7 }));
            Assert.False(c.DelFirstPoint("typo", 1));
            Assert.False(c.RemoveSeries("typo"));
            Assert.Equal(new[] { "a", "b" }, c.All.Select(s => s.Name));
            Assert.Equal(1, c.GetSeriePointCount("b"));
        }

        [Fact]
        public void AnArrayOfSeriesReplacesTheSeries()
        {
            var c = WithSeries(1, 2, 3, 4, 5, 6, 7, 8);
            var b = new CSeries { Name = "b", Cl = Color.Magenta };
            // The array replaces a outright, and the chart keeps the passed instances, so points
            // added through the chart show up in b.SeriesData.
            c.CreateSeries(new[] { b, new CSeries { Name = "c", Cl = Color.Blue } });
            Assert.Equal(new[] { "b", "c" }, c.All.Select(s => s.Name));
            c.Add("b", new[] { new Chart.Point { X = 0, Y = 2 }, new Chart.Point { X = 5, Y = 20 }, new Chart.Point { X = 9, Y = 200 } });
            Assert.Equal(3, b.SeriesData.Count);
            // Switching to log after the data has arrived must redraw from the new series alone.
            c.AxisYScale = false;
            var p = Pixels(Shot(c), Color.Magenta);
            Assert.NotEmpty(p);
            Assert.True(p.Min(q => q.X) >= c.PixelX(0) - 1); // no stale log values drawn off the plot
        }

        [Fact]
        public void AnArrayOfSeriesWithDataTakesTheLogScale()
        {
            var c = WithSeries(1, 2);
            var b = new CSeries { Name = "b", Cl = Color.Magenta };
            b.SeriesData.AddRange(new[] { 1, 10, 100 }.Select((y, i) => new Chart.Point { X = i, Y = y }));
            // b arrives already holding 1, 10 and 100, so the log scale must be built from that
            // data without any Add, giving one label per decade.
            c.CreateSeries(new[] { b });
            c.AxisYScale = false;
            Assert.NotEmpty(Pixels(Shot(c), Color.Magenta));
            Assert.Equal(new[] { "1", "10", "100" }, c.LabelsY.Select(l => l.Text));
        }

        [Fact]
        public void HiddenSeriesAreNotDrawn()
        {
            var c = WithSeries(1, 5, 2);
            // Hiding by index, showing again with SelectAllSeries, and unchecking the legend box
            // all act on the same shown state.
            c.DeselectNeededSerie(0);
            Assert.Empty(Pixels(Shot(c), Color.Green));
            c.SelectAllSeries();
            Assert.NotEmpty(Pixels(Shot(c), Color.Green));
            c.Boxes[0].Checked = false;
            Assert.Empty(Pixels(Shot(c), Color.Green));
        }

        [Fact]
        public void SelectAllFollowsTheLegendBoxes()
        {
            var c = WithSeries(1, 5, 2);
            c.CreateSeries("b", Color.Blue);
            // The Select All box is found by its text among the chart's child controls.
            var all = c.Controls.OfType<CheckBox>().Single(b => b.Text == "Select All");
            c.Boxes[1].Checked = false;
            // Unchecking any one legend box unchecks Select All without touching the other boxes;
            // checking that box again rechecks Select All.
            Assert.False(all.Checked);
            Assert.True(c.Boxes[0].Checked);
            c.Boxes[1].Checked = true;
            Assert.True(all.Checked);
            // Setting Select All itself pushes its state to every legend box.
            all.Checked = false;
            Assert.False(c.Boxes[0].Checked || c.Boxes[1].Checked);
            all.Checked = true;
            Assert.True(c.Boxes[0].Checked && c.Boxes[1].Checked);
        }

        [Fact]
        public void LogScaleFromThePropertyAndTheRadioButtons()
        {
            var c = WithSeries(1, 10, 100, 1000);
            var log = c.Controls.OfType<RadioButton>().Single(r => r.Text == "Log10");
            var lin = c.Controls.OfType<RadioButton>().Single(r => r.Text == "Linear");
            // PerformClick goes through the radio button's click path, which must set AxisYScale
            // to false; false means log here.
            log.PerformClick();
            Assert.False(c.AxisYScale);
            Assert.True(log.Checked && !lin.Checked);
            var p = Pixels(Shot(c), Color.Green);
            Assert.Equal(new[] { "1", "10", "100", "1000" }, c.LabelsY.Select(l => l.Text));
            // Decades are evenly spaced, so the line through 1, 10, 100, 1000 is straight.
            int mid = (int)c.PixelX(15);
            // X 15 is halfway between the points at X 10 (value 10) and X 20 (value 100). On the
            // log axis the line there should therefore sit midway between the 10 and 100 label
            // markings, within 3 pixels.
            double yMid = p.Where(q => q.X == mid).Average(q => q.Y);
            Assert.InRange(yMid, (c.LabelsY[1].Marking + c.LabelsY[2].Marking) / 2 - 3, (c.LabelsY[1].Marking + c.LabelsY[2].Marking) / 2 + 3);
            lin.PerformClick();
            Assert.True(c.AxisYScale);
            // Setting the property back to log must also move the radio buttons.
            c.AxisYScale = false;
            Assert.True(log.Checked && !lin.Checked);
        }

        [Fact]
        public void LogScaleTakesValuesBelowOne()
        {
            var c = WithSeries(0.5, 5, 50);
            // 0.5 has a negative logarithm, and the line must still be drawn.
            c.AxisYScale = false;
            Assert.NotEmpty(Pixels(Shot(c), Color.Green));
        }

        [Fact]
        public void AFixedRangeUsesMinAndMax()
        {
            var c = WithSeries(0, 100, 50);
            // This auto-ranged paint happens before the fixed range is switched on. Only Max is
            // changed afterwards, and the labels read 0 to 200.
            Shot(c);
            c.AxisYAutoRange = false;
            c.Max = 200;
            var p = Pixels(Shot(c), Color.Green);
            // With a range of 0 to 200, the value 100 sits at mid-height: 375 - 350/2 = 200.
            Assert.InRange(p.Min(q => q.Y), 196, 204);
            Assert.InRange(p.Max(q => q.Y), 371, 377);
            Assert.Equal(("0", "200"), (c.LabelsY[0].Text, c.LabelsY.Last().Text)); // from the first paint
        }

        [Fact]
        public void AxisLabelsSitOnTheirValues()
        {
            var c = New<Probe>();
            c.CreateSeries("a", Color.Green);
            c.Add("a", new[] { new Chart.Point { X = 3, Y = 3 }, new Chart.Point { X = 103, Y = 103 } });
            Shot(c);
            // The data starts at 3, yet the first label is not 3, so labels fall on their own step
            // values. Each label's Marking must still lie within 1.5 pixels of where its value
            // maps.
            Assert.NotEqual("3", c.LabelsY[0].Text);
            foreach (var l in c.LabelsY)
                Assert.InRange(l.Marking - c.PixelY(double.Parse(l.Text)), -1.5, 1.5);
            Assert.NotEqual("3", c.LabelsX[0].Text);
            foreach (var l in c.LabelsX)
                Assert.InRange(l.Marking - c.PixelX(double.Parse(l.Text)), -1.5, 1.5);
        }

        [Fact]
        public void TitleAndUnitsAreDrawn()
        {
            var c = WithSeries(1, 5, 2);
            // top is the band above the plot, where the title is expected. right sits just past
            // the plot's right end near the bottom, where the X units are expected.
            Rectangle top = new Rectangle(0, 0, W, 20), right = new Rectangle(452, 360, 40, 25);
            // Nothing blue or black appears in either region before the texts are set.
            Assert.Empty(Pixels(Shot(c), Color.Blue, top));
            Assert.Empty(Pixels(Shot(c), Color.Black, right));
            c.Inscription = "Voltage";
            c.AxisXUnits = "ms";
            Assert.InRange(Pixels(Shot(c), Color.Blue, top).Average(q => q.X), 200, 260); // centred on the plot
            Assert.NotEmpty(Pixels(Shot(c), Color.Black, right));
        }

        [Fact]
        public void BarViewDrawsABarPerShownSeries()
        {
            var c = WithSeries(1, 5, 20);
            c.CreateSeries("b", Color.Blue);
            c.Add("b", new[] { 4, 4, 10 });
            c.ChartView = enumChartView.BarGraph;
            // Bars are drawn in red whatever the series colour.
            var red = Pixels(Shot(c), Color.Red);
            var columns = red.Select(q => q.X).Distinct().OrderBy(x => x).ToList();
            // Counts the runs of adjacent red columns: a gap wider than one pixel starts a new
            // bar, so exactly one gap means two bars.
            Assert.Equal(2, columns.Zip(columns.Skip(1), (a, b) => b - a).Count(d => d > 1) + 1);
            // Each bar reaches the height where the axis reads the series' last value.
            TextMarking l0 = c.LabelsY[0], l1 = c.LabelsY[1];
            // Maps a value to a pixel row by linear interpolation between the first two Y labels,
            // without using PixelY.
            double AxisY(double v) => l0.Marking + (v - double.Parse(l0.Text)) * (l1.Marking - l0.Marking) / (double.Parse(l1.Text) - double.Parse(l0.Text));
            // Series a's last value is 20 and b's is 10; the first bar is a's and the last is b's.
            Assert.InRange(red.Where(q => q.X < columns[0] + 5).Min(q => q.Y), AxisY(20) - 2, AxisY(20) + 2);
            Assert.InRange(red.Where(q => q.X > columns.Last() - 5).Min(q => q.Y), AxisY(10) - 2, AxisY(10) + 2);
        }

        [Fact]
        public void BarViewExportsAtItsOwnHeight()
        {
            var c = WithSeries(1, 5, 20);
            c.ChartView = enumChartView.BarGraph;
            // Exports at height 300 rather than the control's 400, so the bar rows must come from
            // the image's own axis.
            c.DrawToBitmap(W, 300, out Bitmap bmp);
            var red = Pixels(bmp, Color.Red, new Rectangle(0, 0, 455, 300));
            Assert.InRange(red.Max(q => q.Y), 300 - 55, 300 - 55 + 4); // from the axis of the image, not of the control
            TextMarking l0 = c.LabelsY[0], l1 = c.LabelsY[1];
            // Uses the same interpolation between the first two Y labels, here for a's last value
            // of 20.
            double top = l0.Marking + (20 - double.Parse(l0.Text)) * (l1.Marking - l0.Marking) / (double.Parse(l1.Text) - double.Parse(l0.Text));
            Assert.InRange(red.Min(q => q.Y), top - 2, top + 2);
        }

        [Fact]
        public void LeftDragZoomsAndRightDragPans()
        {
            var c = WithSeries(20, 22, 25, 24, 28, 30, 27, 26, 24, 23, 25); // labels a unit apart: a fractional step
            // The chart is hosted in a shown form and refreshed, so the drag coordinates are taken
            // from a painted layout.
            using var form = new Form { ClientSize = new Size(W, H) };
            form.Controls.Add(c);
            form.Show();
            c.Refresh();
            // The drag corners map to data (20, 28) and (60, 23). Y still comes out as 23 to 28
            // even though the drag went from 28 down to 23.
            int x0 = (int)c.PixelX(20), x1 = (int)c.PixelX(60), y0 = (int)c.PixelY(28), y1 = (int)c.PixelY(23);
            c.Mouse(MouseButtons.Left, x0, y0, down: true);
            c.Mouse(MouseButtons.Left, x1, y1, up: true);
            c.Mouse(MouseButtons.None, x1, y1);
            Assert.Equal((20, 60, 23.0, 28.0), c.Zoom);
            Shot(c);
            Assert.Equal("20", c.LabelsX[0].Text);
            Assert.Equal(("23", "28"), (c.LabelsY[0].Text, c.LabelsY.Last().Text));
            // dx is the width of 10 data units at the current zoom.
            int x = (int)c.PixelX(40), dx = (int)(c.PixelX(50) - c.PixelX(40));
            c.Mouse(MouseButtons.Right, x, 200, down: true);
            // Dragging right by 10 units moves the window 10 toward smaller X, so 20 to 60 becomes
            // 10 to 50.
            c.Mouse(MouseButtons.Right, x + dx, 200, up: true);
            Assert.Equal((10, 50), (c.Zoom.Item1, c.Zoom.Item2));
        }

        [Fact]
        public void HelpSkipsAProjectWithNoPath()
        {
            var unloaded = Stand<EnvDTE.Project>.Of(m => ""); // a solution folder or an unloaded project
            // Count answers 1, and every other Projects member returns the pathless project, whose
            // members all return an empty string.
            var projects = Stand<EnvDTE.Projects>.Of(m => m == "get_Count" ? 1 : (object)unloaded);
            var solution = Stand<EnvDTE.Solution>.Of(m => projects);
            var ide = Stand<EnvDTE._DTE>.Of(m => solution);
            // FindHelpFile is non-public, so it is reached by reflection with a list of IDE
            // objects and the help file name; the test expects null.
            var find = typeof(ChartDesigner).GetMethod("FindHelpFile", BindingFlags.NonPublic | BindingFlags.Instance);
            Assert.Null(find.Invoke(new ChartDesigner(), new object[] { new List<EnvDTE._DTE> { ide }, "ChartHelp.chm" }));
        }

        static FlagProbe WithFlags(out CFlagSeries flags)
        {
            var c = New<FlagProbe>();
            c.CreateSeries("a", Color.Green);
            c.Add("a", new[] { 1, 5, 2 });
            flags = new CFlagSeries { Name = "f", cl = Color.Orange, Visible = true };
            Assert.True(c.Flag_CreateSerie(new[] { flags }));
            c.Flag_Add(0, new[] { 100, 110, 120 }, false); // far right of the series' X 0..2
            // true marks the high level, so the flag steps up for 130 to 140 and back down for 150
            // to 160.
            c.Flag_Add(0, new[] { 130, 140 }, true);
            c.Flag_Add(0, new[] { 150, 160 }, false);
            // Amplitude is the step height as a percent of plot height, as the 10% and 30% rows
            // below show.
            c.Flag_Amplitude = 20;
            return c;
        }

        [Fact]
        public void FlagsAreSteppedLinesAtTheirPositionAndAmplitude()
        {
            var c = WithFlags(out _);
            // Rows with more than 20 orange pixels are the horizontal runs of the stepped line;
            // the vertical edges add too few pixels per row to count.
            var rows = Pixels(Shot(c), Color.Orange).GroupBy(q => q.Y).Where(g => g.Count() > 20).Select(g => g.Key).OrderBy(y => y).ToList();
            Assert.Equal(new[] { 270, 340 }, rows); // 375 - 30% and 10% of 350
            c.Flag_SetPosition(0, 50);
            c.Flag_Thickness = 3;
            rows = Pixels(Shot(c), Color.Orange).GroupBy(q => q.Y).Where(g => g.Count() > 20).Select(g => g.Key).OrderBy(y => y).ToList();
            // Position 50 puts the low level at 375 - 50% of 350 = 200, and the high level 20%
            // higher at 130. Thickness 3 widens each level to three rows.
            Assert.Equal(new[] { 129, 130, 131, 199, 200, 201 }, rows);
            c.Flag_SetColor(0, Color.Purple);
            // Recolouring leaves no orange behind.
            Assert.Empty(Pixels(Shot(c), Color.Orange));
            Assert.NotEmpty(Pixels(Shot(c), Color.Purple));
            c.Flag_SetVisible(0, false);
            Assert.Empty(Pixels(Shot(c), Color.Purple));
            // Shows the flag again before the data calls that follow.
            c.Flag_AllVisible(true);
            Assert.True(c.Flag_DelFirstPoint(0, 2));
            Assert.False(c.Flag_DelAllSeries(9));
            Assert.True(c.Flag_ClearSerie(0));
            Assert.Empty(Pixels(Shot(c), Color.Purple));
            Assert.True(c.Flag_RemoveAllSeries());
            Assert.False(c.Flag_RemoveSerie(0));
        }

        [Fact]
        public void TheFirstFlagExportHasTheFlagsTimeAxis()
        {
            var c = WithFlags(out _);
            Shot(c);
            // The X labels run from the first flag time, 100, to the last, 160, not over the
            // series' 0 to 2.
            Assert.Equal("100", c.LabelsX[0].Text);
            Assert.Equal("160", c.LabelsX.Last().Text);
            foreach (var l in c.LabelsX)
                Assert.InRange(l.Marking - c.PixelX(double.Parse(l.Text)), -1.5, 1.5);
        }

        [Fact]
        public void DrawingFlagsKeepTheirData()
        {
            var c = WithFlags(out CFlagSeries flags);
            Shot(c);
            Shot(c);
            // After two paints in a row, all seven flag times are still present and in order;
            // painting must not change the flag points.
            Assert.Equal(new[] { 100, 110, 120, 130, 140, 150, 160 }, flags.SeriesData.Select(p => p.X));
        }
    }
}
