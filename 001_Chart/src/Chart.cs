using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.Windows.Forms;
using System.Drawing.Drawing2D;
using System.ComponentModel;
using System.Reflection;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.CompilerServices;

namespace Chart
{
    /// <summary>
    /// Класс графика
    /// </summary>
    [Designer(typeof(ChartDesigner))]
    public class Chart : Control, IChart
    {
        #region
        protected const int Rect = 50; //Процент вывода графика от всего графика
        private const int PanelWidth = 130; //Фиксированная ширина панели с серями
        private const int ControlsLocation = 130; //Месторасположение списка имен серий относительно правой границы окна
        private const int DeltaY = 2, DeltaX = 20; //Дельты для получения ориентиров при рисовании
        protected const int FontSize = 7;// Размер шрифта для осиX
        private const int Consts = 10; //Для различных устройств вывода
        protected const int SpForSmallBorder=25; //Расстояние от края изображения до графика
        private const int SpForPanels=45;// Расстояние от края элемента до графика+кнопки

        private bool _repaintFlag = true; //Флаг перерисовки графика
        private bool _flagForScale = true; //Линейная/логарифмическая шкала
        private bool _flagForUnits = true; //Шкала единиц для оси Х
        private bool _fSmoothing = true; //Свойство сглаживания
        private bool _showYAxisModes = true; //Свойство отображения радио-кнопок
        protected bool FlagDraw = true; //Флаг для включения отображения дополнительных линий и маркеров
        private int _number; //Номер серии
        private string _name = " "; //Название графика
        private string _unit = " "; //Единицы по X 
        private enumChartView _chartView; //Переменная для задания вида графика

        protected List<CheckBox> CheckBox = new List<CheckBox>(); //!Чекбоксы серий!
        private readonly List<Label> _label = new List<Label>(); //Список имен серий
        private List<CSeries> _point = new List<CSeries>(); //Список серий
        protected Panel Panel = new Panel(); //Панель серий
        private readonly Panel _shadowPanel = new Panel(); //Тень панели серий
        private readonly CheckBox _checkBoxSelectAll = new CheckBox(); //Чекбокс выделения всех серий
        private readonly RadioButton _rBDec = new RadioButton(); //Радиокнопка линейной шкалы
        private readonly RadioButton _rBLog = new RadioButton(); //Радиокнопка логарифмической шкалы
        protected int GraphicsHeight; //Высота рабочей области
        protected int GraphicsWidth; //Ширина той же области
        protected int PixelRectWidth1; //Левая граница рабочей области
        protected int PixelRectWidth2; //Правая граница рабочей области
        private int _pointCount; //Количество точек
        private int _panelHeight; //Высота панели
        private int _maxTime;  //Временной интервал пробегает за указанное время
        protected int PixelWidth; //Ширина рабочей области (в пикселах)
        protected int PixelHeight;//Высота рабочей области (в пикселах)
        private int _inscSize;//Длина заголовка (для определения месторасположения)
        protected double MaxY; //Максимальное значение координаты У по оси
        protected double MinY; //Минимальное значение координаты У по осu
        private double _powMin; //минимальная степень
        private double _powMax;//Максимальная степень
        private int _maxesY;//Максимальное значение координаты У (в логарифмах) по оси У
        private int _minesY;//Минимальное значение координаты У (в логарифмах) по оси У
        private double _minsY; //Минимальное значение координаты У 
        private double _maxsY; //Максимальное значение координаты У 
        protected int MaxX; //Максимальное значение координаты Х по оси Х
        protected int MinX; //Минимальное значение координаты Х по оси Х
        private int _max; //максимальная координата У (вводимая для Сета и Get-a)
        private int _min; //минимальная координата У (вводимая для Сета и Get-a)
        protected double MinZoomY, MaxZoomY; //Интервалы зумирования по У
        protected int MinZoomX, MaxZoomX; //Интервалы зумирования по Х
        private int _maxPointCount; //Количество точек, принадлежащих самому заполненному графику

        private int _multiple; //Множитель точек
        private int _multipleLog;  //Множитель логорифмического обозначения
        private int _multipleY;   //Множитель точек по У
        private int _multipleX;   //Множитель точек по Х
        private float _multipleFloat;  // Множитель дробного типа
        private int _lPixel; //Количество пикселей, отведенное на 1 десятичный порядок(логарифмическую величину)
        private int _valueX; //Для работы метода, который совершает расчет размеров шкалы Х 
        private int _hFont, _wFont, _wFontX; //Ширина и высота текста, необходимые для рисования
        private int _countPoint; //Количество точек
        private double _inttY; //Координата У (для масштабирования)
        protected int InttX; //Координата Х (для масштабирования)
        protected double YCoef; //Коэффициент отображения координаты У
        protected float XCoef; //Коэффициент отображения координаты Х
        private int _serieIndex; //Номер серии 
        private List<int> _listIndex ; //Список индексов видимых серий

        private int _labelCount; //Количество серий, имеющих более 8 символов в имени
        protected float VLength; //Длина рабочей области по вертикали
        protected float HLength; //Длина рабочей области по горизонтали
        protected bool Flag; //флаг активной серии, не имеющий точек
        protected bool Fg; //флаг активной серии, имеющий точки
        private bool _flagSelectAll; //флаг выделения всех чекбоксов
        private bool _fixedMinMax; //флаг фиксированных границ
        private bool _flagFloat; //флаг необходимости использования дробных величин во времени
        protected int PixelRectWidth; //В данной переменной храниться координаты X нулевой точки
        protected int PixelRectHeight; //В данной переменной храниться координаты Y нулевой точки
        private bool _fForZoom; //Флаг данных по текущему зумированию
        protected bool FForZoomToo; //Флаг по данным вообще (актуально для зумирования)
        private bool _flagDrawPoint; //Дополнительный флаг необходимости прорисовки графика
        private bool _flagForMinMax; //Дополнительный флаг для прослеживания колличества моментов использования функции MakeAllMath
        protected List<CSeries> Series = new List<CSeries>();//!Список серий!
        private readonly List<LogPoint> _logPoint = new List<LogPoint>(); //Список логарифмических координат
        private TextMarking _textMarking; //Класс представления больших маркеров
        private SmallMarking _smallMarking; //Класс представления малых маркеров
        private SmallMarking _smallMarkingX; //Класс представления Х малых маркеров
        private TextMarking _textMarkingX; //Класс представления Х  больших маркеров
        private SaveMarking _saveMarking; //Класс представления сохраняемых маркеров
        private PointFloat _pointFloat; //Класс для представления координат вывода
        private int _smallBorder;  //Дополнительная величина для расчетов
        private System.Drawing.Point[] _masPoint; //Массив точек вывода
        protected bool FFlagDrawing; //Временный флаг для усовершенствованного вывода графика
        protected bool FExportData; //Флаг, стоящий при включении экспорта графика

        protected int BorderForBoxPlot=55;  //Фиксированное расстояние снизу для вывода графика типа BarGraph

        private float _boxPlotWidth; //Ширина вывода графика
        protected bool FDrawing; //Флаг вывода линий-нулей
        private int _counter;  //Счетчик вызовов MinMax - ограничение
        private readonly List<double> _minYForBoxes = new List<double>(); //Список Y -min графика для вывода столбчатого 
        private readonly List<double> _maxYForBoxes = new List<double>(); //Список Y-max графика для вывода столбчатого 
        private bool _mIsDragging; //Флаг необходимости перетаскивания графика
        private int _mOldX; //Предыдущее положение мыши (Х)
        private int _mOldY; //Предыдущее положение мыши (Y)
        private int _mNewX; //Текущее положение мыши (Х)
        private int _mNewY; //Текущее положение мыши (Y)
        private Rectangle _myRectangle; //Прямоугольник, рисуемый мышью
        
       
        #endregion

        /// <summary>
        /// Список меток для маркировки по оси Y
        /// </summary>
        protected List<TextMarking> TextMarkingY = new List<TextMarking>(); 

        /// <summary>
        /// Список меток для маркировки по оси Y
        /// </summary>
        protected List<SmallMarking> Small_markingY = new List<SmallMarking>();
        /// <summary>
        /// Список третичных меток для маркировки по оси X
        /// </summary>
        protected List<SmallMarking> Small_markingX = new List<SmallMarking>();

        /// <summary>
        /// Список меток для маркировки по оси X
        /// </summary>
        protected List<TextMarking> TextMarkingX = new List<TextMarking>();

        /// <summary>
        /// Свойство получения или установки вида вывода графика
        /// </summary>
        public enumChartView ChartView
        {
          get { return _chartView; }
          set 
          { 
            _chartView = value; 
            Invalidate();
          }
        }

        /// <summary>
        /// Свойство отображения радиокнопок выбора шкалы по оси Y (TRUE - включено,FALSE - выключено)
        /// </summary>
        public bool ShowYAxisModes
        {
          get { return _showYAxisModes; }
          set
          {
            _showYAxisModes = value;
            if (_showYAxisModes)
            {
              _rBDec.Visible = true;
              _rBLog.Visible = true;
            }
            else
            {
              _rBDec.Visible = false;
              _rBLog.Visible = false;
            }
          }
        }

        /// <summary>
        /// Свойство сглаживания рисуемой кривой (TRUE - сглаживается, FALSE - не сглаживается)
        /// </summary>
        public bool Smoothing
        {
          get { return _fSmoothing; }
          set
          { _fSmoothing = value;
            Invalidate();
          }
        }

        /// <summary>
        /// Свойство перерисовки графика (TRUE  - перерисовывается, FALSE - нет)
        /// </summary>
        public bool AutoRepaint
        {
            get { return _repaintFlag; }
            set { _repaintFlag = value; }
        }

        /// <summary>
        /// Свойство координаты У (TRUE  - линейная, FALSE - логарифмическая)
        /// </summary>
        public bool AxisYScale
        {
            get
            {
                return _flagForScale;
            }
            set
            {
                _flagForScale = value;
                // Both handlers are detached while the radio buttons are set. The handlers
                // themselves write AxisYScale, so leaving them attached would call this setter
                // again.
                _rBDec.CheckedChanged -= RbDecCheckedChanged;
                _rBLog.CheckedChanged -= RbLogCheckedChanged;
                if (_flagForScale)
                    _rBDec.Checked = true;
                else
                    _rBLog.Checked = true;
                _rBLog.CheckedChanged += RbLogCheckedChanged;
                _rBDec.CheckedChanged += RbDecCheckedChanged;
            }
        }

        /// <summary>
        /// Свойство координаты Х (TRUE  - на графике отображаются единицы измерения, FALSE - нет)
        /// </summary>
        public bool AxisX
        {
            get { return _flagForUnits; }
            set { _flagForUnits = value; }
        }

        /// <summary>
        /// Свойство координаты У  (TRUE  - границы вычисляются по данным, FALSE - используются границы Min и Max)
        /// </summary>
        public bool AxisYAutoRange
        {
            get { return !_fixedMinMax; }
            set { _fixedMinMax = !value; }
        }

        /// <summary>
        /// Свойство для получения или установки названия графика
        /// </summary>
        public string Inscription
        {
            get { return _name; }
            set
            {
                _name = value;
                Invalidate();
            }
        }

        /// <summary>
        /// Свойство для получения или установки единиц измерения по оси Х
        /// </summary>
        public string AxisXUnits
        {
            get { return _unit; }
            set
            {
                _unit = value;
                Invalidate();
            }
        }

        /// <summary>
        /// Свойство для получения или установки минимального значения по оси Y
        /// </summary>
        public int Min
        {
            get { return _min; }
            set { _min = value; }
        }

        /// <summary>
        /// Свойство для получения или установки максимального значения по оси Y
        /// </summary>
        public int Max
        {
            get { return _max; }
            set { _max = value; }
        }

        /// <summary>
        /// Свойство получения или установки времени пробегания по оси Х
        /// </summary>
        public int MaxTime
        {
            get { return _maxTime; }
            set { _maxTime = value; }
        }

        /// <summary>
        /// Конструктор класса
        /// </summary>
        public Chart()
        {
            InitializeComponent();
            DoubleBuffered = true; //Стандартная настройка двойной буферизации
            Panel.Visible = false;
            //Настройка панели серий
            #region  
            Panel.Location = new System.Drawing.Point(Width - PanelWidth - Consts, SpForPanels);
            Panel.BorderStyle = BorderStyle.FixedSingle;
            Panel.Name = "panel";
            Panel.Size = new Size(PanelWidth, 0);
            Panel.BackColor = Color.White;
            Panel.AutoScroll = true;
            Panel.Paint += PanelPaint1;
            Controls.Add(Panel);
            #endregion

            BackColor = SystemColors.InactiveCaptionText;
            _shadowPanel.Visible = false;
            _shadowPanel.Location = new System.Drawing.Point(Width - PanelWidth - 7, 48);
            _shadowPanel.Name = "panel1";
            _shadowPanel.Size = new Size(PanelWidth, 0);
            _shadowPanel.BackColor = Color.Black;
          Controls.Add(_shadowPanel);

            //Создание радиокнопок
            #region
            _rBDec.AutoSize = true;
            _rBDec.Checked = AxisYScale;
            _rBDec.Location = new System.Drawing.Point(Width - PanelWidth, 290);
            _rBDec.Name = "radioButton1";
            _rBDec.Size = new Size(DeltaX, 17);
            _rBDec.Text = @"Linear";
            _rBDec.CheckedChanged += RbDecCheckedChanged;
            _rBDec.UseVisualStyleBackColor = true;

            if (ShowYAxisModes)
              _rBDec.Visible = true;
            else
              _rBDec.Visible = false;
                Controls.Add(_rBDec);

            _rBLog.AutoSize = true;
            if (!AxisYScale)
                _rBLog.Checked = true;
            else _rBLog.Checked = false;
            _rBLog.Location = new System.Drawing.Point(Width - PanelWidth, 310);
            _rBLog.Name = "radioButton2";
            _rBLog.Size = new Size(DeltaX, 17);
            _rBLog.Text = @"Log10";
            _rBLog.CheckedChanged += RbLogCheckedChanged;
            _rBLog.UseVisualStyleBackColor = true;
            _rBLog.Visible = ShowYAxisModes;
            Controls.Add(_rBLog);
            #endregion

            //Создание кнопки выделения всех серий
            #region
            _checkBoxSelectAll.Visible = false;
            _checkBoxSelectAll.Location = new System.Drawing.Point(Width - ControlsLocation, Consts);
            _checkBoxSelectAll.Text = "Select All";
            _checkBoxSelectAll.Checked = true;
            _checkBoxSelectAll.CheckedChanged += CheckBoxSelectAllCheckedChanged;
            Controls.Add(_checkBoxSelectAll);
            #endregion
      }

        /// <summary>
        /// Инициализация компонентов графика
        /// </summary>
        private void InitializeComponent()
        {
            SuspendLayout();

            // The Chart

            MouseMove += Chart_MouseMove;
            MouseDown += Chart_MouseDown;
            MouseUp += Chart_MouseUp;
            ResumeLayout(false);
        }

        /// <summary>
        /// Перегрузка обработки события "изменение размера графика"
        /// </summary>
        /// <param name="e">базовый класс для события "изменение размеров"</param>
        protected override void OnResize(EventArgs e)
        {
            // Keeps the control at least 70 px wider than the series panel (130 + 70 = 200).
            if (Width < Panel.Size.Width+70)
              Width = Panel.Size.Width+70;
            _panelHeight = FindPanelHeight(Height);
            _shadowPanel.Location = new System.Drawing.Point(Width - PanelWidth - 7, 48);
            Panel.Location = new System.Drawing.Point(Width - PanelWidth - Consts, SpForPanels);
            Panel.Refresh();
            _rBDec.Location = new System.Drawing.Point(Width - PanelWidth, Height - 80);
            if (_rBDec.Location.Y < SpForSmallBorder +Panel.Size.Height+ DeltaX)
              _rBDec.Location = new System.Drawing.Point(Width - PanelWidth +5, Panel.Size.Height + DeltaX+SpForSmallBorder);
            _rBLog.Location = new System.Drawing.Point(Width - PanelWidth, _rBDec.Location.Y + DeltaX);
            _flagDrawPoint = false;
            Invalidate();
            _checkBoxSelectAll.Location = new System.Drawing.Point(Width - ControlsLocation, DeltaX);
            base.OnResize(e);
        }

