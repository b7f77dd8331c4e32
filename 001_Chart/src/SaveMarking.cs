using System.Collections.Generic;

namespace Chart
{
    //------------------------------------------------------
    /// <summary>
    /// Структура используемая для восстановления отрисовки, 
    /// в случае если вызывается Paint().
    /// </summary>
    internal class SaveMarking
    {
        #region переменные
        /// <summary>
        /// Saved tick range, spacing and the labelled points, kept so a later Paint can redraw the
        /// same marking.
        /// </summary>
        public int MinMark;
        public int MaxMark;
        public float CountBetweens;
        public int Values;
        /// <summary>
        /// Starts empty, so a new instance never holds a null list.
        /// </summary>
        public List<PointFloat> Points = new List<PointFloat>();
        #endregion переменные
    }
    //----------------------------------------------------------
    /// <summary>
    /// Структура для координат текущей отметки и её содержимого.
    /// </summary>
    internal class PointFloat
    {
        #region переменные
        /// <summary>
        /// Координата текущей отметки по X.
        /// </summary>
        public float X;
        /// <summary>
        /// Содержимое текущей отметки(текст)
        /// </summary>
        public string Text;
        #endregion переменные
    }
}
