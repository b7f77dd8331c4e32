/*
 * Declares the flag-series contract that ChartFlag implements: flag series are added, removed,
 * cleared, filled with X positions sharing one up or down state, trimmed from the front, and
 * styled per series.
 */
using System.Drawing;

namespace Chart
{
    /// <summary>
    /// Интерфейс работы с одомандами
    /// </summary>
    public interface IFlags
    {
        #region Методы
        bool Flag_CreateSerie(CFlagSeries[] FlagSEries);
        bool Flag_RemoveSerie(int index);
        bool Flag_RemoveAllSeries();
        bool Flag_ClearSerie(int index);
        bool Flag_ClearAllSeries();
        /// <summary>
        /// Every X in one call gets the same value.
        /// </summary>
        bool Flag_Add(int index, int[] x, bool value);
        bool Flag_DelFirstPoint(int index, int count);
        bool Flag_DelAllSeries(int count);
        bool Flag_SetPosition(int index, double value);
        bool Flag_SetVisible(int index, bool flag);
        bool Flag_AllVisible(bool flag);
        bool Flag_SetColor(int index, Color color);
        #endregion Методы

        #region Свойства
        double Flag_Amplitude { get; set; }
        int Flag_Thickness { get; set; }
        #endregion Свойства
    }
}