        /// <summary>
        /// Метод,задающий работу панели  
        /// </summary>
        /// <param name="sender">событие вызова</param>
        /// <param name="e">Базовый класс для всех классов аргументов событий PAINT</param>
        private void PanelPaint1(object sender, PaintEventArgs e)
        {
            if (Series.Count == 0)
            {
              Panel.Visible = false;
              _shadowPanel.Visible = false;
            };
            for (int i = 0; i < Series.Count; i++)
            {
              using var myPen = new Pen(Series[i].Cl, 0);
              // Row i of the legend line is centred at (i+1)*(h+3) - h/2 less the scroll. With h
              // 14, row 0 sits at y 10.
              PointF[] curvePoints2 = { new PointF(CheckBox[i].Size.Width + 15 - Panel.HorizontalScroll.Value, (i + 1) * (CheckBox[i].Size.Height + 3) - CheckBox[i].Size.Height / 2 - Panel.VerticalScroll.Value),
                                    new PointF(CheckBox[i].Size.Width + 40 - Panel.HorizontalScroll.Value, (i + 1) * (CheckBox[i].Size.Height + 3) - CheckBox[i].Size.Height / 2 - Panel.VerticalScroll.Value)};
              e.Graphics.DrawLines(myPen, curvePoints2);
            }
            if (Series.Count > 0)
            {
              // Rows are taken as 14 px. The panel grows to fit while there is room above the
              // radio buttons and scrolls once the list is longer.
              if (CheckBox.Count * (14) < Height - _rBDec.Height * 2 - 100)
              {
                Panel.Size = new Size(PanelWidth, CheckBox.Count*(CheckBox[0].Size.Height+3)+SpForSmallBorder);
                _shadowPanel.Size = new Size(PanelWidth, CheckBox.Count * (CheckBox[0].Size.Height + 3) + SpForSmallBorder);
              }
              else
              {
                Panel.Size = new Size(PanelWidth, _panelHeight);
                _shadowPanel.Size = new Size(PanelWidth, _panelHeight);
              }
            }
        }
        #region Panel

        private int FindPanelHeight(int height)
        {
            if (Series.Count > 0)
            {
              Panel.Size = new Size(PanelWidth, CheckBox.Count * (CheckBox[CheckBox.Count - 1].Size.Height +3));
              _shadowPanel.Size = new Size(PanelWidth, CheckBox.Count* (CheckBox[CheckBox.Count - 1].Size.Height + 3));

              // Caps the panel so the two radio buttons and about 70 px still fit below it.
              if (Panel.Size.Height > height - _rBDec.Height * 2 - 70)
              {
                Panel.Size = new Size(PanelWidth, height - _rBDec.Height * 2 - 100);
                _shadowPanel.Size = new Size(PanelWidth, height - _rBDec.Height * 2 - 100);
              }
            }
            _panelHeight = Panel.Height;
            return _panelHeight;
        }
        #endregion

        #region Checkboxes
        private void CheckBoxCheckedChange(object sender, EventArgs e)
        {
            if (AxisYAutoRange)
                MakeAllMath();
            if (AutoRepaint) _flagDrawPoint = false;
            _checkBoxSelectAll.CheckedChanged -= CheckBoxSelectAllCheckedChanged;
            _checkBoxSelectAll.Checked = CheckBox.TrueForAll(c => c.Checked);
            _checkBoxSelectAll.CheckedChanged += CheckBoxSelectAllCheckedChanged;
            Invalidate();
        }
        #endregion

        #region RadioButtons
        private void RbDecCheckedChanged(object sender, EventArgs e)
        {
            AxisYScale = true;
            Invalidate();
        }

        private void RbLogCheckedChanged(object sender, EventArgs e)
        {
            AxisYScale = false;
            Invalidate();
        }
        #endregion

        private void CheckBoxSelectAllCheckedChanged(object sender, EventArgs e)
        {
            if (_checkBoxSelectAll.Checked )
                for (int i = 0; i < CheckBox.Count; i++)
                {
                    // Disabled boxes keep their state when Select All changes.
                    if (CheckBox[i].Enabled)
                    CheckBox[i].Checked = true;
                }
            if (!_checkBoxSelectAll.Checked)
                for (int i = 0; i < CheckBox.Count; i++)
                {
                    if (CheckBox[i].Enabled)
                    CheckBox[i].Checked = false;
                }

        }



        /// <summary>
        /// Метод создания и добавления строк в рабочую область
        /// </summary>
        /// <param name="text">Названия серии(колизии названий запрещены)</param>
        /// <param name="col">Цвет серии</param>
        /// <param name="changePanel">Свойство, определяющее необходимость отдельного перерасчета панели (TRUE/FALSE)</param>
        private CheckBox AddCheckBox(string text, Color col,bool changePanel)
        {
          int level = Panel.VerticalScroll.Value;
          int horizontalLevel = Panel.HorizontalScroll.Value;
            var checkBox = new CheckBox();
            var label = new Label();
            CheckBox.Add(checkBox);
            _label.Add(label);
            checkBox.CheckedChanged += CheckBoxCheckedChange;
            Series[CheckBox.Count - 1].Name = text;
            Series[CheckBox.Count - 1].Cl = col;
            checkBox.Name = @"checkBox";
            checkBox.AutoSize = false;
            checkBox.Height = 14;
            checkBox.Width = 14;
            // Row n sits at 3 + 17n - 15 less the scroll, so the first box is at y 5.
            checkBox.Location = new System.Drawing.Point(Consts-horizontalLevel , 3 + (checkBox.Size.Height + 3) * (CheckBox.Count) - level - 15);
            _label[CheckBox.Count - 1].Location = new System.Drawing.Point(55-horizontalLevel, 3 +(checkBox.Size.Height+3) * CheckBox.Count - level - 15);
            checkBox.BackColor = SystemColors.ControlLightLight;
            _label[CheckBox.Count - 1].Text = text;
            _label[CheckBox.Count - 1].BackColor = SystemColors.ControlLightLight;
            _label[CheckBox.Count - 1].AutoSize = true;
            if (changePanel)
            {
              Panel.Visible = true;
              _shadowPanel.Visible = true;
              _checkBoxSelectAll.Visible = true;
              _panelHeight = FindPanelHeight(Height);
            }
            Panel.Refresh();
              return checkBox;
        }

        /// <summary>
        /// Метод удаления элементов из рабочей области
        /// </summary>
        /// <param name="n">Номер элемента</param>
        private void DelCheckBox(int n)
        {
            CheckBox[n].Dispose();
            _label[n].Dispose();
            CheckBox.RemoveAt(n);
            _label.RemoveAt(n);
            Panel.Controls.Clear();
            for (int i = 0; i < Series.Count; i++)
            {
                CheckBox[i].AutoSize = true;
                // Rows are placed as AddCheckBox places them, the first at y 5.
                CheckBox[i].Location = new System.Drawing.Point(Consts, 3 + (CheckBox[i].Size.Height + 3) * (i + 1) - Panel.VerticalScroll.Value - 15);
                CheckBox[i].BackColor = SystemColors.ControlLightLight;
                Panel.Controls.Add(CheckBox[i]);

                _label[i].AutoSize = true;
                _label[i].Location = new System.Drawing.Point(55-Panel.HorizontalScroll.Value, CheckBox[i].Location.Y);
                _label[i].BackColor = SystemColors.ControlLightLight;
                Panel.Controls.Add(_label[i]);

                if (_label[i].Text.Length > 8)
                    _labelCount--;
            }
            _panelHeight = FindPanelHeight(Height);
            if (CheckBox.Count == 0)
            {
              Panel.Visible = false;
              _shadowPanel.Visible = false;
              _checkBoxSelectAll.Visible = false;
            }

        }
        #region Get Set Add DelPoint...Series
        /// <summary>
        /// Функция инициализирующая версию
        /// </summary>
        /// <param name="version">как результат - версия графика</param>
        public void w_Version(out Version version)
        {
            version = Assembly.GetExecutingAssembly().GetName().Version;
        }
        /// <summary>
        /// Функция создания(добавления) серий
        /// </summary>
        /// <param name="name">название вновь созданной серии(коллизии названий запрещены)</param>
        /// <param name="col">сопоставляемый с серией цвет</param>
        public void CreateSeries(string  name,Color col)
        {
            // Series, _logPoint, CheckBox and _label are parallel lists indexed alike. AddCheckBox
            // writes the name and colour into the last Series entry, so it must come after these
            // Adds.
            Series.Add(new CSeries());
            _logPoint.Add(new LogPoint());
            if (name == "")
                name = "line";
            // A fully transparent black colour, which includes Color.Empty, is replaced by black.
            if (col.A == 0 && col.B == 0 && col.G == 0 && col.R == 0)
                col = Color.Black;
            CheckBox checkBox = AddCheckBox(name, col,true);
            checkBox.Checked = true;
            Panel.Controls.Add(CheckBox[Series.Count - 1]);
            Panel.Controls.Add(_label[Series.Count - 1]);
        }

        /// <summary>
        /// Функция создания(добавления) серии(пакетом)
        /// </summary>
        /// <param name="cSeries">Массив серий</param>
        public void CreateSeries(CSeries[] cSeries)
        {
            int countOfSeries = cSeries.Length;
            Series.Clear();
            _logPoint.Clear();
            CheckBox.ForEach(c => c.Dispose());
            _label.ForEach(l => l.Dispose());
            CheckBox.Clear();
            _label.Clear();
            Panel.Controls.Clear();
            if (countOfSeries * (14) + Consts < Height - _rBDec.Height * 2 - 100)
            {
              Panel.Height=countOfSeries * (14) + Consts;
              _shadowPanel.Height = Panel.Height;
            }
            if (countOfSeries * (14) + Consts > Height - _rBDec.Height * 2 - 100)
            {
              Panel.Size = new Size(PanelWidth,Height - _rBDec.Height * 2 - 100);
              _shadowPanel.Size = new Size(PanelWidth, Height - _rBDec.Height * 2 - 100);
            }
            Panel.Visible = false;
            _shadowPanel.Visible = false;
            _checkBoxSelectAll.Visible = false;
            // Only the first element gets default name and colour. Later elements are used as they
            // are.
            if (cSeries[0].Name == null)
                cSeries[0].Name = "line";
            if (cSeries[0].Cl.A == 0 && cSeries[0].Cl.G == 0 && cSeries[0].Cl.B == 0 && cSeries[0].Cl.R == 0)
                cSeries[0].Cl = Color.Black;
            for (int i = 0; i < countOfSeries; i++)
            {
                Series.Add(cSeries[i]);
                _logPoint.Add(new LogPoint());
                foreach (var p in cSeries[i].SeriesData)
                    _logPoint[i].Log.Add(p.Y);
                CheckBox checkBox = AddCheckBox(cSeries[i].Name, cSeries[i].Cl,false);
                checkBox.Checked = true;
            }
            // Controls are added in reverse order.
            for (int i = Series.Count; i > 0; i--)
            {
                Panel.Controls.Add(CheckBox[i - 1]);
                Panel.Controls.Add(_label[i - 1]);
            }
          Panel.Visible = true;
          _shadowPanel.Visible = true;
          _checkBoxSelectAll.Visible = true;
          _panelHeight = FindPanelHeight(Height);
        }

        /// <summary>
        /// Функция удаления серии(записи вычисляемых индексов)
        /// </summary>
        /// <param name="name">название серии, котоаря будет удалена</param>
        /// <returns>возвращает статус ошибки. Если true, то процедура завершилась нормально, при ошибке false</returns>
        public bool RemoveSeries(string  name)
        {
            return RemoveSeries(FindIndex(name));
        }

        /// <summary>
        /// Функция удаления серии(записи вводимых индексов)
        /// </summary>
        /// <param name="indexSerie">индекс заполняемой серии</param>
        /// <returns>Возвращает статус ошибки. Если true, то процедура завершилась нормально, при ошибке false</returns>
        public bool RemoveSeries(int indexSerie)
        {
            if (indexSerie < 0 || indexSerie >= Series.Count)
                return false;
            Series.RemoveAt(indexSerie);
            _logPoint.RemoveAt(indexSerie);
            DelCheckBox(indexSerie);
            MakeAllMath();
            Invalidate();
            return true;
        }

        /// <summary>
        /// Функция удаляет все серии.
        /// </summary>
        public void RemoveAllSeries()
        {
            Series.Clear();
            _logPoint.Clear();
            CheckBox.ForEach(c => c.Dispose());
            _label.ForEach(l => l.Dispose());
            CheckBox.Clear();
            _label.Clear();
            Panel.Controls.Clear();
            MakeAllMath();
            Invalidate();
        }

        /// <summary>
        /// Функция вставки отдельных точек(записи вычисляемых индексов)
        /// </summary>
        /// <param name="name">название серии, куда будут вставляться точки</param>
        /// <param name="index">позиция, с которой начнётся вставка</param>
        /// <param name="point">координаты вставляемых точек</param>
        /// <returns>Возвращает статус ошибки. Если true, то процедура завершилась нормально, при ошибке false</returns>
        public bool SetVariable(string name, int index, Point[] point)
        {
            _number = FindIndex(name);
            if (_number < 0 || _number >= Series.Count)
                return false;
            SetVariable(_number, index, point);
            return true;
        }

        /// <summary>
        /// Функция вставки отдельных точек(записи вводимых индексов)
        /// </summary>
        /// <param name="indexSerie">индекс серии для заполнения</param>
        /// <param name="index">позиция, с которой начнётся вставка</param>
        /// <param name="point">координаты вставляемых точек</param>
        /// <returns>Возвращает статус ошибки. Если true, то процедура завершилась нормально, при ошибке false</returns>
        public bool SetVariable(int indexSerie, int index, Point[] point)
        {
            int max = point.Length;
            if (indexSerie < 0 || indexSerie >= Series.Count)
                return false;
            for (int i = 0; i < point.Length; i++)
            {
                if (float.IsNaN((float)point[i].Y))
                    return false;
            }
            // Insertion happens only when index is at most the current count. A larger index
            // inserts nothing, but true is still returned.
            if (Series[indexSerie].SeriesData.Count >= index)
            {
                for (int j = 0; j < max; j++)
                {
                    _countPoint++;
                    var p = new Point();
                    p.X = point[j].X;
                    p.Y = point[j].Y;
                    Series[indexSerie].SeriesData.Insert(index + j, p);
                    _logPoint[indexSerie].Log.Insert(index + j, p.Y);
                    if (CheckBox[indexSerie].Checked)
                    {
                        // _countPoint counts points added to any series since the control was
                        // made. Only the very first point seeds the bounds; later ones widen them.
                        if (_countPoint == 1)
                        {
                            MaxX = MinX = p.X;
                            MaxY = MinY = p.Y;
                        }
                        if (_countPoint != 1)
                        {
                            if (point[j].X > MaxX)
                                MaxX = p.X;
                            if (point[j].X < MinX)
                                MinX = p.X;

                        }
                    }
                    if (CheckBox[indexSerie].Checked)
                    {
                        if (_countPoint != 1)
                            if (point[j].Y > MaxY)
                                MaxY = p.Y;
                        if (_countPoint != 1)
                            if (point[j].Y < MinY)
                                MinY = p.Y;
                    }
                }
                // With a fixed range the Y bounds are reset to Min and Max after each insert,
                // whatever the data holds.
                if (!AxisYAutoRange)
                {
                    MaxY = Max;
                    MinY = Min;
                }
                // Clamped to at least 1 so that Math.Log10 in MinPower and MaxPower always gets a
                // positive argument.
                _maxsY = MaxY > 0 ? MaxY : 1;
                _minsY = MinY > 0 ? MinY : 1;
            }
            if (AutoRepaint && Series[indexSerie].SeriesData.Count > 0)
                Invalidate();
            return true;
        }

        /// <summary>
        /// Функция вставки отдельных точек с использованием асимптотических координат(записи вычисляемых индексов)
        /// </summary>
        /// <param name="name">Название серии, куда будут вставляться точки</param>
        /// <param name="index">Позиция, с которой начнётся вставка</param>
        /// <param name="point">Координаты вставляемых точек</param>
        /// <returns>Возвращает статус ошибки. Если true, то процедура завершилась нормально, при ошибке false</returns>
        public bool SetVariable(string  name, int index, int[] point)
        {
            _number = FindIndex(name);
            if (_number < 0 || _number >= Series.Count)
                return false;
            SetVariable(_number, index, point);
            return true;
        }

