namespace Chart
{
    /// <summary>
    /// Структура необходимая для функции DrawSmall()
    /// </summary>
    internal struct Marking
    {
        #region переменные
        /// <summary>
        /// Iterator—коэффициент удаления текущей отметки от минимальной
        /// </summary>
        public int Iterator;
        /// <summary>
        /// Value-переменная содержащая текущее значение меньшей отметки
        /// </summary>
        public int Value;
        /// <summary>
        /// Переменная содержащая текущее значение меньшей отметки(вспомогательная)
        /// </summary>
        public float ValueFloat;
        /// <summary>
        /// Coefic—разрешение (в пикселах) между большими отметками
        /// </summary>
        public double Coefic;
        /// <summary>
        /// Points—разрешение (в пикселах) между меньшими отметками
        /// </summary>
        public float Points;
        /// <summary>
        /// DistanceToBegin—расстояние до первой большой отметки
        /// </summary>
        public double DistanceToBegin;
        /// <summary>
        /// CountBetween—коэффициент количества меньших отметок между большими
        /// </summary>
        public float CountBetween;
        #endregion переменные
    }
    /// <summary>
    /// Структура необходимая функции MarkingYAxis()
    /// </summary>
    internal struct Multiple
    {
        #region ПЕРЕМЕННЫЕ
        /// <summary>
        /// Segment—размер сегмента
        /// </summary>
        public double Segment;
        /// <summary>
        /// FloatSegment—размер сегмента(вспомогательная)
        /// </summary>
        public double FloatSegment;
        /// <summary>
        /// CountBetween—количество сегментов
        /// </summary>
        public double CountBetween;
        #endregion переменные
    }
}
