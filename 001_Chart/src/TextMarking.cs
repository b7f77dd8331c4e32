/*
 * Pairs a text with three float values named as begin, mark and end; the constructor sets nothing.
 */
namespace Chart
{
    public class TextMarking
    {
        #region переменные
        public string Text;
        public float MarkingBegin;
        public float Marking;
        public float MarkingEnd;
        #endregion переменные

        #region конструктор
        public TextMarking()
        {
        }
        #endregion конструктор
    }
}