        /// <summary>
        /// Функция вставки отдельных точек с использованием асимптотических координат (записи вводимых индексов)
        /// </summary>
        /// <param name="indexSerie">Индекс серии для заполнения</param>
        /// <param name="index">Позиция, с которой начнётся вставка</param>
        /// <param name="point">Координаты вставляемых точек</param>
        /// <returns>Возвращает статус ошибки. Если true, то процедура завершилась нормально, при ошибке false</returns>
        public bool SetVariable(int indexSerie, int index, int[] point)
        {
            int max = point.Length;
            if (indexSerie < 0 || indexSerie >= Series.Count)
                return false;
            for (int i = 0; i < point.Length; i++)
            {
                if (float.IsNaN(point[i]))
                    return false;
            }
            if (Series[indexSerie].SeriesData.Count >= index)
            {
                for (int j = 0; j < max; j++)
                {
                    _countPoint++;
                    var p = new Point();
                    // Integer data takes its X from the position. Inserting 2 values at index 3
                    // gives X 3 and 4.
                    p.X = index + j;
                    p.Y = point[j];
                    Series[indexSerie].SeriesData.Insert(p.X, p);
                    _logPoint[indexSerie].Log.Insert(index + j, p.Y);
                }
                if (_countPoint > 1)
                {
                    // Points after the insert move right by the number inserted. In the example,
                    // former X 3 becomes 5.
                    for (int i = index + max; i < Series[indexSerie].SeriesData.Count; i++)
                        Series[indexSerie].SeriesData[i].X = Series[indexSerie].SeriesData[i].X + max;
                }
                MakeAllMath();
            }
            if (AutoRepaint && Series[indexSerie].SeriesData.Count > 0)
                Invalidate();
            return true;
        }

        /// <summary>
        /// Функция добавления точек в конец серии(записи вычисляемых индексов)
        /// </summary>
        /// <param name="name">Название серии</param>
        /// <param name="point">Координаты добавляемых точек</param>
        /// <returns>Возвращает статус ошибки. Если true, то процедура завершилась нормально, при ошибке false</returns>
        public bool Add(string  name, Point[] point)
        {
            _number = FindIndex(name);
            if (_number < 0 || _number >= Series.Count)
                return false;
            Add(_number, point);
            return true;
        }

        /// <summary>
        /// Функция добавления точек в конец серии(записи вводимых индексов)
        /// </summary>
        /// <param name="indexSerie">Индекс заполняемой серии</param>
        /// <param name="point">Координаты добавляемых точек</param>
        /// <returns>Возвращает статус ошибки. Если true, то процедура завершилась нормально, при ошибке false</returns>
        public bool Add(int indexSerie, Point[] point)
        {
            int max = point.Length;
            if (indexSerie < 0 || indexSerie >= Series.Count)
                return false;
            for (int i = 0; i < point.Length; i++)
                if (float.IsNaN((float)point[i].Y))
                    return false;
            if (Series[indexSerie].SeriesData.Count != 0)
            {
                Flag = true;
                if (CheckBox[indexSerie].Checked)
                    Fg = true;
            };
            for (int j = 0; j < max; j++)
            {
                var p = new Point();
                _countPoint++;
                p.X = point[j].X;
                p.Y = point[j].Y;
                Series[indexSerie].SeriesData.Add(p);
                _logPoint[indexSerie].Log.Add(p.Y);
                if (CheckBox[indexSerie].Checked)
                {
                    if (_countPoint == 1)
                    {
                        MaxX = MinX = p.X;
                        MaxY = MinY = p.Y;
                    }
                    if (_countPoint != 1)
                    {
                        if (p.X > MaxX)
                            MaxX = p.X;
                        if (p.X < MinX)
                            MinX = p.X;
                        if (p.Y > MaxY)
                            MaxY = p.Y;
                        if (p.Y < MinY)
                            MinY = p.Y;
                    }
                }
                if (!AxisYAutoRange)
                {
                    MaxY = Max;
                    MinY = Min;
                }

            }
            _maxsY = MaxY > 0 ? MaxY : 1;
            _minsY = MinY > 0 ? MinY : 1;
            if (AutoRepaint && Series[indexSerie].SeriesData.Count > 0)
                Invalidate();
            return true;
        }

        /// <summary>
        /// Функция добавления точек в конец серии с использованием асимптотических координат(записи вычисляемых индексов)
        /// </summary>
        /// <param name="name">Название серии</param>
        /// <param name="point">Координаты добавляемых точек</param>
        /// <returns>Возвращает статус ошибки. Если true, то процедура завершилась нормально, при ошибке false</returns>
        public bool Add(string  name, int[] point)
        {
            _number = FindIndex(name);
            if (_number < 0 || _number >= Series.Count)
                return false;
            Add(_number, point);
            return true;
        }

        /// <summary>
        /// Функция добавления точек в конец серии с использованием асимптотических координат(записи вводимых индексов)
        /// </summary>
        /// <param name="indexSerie">Индекс заполняемой серии</param>
        /// <param name="point">Координаты добавляемых точек</param>
        /// <returns>Возвращает статус ошибки. Если true, то процедура завершилась нормально, при ошибке false</returns>
        public bool Add(int indexSerie, int[] point)
        {
            int max = point.Length;
            if (indexSerie < 0 || indexSerie >= Series.Count)
                return false;
            for (int i = 0; i < point.Length; i++)
            {
                if (float.IsNaN(point[i]))
                    return false;
            }
            for (int j = 0; j < max; j++)
            {
                _countPoint++;
                var p = new Point();
                p.Y = point[j];
                // X continues from the points present plus those deleted earlier, so X keeps
                // rising while the front is trimmed. Example: 100 deleted and 50 kept gives a next
                // X of 150.
                p.X = Series[indexSerie].SeriesData.Count + Series[indexSerie].PointCount;
                Series[indexSerie].SeriesData.Add(p);
                _logPoint[indexSerie].Log.Add(p.Y);
                if (CheckBox[indexSerie].Checked)
                {
                    if (_countPoint == 1)
                    {
                        MaxX = MinX = p.X;
                        MaxY = MinY = p.Y;
                    }
                    if (_countPoint != 1)
                    {
                        if (p.X > MaxX)
                            MaxX = p.X;
                        if (p.X < MinX)
                            MinX = p.X;
                        if (p.Y > MaxY)
                            MaxY = p.Y;
                        if (p.Y < MinY)
                            MinY = p.Y;
                    }
                }
                if (!AxisYAutoRange)
                {
                    MaxY = Max;
                    MinY = Min;
                }
                _maxsY = MaxY > 0 ? MaxY : 1;
               _minsY = MinY > 0 ? MinY : 1;
            }
            if (AutoRepaint && Series[indexSerie].SeriesData.Count > 0)
                Invalidate();
            return true;
        }

        /// <summary>
        /// Функция удаления точек (записи вычисляемых индексов)
        /// </summary>
        /// <param name="name">Название серии</param>
        /// <param name="count">Количество удаляемых точек</param>
        /// <param name="index">Индекс начальной удаляемой точки</param>
        /// <returns>Возвращает статус ошибки. Если true, то процедура завершилась нормально, при ошибке false</returns>
        public bool DelPoint(string  name, int count, int index)
        {
            _number = FindIndex(name);
            if (_number < 0 || _number >= Series.Count)
                return false;
            if (index < 0 || index >= Series[_number].SeriesData.Count)
                return false;
            DelPoint(_number, count, index);
            return true;
        }

        /// <summary>
        /// Функция удаления точек(записи вводимых индексов)
        /// </summary>
        /// <param name="indexSerie">Индекс заполняемой серии</param>
        /// <param name="count">Количество добавляемых точек</param>
        /// <param name="index">Индекс начальной удаляемой точки</param>
        /// <returns>Возвращает статус ошибки. Если true, то процедура завершилась нормально, при ошибке false</returns>
        public bool DelPoint(int indexSerie, int count, int index)
        {
            if (indexSerie < 0 || indexSerie >= Series.Count)
                return false;
            if (index < 0 || index >= Series[indexSerie].SeriesData.Count)
                return false;
            for (int i = 0; i < count; i++)
            {
                Series[indexSerie].SeriesData.RemoveAt(index);
                _logPoint[indexSerie].Log.RemoveAt(index);
                // Counts each deleted point so appended integer data keeps increasing X.
                Series[indexSerie].PointCount++;
                // Stops early once nothing remains after index, so a count larger than the tail is
                // harmless.
                if (Series[indexSerie].SeriesData.Count - index == 0)
                    break;
            }
            if (!AxisYAutoRange)
            {
                MaxY = Max;
                MinY = Min;
            }
            if (AutoRepaint) 
                Invalidate();
            return true;
        }

        /// <summary>
        /// Функция удаления первых точек(записи вычисляемых индексов)
        /// </summary>
        /// <param name="name">Имя удаляемой серии</param>
        /// <param name="count">Количество удаляемых точек серии</param>
        /// <returns>Возвращает статус ошибки. Если true, то процедура завершилась нормально, при ошибке false</returns>
        public bool DelFirstPoint(string  name, int count)
        {
            _number = FindIndex(name);
            if (_number < 0 || _number >= Series.Count)
                return false;
            DelPoint(_number, count, 0);
            return true;
        }

        /// <summary>
        /// Функция удаления первых точек(записи вводимых индексов)
        /// Используется для перемещения графика
        /// </summary>
        /// <param name="indexSerie">Индекс удаляемой серии</param>
        /// <param name="count">Количество удаляемых точек серии</param>
        /// <returns>Возвращает статус ошибки. Если true, то процедура завершилась нормально, при ошибке false</returns>
        public bool DelFirstPoint(int indexSerie, int count)
        {
            if (indexSerie < 0 || indexSerie >= Series.Count)
                return false;
            DelPoint(indexSerie, count, 0);
            return true;
        }

        /// <summary>
        /// Функция удаления первых точек всех серий
        /// Используется для перемещения графика
        /// </summary>
        /// <param name="count">количество удаляемых точек</param>
        /// <returns>Возвращает статус ошибки. Если true, то процедура завершилась нормально, при ошибке false</returns>
        public bool DelAllSeries(int count)
        {
            for (int i = 0; i < Series.Count; i++)
                DelFirstPoint(i, count);
            return true;
        }

        /// <summary>
        /// Процедура очистки серии
        /// </summary>
        /// <param name="name">Имя очищаемой серии</param>
        public void ClearSerie(string name)
        {
            ClearSerie(FindIndex(name));
            Invalidate();
        }

        /// <summary>
        /// Процедура очистки серии(вызывается пользователем)
        /// </summary>
        /// <param name="indexSerie">Индекс очищаемой серии</param>
        public void ClearSerie(int indexSerie)
        {
            // Clearing one series also drops the bar bounds and any zoom for the whole chart.
            Series[indexSerie].SeriesData.Clear();
            _logPoint[indexSerie].Log.Clear();
            _minYForBoxes.Clear();
            _maxYForBoxes.Clear();
            MinZoomX = 0;
            MaxZoomX = 0;
            MaxZoomY = 0;
            MinZoomY = 0;
            _fForZoom = false;
            _fMuveGraphic = true;
            Invalidate();
        }

        /// <summary>
        /// Процедура очистки серий
        /// Сопровождается очисткой всех серий (вызывается пользователем)
        /// </summary>
        public void ClearAllSeries()
        {
            for (int i = 0; i < Series.Count; i++)
            {
                ClearSerie(i);
            }
            _flagDrawPoint = false;
            MakeAllMath();
            MinZoomX = 0;
            MaxZoomX = 0;
            MaxZoomY = 0;
            MinZoomY = 0;
            _fForZoom = false;
            _fMuveGraphic = true;
            Invalidate();
        }

        /// <summary>
        /// Процедура возвращает количество точек в серии
        /// </summary>
        /// <param name="name">Имя серии количество точек в которой необходимо узнать</param>
        /// <returns>Возвращает количество точек серии</returns>
        public int GetSeriePointCount(string  name)
        {
            _number = FindIndex(name);
            _pointCount = GetSeriePointCount(_number);
            return _pointCount;
        }

        /// <summary>
        /// Процедура возвращает количество точек в серии
        /// </summary>
        /// <param name="indexSerie">Номер серии количество точек в которой необходимо узнать</param>
        /// <returns>Возвращает количество точек серии</returns>
        public int GetSeriePointCount(int indexSerie)
        {
            _pointCount = Series[indexSerie].SeriesData.Count;
            return _pointCount;
        }

        /// <summary>
        /// Процедура возвращает наибольшее число точек среди всех серий
        /// </summary>
        /// <returns>Возвращает наибольшее число точек среди всех серий</returns>
        public int GetPointCountMax()
        {
            _maxPointCount = 0;
            for (int i = 0; i < Series.Count; i++)
            {
                GetSeriePointCount(i);
                if (_pointCount > _maxPointCount)
                    _maxPointCount = _pointCount;
            }
            return _maxPointCount;
        }
        /// <summary>
        /// Процедура выделяет (определяет как выводимые) все графики
        /// </summary>
        public void SelectAllSeries()
        {
            for (int i = 0; i < CheckBox.Count; i++)
            {
                CheckBox[i].Checked = true;
            }
        }
        /// <summary>
        /// Процедура снимает выделение со всех графиков (определяет как невыводимые)
        /// </summary>
        public void DeselectAllSeries()
        {
            for (int i = 0; i < CheckBox.Count; i++)
            {
                CheckBox[i].Checked = false;
            }
        }
        /// <summary>
        /// Процедура выделяет необходимый график (определяет как выводимый)
        /// </summary>
        public void SelectNeededSerie(int index)
        {
          if (CheckBox.Count>index)
            CheckBox[index].Checked = true;
        }
        /// <summary>
        /// Процедура снимает выделение с необходимого графика (определяет как невыводимый)
        /// </summary>
        public void DeselectNeededSerie(int index)
        {
          if (CheckBox.Count > index)
            CheckBox[index].Checked = false;
        }

        public void EnableNeededSerie(int index)
        {
          if (CheckBox.Count > index)
            CheckBox[index].Enabled = true;
        }

        public void DisableNeededSerie(int index)
        {
          if (CheckBox.Count > index)
          {
            // A disabled series is shown first, so it stays visible.
            // CheckBoxSelectAllCheckedChanged skips disabled boxes.
            CheckBox[index].Checked = true;
            CheckBox[index].Enabled = false;
          }
        }
        #endregion

        /// <summary>
        /// Метод поиска множителя для масштабирования графика
        /// </summary>
        /// <param name="fontSizes">Ширина выводимых символов</param>
        /// <param name="delta">Дополнительное расстояние между точками</param>
        /// <param name="intt">Размер графика по оси</param>
        /// <returns>Множитель точек</returns>
        private int FindMultiple(int fontSizes,int delta,double intt)
        {
            var muul = new Multiple();
            _multiple = Consts;
            _flagFloat = false;
            while (_multiple > 0)
            {
                // Starts from a step of Consts (10) and halves it while one step would still span
                // more than 2*(fontSizes+delta) pixels. Example: intt 100, VLength 400. Step 10
                // gives a segment of 10 and 40 px; with a limit of 28 it halves to 5. Step 5 gives
                // a segment of 20 and 20 px, which is under the limit, so 5 is returned.
                muul.Segment = (float)(intt / _multiple);
                muul.CountBetween = (float)(VLength / muul.Segment);
                if (!(muul.CountBetween > 2*(fontSizes + delta)))
                    break;
                // Integer halving runs 10, 5, 2, 1, 0. When it reaches 0, FindMultipleFloat picks
                // a fractional step, _flagFloat is set and 0 is returned.
                // MakeAllCalculateForMarking turns a 0 step into 1.
                _multiple /= 2;
                if (_multiple < 1)
                {
                 FindMultipleFloat();
                  _flagFloat = true;
                }
            }
            return _multiple;
        }

