namespace Chart
{
    /// <summary>
    /// Вид графика
    /// </summary>
    public enum enumChartView : int
    {
        /// <summary>
        /// Линейный график
        /// </summary>
        LinePlot = 0,
        /// <summary>
        /// Столбчатая диаграмма
        /// </summary>
        BarGraph = 1,
    }
}
