using System;
using System.Drawing;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Forms;

namespace Chart
{
    /// <summary>
    /// A Chart that also draws flag series: each series is a stepped line that rises by
    /// Flag_Amplitude when a point is true and returns to its base Position when it is false.
    /// </summary>
    public class ChartFlag : Chart, IFlags
    {
        #region Переменные
        // коэффициент, определяет высоту одоманда, минимальное и максимальное значения по оси Y
        private double flag_Amplitude;
        // Ширина одомандов
        private int flag_Thickness;
        //Массив точек для одомандов
        private System.Drawing.Point[] masPoint;
        /// <summary>
        /// Smallest and largest X across all flag points, set by FindMinMax and used to scale the
        /// time axis.
        /// </summary>
        private int minFlagX;
        private int maxFlagX;
        //Флаг - рисуем одомандов
        private bool flags;
        //Флаг - есть точки для отрисовки
        private bool fPoints;
        private bool fPointsAndCheck;
        private System.ComponentModel.IContainer components;
        private List<CFlagSeries> Flag_Series = new List<CFlagSeries>();
        #endregion Переменные

        #region Конструктор
        public ChartFlag()
        {
            
            InitializeComponent();
        }
        #endregion Конструктор

        #region IFlags Members
        /// <summary>
        /// Добавляет одомандов с указанными данными.
        /// </summary>
        /// <param name="FlagSeries">Коллекция одомандов</param>
        public bool Flag_CreateSerie(CFlagSeries[] FlagSeries)
        {
            // A null array is rejected without throwing; an empty array adds nothing and still
            // returns true.
            if (FlagSeries == null)
            {
                return false;
            }
            // The series objects are stored by reference, so later changes the caller makes to
            // them show up on the chart.
            int count = FlagSeries.Length;
            // Unlike the other flag operations, this one does not call Invalidate, so the new
            // series appear on the next repaint.
            for (int i = 0; i < count; i++)
            {
                Flag_Series.Add(FlagSeries[i]);
            }
            return true;

        }

        /// <summary>
        /// Удаляет одомандов с указанным индексом.
        /// </summary>
        /// <param name="index">Индекс одомандов</param>
        public bool Flag_RemoveSerie(int index)
        {
            // Only the upper bound is checked; a negative index is not caught here, so RemoveAt
            // throws for it.
            if (Flag_Series == null || Flag_Series.Count <= index)
            {
                return false;
            }
            Flag_Series.RemoveAt(index);
            Invalidate();
            return true;
        }