        /// <summary>
        /// Метод поиска множителя для масштабирования графика, если число дробное
        /// </summary>
        private void FindMultipleFloat()
        {
            var muul = new Multiple();
            _multipleFloat = 1;
            while (_multipleFloat > 0)
            {
                // Measures against _inttY and _wFont, not against the arguments given to
                // FindMultiple, and halves a float step that starts at 1: 1, 0.5, 0.25 and so on.
                muul.FloatSegment = (float) (_inttY/_multipleFloat);
                muul.CountBetween = (float)(VLength/muul.FloatSegment);
                if (!(muul.CountBetween > 2*(_wFont + DeltaX)))
                    break;
                _multipleFloat /= 2;
            }
            _flagFloat = true;
        }
        
        /// <summary>
        /// Метод рассчета координат маркеров по оси Х
        /// </summary>
        /// <param name="width">Ширина рабочей области x min</param>
        /// <param name="widths">Ширина рабочей области x max</param>
        /// <param name="height">Высота рабочей области y min</param>
        private void GetMarking(int width, int widths,int height)
        {
            var st = new Marking();
            st.CountBetween = _saveMarking.CountBetweens;
            st.Value = _saveMarking.Values;
            Small_markingX.Clear();
            for (int i = 0; i < TextMarkingX.Count; i++)
            {
                // Moves each saved X label by the pixel distance MinX has moved since the labels
                // were saved. Example: the saved MinMark is 100, MinX is now 110 and XCoef is 2,
                // so every label moves 20 px to the left.
                TextMarkingX[i].Marking = _saveMarking.Points[i].X - ((MinX - _saveMarking.MinMark) * XCoef);
                TextMarkingX[i].Text = _saveMarking.Points[i].Text;
            }
            // The outer pass repeats the inner removal loop. A RemoveAt inside a forward loop
            // skips the element that slides into index i; later passes catch those.
            for (int j = 0; j < TextMarkingX.Count; j++)
            {
                for (int i = 0; i < TextMarkingX.Count; i++)
                {
                    if (TextMarkingX[i].Marking < width) TextMarkingX.RemoveAt(i);
                }
            }
            // Continues from the last label that survived, so existing labels keep their places
            // while new ones are appended to the right. This throws if every label was removed or
            // the text is not an integer; the catch in MarkingXScale then rebuilds the labels from
            // scratch.
            st.Points = TextMarkingX[TextMarkingX.Count - 1].Marking;
            st.Coefic = Convert.ToInt32(TextMarkingX[TextMarkingX.Count - 1].Text);
            FillTextMarkingX(st.Points, st.Coefic, st.CountBetween, st.Value, widths, height);
            _saveMarking = new SaveMarking();
            _saveMarking.Points.Clear();
            for (int i = 0; i < TextMarkingX.Count; i++)
            {
                _pointFloat=new PointFloat();
                _pointFloat.Text = TextMarkingX[i].Text;
                _pointFloat.X = TextMarkingX[i].Marking;
                _saveMarking.Points.Add(_pointFloat);
            }
            _saveMarking.MaxMark = MaxX;
            _saveMarking.MinMark = MinX;
            _saveMarking.CountBetweens = st.CountBetween;
            _saveMarking.Values = st.Value;
            if(FlagDraw)
            SmallMarkingX(width,widths, height + 8, height + 5, st.CountBetween);
                else SmallMarkingX(width, widths, height- 4, height - 1, st.CountBetween);
        }
        /// <summary>
        ///  Метод маркировки по оси X
        /// </summary>
        /// <param name="width">Ширина рабочей области x min</param>
        /// <param name="widths">Ширина рабочей области x max</param>
        /// <param name="height">Высота рабочей области y min</param>
        protected void MarkingX(int width,int widths, int height)
        {
            var tst = new Marking();
            _flagDrawPoint = true;
            _saveMarking = new SaveMarking();
            _saveMarking.Points.Clear();
            TextMarkingX.Clear();
            Small_markingX.Clear();
            tst=MakeAllCalculateForMarking(MinX,MaxX,_multipleX,_wFontX,DeltaX, XCoef, width, 1);
            FillTextMarkingX(tst.Points, tst.Coefic, tst.CountBetween, tst.Value, widths, height);
            _saveMarking = new SaveMarking();
            for (int i = 0; i < TextMarkingX.Count; i++)
            {
                _pointFloat = new PointFloat();
                _pointFloat.Text = TextMarkingX[i].Text;
                _pointFloat.X = TextMarkingX[i].Marking;
                _saveMarking.Points.Add(_pointFloat);
            }
            _saveMarking.MaxMark = MaxX;
            _saveMarking.MinMark = MinX;
            _saveMarking.CountBetweens = tst.CountBetween;
            _saveMarking.Values = tst.Value;

            SmallMarkingX(width,widths,height,height+3,tst.CountBetween);
        }

        /// <summary>
        /// Метод заполнения листа больших маркеров для оси X
        /// </summary>
        /// <param name="points">Координата первого маркера</param>
        /// <param name="coefic">Коэффициент отображения координаты маркере</param>
        /// <param name="countBetween">Расстояние между двумя соседними координатами в пикселях</param>
        /// <param name="value">Расстояние до следующей координаты</param>
        /// <param name="width1">Ширина рабочей области x max</param>
        /// <param name="height1">Высота рабочей области y min</param>
        private void FillTextMarkingX(float points, double coefic, float countBetween, int value, int width1, int height1)
        {
            int iterator = 0;
            while (points <= width1)
            {
                iterator++;
                _textMarkingX = new TextMarking();

                _textMarkingX.Text = Convert.ToString(coefic);
                _textMarkingX.MarkingBegin = height1+5;
                _textMarkingX.MarkingEnd =height1+ 5+5;
                _textMarkingX.Marking = points;
                TextMarkingX.Add(_textMarkingX);

                points += countBetween;
                coefic += value;
                // At most DeltaX (20) major X labels are made per pass.
                if (iterator == DeltaX)
                   break;

            }
        }

        /// <summary>
        /// Метод рисования малых маркеров по оси  X
        /// </summary>
        /// <param name="width">Ширина рабочей области x min</param>
        /// <param name="widths">Ширина рабочей области x max</param>
        /// <param name="height">Высота рабочей области y min</param>
        /// <param name="heights">Высота рабочей области y max</param>
        /// <param name="countBetweenX">Расстояние между двумя соседними координатами в пикселях</param>
        private void SmallMarkingX(int width, int widths,int height, int heights, float countBetweenX)
        {
            var big = new Marking();
            big.CountBetween = (countBetweenX/10);
            big.Iterator = 0;
            // Minor ticks start at a tenth of the major spacing and double until they are more
            // than 4 px apart. Example: a major spacing of 30 gives 3, which becomes 6.
            while (big.CountBetween <= 4)
            {
              big.Iterator++;
              big.CountBetween *= 2;
              if (big.Iterator == DeltaX)
                break;
            }
            for (int i = 0; i < TextMarkingX.Count - 1; i++)
            {
                big.Points = TextMarkingX[i].Marking;
                FillSmallMarkingX(TextMarkingX[i + 1].Marking, height, heights, big.CountBetween, big.Points);
            }
            if (TextMarkingX.Count > 0)
            {
                big.Points = TextMarkingX[TextMarkingX.Count - 1].Marking;
                // After the ticks between labels, two more runs fill from the last label to the
                // right edge and from the left edge up to the first label.
                FillSmallMarkingX(widths, height, heights, big.CountBetween, big.Points);
                big.Points = width;
                FillSmallMarkingX(TextMarkingX[0].Marking, height, heights, big.CountBetween, big.Points);
            }
        }
        /// <summary>
        /// Метод заполнения листа малых маркеров для оси X
        /// </summary>
        /// <param name="goTo">Пределы вывода маркера</param>
        /// <param name="height">Высота рабочей области y min</param>
        /// <param name="heights">Высота рабочей области y max</param>
        /// <param name="betweenX">Расстояние между двумя соседними координатами в пикселях</param>
        /// <param name="xSmallPoint">Координата первого маркера</param>
        private void FillSmallMarkingX(float goTo, int height, int heights,float betweenX,float  xSmallPoint)
        {
            int iterator = 0;
            while (xSmallPoint <= goTo)
            {
                iterator++;
                _smallMarkingX = new SmallMarking();
                _smallMarkingX.SmallMarkingBegin = height;
                _smallMarkingX.SmallMarkingEnd = heights;
                _smallMarkingX.smallMarking = xSmallPoint;
                Small_markingX.Add(_smallMarkingX);
                xSmallPoint += betweenX;
                // Each run of minor ticks is capped at 20.
                if (iterator == DeltaX)
                  break;

            }
        }
        /// <summary>
        /// Метод маркировки для логарифмического представления по оси Y
        /// </summary>
        /// <param name="height">Высота рабочей области y min</param>
        /// <param name="heights">Высота рабочей области y max</param>
        /// <param name="weight">Ширина рабочей области x min</param>
        private void MarkingLog(int height, int heights, int weight)
        {
            var big = new Marking();
            FindLPixel();
            TextMarkingY.Clear();
            Small_markingY.Clear();
            big.CountBetween = _lPixel;
            // With no pixels per decade, the loop starts at the top bound with label 0, so at most
            // one label is made.
            if (big.CountBetween == 0)
            {
                big.Points = heights;
                big.Coefic = 0;
            }
            else
            {
                big.Points = height;
                big.Coefic = _minesY;
            }
            big.Iterator = 0;
            while (big.Points >= heights)
            {
                big.Iterator++;
                _textMarking = new TextMarking();
                _textMarking.Text = Convert.ToString(big.Coefic);
                _textMarking.MarkingBegin = weight ;
                _textMarking.MarkingEnd = weight - 5;
                _textMarking.Marking = big.Points;
                TextMarkingY.Add(_textMarking);
                big.Points = big.Points - big.CountBetween;
                // Each log label is the previous one times _multipleLog. Example: _minesY 1 with
                // step 10 gives 1, 10, 100.
                big.Coefic = big.Coefic*_multipleLog;
                if (big.Iterator == DeltaX)
                   break;

            }

            SmallMarkingY(weight, height, heights, big.CountBetween);
        }

        /// <summary>
        /// Метод маркировки по оси Y в линейном масштабе
        /// </summary>
        /// <param name="height">Высота рабочей области y max</param>
        /// <param name="heights">Высота рабочей области y min</param>
        /// <param name="weight">Ширина рабочей области x min</param>
        private void Marking(int height, int heights, int weight)
        {
            var big = new Marking();
            TextMarkingY.Clear();
            Small_markingY.Clear();
            if (MinY != MaxY)
              big = MakeAllCalculateForMarking(MinY, MaxY, _multipleY, _hFont, 2, YCoef, height, -1);
            else
            {
                // A single-value series gets one label at mid-height. The step of VLength/2+25
                // pushes any second label above the plot.
                big.Points = GraphicsHeight - SpForSmallBorder -VLength/2;
                big.Coefic = MinY;
                big.Value = 0;
                big.CountBetween = VLength/2+25;
            }

            FillTextMarkingY(big.Points, big.Coefic, big.Value, big.CountBetween, heights, weight);
            SmallMarkingY(weight, height, heights, big.CountBetween);
        }

    /// <summary>
    /// Функция совершающего расчеты для маркировок
    /// </summary>
    /// <param name="minNum">Минимальное значение координаты графика</param>
    /// <param name="maxNum">Максимальное значение координаты графика</param>
    /// <param name="multiples">Множитель координаты графика</param>
    /// <param name="fonts">количество символов для получения этого числа (внутренний коэффициент)</param>
    /// <param name="delta">Расстояние между маркерами в количестве символов (внутренний коэффициент)</param>
    /// <param name="coefs">коэффициент отображения координаты</param>
    /// <param name="size">Длина рабочей области, соответствующая координате Y</param>
    /// <param name="direction">Direction of the axis in pixels: 1 to the right (X), -1 upwards (Y)</param>
    /// <returns>Возвращает структуру необходимых маркировочных элементов</returns>
    private Marking MakeAllCalculateForMarking(double minNum, double maxNum, int multiples, int fonts,
                                                                    int delta, double coefs, int size, int direction)
    {
      Marking marking = new Marking();
        #region 
        if (minNum != maxNum)
        {
          if (multiples == 0)
            multiples = 1;
            // With a fixed range, or a minimum already on a step boundary, the first label sits at
            // the bottom edge and shows minNum.
            if (Math.Round(minNum, 0) % multiples == 0 || !AxisYAutoRange)
            {
              marking.Points = size;
                marking.Coefic = minNum;
            }
            else
            {
                marking.DistanceToBegin = direction * (multiples - minNum % multiples) * coefs;
                marking.Points = (float) (size + marking.DistanceToBegin);
                if (AxisYAutoRange)
                  marking.Coefic = (float) (minNum + (multiples - (minNum%multiples)));
            }
        }
        if (minNum == maxNum)
        {
          marking.Points = size;
          marking.Coefic = minNum;
        }
      marking.CountBetween = (float) (coefs*multiples);
      marking.Value = multiples;
      marking.Iterator = 0;
      // Widens the label step until neighbouring labels sit more than 2*(fonts+delta) pixels
      // apart, so the text cannot overlap. Both the pixel gap and the value step double on each
      // pass. Example: coefs 3 px per unit and multiples 10 give 30 px; with fonts 12 and delta 2
      // the limit is 28, so 30 is kept. A gap of 20 px would become 40 px with a step of 20. The
      // loop stops after DeltaX (20) passes.
      while (marking.CountBetween <= 2 * (fonts + delta))
        {
          marking.Iterator++;
          marking.CountBetween *= 2;
          marking.Value *= 2;
          if (marking.Iterator == DeltaX)
            return marking;
        }
        #endregion
        return marking;
    }

        /// <summary>
        /// Метод маркировки по оси Y для дробных величин
        /// </summary>
        /// <param name="height">Высота рабочей области y max</param>
        /// <param name="heights">Высота рабочей области y min</param>
        /// <param name="weight">Ширина рабочей области x min</param>
        private void MarkingFloat(int height, int heights, int weight)
        {
            var big = new Marking();
            TextMarkingY.Clear();
            Small_markingY.Clear();
            if (MinY != MaxY)
            {
                // The first fractional label is the next multiple of _multipleFloat at or above
                // MinY. Example: MinY 0.3 with step 0.25 leaves 0.05, so the label is 0.5, placed
                // 0.2*YCoef px above the bottom.
                big.DistanceToBegin = (float)((_multipleFloat - MinY % _multipleFloat) * YCoef);
                if (MinY % _multipleFloat == 0)
                {
                    big.Points = height;
                    big.Coefic = MinY;
                }
                else
                {
                    big.Points = (float)(height - (_multipleFloat - MinY % _multipleFloat) * YCoef);
                    big.Coefic = MinY + (_multipleFloat - MinY % _multipleFloat);
                }
                big.CountBetween = (float)(YCoef * _multipleFloat);
                big.ValueFloat = _multipleFloat;
                big.Iterator = 0;
                while (big.CountBetween <= 2 * (_hFont + 2))
                {
                    big.Iterator++;
                    // The fractional step grows by whole steps (0.25, 0.5, 0.75, ...), not by
                    // doubling, until labels are 2*(_hFont+2) px apart or 20 passes have run.
                    big.CountBetween = (float)(big.CountBetween + YCoef * _multipleFloat);
                    big.ValueFloat += _multipleFloat;
                    if (big.Iterator == DeltaX)
                        break;
                }
            }
            else
            {
                big.Points = GraphicsHeight - SpForSmallBorder - VLength / 2;
                big.Coefic = MinY;
                big.Value = 0;
                big.CountBetween = VLength / 2 + 25;
            }
            FillTextMarkingY(big.Points, big.Coefic, big.ValueFloat, big.CountBetween, heights, weight);
            SmallMarkingY(weight, height, heights, big.CountBetween);
        }

