/*
 * Holds three public float values named as a begin, a mark and an end; the constructor sets
 * nothing.
 */
namespace Chart
{
    //------------------------------------------------------------------
    public class SmallMarking
    {
        #region переменные
        public float SmallMarkingBegin;
        public float smallMarking;
        public float SmallMarkingEnd;
        #endregion переменные

        #region конструктор
        public SmallMarking()
        {
        }
        #endregion конструктор
    }
}
