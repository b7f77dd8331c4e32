/*
 * Declares the chart contract: series created, removed, filled and trimmed by name or by index,
 * export to bitmap or metafile, legend-box selection and display settings. ChartFlag overrides
 * both export methods with these signatures, deciding first which flags and points are drawn, then
 * drawing the flag lines over the base output.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;

namespace Chart
{
    /// <summary>
    /// Интерфейс графика
    /// </summary>
    public interface IChart
    {
        #region Методы
        void w_Version(out Version version);
        void Invalidate();
        void CreateSeries(string name, Color col);
        void CreateSeries(CSeries[] cSeries);
        bool RemoveSeries(string name);
        bool RemoveSeries(int indexSerie);
        void RemoveAllSeries();
        bool SetVariable(string name, int index, Point[] point);
        bool SetVariable(int indexSerie, int index, Point[] point);
        bool SetVariable(string name, int index, int[] point);
        bool SetVariable(int indexSerie, int index, int[] point);
        bool Add(string name, Point[] point);
        /// <summary>
        /// Points carry an int X and a double Y; the int[] overloads take plain integers instead.
        /// </summary>
        bool Add(int indexSerie, Point[] point);
        bool Add(string name, int[] point);
        bool Add(int indexSerie, int[] point);
        int GetSeriePointCount(int index);
        int GetSeriePointCount(string name);
        int GetPointCountMax();
        void ClearSerie(string name);
        /// <summary>
        /// ChartFlag.Flag_ClearSerie calls this with its own index before clearing the flag series
        /// at that index.
        /// </summary>
        void ClearSerie(int index);
        void ClearAllSeries();
        bool DelAllSeries(int count);
        bool DelPoint(string name, int count, int index);
        bool DelPoint(int indexSerie, int count, int index);
        bool DelFirstPoint(string name, int count);
        bool DelFirstPoint(int indexSerie, int count);
        /// <summary>
        /// ChartFlag's override lets the base draw the bitmap, then draws the flag lines onto it.
        /// </summary>
        void DrawToBitmap(int width, int height, out Bitmap bmp);
        /// <summary>
        /// ChartFlag's override first passes the size through RestrictExportSize.
        /// </summary>
        void DrawToMetafile(int width, int height, EmfType emfType, out Metafile mf);
        /// <summary>
        /// Select and deselect check or uncheck the legend boxes that choose which series are drawn;
        /// disable shows a series and locks its box, enable unlocks it.
        /// </summary>
        void SelectAllSeries();
        void DeselectAllSeries();
        void SelectNeededSerie(int index);
        void DeselectNeededSerie(int index);
        void DisableNeededSerie(int index);
        void EnableNeededSerie(int index);
        #endregion Методы

        #region Свойства
        bool Smoothing { get; set; }
        bool AutoRepaint { get; set; }
        bool AxisYScale { get; set; }
        bool AxisX { get; set; }
        bool AxisYAutoRange { get; set; }
        string Inscription { get; set; }
        string AxisXUnits { get; set; }
        int Min { get; set; }
        int Max { get; set; }
        bool ShowYAxisModes { get; set; }
        /// <summary>
        /// ChartFlag paints flags in OnPaint only when this is LinePlot.
        /// </summary>
        enumChartView ChartView { get; set; }
        #endregion Свойства
    }
}