        /// <summary>
        /// Метод заполнения листа больших маркеров для оси Y
        /// </summary>
        /// <param name="points">Координата первого маркера</param>
        /// <param name="coefics">Значение первого маркера</param>
        /// <param name="valueFloat">Шаг значения между маркерами</param>
        /// <param name="countBetween">Расстояние между двумя соседними маркерами в пикселях</param>
        /// <param name="height1">Высота рабочей области y min</param>
        /// <param name="weight1">Ширина рабочей области x min</param>
        private void FillTextMarkingY(float points, double coefics, float valueFloat, float countBetween, int height1, int weight1)
        {
            // Label values are rounded to 3 decimals on a fractional scale and to whole numbers
            // otherwise, so float drift such as 0.30000001 never shows.
            var coefic = (float)coefics;
            while (points >= height1)
            {
                _textMarking = new TextMarking();
                if (_flagFloat)
                    coefic = (float)Math.Round(coefic, 3);
                if (!_flagFloat)
                    coefic = (float)Math.Round(coefic, 0);
                _textMarking.Text = Convert.ToString(coefic);
                _textMarking.MarkingBegin = weight1;
                _textMarking.MarkingEnd = weight1 - 5;
                _textMarking.Marking = points;
                TextMarkingY.Add(_textMarking);
                points -= countBetween;
                if (_flagFloat)
                    coefic += (float)Math.Round(valueFloat, 3);
                if (!_flagFloat)
                    coefic += Convert.ToInt32(valueFloat);
                // Stops after one label when the pixel step is not positive. Otherwise points
                // would never fall below height1 and the loop would not end.
                if (countBetween <= 0)
                    return;
            }
        }

        /// <summary>
        /// Метод рисования малых маркеров по оси Y
        /// </summary>
        /// <param name="weight">Ширина рабочей области x min</param>
        /// <param name="height">Высота рабочей области y max</param>
        /// <param name="heights">Высота рабочей области y min</param>
        /// <param name="countBetweenY">Расстояние между двумя соседними координатами в пикселях</param>
        private void SmallMarkingY(int weight, int height, int heights, float countBetweenY)
        {
            float ySmallPoint;
            float betweenY = countBetweenY / 10;
            int iterator = 0;
            // On the Y axis the minor spacing must exceed 7 px. Example: 30 gives 3, then 6, then
            // 12.
            while (betweenY <= 7)
            {
                iterator++;
                betweenY *= 2;
                if (iterator == DeltaX)
                    break;
            }
            for (int i = 0; i < TextMarkingY.Count - 1; i++)
            {
                ySmallPoint = TextMarkingY[i].Marking;
                FillSmallMarkingY(TextMarkingY[i + 1].Marking, weight, ySmallPoint, betweenY);
            }
            if (TextMarkingY.Count > 0)
            {
                ySmallPoint = TextMarkingY[TextMarkingY.Count - 1].Marking;
                FillSmallMarkingY(heights, weight, ySmallPoint, betweenY);
                ySmallPoint = height;
                FillSmallMarkingY(TextMarkingY[0].Marking, weight, ySmallPoint, betweenY);
            }
        }

        /// <summary>
        /// Метод заполнения листа малых маркеров для оси Y
        /// </summary>
        /// <param name="goTo">Пределы вывода маркера</param>
        /// <param name="weight">Ширина рабочей области x min</param>
        /// <param name="ySmallPoint">Координата первого маркера</param>
        /// <param name="betweenY">Расстояние между двумя соседними маркерами в пикселях</param>
        private void FillSmallMarkingY(float goTo, int weight, float ySmallPoint, float betweenY)
        {
            int iterator = 0;
            while (ySmallPoint >= goTo)
            {
                iterator++;
                _smallMarking = new SmallMarking();
                _smallMarking.SmallMarkingBegin = weight;
                _smallMarking.SmallMarkingEnd = weight - 3;
                _smallMarking.smallMarking = ySmallPoint;
                Small_markingY.Add(_smallMarking);
                ySmallPoint -= betweenY;
                if (iterator == DeltaX)
                    return;
            }
        }

        /// <summary>
        /// Функция вычисления процента от размера в пикселях
        /// </summary>
        /// <param name="width">Размер в пикселях</param>
        /// <param name="percent">Процент</param>
        /// <returns>Количество пикселей</returns>
        private static int CalcPercentInPixel(int width, int percent)
        {
            // Example: width 400 at 50% gives 200 px.
            return Convert.ToInt32(Convert.ToDouble(width) * (Convert.ToDouble(percent) / 100));
        }

        /// <summary>
        /// Функция поиска индекса серии по имени
        /// </summary>
        /// <param name="name">Имя серии</param>
        /// <returns>Индекс серии</returns>
        private int FindIndex(string name)
        {
            _serieIndex = -1;
            for (int i = 0; i < Series.Count; i++)
            {
                // There is no break, so when names repeat the last match wins.
                if (Series[i].Name == name)
                    _serieIndex = i;
            }
            return _serieIndex;
        }

        /// <summary>
        /// Процедура поиска границ серии по оси X
        /// </summary>
        /// <param name="indexS">Индекс серии</param>
        private void FindMinMaxX(int indexS)
        {
            for (int i = 0; i < Series[indexS].SeriesData.Count; i++)
            {
                if (Series[indexS].SeriesData[i].X > MaxX)
                    MaxX = Series[indexS].SeriesData[i].X;
                if (Series[indexS].SeriesData[i].X < MinX)
                    MinX = Series[indexS].SeriesData[i].X;
            }
        }

        /// <summary>
        /// Процедура поиска границ серии
        /// </summary>
        /// <param name="indexS">Индекс серии</param>
        private void FindMinMax(int indexS)
        {
            _counter++;
            for (int i = 0; i < Series[indexS].SeriesData.Count; i++)
            {
                if (Series[indexS].SeriesData[i].Y > MaxY)
                    MaxY = Series[indexS].SeriesData[i].Y;
                if (Series[indexS].SeriesData[i].Y < MinY)
                    MinY = Series[indexS].SeriesData[i].Y;
            }
            // Every FindMinMax call appends the current bounds. FindMinMaxForBars takes the
            // extremes of everything gathered so far, and only ClearSerie empties these lists.
            _maxYForBoxes.Add(MaxY);
            _minYForBoxes.Add(MinY);
            if (AxisYAutoRange)
            {
                if (_chartView == enumChartView.LinePlot)
                {
                    for (int i = 0; i < Series[indexS].SeriesData.Count; i++)
                    {
                        if (Series[indexS].SeriesData[i].Y > MaxY)
                        {
                            MaxY = Series[indexS].SeriesData[i].Y;
                            _maxYForBoxes.Add(MaxY);
                        }
                        _maxsY = MaxY > 0 ? MaxY : 1;
                        if (Series[indexS].SeriesData[i].Y < MinY)
                        {
                            MinY = Series[indexS].SeriesData[i].Y;
                            _minYForBoxes.Add(MinY);
                        }
                        _minsY = MinY > 0 ? MinY : 1;
                    }
                }
                else
                    FindMinMaxForBars();
            }
            if (!AxisYAutoRange)
            {
                MaxY = Max;
                _maxsY = MaxY > 0 ? MaxY : 1;
                MinY = Min;
                _minsY = MinY > 0 ? MinY : 1;
            }
            if (_chartView == enumChartView.LinePlot)
                FindMinMaxX(indexS);
        }

        /// <summary>
        /// Процедура поиска границ для столбчатого графика
        /// </summary>
        private void FindMinMaxForBars()
        {
            for (int i = 0; i < _minYForBoxes.Count; i++)
            {
                if (_minYForBoxes[i] < MinY)
                    MinY = _minYForBoxes[i];
            }
            for (int i = 0; i < _maxYForBoxes.Count; i++)
            {
                if (_maxYForBoxes[i] > MaxY)
                    MaxY = _maxYForBoxes[i];
            }
        }

        /// <summary>
        /// Процедура вычисления коэффициентов отображения координат
        /// </summary>
        private void FindCoef()
        {
            // When the range is empty, the value itself is used as the span, so the scale stays
            // finite. Example: MinY = MaxY = 5 gives _inttY 5 and YCoef VLength/5. A span of 0
            // becomes 1 so the division below cannot divide by zero.
            if (MaxY == MinY)
                _inttY = MaxY;
            else
                _inttY = MaxY - MinY;
            if (_inttY == 0)
                _inttY = 1;
            YCoef = VLength / Math.Abs(_inttY);
            if (MaxX == MinX)
                InttX = MaxX;
            else
                InttX = MaxX - MinX;
            if (InttX == 0)
                InttX = 1;
            // HLength is a float, so XCoef keeps fractions even though InttX is an int. Example:
            // HLength 500 and InttX 200 give 2.5 px per unit.
            XCoef = HLength / InttX;
        }

        /// <summary>
        /// Процедура вычисления длин рабочей области
        /// </summary>
        /// <param name="right">Правая граница</param>
        /// <param name="left">Левая граница</param>
        /// <param name="bottom">Нижняя граница</param>
        /// <param name="top">Верхняя граница</param>
        protected void FindHvLength(int right, int left, int bottom, int top)
        {
            HLength = Math.Abs(right - left);
            VLength = Math.Abs(bottom - top);
        }

        /// <summary>
        /// Процедура перерасчета границ всех выводимых серий
        /// </summary>
        private void MakeAllMath()
        {
            // Seeds the bounds from the first point of the first visible series that has data.
            // FindMinMax then only widens them.
            if (Series.Count == 0)
                MaxX = MinX;
            for (int i = 0; i < Series.Count; i++)
            {
                if (CheckBox[i].Checked)
                {
                    // A visible but empty series sets X to 0 before the search moves on.
                    MaxX = MinX = 0;
                    if (Series[i].SeriesData.Count > 0)
                    {
                        MinX = Series[i].SeriesData[0].X;
                        MaxX = Series[i].SeriesData[0].X;
                        MinY = Series[i].SeriesData[0].Y;
                        MaxY = Series[i].SeriesData[0].Y;
                        break;
                    }
                }
            }
            for (int i = 0; i < Series.Count; i++)
            {
                if (Series[i].SeriesData.Count > 0 && CheckBox[i].Checked)
                    FindMinMax(i);
            }
        }

        /// <summary>
        /// Процедура поиска минимальной степени
        /// </summary>
        private void MinPower()
        {
            // Rounds log10 down to the decade below the minimum. Example: 250 gives log 2.398,
            // which rounds to 2 and stays 2. 800 gives 2.903, which rounds to 3, and since 3 >
            // 2.903 it becomes 2.
            double log = Math.Log10(_minsY);
            _powMin = Math.Round(log);
            if (_powMin > log)
                _powMin--;
            // When MinY is below 1, the scale starts at 10^0 = 1.
            if (MinY < 1)
                _powMin = 0;
        }

        /// <summary>
        /// Процедура поиска максимальной степени
        /// </summary>
        private void MaxPower()
        {
            // Rounds log10 up to the decade above the maximum. Example: 250 gives 2.398, which
            // rounds to 2, and since 2 < 2.398 it becomes 3, so the top is 1000.
            double log = Math.Log10(_maxsY);
            _powMax = Math.Round(log);
            if (_powMax < log)
                _powMax++;
            if (MaxY <= 0)
                _powMax = 0;
            // When all data is zero or negative, the top is set to decade 1 so that _powMax -
            // _powMin is not zero.
            if (MaxY <= 0 && MinY <= 0)
                _powMax = 1;
        }

        /// <summary>
        /// Процедура вычисления логарифмических координат серии
        /// </summary>
        /// <param name="indexS">Индекс серии</param>
        private void Logarithm(int indexS)
        {
            double minLog = _minesY;
            for (int i = 0; i < Series[indexS].SeriesData.Count; i++)
            {
                // Stores the decades above the bottom of the scale. Example: Y 500 with minLog 100
                // gives log10(5) = 0.699. Values below 1 are stored as 0 and drawn on the bottom
                // line.
                double log = Series[indexS].SeriesData[i].Y >= 1 ? Math.Log10(Series[indexS].SeriesData[i].Y / minLog) : Math.Log10(1);
                _logPoint[indexS].Log[i] = log;
            }
        }

        /// <summary>
        /// Процедура вычисления количества пикселей на один десятичный порядок
        /// </summary>
        private void FindLPixel()
        {
            // Pixels per decade come from the available height. Example: VLength 400 over decades
            // 0..4 gives 100 px.
            if (_powMax - _powMin != 0)
                _lPixel = (int)(VLength / (_powMax - _powMin));
            else
                _lPixel = (int)(VLength / 1f);
            // While a decade is too short for a label (under 2*(_hFont+2)), pixels and label step
            // grow together: the pixels double and the step is multiplied by 10. Example: with
            // _hFont 11 the limit is 26, so 20 px becomes 40 px and _multipleLog becomes 100. A
            // zero _lPixel leaves the loop at once.
            while (_lPixel > 0 && _lPixel < 2 * (_hFont + 2))
            {
                _lPixel *= 2;
                _multipleLog = Consts * _multipleLog;
            }
        }

        /// <summary>
        /// Процедура расчетов для логарифмической шкалы
        /// </summary>
        /// <param name="ind">Индекс серии</param>
        private void MakeAllMathLog(int ind)
        {
            // The label step is reset to one decade before each log pass, because FindLPixel
            // multiplies it.
            _multipleLog = Consts;
            MinPower();
            MaxPower();
            _maxesY = (int)Math.Pow(10, _powMax);
            _minesY = (int)Math.Pow(10, _powMin);
            FindLPixel();
            Logarithm(ind);
        }

        /// <summary>
        /// Функция маркировок по оси X (используется для дополнительных подсчетов)
        /// </summary>
        /// <param name="width">Ширина рабочей области x min</param>
        /// <param name="widths">Ширина рабочей области x max</param>
        /// <param name="height">Высота рабочей области y min</param>
        protected void MarkingXScale(int width, int widths, int height)
        {
            if (_fForZoom)
            {
                MinX = MinZoomX;
                MinY = MinZoomY;
                MaxX = MaxZoomX;
                MaxY = MaxZoomY;
                FindCoef();
            }
            FindCoef();
            if (!_flagDrawPoint)
            {
                _multipleX = FindMultiple(_wFontX, DeltaX, InttX);
                if (FlagDraw)
                MarkingX(width, widths, height + 5);
                else  MarkingX(width, widths, height);
            }
           
            if (_flagDrawPoint)
            {

                // Saved labels are reused only when both bounds have grown by the same amount, as
                // when data scrolls to the right. Any other change rebuilds the X labels.
                if (MinX > _saveMarking.MinMark && MaxX - MinX == _saveMarking.MaxMark - _saveMarking.MinMark)
                {
                    // GetMarking can throw on an empty label list or a non-numeric label text; the
                    // fallback recomputes the labels in full.
                    try
                    {
                      if (FlagDraw)
                      GetMarking(PixelRectWidth1,PixelRectWidth2,GraphicsHeight - SpForSmallBorder);
                        else
                      GetMarking(PixelRectWidth1, PixelRectWidth2, GraphicsHeight - SpForSmallBorder + 5);
                    }
                    catch
                    {
                        if (FlagDraw)
                        MarkingX(width, widths, height + 5);
                        else MarkingX(width, widths, height);
                    }
                }
                else
                {
                    _multipleX = FindMultiple(_wFontX, DeltaX, InttX);
                    if (FlagDraw)
                    MarkingX(width, widths, GraphicsHeight - SpForSmallBorder + 5);
                    else MarkingX(width, widths, GraphicsHeight - SpForSmallBorder);
                }
            }
        }
        