        /// <summary>
        /// Очищает коллекцию одомандов.
        /// </summary>
        public bool Flag_RemoveAllSeries()
        {
            if (Flag_Series != null)
            {
                // Each removal shifts the list down, so index 0 is always the next one to remove.
                // Each call also invalidates the control.
                while (Flag_Series.Count > 0)
                {
                    Flag_RemoveSerie(0);
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// Очищает определённую серию одомандов.
        /// </summary>
        /// <param name="index">Индекс одомандов</param>
        public bool Flag_ClearSerie(int index)
        {
            // The chart series with the same index is cleared first, even when the flag index
            // turns out to be out of range and false is returned.
            ClearSerie(index);
            if (Flag_Series == null || Flag_Series.Count <= index)
            {
                return false;
            }
            Flag_Series[index].SeriesData.Clear();
            // pointCount counts the points dropped from the front; it is reset when the series is
            // cleared.
            Flag_Series[index].pointCount = 0;
            Invalidate();
            return true;

        }

        /// <summary>
        /// Очищает коллекцию одомандов.
        /// </summary>
        public bool Flag_ClearAllSeries()
        {
            // All chart series are cleared first; false is returned when there are no flag series,
            // even though the chart data is already gone.
            ClearAllSeries();
            if (Flag_Series == null || Flag_Series.Count == 0)
            {
                return false;
            }
            for (int i = 0; i < Flag_Series.Count; i++)
            {
                Flag_Series[i].SeriesData.Clear();
                Flag_Series[i].pointCount = 0;
            }
            Invalidate();
            return true;

        }

        /// <summary>
        /// Добавляет одомандов с указанными данными в определённой 
        /// серии одомандов.
        /// </summary>
        /// <param name="index">Индекс одомандов</param>
        /// <param name="x">Коллекция одомандов</param>
        public bool Flag_Add(int index, int[] x, bool value)
        {
            // x must not be null; every X in the call gets the same on/off value.
            if (Flag_Series == null || Flag_Series.Count <= index)
            {
                return false;
            }
            // Points are appended in the order given; they are not sorted by X.
            for (int i = 0; i < x.Length; i++)
            {
                FlagPoint point = new FlagPoint();
                point.X = x[i];
                point.Y = value;
                Flag_Series[index].SeriesData.Add(point);
                flags = true;
            }
            Invalidate();
            return true;

        }

        /// <summary>
        /// Удаляет определённое количество одомандов 
        /// в определённой серии.
        /// </summary>
        /// <param name="index">Индекс одомандов,
        /// для последующего их удаления.</param>
        /// <param name="count">Количество одомандов, которые нужно
        /// удалить. Начиная
        /// с первого.</param>
        public bool Flag_DelFirstPoint(int index, int count)
        {
            // Fails without removing anything if count is more than the points present.
            if (Flag_Series == null || Flag_Series.Count <= index || Flag_Series[index].SeriesData.Count < count)
            {
                return false;
            }
            for (int i = 0; i < count; i++)
            {
                // Each point dropped from the front increments pointCount, so it tracks how many
                // points have been dropped in total.
                Flag_Series[index].pointCount++;
                Flag_Series[index].SeriesData.RemoveAt(0);
            }
            Invalidate();
            return true;
        }

        /// <summary>
        /// Удаляет определённое количество одомандов 
        /// во всех сериях одомандов.
        /// 
        /// </summary>
        /// <param name="count">Количество одомандов, которые нужно
        /// удалить. Начиная
        /// с первого.</param>
        public bool Flag_DelAllSeries(int count)
        {
            if (Flag_Series == null)
            {
                return false;
            }
            // Stops at the first series that has too few points; the series before it have already
            // been trimmed.
            for (int i = 0; i < Flag_Series.Count; i++)
            {
                if (!Flag_DelFirstPoint(i, count))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Устанавливает положение по оси Y одомандов, 
        /// которые принадлежат определённой серии.
        /// </summary>
        /// <param name="index">Индекс определяет местоположение точки</param>
        /// <param name="position">Значение положения</param>
        public bool Flag_SetPosition(int index, double position)
        {
            if (Flag_Series == null || Flag_Series.Count <= index)
            {
                return false;
            }
            // No range check on position: a value that pushes the step above the top of the plot
            // is clamped later in DecPoints.
            Flag_Series[index].Position = position;
            Invalidate();
            return true;

        }

        /// <summary>
        /// Устанавливает видимость одомандов, 
        /// которые принадлежат определённой серии.
        /// </summary>
        /// <param name="index">Индекс определяет местоположение точки</param>
        ///<param name="fVisible">Определяет видимость точки</param>
        public bool Flag_SetVisible(int index, bool fVisible)
        {
            if (Flag_Series == null || Flag_Series.Count <= index)
            {
                return false;
            }
            Flag_Series[index].Visible = fVisible;
            Invalidate();
            return true;

        }

        /// <summary>
        /// Устанавливает цвет одомандов,
        /// которые принадлежат определённой серии.
        /// </summary>
        /// <param name="index">Индекс определяет местоположение серии одомандов.</param>
        /// <param name="color">Цвет одомандов.</param>
        public bool Flag_SetColor(int index, Color color)
        {
            if (Flag_Series == null || Flag_Series.Count <= index)
            {
                return false;
            }
            Flag_Series[index].cl = color;
            Invalidate();
            return true;
        }

        /// <summary>
        /// Устанавливает видимость всем одомандам.
        /// </summary>
        /// <param name="flag">Флаг, определяющий - показывать всем
        /// одомандам или нет.</param>
        public bool Flag_AllVisible(bool flag)
        {
            // Unlike the other methods, this does not check for null and always returns true.
            for (int i = 0; i < Flag_Series.Count; i++)
            {
                Flag_Series[i].Visible = flag;
            }
            Invalidate();

            return true;
            
        }

        /// <summary>
        /// Метод добавлен для статического класа, 
        /// чтобы в нём перерисовались одомандов
        /// </summary>
        /// <param name="width">Ширина области отрисовки</param>
        /// <param name="height">Высота области отрисовки</param>
        /// <param name="bmp">Bitmap-изображения.</param>
        public override void DrawToBitmap(int width, int height, out Bitmap bmp)
        {
            // The base draws the chart; the flags are then painted over the same bitmap.
            FindDrawingFlags();
            base.DrawToBitmap(width, height, out bmp);

            // The Graphics made here is disposed after drawing; the bitmap is owned by the caller.
            using Graphics g = Graphics.FromImage(bmp);
            this.DrawFlags(g);
        }

        /// <summary>
        /// Метод добавлен для статического класа, чтобы 
        /// в нём перерисовал одомандов.
        /// </summary>
        /// <param name="width">Ширина области отрисовки</param>
        /// <param name="height">Высота области отрисовки</param>
        /// <param name="emfType">Расширенный формат метафайла</param>
        /// <param name="mf">Метафайл, который будет 
        /// включать графическую отрисовку данного элемента</param>
        public override void DrawToMetafile(int width, int height, EmfType emfType, out Metafile mf)
        {
            // Width and height may be changed here before they are used as the metafile bounds.
            RestrictExportSize(ref width, ref height);

            MemoryStream stream = new MemoryStream();
            // The screen Graphics supplies only the reference device context that the metafile
            // needs.
            using (Graphics g = this.CreateGraphics())
            {
                System.IntPtr hdc = g.GetHdc();
                Rectangle rect = new Rectangle(0, 0, width, height);
                using (mf = new Metafile(stream, hdc, rect, MetafileFrameUnit.Pixel, emfType))
                {
                    // The HDC is released before drawing begins, because the Graphics it came from
                    // cannot be drawn on while the HDC is held.
                    g.ReleaseHdc(hdc);
                    using Graphics gmf = Graphics.FromImage(mf);
                    gmf.PageUnit = GraphicsUnit.Pixel;
                    FindDrawingFlags();
                    // Chart content is drawn first and the flags on top, the same order as on
                    // screen.
                    DrawAllControls(gmf, width, height);
                    DrawFlags(gmf);
                }
            }
            // The metafile is only complete once it is disposed at the end of the using block; it
            // is then read back from the stream so the caller gets a usable object.
            stream.Position = 0;
            mf = System.Drawing.Image.FromStream(stream) as Metafile;
        }
        #endregion IFlags Members
        #region Свойства описанные в интерфейсе IFlags

        /// <summary>
        /// Устанавливает амплитуду колебаний одомандов.
        /// </summary>
        public double Flag_Amplitude
        {
            get
            {
                return flag_Amplitude;
            }
            set
            {
                // Setting either property repaints at once; no range is enforced on either value.
                flag_Amplitude = value;
                Invalidate();
            }
        }

        /// <summary>
        /// Устанавливает ширину одомандов.
        /// </summary>
        public int Flag_Thickness
        {
            get
            {
                return flag_Thickness;
            }
            set
            {
                flag_Thickness = value;
                Invalidate();
            }
        }
        #endregion Свойства описанные в интерфейсе IFlags

        #region Методы

        /// <summary>
        /// Используется для поиска минимального и максимального
        /// значения одомандов.
        /// </summary>
        void FindMinMax()
        {
            // If there are no points, minFlagX and maxFlagX keep their earlier values.
            if (Flag_Series != null)
            {
                if ((Flag_Series.Count > 0) && (Flag_Series[0].SeriesData.Count > 0))
                {
                    // The start value comes from the first series only; if that series is empty
                    // but later ones are not, the old min and max are used as the start.
                    minFlagX = Flag_Series[0].SeriesData[0].X;
                    maxFlagX = Flag_Series[0].SeriesData[0].X;
                }
                for (int i = 0; i < Flag_Series.Count; i++)
                {
                    for (int j = 0; j < Flag_Series[i].SeriesData.Count; j++)
                    {
                        if (Flag_Series[i].SeriesData[j].X < minFlagX)
                        {
                            minFlagX = Flag_Series[i].SeriesData[j].X;
                        }
                        if (Flag_Series[i].SeriesData[j].X > maxFlagX)
                        {
                            maxFlagX = Flag_Series[i].SeriesData[j].X;
                        }
                    }
                }                
            }
            // Equal min and max would divide by zero, so XCoef keeps its last value. For example,
            // HLength 400 with X from 0 to 200 gives 2 pixels per unit.
            if (minFlagX != maxFlagX)
            {
                XCoef = HLength / (maxFlagX - minFlagX);
            }
        }

        /// <summary>
        /// Переводит заданное количество процентов 
        /// в количество пикселей.
        /// </summary>
        /// <param name="percent">Количество процентов.</param>
        double CalcPercentInPixel(double percent)
        {
            //Переводит проценты в пиксели.
            // Scales a percentage to pixels of plot height. For example, with VLength 200, 10
            // percent gives 20 pixels.
            return Convert.ToDouble(VLength) * Convert.ToDouble(percent) / 100;
        }

        /// <summary>
        /// Обработчик события отрисовки.
        /// </summary>
        /// <param name="e">Параметры события отрисовки.</param>
        protected override void OnPaint(PaintEventArgs e)
        {

            // The drawing flags are worked out before base.OnPaint because the base drawing reads
            // them.
            Graphics g = e.Graphics;
            FindDrawingFlags();
            base.OnPaint(e);
            //Если стандартный график, то продолжаем.
            if ((this.ChartView == enumChartView.LinePlot) )
            {
                DrawFlags(g);
            }
        }

        /// <summary>
        /// Works out which of flags and points are drawn; the screen paint and the exports read it.
        /// </summary>
        private void FindDrawingFlags()
        {
            this.FFlagDrawing = false;
            this.FDrawing = false; 
            //Проверка на то, показывать ли одомандов
            if (Flag_Series != null)
            {
                for (int i = 0; i < Flag_Series.Count; i++)
                {
                    if (Flag_Series[i].Visible) this.FFlagDrawing = true;
                }
            }


            this.fPoints = false;
            this.fPointsAndCheck = false;
            //Проверка на то, есть ли точки для отрисовки.
            for (int i = 0; i < Series.Count; i++)
            {
                //Проверка на то, выбрана ли серия, и если она 
                //выбрана и содержит точки,
                //то fPointsAndCheck = true.
                //Если хотя бы одна серия точек выбрана для отрисовки,
                //то можно производить отрисовку, иначе - нет.
                if (Series[i].SeriesData.Count > 0 && CheckBox[i].Checked == true)
                {
                    fPointsAndCheck = true;
                }
                //Проверка на то, есть ли точки для отрисовки.
                //Если хотя бы одна серия содержит точки,
                //то можно производить отрисовку, иначе - нет.
                if (Series[i].SeriesData.Count > 0)
                {
                    fPoints = true;
                }
            }
            //Проверка, чтобы одновременно не происходила отрисовка маркировки
            //для одомандов и точек.
            if (this.FFlagDrawing == true && this.fPoints == true)
            {
                // Axis marking is drawn when flags are visible and any series has points, or when
                // no flags are visible and a checked series has points; otherwise nothing is
                // marked.
                this.FDrawing = true;
            }
            else
                if (this.FFlagDrawing == false && this.fPointsAndCheck == true)
                {
                    this.FDrawing = true;
                }
                else
                {
                    this.FDrawing = false;
                }
        }

        /// <summary>
        /// Отрисовывает одомандов.
        /// </summary>
        /// <param name="g">Должен быть создан экземпляр класса.</param>
        private void DrawFlags(Graphics g)
        {
            // Plot extents are recalculated with a 25-pixel margin, or with the bar-graph border
            // when that special layout is active.
            this.FindHvLength(this.PixelRectWidth2, this.PixelRectWidth1,
                                    this.GraphicsHeight - SpForSmallBorder, SpForSmallBorder);
            //Проверка на то, построен ли график боксов вискера.
            if (this.ChartView == enumChartView.BarGraph && this.Flag)
            {
                this.FindHvLength(this.PixelRectWidth2, this.PixelRectWidth1,
                            this.GraphicsHeight - BorderForBoxPlot, SpForSmallBorder);
            }
            //Объявляем переменную для карандаша, которым будем рисовать
            //область отрисовки одомандов.
            using Pen pen = new Pen(Color.Black, 2);
            // The number of unchecked checkboxes is counted here, but the result is never used
            // below.
            int count = 0;

            if (this.CheckBox != null)
            {
                //Проверка на то, выбраны ли какие-либо точки для отрисовки.
                for (int i = 0; i < this.CheckBox.Count; i++)
                {
                    if (this.CheckBox[i].Checked == false)
                    {
                        count += 1;
                    }
                }
            }
            //Ищем минимальное и максимальное значение
            FindMinMax();
            if (Flag_Series != null)
            {
                // Если выбран DrawFlags(), то производим ее отрисовку...
                if ((this.FFlagDrawing == true) && (this.fPoints == true))
                {
                    MinX = this.minFlagX;
                    MaxX = this.maxFlagX;
                    // With one distinct X there is no span to scale, so a single centred mark is
                    // drawn instead.
                    if (MinX != MaxX)
                    {
                        MarkingXScale(this.PixelRectWidth1, this.PixelRectWidth2,
                                        this.GraphicsHeight - SpForSmallBorder);
                    }
                    if (MinX == MaxX)
                    {
                        this.MarkingX(this.PixelRectWidth1 +
                            (this.PixelRectWidth2 - this.PixelRectWidth1) / 2,
                            this.PixelRectWidth1 + (this.PixelRectWidth2 -
                            this.PixelRectWidth1) / 2, this.GraphicsHeight - SpForSmallBorder);
                    }
                    //Отрисовывает текст на оси X.
                    this.DrawMarkingX(g);
                }

                //...Иначе производим отрисовку графика
                if (fPointsAndCheck == true)
                {
                    this.DrawMarkingY(g);
                }
            }
            //Проверка на то, нужно ли отрисовывать одомандов
            if (FFlagDrawing == true)
            {
                //Рисуем область отрисовки одомандов.
                g.DrawRectangle(pen, PixelRectWidth1, 23, HLength,
                    VLength + 6);
            }
            //Отрисовка линий для одомандов.
            //Цикл, перебирающий все серии одомандов.
            for (int i = 0; i < Flag_Series.Count; i++)
            {
                //Определяем количество элементов в массиве.
                this.masPoint =
                    new System.Drawing.Point[Flag_Series[i].SeriesData.Count];
                //Указываем цвет и ширину карандаша
                using Pen pen1 = new Pen(Flag_Series[i].cl, Flag_Thickness);
                //Внутренний цикл, вычисляющий координаты.
                for (int j = 0; j < Flag_Series[i].SeriesData.Count; j++)
                {
                    //Зануляем координаты одомандов.
                    //Массив масPoint будет содержать
                    //координаты одомандов.
                    masPoint[j].X = 0;
                    masPoint[j].Y = 0;
                    this.DecPoints(j, i);
                }
                //Если видимосьтьть одомандов и DrawFlags() выбранна
                //и есть хотябы один одоманда, то рисуем его.
                if (Flag_Series[i].Visible == true && FFlagDrawing == true && masPoint.Length > 1)
                {

                    g.DrawLines(pen1, this.masPoint);
                }
            }
            // Flag is reset after each draw, so the bar-graph layout applies only to the paint
            // that set it.
            Flag = false;

        }
        /// <summary>
        /// Метод вычисляет координаты одомандов.
        /// </summary>
        /// <param name="jt">Переменная, которая является
        /// текущим индексом в массиве.</param>
        /// <param name="i">Переменная, которая является
        /// текущим индексом в массиве.</param>
        private void DecPoints(int jt, int i)
        {
            //Вычисляем координату одоманда по Y.
            if (Flag_Series[i].SeriesData[jt].Y == true)
            {
                // The Y axis points down: on is drawn Amplitude plus Position percent above the
                // baseline, and off is drawn Position percent above it. For example, with height
                // 300, VLength 200, Amplitude 20 and Position 10: on is 300-25-(40+20)=215 and off
                // is 255.
                masPoint[jt].Y = Convert.ToInt32(GraphicsHeight - 
                    SpForSmallBorder - ((CalcPercentInPixel(Flag_Amplitude)) 
                    + (CalcPercentInPixel(Flag_Series[i].Position))));
            }
            if (Flag_Series[i].SeriesData[jt].Y == false)
            {
                masPoint[jt].Y = Convert.ToInt32(GraphicsHeight - SpForSmallBorder -
                        CalcPercentInPixel(Flag_Series[i].Position));
            }
            //Проверка на случай, если одомандмандов вылетает за рамки.
            if (masPoint[jt].Y < SpForSmallBorder)
            {
                masPoint[jt].Y = 23;
            }
            //Вычисление координаты одомандов по Х.
            if (this.MinZoomX == 0)
            {
                this.masPoint[jt].X = Convert.ToInt32(this.PixelRectWidth1 +
                            (Flag_Series[i].SeriesData[jt].X - this.minFlagX) *
                            this.XCoef);
                if (this.masPoint[jt].X < this.PixelRectWidth1)
                { this.masPoint[jt].X = this.PixelRectWidth1; }
            }
            else
            {
                // When zoomed, points outside the zoom window are placed on the nearer edge, so
                // the line runs along the border instead of leaving the plot.
                this.XCoef = this.HLength / (this.MaxZoomX - this.MinZoomX);
                if (Flag_Series[i].SeriesData[jt].X <= this.MaxZoomX &&
                    Flag_Series[i].SeriesData[jt].X >= this.MinZoomX)
                {
                    this.masPoint[jt].X = Convert.ToInt32(this.PixelRectWidth1 +
                            (Flag_Series[i].SeriesData[jt].X - this.MinZoomX) *
                            this.XCoef);
                }
                else
                {
                    if (Flag_Series[i].SeriesData[jt].X > this.MaxZoomX) this.masPoint[jt].X =
                        (int)(this.PixelRectWidth1 + this.HLength);
                    if (Flag_Series[i].SeriesData[jt].X < this.MinZoomX) this.masPoint[jt].X =
                        this.PixelRectWidth1;
                }
            }
            //Выравнивание одомандов относительно друг друга (на рисунке, данные серии не меняются).
            if (jt > 2)
            {
                if (Flag_Series[i].SeriesData[jt - 1].Y == false &&
                    Flag_Series[i].SeriesData[jt].Y == true)
                {
                    masPoint[jt - 1].X = masPoint[jt].X;
                }
                if (Flag_Series[i].SeriesData[jt - 1].Y == true &&
                    Flag_Series[i].SeriesData[jt].Y == false)
                {
                    masPoint[jt].X = masPoint[jt - 1].X;
                }
            }
        }

        /// <summary>
        /// Освобождает используемые ресурсы.
        /// </summary>
        /// <param name="disposing">true, если управляемые ресурсы нужно освободить.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
        }
        #endregion Методы
        
    }
}
