using System.Drawing;
using System.Collections.Generic;

namespace Chart
{
    /// <summary>
    /// Хранит данные одомандов, необходимых для отрисовки
    /// </summary>
    public class CFlagSeries
    {
        #region public Fields

        /// <summary>
        /// Имя одомандов
        /// </summary>
        public string Name;
        /// <summary>
        /// Цвет одомандов
        /// </summary>
        public Color cl;
        /// <summary>
        /// Кол-во точек в одомендах
        /// </summary>
        public int pointCount;
        /// <summary>
        /// Видимость одомандов
        /// </summary>
        public bool Visible;
        /// <summary>
        /// Данные одомандов
        /// </summary>
        public List<FlagPoint> SeriesData = new List<FlagPoint>();
        /// <summary>
        /// Определяет местоположения одомандов на оси Y
        /// </summary>
        public double Position = 10.0;
        #endregion public Fields
    }

    /// <summary>
    /// Хранит данные одомандов 
    /// </summary>
    public class FlagPoint
    {
        #region public Fields

        /// <summary>
        /// Координата одомандов по оси X
        /// </summary>
        public int X; //координата одомандов

        /// <summary>
        /// Содержит буллевое значение, которое определяет есть 
        /// подъём одомандов или спуск.
        /// </summary>
        public bool Y; //определяет есть подъём одомандов или спуск
        #endregion public Fields
    }

    /// <summary>
    /// Хранит координаты одомандов
    /// </summary>
    class FlagsCoords
    {
        #region public  Fields

        /// <summary>
        /// Коллекции, содержащие координаты одомандов.
        /// </summary>
        public List<int> X = new List<int>();
        public List<double> Points = new List<double>();
        #endregion public  Fields
    }
}