        /// <summary>
        /// Функция поиска размеров шрифта
        /// </summary>
        /// <param name="spForSmallBorder">Расстояние от края изображения до графика</param>
        /// <param name="g">графическая область работы</param>
        private void  FindFontSizes(int spForSmallBorder, Graphics g)
        {
          using var myFont = new Font("Arial", FontSize);
          // ReSharper disable once UnusedVariable
          using var myFontSize = new Font("Arial", 10);
          // Resets the left border on every paint before MarkingYScale widens it.
          PixelRectWidth1 = spForSmallBorder;
          PixelRectWidth2 = Panel.Location.X - Consts;
          if (ChartView == enumChartView.LinePlot)
          {
            FindHvLength(PixelRectWidth2, PixelRectWidth1, GraphicsHeight - spForSmallBorder,
                         spForSmallBorder);
          }
          else
          {
            //В случае вывода графика типа BoxPlot координата У отображается только по центру
            FindHvLength(PixelRectWidth2, PixelRectWidth1, GraphicsHeight - BorderForBoxPlot,
                         spForSmallBorder);
          }
          for (int i = 0; i < Series.Count; i++)
          {
            if (Series[i].SeriesData.Count != 0 && CheckBox[i].Checked)
            {
              //Для масштабирования сначала получается ширина соответствующая ширина шрифта по оси Х
              string maxes = MaxX.ToString();
              // The X label width is taken from the text of MaxX, which is assumed to be the
              // longest X label.
              _wFontX = (int)g.MeasureString(maxes, myFont).Width;
              if (_rBDec.Checked)
              {
                //Для масштабирования сначала получается высота соответствующая высота шрифта по оси Y
                string maxY = MaxY.ToString();
                _hFont = (int)g.MeasureString(maxY, myFont).Height;
                _multipleY = FindMultiple(_hFont, 2, _inttY);
                if (_flagFloat)
                {
                  MarkingFloat(GraphicsHeight - spForSmallBorder, spForSmallBorder, PixelRectWidth1);
                  if (TextMarkingY.Count > 0)
                  {
                    // On a fractional scale the Y width is taken from the widest rounded label
                    // actually produced.
                    var f = Math.Round(Convert.ToDouble(TextMarkingY[0].Text), 3);
                    maxY = f.ToString();
                  }
                  _wFont = (int)g.MeasureString(maxY, myFont).Width;
                  //Далее вычисленное значение ширины шрифта по Y необходимо преобразовать к целочисленному формату
                  for (int j = 0; j < TextMarkingY.Count; j++)
                  {
                    var f = Math.Round(Convert.ToDouble(TextMarkingY[j].Text), 3);
                    string str = f.ToString();
                    int s = (int)g.MeasureString(str, myFont).Width;
                    if (s > _wFont) _wFont = s;
                  }
                }
                if (!_flagFloat)
                {
                  double max = Math.Round(MaxY, 3);
                  maxY = max.ToString();
                  string minY = Math.Round(MinY, 3).ToString();
                  _wFont = (int)g.MeasureString(maxY, myFont).Width;
                  int s = (int)g.MeasureString(minY, myFont).Width;
                  if (s > _wFont) _wFont = s;
                }
              }
              if (_rBLog.Checked)
              {
                MakeAllMathLog(i);
                string maxY = _maxesY.ToString();
                _wFont = (int)g.MeasureString(maxY, myFont).Width;
              }
            }
          }
        }

        /// <summary>
        /// Функция перерасчета маркеров по оси Y (используется для дополнительных подсчетов)
        /// </summary>
        /// <param name="spForSmallBorder">Расстояние от края изображения до графика</param>
        /// <param name="g">графическая область работы</param>
        protected void MarkingYScale(int spForSmallBorder, Graphics g)
        {
            // Shifts the plot right by the widest Y label. FindFontSizes resets PixelRectWidth1 on
            // each paint, so the shift is not added twice.
            PixelRectWidth1 += _wFont;
            MakeAllMath();
            if (ChartView == enumChartView.LinePlot)
            {
              FindHvLength(PixelRectWidth2, PixelRectWidth1, GraphicsHeight - spForSmallBorder,
                             spForSmallBorder);
            }
            else
            {
                FindHvLength(PixelRectWidth2, PixelRectWidth1, GraphicsHeight - BorderForBoxPlot,
                             spForSmallBorder);
            }
            FindCoef();
            if (_rBDec.Checked)
            {
              _multipleY = FindMultiple(_hFont, 2, _inttY);
              if (_fForZoom)
              {
                MinX = MinZoomX;
                MinY = MinZoomY;
                MaxX = MaxZoomX;
                MaxY = MaxZoomY;
                FindCoef();
              }
              if (_flagFloat == false)
              {
                if (ChartView == enumChartView.LinePlot)
                {
                  if (MinY != MaxY)
                  {
                    Marking(GraphicsHeight - spForSmallBorder, spForSmallBorder, PixelRectWidth1);
                  }

                  if (MinY == MaxY)
                  {
                    // With MinY == MaxY both bounds are the vertical centre, so the labels cluster
                    // there.
                    Marking(spForSmallBorder + ((GraphicsHeight - 2 * spForSmallBorder) / 2),
                            spForSmallBorder + ((GraphicsHeight - 2 * spForSmallBorder) / 2),
                            PixelRectWidth1);
                  }
                }

                else
                {
                  if (MinY != MaxY)
                  {
                    Marking(GraphicsHeight - BorderForBoxPlot, spForSmallBorder, PixelRectWidth1);
                  }

                  if (MinY == MaxY)
                  {
                    Marking(spForSmallBorder + ((GraphicsHeight - 2 * BorderForBoxPlot) / 2),
                            spForSmallBorder + ((GraphicsHeight - 2 * BorderForBoxPlot) / 2),
                            PixelRectWidth1);
                  }
                }
              }
              if (_flagFloat)
              {
                if (ChartView == enumChartView.LinePlot)
                  MarkingFloat(GraphicsHeight - spForSmallBorder, spForSmallBorder, PixelRectWidth1);
                else
                  MarkingFloat(GraphicsHeight - BorderForBoxPlot, spForSmallBorder, PixelRectWidth1);
              }
            }
            if (_rBLog.Checked)
            {
                if(_flagFloat)
                 if (ChartView == enumChartView.LinePlot)
                {
                    MarkingLog(GraphicsHeight - spForSmallBorder, spForSmallBorder, PixelRectWidth1);
                }
                else
                {
                    MarkingLog(GraphicsHeight - BorderForBoxPlot, spForSmallBorder, PixelRectWidth1);
                }

            }
            if(_rBLog.Checked )
            {
               if (ChartView == enumChartView.LinePlot)
                {
                    MarkingLog(GraphicsHeight - spForSmallBorder, spForSmallBorder, PixelRectWidth1);
                }
                else
                {
                    MarkingLog(GraphicsHeight - BorderForBoxPlot, spForSmallBorder, PixelRectWidth1);
                }

            }
           
        }
        /// <summary>
        /// Функция вычисления координат точек СЛИНЕЙНОЙ МАРКИРОВКЕ ПО ОСИ Y
        /// </summary>
        /// <param name="jt">Индекс вычисляемой точки</param>
        /// <param name="i">Индекс заполняемой серии</param>
        private void DecPoints(int jt, int i)
        {
            if (_fForZoom == false)
            {
                if (AxisYAutoRange)
                {
                    if (MinY != MaxY)
                    {
                        // Linear X mapping. Example: PixelRectWidth1 60, MinX 0, XCoef 2.5 and X
                        // 40 give 160.
                        _masPoint[jt].X = Convert.ToInt32(PixelRectWidth1 + (Series[i].SeriesData[jt].X - MinX) * XCoef);
                        // Linear mapping: Y = GraphicsHeight - SpForSmallBorder - (value - MinY) *
                        // YCoef. Example: height 300, MinY 0, YCoef 2 and value 50 give 175.
                        _masPoint[jt].Y = Convert.ToInt32(GraphicsHeight -SpForSmallBorder -
                                                    (Series[i].SeriesData[jt].Y - MinY) * YCoef);
                        _smallBorder =4;
                    }
                    else
                    {
                        _masPoint[jt].X = Convert.ToInt32(PixelRectWidth1 + (Series[i].SeriesData[jt].X - MinX) * XCoef);
                        // When every Y is equal, the line is drawn at mid-height of the plot.
                        _masPoint[jt].Y = Convert.ToInt32(GraphicsHeight - SpForSmallBorder- VLength/2);
                        _smallBorder =4;
                    }
                }
                if (!AxisYAutoRange)
                {
                    _smallBorder = 0;
                    if ((Series[i].SeriesData[jt].Y <= MaxY) && (Series[i].SeriesData[jt].Y >= MinY))
                    {
                        _masPoint[jt].X = Convert.ToInt32(PixelRectWidth1 + (Series[i].SeriesData[jt].X - MinX) * XCoef);
                        _masPoint[jt].Y = Convert.ToInt32(GraphicsHeight -SpForSmallBorder -
                                                    (Series[i].SeriesData[jt].Y - MinY) * YCoef);
                    }
                    else
                    {
                        if (Series[i].SeriesData[jt].Y > MaxY)
                        {
                            // 23 is the top edge of the frame drawn at the end of MakeAllDrawings.
                            // Values above a fixed MaxY are pinned there.
                            _masPoint[jt].Y = 23;
                            _masPoint[jt].X =
                                Convert.ToInt32(PixelRectWidth1 +
                                                (Series[i].SeriesData[jt].X - MinX) * XCoef);
                        }
                        if (Series[i].SeriesData[jt].Y < MinY)
                        {
                            // Values below a fixed MinY are pinned to the bottom line.
                            _masPoint[jt].Y = GraphicsHeight -SpForSmallBorder;
                            _masPoint[jt].X =
                                Convert.ToInt32(PixelRectWidth1 +
                                                (Series[i].SeriesData[jt].X - MinX) * XCoef);
                        }
                    }
                }
                // The bar view's axis and baseline sit BorderForBoxPlot above the bottom.
                if (ChartView == enumChartView.BarGraph)
                    _masPoint[jt].Y -= BorderForBoxPlot - SpForSmallBorder;

            }
            //Вычисления координат для зуммированного графика
            if (_fForZoom == true)
            {
                _smallBorder = 0;
                if (MinY != MaxY)
                {
                    if (Series[i].SeriesData[jt].Y <= MaxY && Series[i].SeriesData[jt].Y >= MinY)
                    {
                        _masPoint[jt].Y = Convert.ToInt32(GraphicsHeight - SpForSmallBorder -
                                                          (Series[i].SeriesData[jt].Y - MinY) * YCoef);
                    }
                    else
                    {
                        // When zoomed, points outside the Y window are pinned to the frame. The
                        // bottom pin sits 4 px lower, matching the taller frame drawn when
                        // FlagDraw is set.
                        if (Series[i].SeriesData[jt].Y > MaxY) _masPoint[jt].Y = 23;

                        if (Series[i].SeriesData[jt].Y < MinY)
                            _masPoint[jt].Y = GraphicsHeight -SpForSmallBorder+4;
                    }
                }
                else _masPoint[jt].Y = Convert.ToInt32(GraphicsHeight - SpForSmallBorder-VLength/2);
                // When zoomed, X outside the window is pinned to the left or right edge so the
                // line leaves the plot at its border.
                if (Series[i].SeriesData[jt].X <= MaxX && Series[i].SeriesData[jt].X >= MinX)
                    _masPoint[jt].X = Convert.ToInt32(PixelRectWidth1 + (Series[i].SeriesData[jt].X - MinX) * XCoef);
                else if (Series[i].SeriesData[jt].X > MaxX) _masPoint[jt].X = (int) (PixelRectWidth1 + HLength);
                if (Series[i].SeriesData[jt].X < MinX) _masPoint[jt].X = PixelRectWidth1;
            }
        }


        /// <summary>
        /// Функция вычисления координат точек ЛОГАРИФМИЧЕСКОЙ МАРКИРОВКЕ ПО ОСИ Y
        /// </summary>
        /// <param name="jt">Индекс вычисляемой точки</param>
        /// <param name="i">Индекс заполняемой серии</param>
        private void LogPoints(int jt, int i)
        {
            // LogPoints calls FindLPixel for every point, so _lPixel and _multipleLog are
            // recomputed each time.
            FindLPixel();


            //Вычисления точек для настоящего графика по оси Х
            if(_fForZoom==false)
            _masPoint[jt].X = Convert.ToInt32(PixelRectWidth1 + (Series[i].SeriesData[jt].X - MinX) * XCoef);

            //Вычисление координат по оси Y             
            if (Series[i].SeriesData[jt].Y <= _maxesY && Series[i].SeriesData[jt].Y >= _minesY)
            {
                // Y position on the log scale: the bottom line minus the stored decades times the
                // pixels per decade. Example: GraphicsHeight 300 gives a bottom of 275; log 0.699
                // at 100 px per decade puts the point at about 205.
                _masPoint[jt].Y = Convert.ToInt32(GraphicsHeight - SpForSmallBorder + _smallBorder -
                                                  _logPoint[i].Log[jt]*_lPixel);
            }
            else
            {
                // Points outside the decade bounds are pinned to the top or bottom edge of the
                // plot.
                if (Series[i].SeriesData[jt].Y > _maxesY) _masPoint[jt].Y = SpForSmallBorder;
                if (Series[i].SeriesData[jt].Y < _minesY)
                    _masPoint[jt].Y = GraphicsHeight - SpForSmallBorder + _smallBorder;
            }
            //Вычисление координат точек для зуммированного графика по X


            if (_fForZoom == true)
            {
                if (Series[i].SeriesData[jt].X <= MaxX && Series[i].SeriesData[jt].X >= MinX)
                    _masPoint[jt].X = Convert.ToInt32(PixelRectWidth1 + (Series[i].SeriesData[jt].X - MinX) * XCoef);
                else
                {
                    if (Series[i].SeriesData[jt].X > MaxX) _masPoint[jt].X = (int)(PixelRectWidth1 + HLength);
                    if (Series[i].SeriesData[jt].X < MinX) _masPoint[jt].X = PixelRectWidth1;
                }
            }
        }
        #region drawing
        /// <summary>
        /// Функция вывода различных элементов на графике
        /// </summary>
        /// <param name="g">графическая область вывода</param>
        private void MakeAllDrawings(Graphics g)
        {
            using var axisPen = new Pen(Color.Black, 2); //Перо для теней
            using var myBorderPen = new Pen(Color.Gray, 2); //Перо для рамки графика
            using var myFont = new Font("Arial", FontSize);
            using var myFontSize= new Font("Arial", 10);
            using var myBrushName = new SolidBrush(Color.Black); //Кисть для подписей
            using var myBrushHeader = new SolidBrush(Color.Blue); //Кисть для главного текста
            int width = GraphicsWidth - Panel.Size.Width - DeltaX;
            int height = GraphicsHeight;
            CalcPercentInPixel(width, Rect);
            CalcPercentInPixel(height, Rect);
            EnableSmoothing(g, false);
            // A fixed range or an active zoom sets FlagDraw, which moves the X labels and the
            // frame a few pixels down.
            if (_fixedMinMax || _fForZoom)
                FlagDraw = true;
            else FlagDraw = false;
            if(ChartView == enumChartView.BarGraph)
            {
             if (Flag && Fg)
                FindHvLength(PixelRectWidth2, PixelRectWidth1, GraphicsHeight - BorderForBoxPlot, SpForSmallBorder);
            else
                FindHvLength(PixelRectWidth2, PixelRectWidth1, GraphicsHeight - SpForSmallBorder, SpForSmallBorder);
            }
            _inscSize = (int) g.MeasureString(Inscription, myFont).Width;
            g.DrawString(Inscription, myFontSize, myBrushHeader, (PixelRectWidth1 + HLength / 2) - (_inscSize / 2), 3);
            if (ChartView == enumChartView.LinePlot)
              g.DrawString(AxisXUnits, myFontSize,myBrushName,PixelRectWidth2 + 5,GraphicsHeight - SpForSmallBorder -7); // Рисование единиц измерения
            if (!Fg && !FDrawing && ChartView == enumChartView.LinePlot)
                DrawDatumLine(g);
            if (!Fg && ChartView == enumChartView.BarGraph)
                DrawDatumLine(g);
            // Export and bar view always draw the axes, even when FFlagDrawing is set.
            if (!FFlagDrawing || FExportData || ChartView == enumChartView.BarGraph)
            {
                if (Flag && Fg)
                {
                    DrawMarkingX(g);
                    DrawMarkingY(g);
                }
            }
            EnableSmoothing(g, true);
            for (int i = 0; i < Series.Count; i++)
            {
                if (Series[i].SeriesData.Count > 0)
                {
                    MakeAllMath();
                    FindCoef();
                }
            }
            if (ChartView == enumChartView.LinePlot)
            {
              if (_fForZoom)
              {
                MinX = MinZoomX;
                MinY = MinZoomY;
                MaxX = MaxZoomX;
                MaxY = MaxZoomY;
                FindCoef();
              }
            }
            for (int i = 0; i < Series.Count; i++)
            {
                if (CheckBox[i].Checked)
                {
                    if (_rBDec.Checked)
                        _masPoint = new System.Drawing.Point[Series[i].SeriesData.Count];
                    if(_rBLog.Checked)
                      _masPoint = new System.Drawing.Point[_logPoint[i].Log.Count];

                        using var pen = new Pen(Series[i].Cl, 1);
                        using var penBoxPlot = new Pen(Color.Red, _boxPlotWidth);

                        for (int jt = 0; jt < Series[i].SeriesData.Count; jt++)
                        {
                            _masPoint[jt] = new System.Drawing.Point();
                            if (_rBDec.Checked)
                            {
                                DecPoints(jt, i);
                            }
                            if (_rBLog.Checked)
                            {
                                LogPoints(jt, i);
                            }
                        }

                      if (_masPoint.Length > 1 && ChartView == enumChartView.LinePlot)
                            g.DrawLines(pen, _masPoint);
                        if (_fForZoom == false && _masPoint.Length > 1 && ChartView == enumChartView.BarGraph)
                        {
                            // Reads the bar position by series index, relying on
                            // MarkingXForBarGraphic adding one label per series. Placeholders at 0
                            // fail the x > 25 test, so hidden series draw no bar.
                            float x = TextMarkingX[i].Marking;
                            if (x > 25)
                            {
                                // A bar runs from the baseline to the last point of the series. A
                                // bar above the plot is cut at y 25; one below the baseline
                                // shrinks to 3 px.
                                if ((_masPoint[_masPoint.Length - 1].Y <= GraphicsHeight - BorderForBoxPlot + 3) && (_masPoint[_masPoint.Length - 1].Y >= SpForSmallBorder))
                                {
                                 g.DrawLine(penBoxPlot, x, GraphicsHeight - BorderForBoxPlot + 3, x, _masPoint[_masPoint.Length - 1].Y);
                                }
                                else if (_masPoint[_masPoint.Length - 1].Y < SpForSmallBorder)
                                {
                                    g.DrawLine(penBoxPlot, x, GraphicsHeight - BorderForBoxPlot + 3, x, SpForSmallBorder);
                                }
                                else
                                {
                                    g.DrawLine(penBoxPlot, x, GraphicsHeight - BorderForBoxPlot + 3, x, GraphicsHeight - BorderForBoxPlot);
                                }
                            }
                        }
                }
            }
            if (!FFlagDrawing || FExportData || ChartView == enumChartView.BarGraph)
            {
                // The frame starts at y 23 or 24. These values match the pins used for
                // out-of-range points.
                if (FlagDraw)
                    g.DrawRectangle(axisPen, PixelRectWidth1, 23, HLength, VLength + 6); //Рисуем поле графика
                if (!FlagDraw)
                    g.DrawRectangle(axisPen, PixelRectWidth1, 24, HLength, VLength + 4);
            }
            g.DrawRectangle(myBorderPen, 0, 0, GraphicsWidth, GraphicsHeight); //Рисуем рамку графика

            // Fg, _flagFloat and FExportData are cleared after each draw. Fg is set again in
            // DrawOnGraphics from the checkboxes, and the export-only layout lasts a single draw.
            Fg = false;
            _flagFloat = false;
            FExportData = false;

        }

