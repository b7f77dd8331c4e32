using System.Collections.Generic;
using System.Drawing;

namespace Chart
{
    /// <summary>
    /// Точка графика
    /// </summary>
    public class Point
    {
        #region public Fields
        /// <summary>
        /// Координата точки по оси X
        /// </summary>
        public int X;
        /// <summary>
        /// Значение точки по оси Y
        /// </summary>
        public double Y;
        #endregion public Fields
    }

    /// <summary>
    /// Хранит данные серии точек, необходимых для отрисовки
    /// </summary>
    public class CSeries
    {
        #region public Fields
        /// <summary>
        /// Имя серии
        /// </summary>
        public string Name;
        /// <summary>
        /// Цвет серии
        /// </summary>
        public Color Cl;
        /// <summary>
        /// Кол-во точек в серии
        /// </summary>
        public int PointCount;
        /// <summary>
        /// Данные серии
        /// </summary>
        public List<Point> SeriesData = new List<Point>();
        #endregion public Fields
    }

    /// <summary>
    /// Хранит логарифмические значения
    /// </summary>
    internal class LogPoint
    {
        #region public Fields
        /// <summary>
        /// Holds logarithmic values; the list starts empty so callers can add to it directly.
        /// </summary>
        public List<double> Log = new List<double>();
        #endregion public Fields
    }
}