        /// <summary>
        /// Процедура рисования линий-нулей
        /// </summary>
        /// <param name="g">графическая область вывода</param>
        protected void DrawDatumLine(Graphics g)
        {
            using Pen penLine = new Pen(Color.Gray, 1);
            penLine.DashStyle = DashStyle.Dash;
            using var myFont = new Font("Arial", FontSize);
            int width = GraphicsWidth;
            int height = GraphicsHeight;
            Size size = Panel.Size;
            width = width - size.Width - DeltaX;
            height = GraphicsHeight;
            int widths = CalcPercentInPixel(width, Rect); //Процент от ширины
            int heights = CalcPercentInPixel(height, Rect); //Процент от высоты
            using var myBrush = new SolidBrush(Color.Gray);
            var curvePoints = new[] {new PointF(PixelRectWidth1 - 5, heights), new PointF((PixelRectWidth1 + HLength), heights)};
            g.DrawLines(penLine, curvePoints);
            g.DrawString("0", myFont, myBrush, PixelRectWidth1 - 15, heights - 5);
            var curvePoints1 = new[] {new PointF(widths, SpForSmallBorder), new PointF(widths, GraphicsHeight - SpForSmallBorder + 5)};
            g.DrawLines(penLine, curvePoints1);
            g.DrawString("0", myFont, myBrush, widths - 5, GraphicsHeight - SpForSmallBorder + 5);
        }

        /// <summary>
        /// Функция вывода непосредственно маркировок по оси Y
        /// </summary>
        /// <param name="g">графическая область вывода</param>
        protected void DrawMarkingY(Graphics g)
        {
            using var pen = new Pen(Color.Gray, 0);
            using var penLine = new Pen(Color.Gray, 1);
            using var brushName = new SolidBrush(Color.Black);
            penLine.DashStyle = DashStyle.Dash;
            pen.Width = 1f;

            using var myFont = new Font("Arial", FontSize);
            int width = GraphicsWidth;
            int height = GraphicsHeight;
            Size size = Panel.Size;
            width = width - size.Width - DeltaX;
            height = GraphicsHeight;
            CalcPercentInPixel(width, Rect);
            CalcPercentInPixel(height, Rect);
            for (int i = 0; i < TextMarkingY.Count; i++)
            {
                var markings = new[] {new PointF(PixelRectWidth1, TextMarkingY[i].Marking), new PointF(PixelRectWidth1 - 5, TextMarkingY[i].Marking)};
                g.DrawLines(pen, markings);
                g.DrawString(TextMarkingY[i].Text, myFont, brushName, 3, TextMarkingY[i].Marking - 5);
                var markings2 = new[] {new PointF(PixelRectWidth1, TextMarkingY[i].Marking), new PointF((PixelRectWidth1 + HLength), TextMarkingY[i].Marking)};
                g.DrawLines(penLine, markings2);
            }
            for (int i = 0; i < Small_markingY.Count; i++)
            {
                var markings = new[] {new PointF(PixelRectWidth1, Small_markingY[i].smallMarking), new PointF(PixelRectWidth1 - 3, Small_markingY[i].smallMarking)};
                g.DrawLines(pen, markings);
            }
        }
      /// <summary>
        /// Функция вывода непосредственно маркировок по оси Х
        /// </summary>
        /// <param name="g">Графическая фодлкасть вывода</param>
        protected void DrawMarkingX(Graphics g)
        {
          using var pen = new Pen(Color.Gray, 0);
          using var penLine = new Pen(Color.Gray, 1);
          using var brushName = new SolidBrush(Color.Black);
          penLine.DashStyle= DashStyle.Dash;
          pen.Width = 1f;
          using var myFont = new Font("Arial", FontSize);
          int width = GraphicsWidth;
          int height = GraphicsHeight;
          var size = Panel.Size;
          width = width - size.Width - DeltaX; 
          height = GraphicsHeight;
          CalcPercentInPixel(width, Rect); 
          CalcPercentInPixel(height, Rect);
          using var format = new StringFormat();
              for (int i = 0; i < TextMarkingX.Count; i++)
              {
                  var markings = new[]{new PointF(TextMarkingX[i].Marking, TextMarkingX[i].MarkingBegin - 5),
                                       new PointF(TextMarkingX[i].Marking, TextMarkingX[i].MarkingEnd - 5)};
                  g.DrawLines(pen, markings);
                  string str = TextMarkingX[i].Text;
                  if(_chartView == enumChartView.LinePlot)
                  {
                      if (FlagDraw)//Удаляем наезжание текста
                          g.DrawString(str, myFont, brushName, TextMarkingX[i].Marking - g.MeasureString(str, myFont).Width / 2, GraphicsHeight - SpForSmallBorder + Consts);
                      else
                          g.DrawString(str, myFont, brushName, TextMarkingX[i].Marking - g.MeasureString(str, myFont).Width / 2, GraphicsHeight - SpForSmallBorder + 5);
                  }
                  var markings2 = new[] {new PointF(TextMarkingX[i].Marking, TextMarkingX[i].MarkingBegin - 5),
                                         new PointF(TextMarkingX[i].Marking, TextMarkingX[i].MarkingBegin - 5 - VLength - 5)};
                  g.DrawLines(penLine, markings2);
              }
              if (_chartView == enumChartView.BarGraph)
              {
                  // Bar names are drawn rotated instead of flat.
                  DrawString(g, 0, GraphicsHeight, 270, Brushes.Black);
              }
              for (int i = 0; i < Small_markingX.Count; i++)
              {
                  var markings = new[] {new PointF(Small_markingX[i].smallMarking, Small_markingX[i].SmallMarkingBegin),
                                        new PointF(Small_markingX[i].smallMarking, Small_markingX[i].SmallMarkingEnd)};
                  g.DrawLines(pen, markings);
              }
          }

        private void DrawString(Graphics g, int x, int y, int angle, Brush brush)
        {
            // Moves the origin to (x, y) and rotates 270 degrees, so the labels read bottom
            // to top. The rotation and translation are undone in reverse order so later drawing is
            // not rotated.
            g.TranslateTransform(x, y);
            g.RotateTransform(angle);
            for (int i = 0; i < TextMarkingX.Count; i++)
            {
                if (TextMarkingX.Count != 0)
                {
                    var txt = TextMarkingX[i].Text;
                    using var font = new Font(Font.FontFamily, 10);
                    g.DrawString(txt, font,brush, new RectangleF(0, TextMarkingX[i].Marking-10, 50, 17));
               } 
            }
            g.RotateTransform(-angle);
            g.TranslateTransform(-x, -y);
        }
        /// <summary>
        /// Процедура сглаживающего эффекта
        /// </summary>
        /// <param name="g">Графическая область для работы</param>
        /// <param name="mode">Свойство включения/выключения сглаживания</param>
        private void EnableSmoothing(Graphics g, bool mode)
        {
            if ((_fSmoothing) && (mode))
                g.SmoothingMode = SmoothingMode.HighQuality;
            else g.SmoothingMode = SmoothingMode.None;
        }

        /// <summary>
        /// Процедура вывода радиокнопок
        /// </summary>
        /// <param name="g">Графическая область для работы</param>
        /// <param name="locX">Координата X радиокнопок</param>
        /// <param name="locY">Координата Y радиокнопок</param>
        private void DrawRadioButtons(Graphics g, int locX, int locY)
        {
            EnableSmoothing(g, true);
            var circlePenGreen = new Pen(Color.FromArgb(33, 161, 33)); //Перо для внутренней окружности 
            var circlePenBlue = new Pen(Color.FromArgb(32, 84, 130 ),2); //Перо для внешней окружности 

            var greenBrush = new SolidBrush(Color.FromArgb(33, 161, 33)); //Кисть для внутренней окружности 
            var whiteBrush = new SolidBrush(Color.FromArgb(250, 250, 249)); //Кисть для внешней окружности

            g.DrawEllipse(circlePenBlue, locX + 5, locY, 12, 12);//Рисуем внешнюю окружность
            g.FillEllipse(whiteBrush, locX + 5, locY, 12, 12);//Заполняем внешнюю окружность белым

            g.DrawString("Linear", new Font("Arial", 8), new SolidBrush(Color.Black), new PointF(locX + DeltaX, locY - 1)); 
            if (_rBDec.Checked)
            {
                g.DrawEllipse(circlePenGreen, locX + 9, locY + 4, 4, 4);//Рисуем внутреннюю окружность
                g.FillEllipse(greenBrush, locX + 9, locY + 4, 4, 4);//Заполняем внутреннюю окружность зеленым
            }

            g.DrawEllipse(circlePenBlue, locX + 5, locY+DeltaX, 12, 12);//Рисуем внешнюю окружность
            g.FillEllipse(whiteBrush, locX + 5, locY + DeltaX, 12, 12);//Заполняем внешнюю окружность белым

            g.DrawString("Log10", new Font("Arial", 8), new SolidBrush(Color.Black), new PointF(locX + DeltaX, locY + 19)); 
            if (_rBLog.Checked)
            {
                g.DrawEllipse(circlePenGreen, locX + 9, locY + 24, 4, 4);//Рисуем внутреннюю окружность
                g.FillEllipse(greenBrush, locX + 9, locY + 24, 4, 4);//Заполняем внутреннюю окружность зеленым
           }

        }
        /// <summary>
        /// Процедура рисовки панелей
        /// </summary>
        /// <param name="g">Графическая область для работы</param>
        /// <param name="locX">Координата X панели</param>
        /// <param name="locY">Координата Y панели</param>
        /// <param name="width">Ширина панели</param>
        /// <param name="height">Высота панели</param>
        private void DrawPanels(Graphics g, int locX, int locY, int width, int height)
        {
            var shadowRect = new Rectangle(locX, locY + 5, width, height + 5);//Прямоугольник тени
            g.DrawRectangle(new Pen(Color.Black), shadowRect);
            g.FillRectangle(new SolidBrush(Color.Black), shadowRect);

            var panelRect = new Rectangle(locX-5, locY, width, height + 5); //Прямоугольник панели
            g.DrawRectangle(new Pen(Color.Black, 3), panelRect); //Контур
            g.FillRectangle(new SolidBrush(Color.White), panelRect);//Заливка
            DrawCheckBoxes(g, locX - 5, locY);
            DrawLabels(g, locX, locY);
            DrawLines(g,locX,locY);
        }
        /// <summary>
        /// Процедура рисовки Чекбоксов
        /// </summary>
        /// <param name="g">Графическая область для работы</param>
        /// <param name="locX">Координата X панели</param>
        /// <param name="locY">Координата Y панели</param>
        private void DrawCheckBoxes(Graphics g, int locX, int locY)
        {
            _listIndex = new List<int>();
          for (int i = 0; i < Series.Count; i++)
          {
            // Only boxes whose rows fall inside the visible panel are painted, numbered from the
            // top.
            if (CheckBox[i].Location.Y > 0)
            {
              if (CheckBox[i].Location.Y + Consts < Panel.Height + Panel.Location.Y)
              {
                _listIndex.Add(i);
              }
            }
          }
            var checkBrushPoints = new SolidBrush(Color.FromArgb(33, 161, 33)); //Кисть для фигуры галочки
            var checkPen = new Pen(Color.FromArgb(250, 250, 249)); //Перо для фигуры галочки
            var checkBrushWhite = new SolidBrush(Color.FromArgb(250, 250, 249)); //Кисть для очистки чекбокса
            for (int i = 0; i < _listIndex.Count ; i++)
            {
                var rect = new Rectangle(locX + Consts, locY + 3 + (CheckBox[_listIndex[i]].Height + 2) * i, CheckBox[_listIndex[i]].Width - 3, CheckBox[_listIndex[i]].Height - 2);//Прямоугольник чекбокса
                g.FillRectangle(checkBrushWhite, rect);//Заливка прямоугольника белым

                if (CheckBox[_listIndex[i]].Checked)
                {
                    var checkPoints = new[]{new PointF(rect.Left + 2, rect.Top +3), new PointF(rect.Left + 2, rect.Top + 7),
                                            new PointF(rect.Left + 5, rect.Top + Consts), new PointF(rect.Left + Consts, rect.Top + 5),
                                            new PointF(rect.Left + Consts, rect.Top +2),new PointF(rect.Left + 5, rect.Top +6)}; //Точки фигуры галочки
                    g.FillPolygon(checkBrushPoints, checkPoints); //Рисуем фигуру галочки
                    g.DrawPolygon(checkPen, checkPoints);//Очвевляем фигуру галочки белым
                }
                g.DrawRectangle(Pens.Black, rect);//Рисуем прямоугольник чекбокса
            }
        }
        /// <summary>
        /// Процедура рисовки имен графиков
        /// </summary>
        /// <param name="g">Графическая область для работы</param>
        /// <param name="locX">Координата X имени серии</param>
        /// <param name="locY">Координата Y имени серии</param>
        private void DrawLabels(Graphics g, int locX, int locY)
        {
            for (int i = 0; i < _listIndex.Count ; i++ )
            {
                var rect = new Rectangle(locX + CheckBox[_listIndex[i]].Width + 37, locY + 5 + (CheckBox[_listIndex[i]].Height + 2) * i, 60, 15);//Прямоугольник фигуры
                g.DrawString(_label[_listIndex[i]].Text, new Font("Arial", 8), new SolidBrush(Color.Black), rect);//Выводим название серии в прямоугольник
            }
        }
        /// <summary>
        /// Процедура рисовки линий легенды
        /// </summary>
        /// <param name="g">Графическая область для работы</param>
        /// <param name="locX">Координата X линии</param>
        /// <param name="locY">Координата Y линии</param>
        private void DrawLines(Graphics g, int locX, int locY)
        {
            for (int i = 0; i < _listIndex.Count ; i++ )
            {
                var myPen = new Pen(Series[_listIndex[i]].Cl, 0);
                PointF[] curvePoints2 = { new PointF(locX + CheckBox[_listIndex[i]].Width + 8, locY + 5 + (CheckBox[_listIndex[i]].Height + 2) * i + (CheckBox[_listIndex[i]].Height / 2 - 1)),
                                          new PointF(locX + CheckBox[_listIndex[i]].Width + 33, locY + 5 + (CheckBox[_listIndex[i]].Height + 2) * i + CheckBox[_listIndex[i]].Height / 2 - 1)};
                g.DrawLines(myPen, curvePoints2);
            }
        }

        /// <summary>
        /// Процедура рисовки всех контролов
        /// </summary>
        /// <param name="g">Графическая область для работы</param>
        /// <param name="width">Ширина области рисования</param>
        /// <param name="height">Высота области рисования</param>
        protected void DrawAllControls(Graphics g, int width, int height)
        {
            var rect = new Rectangle(0, 0, width, height);//Рисуем прямоугольник
            g.FillRectangle(new SolidBrush(BackColor), rect); //и заполняем его цветом фона

            _panelHeight = FindPanelHeight(height);
            if (Series.Count > 0)
              DrawPanels(g, (width - _shadowPanel.Width)-Consts, _shadowPanel.Location.Y -SpForSmallBorder, _shadowPanel.Width, _panelHeight + 15);
            //Рисование панели и всех ее компонентов(только если есть серии)
            DrawRadioButtons(g, width - Panel.Width - DeltaX, height - 80);//Рисование радиокнопок
            DrawOnGraphics(g, width, height);//Прорисовка всех компонентов графика на основе текущего состояния
        }

        /// <summary>
        /// метод получения изображения графика
        /// </summary>
        /// <param name="width">ширина</param>
        /// <param name="height">высота</param>
        /// <param name="bmp">изображение, как результат</param>
        public virtual void DrawToBitmap(int width, int height,
                                                                  out Bitmap bmp)
        {
          FExportData = true;
            // Export images are at least 200 by 200 px.
            RestrictExportSize(ref width, ref height);//Запрещаем слишком маленний размер области рисования
            bmp = new Bitmap(width, height);//Инициализируем bmp-объект
            using Graphics graphics = Graphics.FromImage(bmp);//Получаем графическую область из bmp-объекта
            DrawAllControls(graphics, width, height);//Рисуем все необходимые компоненты
        }

        /// <summary>
        /// метод получения метафайла графика
        /// </summary>
        /// <param name="width">Ширина изображения</param>
        /// <param name="height">Высота изображения</param>
        /// <param name="emfType">Тип метафайла</param>
        /// <param name="mf">метафайл, как результат</param>
        public virtual void DrawToMetafile(int width, int height, 
                                                                        EmfType emfType,
                                                                        out Metafile mf)
        {
            RestrictExportSize(ref width, ref height);//Запрещаем слишком маленний размер области рисования
            FExportData = true;
            var stream = new MemoryStream();//Создаем поток памяти для сохранениия метафайла
            var rect = new Rectangle(0, 0, width, height);//ограничиваем рабочую область
            // A metafile needs a reference device context. It is taken from the control and
            // released before drawing.
            using (var refGraphics = CreateGraphics())
            {
                IntPtr hdc = refGraphics.GetHdc();//Получаем контекст устройства
                using (mf = new Metafile(stream, hdc, rect, MetafileFrameUnit.Pixel, emfType))//Получаем объект метафайла, определенного размера, типа и возможностью записи
                {
                    refGraphics.ReleaseHdc(hdc);//Освобождаем контекст
                    using Graphics gdi = Graphics.FromImage(mf);//Получаем графическую область из метафайла
                    gdi.PageUnit = GraphicsUnit.Pixel;//Единица измерения графики - пiкселы
                    DrawAllControls(gdi, width, height);//Рисуем все необходимые дополнительные компоненты
                }
            }
            // The stream is rewound so the finished metafile is read back from its start.
            stream.Position = 0;
            mf = Image.FromStream(stream) as Metafile;//Получаем объект метафайла из потока
        }

        /// <summary>
        /// Метод ограничения размера рабочей области
        /// </summary>
        /// <param name="width">ширина изображения</param>
        /// <param name="height">высота изображения</param>
        protected void RestrictExportSize(ref int width, ref int height)
        {
            if (width < 200) width = 200;
            if (height < 200) height = 200;
        }
        /// <summary>
        /// Метод вывода 
        /// </summary>
        /// <param name="g">графическая область работы</param>
        /// <param name="width">ширина графика</param>
        /// <param name="height">высота графика</param>
        private void DrawOnGraphics(Graphics g, int width, int height)
        {
            GraphicsHeight = height;
            GraphicsWidth = width;
            for (int i = 0; i < Series.Count; i++)
            {
                if (Series[i].SeriesData.Count != 0)
                {
                    Flag = true;
                    if (CheckBox[i].Checked)
                        Fg = true;
                }
            }
            // Order matters. FindFontSizes resets the left border and measures label widths,
            // MarkingYScale then adds the Y label width to that border, and the X labels are built
            // last from the narrowed width.
            FindFontSizes(SpForSmallBorder, g);
            if ((Flag) && (Fg))
            {
                MarkingYScale(SpForSmallBorder, g);//Маркировка по оси Y
                if (ChartView == enumChartView.LinePlot)
                {
                    if (MinX != MaxX)
                        MarkingXScale(PixelRectWidth1, PixelRectWidth2, GraphicsHeight - SpForSmallBorder);
                    if (MinX == MaxX)
                        MarkingX(PixelRectWidth1 + (PixelRectWidth2 - PixelRectWidth1) / 2, PixelRectWidth1 + (PixelRectWidth2 - PixelRectWidth1) / 2, GraphicsHeight - SpForSmallBorder);
                }
                else MarkingXForBarGraphic(GraphicsHeight - BorderForBoxPlot);


            }
            MakeAllDrawings(g);
        }
        /// <summary>
        /// Маркировка по оси x для вывода в виде столбчатого графика
        /// </summary>
        /// <param name="height">высота рабочей области</param>
        private void MarkingXForBarGraphic(int height)
        {
            TextMarkingX.Clear();
            Small_markingX.Clear();
            int nominator = 0;
            int i;
            for (i = 0; i < CheckBox.Count; i++)
            {
                if (CheckBox[i].Checked)
                    nominator += 1;
            }
            // Bars and gaps share the width equally: n visible series need 2n+1 slots. Example:
            // HLength 500 with 2 series gives 100 px slots. The first bar centre is at the left
            // edge + 150 and the next is 200 px further, at 350.
            var distanceBetween = HLength / (1 + 2 * nominator);
            // Each bar's pen width equals one slot, so bars are as wide as the gaps between them.
            _boxPlotWidth = distanceBetween;
            var distanceToNext = PixelRectWidth1 + distanceBetween + (distanceBetween/2);
            for (int jt = 0; jt < Series.Count; jt++)
            {
                if (CheckBox[jt].Checked)
                {
                    _textMarkingX = new TextMarking();
                    _textMarkingX.Text = Series[jt].Name;
                    _textMarkingX.MarkingBegin = height;
                    _textMarkingX.MarkingEnd = height  + 12;
                    _textMarkingX.Marking = distanceToNext;
                    distanceToNext += (2*distanceBetween);
                    TextMarkingX.Add(_textMarkingX);
                }
                else
                {
                    // Hidden series still get an entry at position 0, so TextMarkingX[i] keeps
                    // matching Series[i] as MakeAllDrawings expects.
                    _textMarkingX = new TextMarking();
                    _textMarkingX.Text = "";
                    _textMarkingX.MarkingBegin = height;
                    _textMarkingX.MarkingEnd = height + 12;
                    _textMarkingX.Marking = 0;
                    TextMarkingX.Add(_textMarkingX);
                }
            }
            Small_markingX.Clear();
            SmallMarkingXForBars();
        }

        /// <summary>
        /// Метод инициализации листа малых маркеров по оси X для столбчатого графика
        /// </summary>
        private void SmallMarkingXForBars()
        {
            float xSmallPoint = PixelRectWidth1 + 8;
            Small_markingX.Clear();
            int iterator = 0;
            while (xSmallPoint <= PixelRectWidth2)
            {
                iterator++;
                _smallMarking = new SmallMarking();
                _smallMarking.SmallMarkingBegin = GraphicsHeight - BorderForBoxPlot + 3;
                _smallMarking.SmallMarkingEnd = GraphicsHeight - BorderForBoxPlot+6;
                _smallMarking.smallMarking = xSmallPoint;
                Small_markingX.Add(_smallMarking);
                xSmallPoint += 8;
            }
        }
        #endregion

        /// <summary>
        /// Событие перерисовки графика
        /// </summary>
        /// <param name="e">Базовый класс для всех классов аргументов событий PAINT</param>
        protected override void OnPaint(PaintEventArgs e)
        {
            // FForZoomToo becomes true once any series has data and is never cleared here.
            for (int i = 0; i < Series.Count; i++)
            {
                if (Series[i].SeriesData.Count > 0)
                    FForZoomToo = true;
            }
            using var myPen = new Pen(Color.Blue, 1) {DashStyle = DashStyle.Custom};
            myPen.DashPattern = new float[] { 3, 3 };
            // The dashed zoom rectangle is drawn under the chart from the previous mouse move. An
            // empty rectangle draws nothing.
            e.Graphics.DrawRectangle(myPen, _myRectangle);
            base.OnPaint(e);
            DrawOnGraphics(e.Graphics, Width, Height);
        }

     private bool _fMuveGraphic=true; //Свойство передвижения графика
        #region Events
        private void Chart_MouseMove(object sender, MouseEventArgs e)
        {
            if (ChartView == enumChartView.LinePlot)
            {

              if (_mIsDragging && e.Button == MouseButtons.Left)
              {
                _mNewX = e.X;
                _mNewY = e.Y;
                // A zoom rectangle is only tracked when the press started inside the plot. Its far
                // corner is kept within the right and bottom edges.
                if (_mOldX >= PixelRectWidth1 && _mOldX <= PixelRectWidth2
                    && _mOldY <= GraphicsHeight - SpForSmallBorder && _mOldY >= SpForSmallBorder)
                {
                  if (_mNewX > PixelRectWidth2) _mNewX = PixelRectWidth2;
                  if (_mNewY > GraphicsHeight - SpForSmallBorder + 4) _mNewY = GraphicsHeight - SpForSmallBorder + 4;
                  _myRectangle= new Rectangle(_mOldX, _mOldY, _mNewX - _mOldX, _mNewY - _mOldY);
                }
                Invalidate();
              }
              else
              {
                if (FForZoomToo)
                  if (_myRectangle.Height > 0 && _myRectangle.Width > 0)
                  {
                    _fForZoom = true;
                    if(AxisYScale)
                    {
                      if ((MaxX - MinX) > 2 && MaxX != MinX)
                      {
                        // Converts pixels back to data. Example: PixelRectWidth1 60, XCoef 2, MinX
                        // 0 and a pointer at 160 give X 50. Results are rounded to whole units.
                        MinZoomX = (int)Math.Round((_mOldX - PixelRectWidth1) / XCoef + MinX, 0);
                        MaxZoomX = (int)Math.Round((_mOldX + _myRectangle.Width - PixelRectWidth1) / XCoef + MinX, 0);
                      }
                      if ((MaxY - MinY) > 2 && MaxY != MinY)
                      {
                        MaxZoomY = (int)Math.Round((GraphicsHeight - SpForSmallBorder - _mOldY) / YCoef + MinY, 0);
                        MinZoomY = (int)Math.Round((GraphicsHeight - SpForSmallBorder - (_mOldY + _myRectangle.Height)) / YCoef + MinY, 0);
                      }
                    }
                    if (!AxisYScale)
                    {
                      if ((MaxX - MinX) > 2 && MaxX != MinX)
                      {
                        MinZoomX = (int)Math.Round((_mOldX - PixelRectWidth1) / XCoef + MinX, 0);
                        MaxZoomX = (int)Math.Round((_mOldX + _myRectangle.Width - PixelRectWidth1) / XCoef + MinX, 0);
                      }
                      if ((MaxY - MinY) > 2 && MaxY != MinY)
                      {
                        MaxZoomY = (int)Math.Round((GraphicsHeight - SpForSmallBorder - _mOldY) / YCoef + MinY, 0);
                        // On a log scale the lower Y bound is divided by pixels per decade instead
                        // of YCoef.
                        MinZoomY = (int)Math.Round((GraphicsHeight - SpForSmallBorder - (_mOldY + _myRectangle.Height)) / (float)_lPixel + MinY, 0);
                      }
                    }
                    // A rectangle too narrow to change the rounded bounds keeps the full range.
                    if (MinZoomX == MaxZoomX)
                    {
                      MinZoomX = MinX;
                      MaxZoomX = MaxX;
                    }
                    if (MinZoomY == MaxZoomY)
                    {
                      MinZoomY = MinY;
                      MaxZoomY = MaxY;
                    }
                    FlagDraw = true;
                  }
                // The rectangle is used once when the button is released, then cleared.
                if (_myRectangle.Height > 0 && _myRectangle.Width > 0)
                {
                  _myRectangle = new Rectangle(0, 0, 0, 0);
                  Invalidate();
                }
                if (FForZoomToo)
                  if (_myRectangle.Height < 0 && _myRectangle.Width < 0)
                  {
                    MinZoomX = 0;
                    MaxZoomX = 0;
                    MaxZoomY = 0;
                    MinZoomY = 0;
                    _fForZoom = false;
                    _fMuveGraphic = true;
                    for (int i = 0; i < Series.Count; i++)
                    {
                      if (Series[i].SeriesData.Count > 0 && CheckBox[i].Checked)
                        FindMinMax(i);
                    }
                    Invalidate();
                    _myRectangle = new Rectangle(0, 0, 0, 0);
                  }
              }
            }
            if (e.Button == 0 && _fMuveGraphic == false) _fMuveGraphic = true;
            if (_mIsDragging && e.Button == MouseButtons.Right)
            {
              _mNewX = e.X;
              _mNewY = e.Y;
              _fForZoom = true;
              int zoomXOld = (int)Math.Round((_mOldX - PixelRectWidth1) / XCoef + MinX, 0);
              int zoomXNew = (int)Math.Round((_mNewX - PixelRectWidth1) / XCoef + MinX, 0);
              int zoomYOld = (int)Math.Round((GraphicsHeight - SpForSmallBorder - _mOldY) / YCoef + MinY, 0);
              int zoomYNew = (int)Math.Round((GraphicsHeight - SpForSmallBorder - _mNewY) / YCoef + MinY, 0);
              // Leaving the plot during a right drag stops panning. It resumes only after the
              // buttons are released (the e.Button == 0 test above).
              if (_mNewX > PixelRectWidth2 || _mNewX < PixelRectWidth1 || _mNewY > GraphicsHeight - SpForSmallBorder || _mNewY < SpForSmallBorder)
                _fMuveGraphic = false;
              if (_fMuveGraphic)
              {
                // Panning shifts the window by the data distance dragged. Dragging 10 units to the
                // right moves both X bounds 10 to the left.
                MinZoomX = MinX - (zoomXNew - zoomXOld);
                MaxZoomX = MaxX - (zoomXNew - zoomXOld);
                MinZoomY = MinY - (zoomYNew - zoomYOld);
                MaxZoomY = MaxY - (zoomYNew - zoomYOld);
                _fForZoom = true;
              }
              _myRectangle = new Rectangle(0, 0, 0, 0);
              Invalidate();
              // The new position becomes the base, so each move pans by its own step only.
              _mOldX = _mNewX;
              _mOldY = _mNewY;
            }
        }

        private void Chart_MouseDown(object sender, MouseEventArgs e)
        {
            _mIsDragging = true;
            _mOldX = e.X;
            _mOldY = e.Y;
        }

        private void Chart_MouseUp(object sender, MouseEventArgs e)
        {
            if (_mIsDragging)
            {
                _mIsDragging = false;
            }
        }
        #endregion

        /// <summary>
        /// Перерисовка графика
        /// </summary>
        void IChart.Invalidate()
        {
            Invalidate();
        }
    }
}
