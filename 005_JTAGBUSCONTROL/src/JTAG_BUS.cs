/*
 * Draws a JTAG scan chain as a WinForms control that scales with its Height, and keeps a name and
 * two ushort numbers, labelled IR and DR, for each of up to 32 positions. DeviceCount and
 * DeviceSelected hold the state, and setting the count also recomputes Width from Height. OnPaint
 * turns every layout constant into pixels, draws the buses and boxes, and rebuilds the box
 * outlines in gp. The mouse handlers hit-test those outlines: a click selects a box, and a double
 * click opens a modal dialog whose OK handler checks the input and writes it into DS. The settings
 * can be saved to an XML file and loaded back, and loading sets the count before the selection.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Xml;

namespace JTAG_BUS_CONTROL
{
    /// <summary>
    /// A custom-painted control with no child controls of its own; all interaction goes through the
    /// mouse handlers and the dialog built on demand, and all geometry is recomputed from Height on
    /// every paint.
    /// </summary>
    public class JTAG_BUS : System.Windows.Forms.Control
    {
        /// <summary>
        /// Capacity of DS and gp. The DeviceCount setter clamps to it, and GetDeviceData and
        /// SetDeviceData accept indexes 0..31 only.
        /// </summary>
        private const int DeviceMaxLenght = 32;
        /// <summary>
        /// Inclusive upper bound the dialog accepts for both IR and DR; the lower bound is 1, so 0
        /// and 129 are rejected while 1 and 128 pass.
        /// </summary>
        private const int Max_IR_DR = 128;
        
        /// <summary>
        /// Number of boxes drawn, always 0..32 because the only writer is the clamping DeviceCount
        /// setter.
        /// </summary>
        private int QuantityDev = 0;

        /// <summary>
        /// The layout constants from here on are percentages, not pixels: CalcWidth and OnPaint
        /// convert them with CalcPercentInPixel, most against Height and the in-box text offsets
        /// against the box width or height. At Height 100 each value reads directly as pixels, so
        /// the first box starts 40 px from the left.
        /// </summary>
        private const int startIndent = 40;
        private const int endIndent = 10;
        private const int rectWidth = 60;
        private const int rectHeight = 40;
        private const int rectIndent = 30;
        private const int rectRadius = 1;

        /// <summary>
        /// Vertical centre of the boxes as a percent of Height; the box top is this minus half the
        /// box height, so at Height 100 the box spans y 50 to 90.
        /// </summary>
        private const int rectStartPos = 70;

        private const int textRectSize = 5;
        private const int textRectX = 30;
        private const int textRectY = 6;

        private const int textRectTMSSize = 4;
        private const int textRectTMSX = 2;
        private const int textRectTMSY = 9;

        private const int textRectTCKSize = 4;
        private const int textRectTCKX = 2;
        private const int textRectTCKY = 26;

        private const int textRectTDISize = 4;
        private const int textRectTDIX = 2;
        private const int textRectTDIY = 69;

        private const int textRectTDOSize = 4;
        private const int textRectTDOX = 77;
        private const int textRectTDOY = 69;

        private const int textRectIRSize = 5;
        private const int textRectIRX = 30;
        private const int textRectIRY = 26;

        private const int textRectDRSize = 5;
        private const int textRectDRX = 30;
        private const int textRectDRY = 46;

        private const int textTDISize = 4;
        private const int textTDIX = 1;
        private const int textTDIY = 72;

        private const int textTDOSize = 4;
        private const int textTDOX = 1;
        private const int textTDOY = 85;

        private const int textCaptureSize = 7;
        private const int textCaptureX = 3;
        private const int textCaptureY = 3;

        private const int textDeviceNumbSize = 4;
        private const int textDeviceNumbX = 23;
        private const int textDeviceNumbY = -9;

        /// <summary>
        /// These groups size the small arrow outlines at the left edge: X and Y are the corner and
        /// Height the side, all as percent of Height. The groups ending in 1 point right and sit at
        /// the TDI, TMS and TCK levels; group 2 points left at the TDO level.
        /// </summary>
        private const int polyFigureX1 = 2;
        private const int polyFigureY1 = 79;
        private const int polyFigureHeight1 = 5;

        private const int polyFigureX2 = 10;
        private const int polyFigureY2 = 92;
        private const int polyFigureHeight2 = 5;

        private const int polyFigureTMSX1 = 2;
        private const int polyFigureTMSY1 = 23;
        private const int polyFigureTMSHeight1 = 5;

        private const int polyFigureTCKX1 = 2;
        private const int polyFigureTCKY1 = 37;
        private const int polyFigureTCKHeight1 = 5;

        private const int textTMSSize = 4;
        private const int textTMSX = 1;
        private const int textTMSY = 16;

        private const int textTCKSize = 4;
        private const int textTCKX = 1;
        private const int textTCKY = 30;

        /// <summary>
        /// The StartPos values are percent of the box height and give where each stub leaves the
        /// box's left side; the Width values are percent of Height and give how far left the stub
        /// runs before turning up to its bus.
        /// </summary>
        private const int lineTMSStartPos = 18;
        private const int lineTMSWidth = 10;

        private const int lineTCKWidth = 15;
        private const int lineTCKStartPos = 34;

        /// <summary>
        /// Passed as both the width and the height of the junction dots, so at Height 100 each dot
        /// is 3 by 3 px.
        /// </summary>
        private const int ellipseRadius = 3;
        
        /// <summary>
        /// Zero-based index of the highlighted box, or -1 when nothing is highlighted; only the
        /// DeviceSelected setter writes it.
        /// </summary>
        private int DeviceNumber = -1;
        /// <summary>
        /// Caption width in pixels measured in OnResize, with a 1/30 margin added; it is only read
        /// there to decide how wide the control must be.
        /// </summary>
        private int textWidthJTAG = 0;

        /// <summary>
        /// Per-position settings. Because this is an array of structs, DS[j].Name = ... changes the
        /// stored element in place. Entries beyond DeviceCount keep their values and are drawn
        /// again if the count grows.
        /// </summary>
        private DeviceSettings[] DS = new DeviceSettings[DeviceMaxLenght];
        /// <summary>
        /// Box outlines used for hit-testing. OnPaint replaces them on every paint, so the mouse
        /// handlers see the layout of the most recent paint.
        /// </summary>
        private System.Drawing.Drawing2D.GraphicsPath[] gp = new GraphicsPath[DeviceMaxLenght];

        // CONTROL'S PUBLIC METHODS
        public JTAG_BUS() : base()
        {
            // Gives all 32 slots a one-based default name ("DEVICE 1" to "DEVICE 32"), while the
            // index drawn under each box is zero-based, so slot 0 shows "DEVICE 1" above "(0)".
            for (int j = 0; j < DeviceMaxLenght; ++j)
            {
                DS[j].Name = "DEVICE " + (j + 1).ToString();
            }
        }

        protected override void OnCreateControl()
        {
            // Lets BackColor carry an alpha value; the control paints no background of its own, so
            // what shows between the shapes comes from the base painting.
            this.SetStyle(ControlStyles.SupportsTransparentBackColor, true);

            // Selection is wired through the MouseDown event rather than an override, while double
            // clicks use the OnMouseDoubleClick override below.
            this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.onMouseDown);

            base.OnCreateControl();
            // Drawing goes to an off-screen buffer first, so the many separate DrawString and
            // DrawLines calls in OnPaint show up together.
            this.DoubleBuffered = true;
        }

        // propertis update/read of height/width
        public Int32 DeviceCount
        {
            // Clamps the value to 0..32, then sets Width from the new count. Setting Width can
            // trigger OnResize, which may widen the control again to fit the caption.
            set
            {
                if (value > DeviceMaxLenght)
                {
                    value = DeviceMaxLenght;
                }

                if (value < 0)
                {
                    value = 0;
                }

                QuantityDev = value;

                Width = CalcWidth(QuantityDev);

                // Keeps the selection inside the new range. A previous -1 first becomes 0, which
                // the DeviceSelected setter accepts only when the count is above 0, so a count of
                // 0 ends with -1. Shrinking from 5 to 3 with box 4 selected moves the selection to
                // 2.
                if (DeviceSelected < 0)
                {
                    DeviceSelected = 0;
                }
                if (DeviceSelected >= QuantityDev)
                {
                    DeviceSelected = QuantityDev - 1;
                }

                Invalidate();
            }
            get
            {
                return QuantityDev;
            }
        }

        public Int32 DeviceSelected
        {
            get
            {
                return DeviceNumber;
            }
            set
            {
                // Accepts -1..DeviceCount-1 and turns anything else into -1, so an out-of-range
                // value clears the selection rather than being clamped. With DeviceCount 3, the
                // values 2 and -1 are kept and 3 becomes -1.
                if ((value < DeviceCount) && (value >= -1))
                {
                    DeviceNumber = value;
                }
                else
                {
                    DeviceNumber = -1;
                }

                Invalidate();
            }
        }

        // CONTROL'S PRIVATE METHODS
        int CalcPercentInPixel(int Height, int Percent)
        {
            // Returns Percent % of Height, rounded by Convert.ToInt32, which rounds halves to the
            // even integer. For example, 70 % of 5 is 3.5 and becomes 4, and 10 % of 25 is 2.5 and
            // becomes 2. Negative percents give negative pixels, which the device-number text uses
            // to sit above the box.
            return Convert.ToInt32(Convert.ToDouble(Height) * (Convert.ToDouble(Percent) / 100));
        }

        int CalcWidth(int Quantity)
        {
            // Width needed for Quantity boxes: start indent + end indent + a box width per device
            // + a gap between neighbours. At Height 100 with 3 devices this gives 40 + 10 + 180 +
            // 60 = 290. With 0 devices the gap term is -30, giving 20.
            return CalcPercentInPixel(Height, startIndent) + CalcPercentInPixel(Height, endIndent) +
                Quantity * CalcPercentInPixel(Height, rectWidth) + ((Quantity - 1) * (CalcPercentInPixel(Height, rectIndent)));
        }

        /// <summary>
        /// Builds a closed outline of a rectangle with corner arcs; OnPaint uses it for the boxes
        /// and the disabled overlay. The arc bounding square has side radius, so the curve spans
        /// radius pixels at each corner rather than twice that.
        /// </summary>
        public GraphicsPath Create(float x, float y, float width, float height, float radius)
        {
            GraphicsPath gp = new GraphicsPath();
            gp.StartFigure();
            gp.AddLine(x + radius, y, x + width - radius, y);
            // Each arc sweeps 90 degrees clockwise from its start angle (270 top-right, 0
            // bottom-right, 90 bottom-left, 180 top-left), joining the straight sides added
            // between them into one figure.
            gp.AddArc(x + width - radius, y, radius, radius, 270, 90);
            gp.AddLine(x + width, y + radius, x + width, y + height - radius);
            gp.AddArc(x + width - radius, y + height - radius, radius, radius, 0.0f, 90);
            gp.AddLine(x + width - radius, y + height, x + radius, y + height);
            gp.AddArc(x, y + height - radius, radius, radius, 90, 90);
            gp.AddLine(x, y + height - radius, x, y + radius);
            gp.AddArc(x, y, radius, radius, 180, 90);
            gp.CloseFigure();
            return gp;
        }

        /// <summary>
        /// Recomputes the width whenever the size changes, so the width always follows Height and
        /// the device count; the caption measured here can force a wider control when there are 0
        /// or 1 devices.
        /// </summary>
        protected override void OnResize(EventArgs e)
        {
            String msg;
            Font font;
            int fontSize;

            // A Graphics for the control's window is created only to measure text and is disposed
            // below; the caption uses the same font size rule as OnPaint, so the measurement
            // matches what is drawn.
            Graphics gr = Graphics.FromHwnd(this.Handle);

            msg = "JTAG Devices Detected: " + DeviceCount.ToString();

            fontSize = CalcPercentInPixel(Height, textCaptureSize);
            if (fontSize < 1)
            {
                fontSize = 1;
            }

            font = new Font("Arial", fontSize);
            
            SolidBrush square = new SolidBrush(System.Drawing.Color.Red);

            textWidthJTAG = Convert.ToInt32(gr.MeasureString(msg, font).Width);
            // Adds about 3 % as a margin: a measured 200 px becomes 206.
            textWidthJTAG = textWidthJTAG + (textWidthJTAG / 30);
            square.Dispose();
            font.Dispose();
            gr.Dispose();

            // With 0 or 1 devices, the width is the larger of the caption width and CalcWidth. At
            // Height 100 a single device needs 110 px, so a 206 px caption wins and the box stays
            // at the left with a longer return line.
            int desiredWidth = CalcWidth(QuantityDev);

            if ((QuantityDev == 1) || (QuantityDev == 0))
            {
                if (textWidthJTAG > desiredWidth)
                {
                    if (DeviceSelected >= 1)
                    {
                        // Drops an index of 1 or more, which cannot name a box when at most one
                        // exists.
                        DeviceSelected = -1;
                    }
                    Width = textWidthJTAG;
                }
                if (textWidthJTAG <= desiredWidth)
                {
                    Width = desiredWidth;
                }
            }
            // With two or more devices the width is always CalcWidth, whatever the caption
            // measures.
            if (QuantityDev > 1)
            {
                Width = desiredWidth;
            }
            Invalidate();
            base.OnResize(e);
        }

        /// <summary>
        /// On the left button, every box whose outline contains the point is tested and the last
        /// hit wins; the boxes do not overlap, so at most one matches. A click outside all boxes
        /// leaves the selection as it was, and other buttons are ignored.
        /// </summary>
        protected void onMouseDown(Object sender, MouseEventArgs e)
        {
            Point MP = new Point(e.X, e.Y);
            int j;
            switch (e.Button)
            {
                case MouseButtons.Left:         //selecting/deselecting
                    // gp[j] holds the outline from the last paint, so this hit-test depends on
                    // OnPaint having run for the current count.
                    for (j = 0; j < DeviceCount; j++)
                    {
                        if (gp[j].IsVisible(MP))
                        {
                            DeviceSelected = j;
                        }
                    }
                    break;
                default:
                    return;
            }
        }

        /// <summary>
        /// Opens the properties dialog for the box under the pointer; the call blocks until the
        /// dialog closes because it uses ShowDialog.
        /// </summary>
        protected override void OnMouseDoubleClick(MouseEventArgs e)
        {
            Point MP = new Point(e.X, e.Y);
            for (int j = 0; j < DeviceCount; j++)
            {
                if (gp[j].IsVisible(MP))
                {
                    CreateDevicePropertiesForm(j);
                }
            }
            base.OnMouseDoubleClick(e);
        }

        /// <summary>
        /// Dialog state shared between CreateDevicePropertiesForm, which sets these fields, and the
        /// OK, Cancel and key handlers, which read them; the handlers only work while a dialog
        /// built by that method is open.
        /// </summary>
        private int devicePos;
        private TextBox textBoxName;
        private MaskedTextBox maskedTextBoxIR;
        private MaskedTextBox maskedTextBoxDR;
        Form FormDeviceSettings;

        /// <summary>
        /// Checks both masked fields and writes DS only when both parse and both lie in 1..128. The
        /// dialog then closes and the control repaints; otherwise it stays open with an error
        /// marker beside each bad field.
        /// </summary>
        void buttonOk_Click(object sender, EventArgs e)
        {
            ushort newIR = 0;
            ushort newDR = 0;

            bool catchIRException = false;
            bool catchDRException = false;

            string errorMessage = "Please enter the value in range 1.." + Max_IR_DR.ToString() + ".";

            // Clears both markers first so a field corrected since the last attempt loses its
            // marker even if the other field still fails.
            errorProvider.SetError(maskedTextBoxIR, "");
            errorProvider.SetError(maskedTextBoxDR, "");

            try
            {
                // Only FormatException is caught, which covers empty or non-numeric text; the
                // three-digit mask keeps values at or below 999.
                newIR = System.UInt16.Parse(maskedTextBoxIR.Text);
            }
            catch (System.FormatException)
            {
                catchIRException = true;
            }

            try
            {
                newDR = System.UInt16.Parse(maskedTextBoxDR.Text);
            }
            catch (System.FormatException)
            {
                catchDRException = true;
            }

            // Parse failures are reported before any range check, and a failed parse marks only
            // its own field.
            if ((catchIRException) && (catchDRException))
            {
                errorProvider.SetError(maskedTextBoxIR, errorMessage);
                errorProvider.SetError(maskedTextBoxDR, errorMessage);
            }
            else
            {
                if (catchIRException)
                {
                    errorProvider.SetError(maskedTextBoxIR, errorMessage);
                    errorProvider.SetError(maskedTextBoxDR, "");
                }
                else
                {
                    if (catchDRException)
                    {
                        errorProvider.SetError(maskedTextBoxDR, errorMessage);
                        errorProvider.SetError(maskedTextBoxIR, "");
                    }
                    else
                    {

                        // Both parsed but both outside 1..128, for example IR 0 and DR 200: both
                        // fields are marked and nothing is saved.
                        if (((newIR < 1) || (newIR > Max_IR_DR)) && ((newDR < 1) || (newDR > Max_IR_DR)))
                        {
                            errorProvider.SetError(maskedTextBoxIR, errorMessage);
                            errorProvider.SetError(maskedTextBoxDR, errorMessage);
                        }
                        else
                        {
                            errorProvider.SetError(maskedTextBoxIR, "");
                            errorProvider.SetError(maskedTextBoxDR, "");

                            // Reached only when at most one value is out of range, so marking IR
                            // and returning cannot hide a DR error.
                            if ((newIR < 1) || (newIR > Max_IR_DR))
                            {
                                errorProvider.SetError(maskedTextBoxIR, errorMessage);
                                return;
                            }
                            else
                            {
                                errorProvider.SetError(maskedTextBoxIR, "");
                            }
                            // IR is known good here, so this branch decides the save: DR out of
                            // range marks DR only, DR in range commits.
                            if ((newDR < 1) || (newDR > Max_IR_DR))
                            {
                                errorProvider.SetError(maskedTextBoxDR, errorMessage);
                            }
                            else
                            {
                                errorProvider.SetError(maskedTextBoxDR, "");

                                // The name is taken unchecked, so it may be empty; its length is
                                // bounded only by the text box's MaxLength.
                                DS[devicePos].Name = textBoxName.Text;
                                DS[devicePos].IR = newIR;
                                DS[devicePos].DR = newDR;
                                FormDeviceSettings.Close();

                                Invalidate();
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Closes without touching DS; the dialog is disposed after ShowDialog returns in
        /// CreateDevicePropertiesForm.
        /// </summary>
        void buttonCancel_Click(object sender, System.EventArgs e)
        {
            FormDeviceSettings.Close();
        }

        /// <summary>
        /// Enter runs the full OK validation, so an invalid entry keeps the dialog open, and Escape
        /// closes it like Cancel. The form sees the keys before its child controls because
        /// KeyPreview is set.
        /// </summary>
        void FormDeviceSettings_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter)
            {
                buttonOk_Click(sender, e);
            }

            if (e.KeyCode == Keys.Escape)
            {
                buttonCancel_Click(sender, e);
            }
        }

        /// <summary>
        /// Created anew for each dialog and disposed once ShowDialog returns; buttonOk_Click uses
        /// it while the dialog is open.
        /// </summary>
        private ErrorProvider errorProvider;
        /// <summary>
        /// Builds and shows a modal properties dialog for one slot, prefilled from
        /// DS[deviceNumber], and disposes it after it closes. The OK handler writes the slot named
        /// by devicePos, which is set first so that handler sees the right index.
        /// </summary>
        void CreateDevicePropertiesForm(int deviceNumber)
        {
            this.devicePos = deviceNumber;

            FormDeviceSettings = new Form();

            System.Windows.Forms.ToolStrip toolStrip;
            System.Windows.Forms.ToolStripSeparator toolStripSeparator;
            Panel panel;
            Label labelDevice, labelName, labelIR, labelDR;
            Button buttonOk;
            Button buttonCancel;

            panel = new Panel();
            labelDevice = new Label();
            labelName = new Label();
            labelIR = new Label();
            labelDR = new Label();
            textBoxName = new TextBox();
            maskedTextBoxIR = new MaskedTextBox();
            maskedTextBoxDR = new MaskedTextBox();

            toolStrip = new System.Windows.Forms.ToolStrip();
            toolStripSeparator = new System.Windows.Forms.ToolStripSeparator();
            buttonOk = new Button();
            buttonCancel = new Button();

            // The provider is bound to the new form so its markers appear beside that form's
            // fields; blinking is turned off so a marker stays steady.
            errorProvider = new ErrorProvider(FormDeviceSettings);
            ((System.ComponentModel.ISupportInitialize)(this.errorProvider)).BeginInit();
            errorProvider.BlinkStyle = ErrorBlinkStyle.NeverBlink;
            errorProvider.ContainerControl = FormDeviceSettings;

            // Together with KeyPreview set further down, this lets Enter and Escape work whichever
            // field has focus.
            FormDeviceSettings.KeyDown += new KeyEventHandler(FormDeviceSettings_KeyDown);

            //toolStrip
            toolStrip.Dock = DockStyle.Bottom;
            // The tool strip holds only a separator and is docked at the bottom, where it serves
            // as a divider and spacer below the white panel that holds the fields.
            toolStrip.GripStyle = ToolStripGripStyle.Hidden;
            toolStrip.Items.AddRange(new ToolStripItem[] {toolStripSeparator});
            toolStrip.LayoutStyle = ToolStripLayoutStyle.VerticalStackWithOverflow;
            toolStrip.Location = new Point(0, 121);
            toolStrip.Name = "toolStrip";
            toolStrip.RenderMode = ToolStripRenderMode.System;
            toolStrip.Size = new Size(246, 43);
            toolStrip.TabIndex = 0;
            toolStrip.Text = "toolStrip1";
            toolStrip.TextDirection = ToolStripTextDirection.Vertical90;
            //
            //toolStripSeparator
            //
            toolStripSeparator.Margin = new Padding(6, 0, 6, 35);
            toolStripSeparator.Name = "toolStripSeparator";
            toolStripSeparator.Size = new Size(232, 6);
            toolStripSeparator.TextDirection = ToolStripTextDirection.Vertical90;
            //
            //panel
            //
            panel.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            panel.BackColor = System.Drawing.Color.White;
            panel.BorderStyle = BorderStyle.FixedSingle;
            panel.Controls.Add(labelDR);
            panel.Controls.Add(labelIR);
            panel.Controls.Add(labelDevice);
            panel.Controls.Add(labelName);
            panel.Controls.Add(textBoxName);
            panel.Controls.Add(maskedTextBoxIR);
            panel.Controls.Add(maskedTextBoxDR);
            panel.Location = new Point(1, 1);
            panel.Name = "panel";
            panel.Size = new Size(244, 117);
            panel.TabIndex = 4;
            //
            //labelDevice
            //
            labelDevice.AutoSize = true;
            labelDevice.BackColor = System.Drawing.Color.Transparent;
            labelDevice.Font = new System.Drawing.Font( "Arial", 11.25F, System.Drawing.FontStyle.Bold );
            labelDevice.ForeColor = System.Drawing.Color.Black;
            labelDevice.ImeMode = ImeMode.NoControl;
            labelDevice.Location = new Point(2, 2);
            labelDevice.Name = "labelDevice";
            labelDevice.Size = new Size(87, 18);
            labelDevice.TabIndex = 8;
            // Shows the zero-based index, matching the "(i)" drawn under each box.
            labelDevice.Text = "Device " + deviceNumber + "(N)";
            //
            //labelName
            //
            labelName.AutoSize = true;
            labelName.BackColor = System.Drawing.Color.Transparent;
            labelName.Font = new System.Drawing.Font( "Arial", 11.25F, System.Drawing.FontStyle.Bold );
            labelName.ForeColor = System.Drawing.SystemColors.ControlText;
            labelName.ImeMode = ImeMode.NoControl;
            labelName.Location = new Point(2, 28);
            labelName.Name = "labelName";
            labelName.Size = new Size(52, 18);
            labelName.TabIndex = 7;
            labelName.Text = "Name:";
            //
            //labelIR
            //
            labelIR.AutoSize = true;
            labelIR.BackColor = System.Drawing.Color.Transparent;
            labelIR.Font = new System.Drawing.Font( "Arial", 11.25F, System.Drawing.FontStyle.Bold );
            labelIR.ForeColor = System.Drawing.SystemColors.ControlText;
            labelIR.ImeMode = ImeMode.NoControl;
            labelIR.Location = new Point(3, 53);
            labelIR.Name = "labelIR";
            labelIR.Size = new Size(35, 18);
            labelIR.TabIndex = 8;
            labelIR.Text = "IR#:";
            //
            //labelDR
            //
            labelDR.AutoSize = true;
            labelDR.BackColor = System.Drawing.Color.Transparent;
            labelDR.Font = new System.Drawing.Font( "Arial", 11.25F, System.Drawing.FontStyle.Bold );
            labelDR.ForeColor = System.Drawing.SystemColors.ControlText;
            labelDR.ImeMode = ImeMode.NoControl;
            labelDR.Location = new Point(2, 78);
            labelDR.Name = "labelDR";
            labelDR.Size = new Size(42, 18);
            labelDR.TabIndex = 9;
            labelDR.Text = "DR#:";
            //
            //textBoxName
            //
            textBoxName.Location = new Point(77, 26);
            textBoxName.Name = "textBoxName";
            textBoxName.Size = new Size(139, 20);
            textBoxName.TabIndex = 0;
            textBoxName.Tag = "";
            textBoxName.Text = DS[deviceNumber].Name;
            // Caps typed names at 9 characters. A longer name set through SetDeviceData or loaded
            // from a file still shows in full here, because MaxLength does not shorten assigned
            // text.
            textBoxName.MaxLength = 9;
            //
            //maskedTextBoxIR
            //
            maskedTextBoxIR.Location = new Point(77, 51);
            maskedTextBoxIR.Name = "maskedTextBoxIR";
            maskedTextBoxIR.Size = new Size(139, 20);
            maskedTextBoxIR.TabIndex = 6;
            maskedTextBoxIR.ValidatingType = typeof(int);
            // Each "0" requires a digit, so at most three digits can be typed and the value shown
            // comes from DS as prefilled text.
            maskedTextBoxIR.Mask = "000";
            maskedTextBoxIR.Text = DS[deviceNumber].IR.ToString();
            //
            //maskedTextBoxDR
            //
            maskedTextBoxDR.Location = new Point(77, 76);
            maskedTextBoxDR.Name = "maskedTextBoxDR";
            maskedTextBoxDR.Size = new Size(139, 20);
            maskedTextBoxDR.TabIndex = 6;
            maskedTextBoxDR.ValidatingType = typeof(int);
            maskedTextBoxDR.Mask = "000";
            maskedTextBoxDR.Text = DS[deviceNumber].DR.ToString();
            //
            //buttonOk
            //
            buttonOk.Click += new EventHandler(buttonOk_Click);
            buttonOk.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            buttonOk.ForeColor = System.Drawing.Color.Black;
            buttonOk.ImeMode = ImeMode.NoControl;
            buttonOk.Location = new Point(56, 132);
            buttonOk.Name = "buttonOk";
            buttonOk.Size = new Size(86, 24);
            buttonOk.TabIndex = 7;
            buttonOk.Text = "Ok";
            buttonOk.UseVisualStyleBackColor = true;
            //
            //buttonCancel
            //
            buttonCancel.Click += new EventHandler(buttonCancel_Click);
            buttonCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            buttonCancel.ForeColor = System.Drawing.Color.Black;
            buttonCancel.ImeMode = ImeMode.NoControl;
            buttonCancel.Location = new Point(148, 132);
            buttonCancel.Name = "buttonCancel";
            buttonCancel.Size = new Size(86, 24);
            buttonCancel.TabIndex = 6;
            buttonCancel.Text = "Cancel";
            buttonCancel.UseVisualStyleBackColor = true;
            //
            //FormDeviceSettings
            //
            FormDeviceSettings.AutoScaleDimensions = new SizeF(6F, 13F);
            FormDeviceSettings.AutoScaleMode = AutoScaleMode.Font;
            FormDeviceSettings.ClientSize = new Size(246, 164);

            //allign dialog at the middle of parent window
            FormDeviceSettings.StartPosition = FormStartPosition.Manual;
            // Centres the dialog on the form that contains this control, so the control must sit
            // inside a form. For a form at (100,100) sized 800x600 and a dialog 254 wide, X = 100
            // + 400 - 127 = 373.
            Point ParentLeftTopCornerPoint = this.Parent.FindForm().Location;
            int FSetX = ParentLeftTopCornerPoint.X + this.Parent.FindForm().Width/2 - FormDeviceSettings.Width/2;
            int FSetY = this.Parent.FindForm().Location.Y + this.Parent.FindForm().Height / 2 - FormDeviceSettings.Height / 2;
            FormDeviceSettings.Location = new Point(FSetX, FSetY);

            FormDeviceSettings.Controls.Add(buttonOk);
            FormDeviceSettings.Controls.Add(buttonCancel);
            FormDeviceSettings.Controls.Add(panel);
            FormDeviceSettings.Controls.Add(toolStrip);
            FormDeviceSettings.HelpButton = true;
            FormDeviceSettings.MaximizeBox = false;

            FormDeviceSettings.KeyPreview = true;

            // Equal minimum and maximum sizes, plus no minimize or maximize box, keep the dialog
            // at one fixed size.
            FormDeviceSettings.MaximumSize = new Size(254, 198);
            FormDeviceSettings.MinimizeBox = false;
            FormDeviceSettings.MinimumSize = new Size(254, 198);
            FormDeviceSettings.Name = "FormDeviceSettings";
            FormDeviceSettings.ShowIcon = false;
            FormDeviceSettings.Text = "Device Properties";

            // Blocks until OK or Cancel closes the dialog; everything after it runs once the user
            // is done.
            FormDeviceSettings.ShowDialog();
            errorProvider.Dispose();
            FormDeviceSettings.Dispose();
            // The labels' fonts were created here, so they are disposed by hand after the form.
            labelDevice.Font.Dispose();
            labelName.Font.Dispose();
            labelIR.Font.Dispose();
            labelDR.Font.Dispose();
        }

        /// <summary>
        /// Reads any of the 32 slots, including ones beyond DeviceCount; an index outside 0..31
        /// returns false with an empty name and zeros.
        /// </summary>
        public bool GetDeviceData(long index, out String name, out ushort ir, out ushort dr)
        {
            if ((index < 0) || (index >= DeviceMaxLenght))
            {
                name = "";
                ir = 0;
                dr = 0;
                return false;
            }
            else
            {
                name = DS[index].Name;
                ir = DS[index].IR;
                dr = DS[index].DR;
                return true;
            }
        }

        /// <summary>
        /// Writes any of the 32 slots with no IR/DR range check, unlike the dialog, and asks for no
        /// repaint. The diagram shows the change at the next paint.
        /// </summary>
        public bool SetDeviceData(long index, String name, ushort ir, ushort dr)
        {
            if ((index < 0) || (index >= DeviceMaxLenght))
            {
                name = "";
                ir = 0;
                dr = 0;
                return false;
            }
            else
            {
                DS[index].Name = name;
                DS[index].IR = ir;
                DS[index].DR = dr;
                return true;
            }
        }

        /// <summary>
        /// Writes the count, the selection and the first DeviceCount slots as XML. It returns false
        /// only when the file cannot be opened; exceptions during writing reach the caller.
        /// </summary>
        public bool SaveJTAGSettingsToFile(String filePath)
        {
            //init
            XmlTextWriter xtWriter;
            try
            {
                // The encoding is the platform's Encoding.Default; the XML declaration written
                // below records it, so the reader can decode the file.
                xtWriter = new XmlTextWriter(filePath, System.Text.Encoding.Default);
            }
            catch (Exception )
            {
                return false;
            }

            // Reads the count and selection once, so the root attributes and the number of DEVICE
            // elements agree.
            int countDevices = DeviceCount;
            int selectedDevice = DeviceSelected;

            xtWriter.WriteStartDocument();
            xtWriter.WriteStartElement("JTAG_CHAIN");
			xtWriter.WriteAttributeString("DEVICES", countDevices.ToString());
            xtWriter.WriteAttributeString("SELECTED", selectedDevice.ToString());
			
            // Output shape: JTAG_CHAIN with DEVICES and SELECTED attributes, holding one DEVICE
            // per slot with an ADDRESS attribute and NAME, IR and DR child elements in that order;
            // LoadJTAGSettingsFromFile relies on that order.
            for (int i = 0; i < countDevices; i++)
            {
                xtWriter.WriteStartElement("DEVICE");
				xtWriter.WriteAttributeString("ADDRESS", i.ToString());

                xtWriter.WriteElementString("NAME", DS[i].Name.ToString());
                xtWriter.WriteElementString("IR", DS[i].IR.ToString());
                xtWriter.WriteElementString("DR", DS[i].DR.ToString());
                
                xtWriter.WriteEndElement();
            }
            xtWriter.WriteEndElement();
            xtWriter.Close();

            return true;
        }

        /// <summary>
        /// Returns 0 on success, -1 if the file is missing, -2 when an ADDRESS falls outside 0..31,
        /// and -3 for any other exception. On -2 or -3, the slots read before the failure stay
        /// changed, but the count and selection do not.
        /// </summary>
        public int LoadJTAGSettingsFromFile(String filePath)
        {
            int countDevices = 0;
            int selectedDevice = -1;
            int deviceNumber = 0;

            if (File.Exists(filePath))
            {
                XmlTextReader xtReader = new XmlTextReader(filePath);
                // Without whitespace nodes, reading one element's content leaves the reader
                // directly on the next element, which the sequential checks below depend on.
                xtReader.WhitespaceHandling = WhitespaceHandling.None;
                // With no resolver, external resources referenced by the document are not fetched.
                xtReader.XmlResolver = null;

                try
                {
                    while (xtReader.Read())
                    {
                        // The checks are separate ifs, not else-ifs. After NAME is read,
                        // ReadElementContent leaves the reader on IR, and the IR and DR checks in
                        // the same pass consume it. One pass can therefore read a whole DEVICE,
                        // provided its children come in the order Save writes them.
                        if (xtReader.NodeType == XmlNodeType.Element && xtReader.Name == "JTAG_CHAIN")
                        {
                            countDevices = Int32.Parse(xtReader.GetAttribute("DEVICES"));
                            selectedDevice = Int32.Parse(xtReader.GetAttribute("SELECTED"));
						}
						
						// Sets which slot the following NAME, IR and DR write into. Elements
						// before any DEVICE would write slot 0, the initial value.
						if (xtReader.NodeType == XmlNodeType.Element && xtReader.Name == "DEVICE")
                        {
							deviceNumber = Int32.Parse(xtReader.GetAttribute("ADDRESS"));
						}
						
						if (xtReader.NodeType == XmlNodeType.Element && xtReader.Name == "NAME")
                        {
							DS[deviceNumber].Name = xtReader.ReadElementContentAsString();
						}
						
						if (xtReader.NodeType == XmlNodeType.Element && xtReader.Name == "IR")
                        {
							// The IR and DR contents are cast to ushort with no 1..128 check, so
							// the file can set values the dialog would reject.
							int tempIR = xtReader.ReadElementContentAsInt();
							DS[deviceNumber].IR = (ushort)tempIR;
						}
						
						if (xtReader.NodeType == XmlNodeType.Element && xtReader.Name == "DR")
                        {
							int tempDR = xtReader.ReadElementContentAsInt();
							DS[deviceNumber].DR = (ushort)tempDR;
						}
                    }
                }
                catch (Exception e)
                {
                    // The exception type is matched exactly, so only IndexOutOfRangeException,
                    // which a bad ADDRESS raises when indexing DS, gives -2. Parse and XML errors,
                    // and a missing attribute passed to Int32.Parse, give -3.
                    if (e.GetType() == typeof(IndexOutOfRangeException))
                    {
                        return -2;
                    }

                    return -3;
                }
                finally
                {
                    // The reader was created before the try, so it is never null here and is
                    // closed on every exit path, including the returns in the catch.
                    if (xtReader != null)
                    {
                        xtReader.Close();
                    }
                }
            }
            else
            {
                return -1;
            }

			// The count is set before the selection because the DeviceSelected setter checks
			// against DeviceCount, and the DeviceCount setter itself adjusts the selection.
			// Reversed, a saved selection of 2 with three devices could be rejected against the
			// old count.
			DeviceCount = countDevices;
            DeviceSelected = selectedDevice;

            return 0;
        }

        /// <summary>
        /// Right-aligns the number in four characters, so 8 becomes "   8" and 128 becomes " 128",
        /// and the values line up with the monospaced Courier New labels.
        /// </summary>
        string FormatNumber(long number)
        {
            return string.Format("{0,4}", number);
        }


        /*----------------------------+
         *  ON PAINT                   |
         +----------------------------*/
        protected override void OnPaint(System.Windows.Forms.PaintEventArgs e)
        {
            // Every pixel value below is derived from Height alone, and the trailing comments give
            // the percent used. At Height 100 the numbers read as pixels, which the worked values
            // in the later comments use.
            int ty = Height;

            // The caption, the left arrows, the buses and the box positions all depend on these
            // values, so changing one constant moves the matching element at every size.
            int iStartIndent = CalcPercentInPixel(ty, startIndent);             //40
            int iEndIndent = CalcPercentInPixel(ty, endIndent);                 //10

            int iRectWidth = CalcPercentInPixel(ty, rectWidth);                 //60
            int iRectHeight = CalcPercentInPixel(ty, rectHeight);               //40
            int iRectIndent = CalcPercentInPixel(ty, rectIndent);               //30
            int iRectRadius = CalcPercentInPixel(iRectWidth, rectRadius);       //1
            int iRectStartPos = CalcPercentInPixel(ty, rectStartPos);           //70

            /////////////////////////////////////////////////////////////////////////////////////////
            int iTextRectSize = CalcPercentInPixel(ty, textRectSize);           //5
            // The in-box offsets are taken against the box width or height rather than Height, so
            // they stay at the same place within a box.
            int iTextRectX = CalcPercentInPixel(iRectWidth, textRectX);         //30
            int iTextRectY = CalcPercentInPixel(iRectHeight, textRectY);        //6

            int iTextRectTMSSize = CalcPercentInPixel(ty, textRectTMSSize);     //4
            int iTextRectTMSX = CalcPercentInPixel(iRectWidth, textRectTMSX);   //2
            int iTextRectTMSY = CalcPercentInPixel(iRectHeight, textRectTMSY);  //9

            int iTextRectTCKSize = CalcPercentInPixel(ty, textRectTCKSize);     //4
            int iTextRectTCKX = CalcPercentInPixel(iRectWidth, textRectTCKX);   //2
            int iTextRectTCKY = CalcPercentInPixel(iRectHeight, textRectTCKY);  //26

            int iTextRectTDISize = CalcPercentInPixel(ty, textRectTDISize);     //4
            int iTextRectTDIX = CalcPercentInPixel(iRectWidth, textRectTDIX);   //2
            int iTextRectTDIY = CalcPercentInPixel(iRectHeight, textRectTDIY);  //69

            int iTextRectTDOSize = CalcPercentInPixel(ty, textRectTDOSize);     //4
            int iTextRectTDOX = CalcPercentInPixel(iRectWidth, textRectTDOX);   //77
            int iTextRectTDOY = CalcPercentInPixel(iRectHeight, textRectTDOY);  //69

            int iTextRectIRSize = CalcPercentInPixel(ty, textRectIRSize);       //5
            int iTextRectIRX = CalcPercentInPixel(iRectWidth, textRectIRX);     //30
            int iTextRectIRY = CalcPercentInPixel(iRectHeight, textRectIRY);    //26

            int iTextRectDRSize = CalcPercentInPixel(ty, textRectDRSize);       //5
            int iTextRectDRX = CalcPercentInPixel(iRectWidth, textRectDRX);     //30
            int iTextRectDRY = CalcPercentInPixel(iRectHeight, textRectDRY);    //46
            /////////////////////////////////////////////////////////////////////////////////////////

            int iTextTDISize = CalcPercentInPixel(ty, textTDISize);             //4
            int iTextTDIX = CalcPercentInPixel(ty, textTDIX);                   //1
            int iTextTDIY = CalcPercentInPixel(ty, textTDIY);                   //72

            int iTextTDOSize = CalcPercentInPixel(ty, textTDOSize);             //4
            int iTextTDOX = CalcPercentInPixel(ty, textTDOX);                   //1
            int iTextTDOY = CalcPercentInPixel(ty, textTDOY);                   //85

            int iTextCaptureSize = CalcPercentInPixel(ty, textCaptureSize);     //7
            int iTextCaptureX = CalcPercentInPixel(ty, textCaptureX);           //3
            int iTextCaptureY = CalcPercentInPixel(ty, textCaptureY);           //3

            int iTextDeviceNumbSize = CalcPercentInPixel(ty, textDeviceNumbSize);   //4
            int iTextDeviceNumbX = CalcPercentInPixel(ty, textDeviceNumbX);         //23
            int iTextDeviceNumbY = CalcPercentInPixel(ty, textDeviceNumbY);         //-9


            /////////////////////////////////////////////////////////////////////////////////////////
            int iPolyFigureX1 = CalcPercentInPixel(ty, polyFigureX1);           //2
            int iPolyFigureY1 = CalcPercentInPixel(ty, polyFigureY1);           //79
            int iPolyFigureHeight1 = CalcPercentInPixel(ty, polyFigureHeight1); //5

            int iPolyFigureX2 = CalcPercentInPixel(ty, polyFigureX2);           //10
            int iPolyFigureY2 = CalcPercentInPixel(ty, polyFigureY2);           //92
            int iPolyFigureHeight2 = CalcPercentInPixel(ty, polyFigureHeight2); //5

            int iPolyFigureTMSX1 = CalcPercentInPixel(ty, polyFigureTMSX1);         //2
            int iPolyFigureTMSY1 = CalcPercentInPixel(ty, polyFigureTMSY1);         //23
            int iPolyFigureTMSHeight1 = CalcPercentInPixel(ty, polyFigureTMSHeight1);   //5

            int iPolyFigureTCKX1 = CalcPercentInPixel(ty, polyFigureTCKX1);         //2
            int iPolyFigureTCKY1 = CalcPercentInPixel(ty, polyFigureTCKY1);         //37
            int iPolyFigureTCKHeight1 = CalcPercentInPixel(ty, polyFigureTCKHeight1);   //5

            int iTextTMSSize = CalcPercentInPixel(ty, textTMSSize);         //4
            int iTextTMSX = CalcPercentInPixel(ty, textTMSX);               //1
            int iTextTMSY = CalcPercentInPixel(ty, textTMSY);               //16

            int iTextTCKSize = CalcPercentInPixel(ty, textTCKSize);         //4
            int iTextTCKX = CalcPercentInPixel(ty, textTCKX);               //1
            int iTextTCKY = CalcPercentInPixel(ty, textTCKY);               //30

            // At Height 100 the box is 40 tall and starts at y 50, so the TMS stub leaves the box
            // at 50 + 7 = 57 (18 % of 40 is 7.2, rounded to 7) and the TCK stub at 50 + 14 = 64.
            int iLineTMSStartPos = CalcPercentInPixel(iRectHeight, lineTMSStartPos);         //18
            int iLineTMSWidth = CalcPercentInPixel(ty, lineTMSWidth);       //10

            int iLineTCKWidth = CalcPercentInPixel(ty, lineTCKWidth);       //15
            int iLineTCKStartPos = CalcPercentInPixel(iRectHeight, lineTCKStartPos);         //34

            int iEllipseRadius = CalcPercentInPixel(ty, ellipseRadius);     //3
            /////////////////////////////////////////////////////////////////////////////////////////

            int x = iStartIndent;

            // Create a string to draw.
            String TextString = "";
            // Create font and brush.
            Font fontDevice, font;

            StringFormat strFormat;

            strFormat = new StringFormat();
            // NoWrap keeps every label on one line even where the text runs past the box edge.
            strFormat.FormatFlags = StringFormatFlags.NoWrap;

            SolidBrush drawBrush;
            SolidBrush drawBrush2, drawBrush3;

            int wid = this.Width;

            // Pen width grows with Height: 170 gives 2, and anything below 85 gives 0, which is
            // raised to 1.
            int penWidth = this.Height / 85;
            if (penWidth == 0)
            {
                penWidth = 1;
            }

            // High-quality smoothing antialiases the lines, arcs and dots drawn below.
            e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;

            // Set up pen for drawing lines.
            Pen rect = new Pen(System.Drawing.Color.Blue, 0);
            rect.Width = penWidth;
            rect.EndCap = System.Drawing.Drawing2D.LineCap.Round;
            rect.LineJoin = System.Drawing.Drawing2D.LineJoin.Round;

            bool isSelcted = false;

            String message = "JTAG Devices Detected: ";
            TextString = message + DeviceCount.ToString();

            // The same size rule as OnResize, so the drawn caption matches the width measured
            // there; a Font of size 0 would throw, hence the minimum of 1.
            int iFontSize = CalcPercentInPixel(ty, textCaptureSize);
            if (iFontSize < 1)
            {
                iFontSize = 1;
            }

            font = new Font("Arial", iFontSize);
            drawBrush = new SolidBrush(System.Drawing.Color.Red);

            e.Graphics.DrawString(TextString, font, drawBrush,
                                    iTextCaptureX, iTextCaptureY, strFormat);

            //TDI:
            if (iTextTDISize < 1)
            {
                iTextTDISize = 1;
            }

            TextString = "TDI";
            // This single font draws all four left-side signal names, TDI, TDO, TMS and TCK.
            fontDevice = new Font("Arial", iTextTDISize, FontStyle.Bold);
            e.Graphics.DrawString(TextString, fontDevice, System.Drawing.Brushes.Black,
                                    iTextTDIX, iTextTDIY, strFormat);

            //TDO:
            if (iTextTDOSize < 1)
            {
                iTextTDOSize = 1;
            }

            TextString = "TDO";
            e.Graphics.DrawString(TextString, fontDevice, System.Drawing.Brushes.Black,
                                    iTextTDOX, iTextTDOY, strFormat);

            // The x of the right-hand return line, pulled in by one pen width so the line stays
            // inside the control.
            int returnLineX = Width - penWidth;

            // The TDI line from the tip of the input arrow to the first box. At Height 100 the tip
            // is at x 2 + 5 + 4 = 11 (70 % of 5 is 3.5, rounded to 4) and y 5 + 79 - 2 = 82, and
            // the line runs to x 40.
            if (DeviceCount != 0)
            {
                PointF[] pfs;
                pfs = new PointF[2];
                pfs[0] = new PointF(iPolyFigureX1 + iPolyFigureHeight1 + CalcPercentInPixel(iPolyFigureHeight1, rectStartPos), iPolyFigureHeight1 + iPolyFigureY1 - (iPolyFigureHeight1 / 2));
                pfs[1] = new PointF(iStartIndent, iPolyFigureHeight1 + iPolyFigureY1 - (iPolyFigureHeight1 / 2));

                e.Graphics.DrawLines(rect, pfs);
            }


            PointF[] pfs1;
            pfs1 = new PointF[6];
            // A right-pointing pentagon: left edge, bottom, then out to the tip at mid-height and
            // back along the top. At Height 100 the points are (2,79), (2,84), (7,84), (11,82),
            // (7,79) and back to (2,79).
            pfs1[0] = new PointF(iPolyFigureX1, iPolyFigureY1);
            pfs1[1] = new PointF(iPolyFigureX1, iPolyFigureHeight1 + iPolyFigureY1);
            pfs1[2] = new PointF(iPolyFigureX1 + iPolyFigureHeight1, iPolyFigureHeight1 + iPolyFigureY1);

            pfs1[3] = new PointF(iPolyFigureX1 + iPolyFigureHeight1 + CalcPercentInPixel(iPolyFigureHeight1, rectStartPos), iPolyFigureHeight1 + iPolyFigureY1 - (iPolyFigureHeight1 / 2));
            pfs1[4] = new PointF(iPolyFigureX1 + iPolyFigureHeight1, iPolyFigureHeight1 + iPolyFigureY1 - iPolyFigureHeight1);
            pfs1[5] = new PointF(iPolyFigureX1, iPolyFigureY1);
            e.Graphics.DrawLines(rect, pfs1);



            PointF[] pfs2;
            pfs2 = new PointF[6];
            // The mirrored, left-pointing TDO arrow. At Height 100 it runs from x 10 back to a tip
            // at x 1, at the TDO level y 92 + 5 - 2 = 95.
            pfs2[0] = new PointF(iPolyFigureX2, iPolyFigureY2);
            pfs2[1] = new PointF(iPolyFigureX2, iPolyFigureY2 + iPolyFigureHeight2);
            pfs2[2] = new PointF(iPolyFigureX2 - iPolyFigureHeight2, iPolyFigureY2 + iPolyFigureHeight2);

            // The tip moves left by the same 70 % of the arrow side that the input arrows move
            // right.
            pfs2[3] = new PointF(iPolyFigureX2 - iPolyFigureHeight2 - CalcPercentInPixel(iPolyFigureHeight2, rectStartPos), iPolyFigureY2 + iPolyFigureHeight2 - (iPolyFigureHeight2 / 2));
            pfs2[4] = new PointF(iPolyFigureX2 - iPolyFigureHeight2, iPolyFigureY2 + iPolyFigureHeight2 - iPolyFigureHeight2);
            pfs2[5] = new PointF(iPolyFigureX2, iPolyFigureY2);
            e.Graphics.DrawLines(rect, pfs2);

            //-------------------------------------------------------------------------------------
            PointF[] pfs3;
            pfs3 = new PointF[6];
            pfs3[0] = new PointF(iPolyFigureTMSX1, iPolyFigureTMSY1);
            pfs3[1] = new PointF(iPolyFigureTMSX1, iPolyFigureTMSY1 + iPolyFigureTMSHeight1);
            pfs3[2] = new PointF(iPolyFigureTMSX1 + iPolyFigureTMSHeight1, iPolyFigureTMSY1 + iPolyFigureTMSHeight1);

            pfs3[3] = new PointF(iPolyFigureTMSX1 + iPolyFigureTMSHeight1 + CalcPercentInPixel(iPolyFigureTMSHeight1, rectStartPos), iPolyFigureTMSY1 + iPolyFigureTMSHeight1 - (iPolyFigureTMSHeight1 / 2));
            pfs3[4] = new PointF(iPolyFigureTMSX1 + iPolyFigureTMSHeight1, iPolyFigureTMSY1 + iPolyFigureTMSHeight1 - iPolyFigureTMSHeight1);
            pfs3[5] = new PointF(iPolyFigureTMSX1, iPolyFigureTMSY1);
            e.Graphics.DrawLines(rect, pfs3);

            PointF[] pfs4;
            pfs4 = new PointF[6];
            pfs4[0] = new PointF(iPolyFigureTCKX1, iPolyFigureTCKY1);
            pfs4[1] = new PointF(iPolyFigureTCKX1, iPolyFigureTCKY1 + iPolyFigureTCKHeight1);
            pfs4[2] = new PointF(iPolyFigureTCKX1 + iPolyFigureTCKHeight1, iPolyFigureTCKY1 + iPolyFigureTCKHeight1);

            pfs4[3] = new PointF(iPolyFigureTCKX1 + iPolyFigureTCKHeight1 + CalcPercentInPixel(iPolyFigureTCKHeight1, rectStartPos), iPolyFigureTCKY1 + iPolyFigureTCKHeight1 - (iPolyFigureTCKHeight1 / 2));
            pfs4[4] = new PointF(iPolyFigureTCKX1 + iPolyFigureTCKHeight1, iPolyFigureTCKY1 + iPolyFigureTCKHeight1 - iPolyFigureTCKHeight1);
            pfs4[5] = new PointF(iPolyFigureTCKX1, iPolyFigureTCKY1);
            e.Graphics.DrawLines(rect, pfs4);

            if (iTextTMSSize < 1)
            {
                iTextTMSSize = 1;
            }

            TextString = "TMS";
            e.Graphics.DrawString(TextString, fontDevice, System.Drawing.Brushes.Black,
                                    iTextTMSX, iTextTMSY, strFormat);

            if (iTextTCKSize < 1)
            {
                iTextTCKSize = 1;
            }

            TextString = "TCK";
            e.Graphics.DrawString(TextString, fontDevice, System.Drawing.Brushes.Black,
                                    iTextTCKX, iTextTCKY, strFormat);
            //-------------------------------------------------------------------------------------    
            if (DeviceCount > 0)
            {
                PointF[] pfs9;
                pfs9 = new PointF[2];
                // Vertical part of the return path at the right edge, from the TDO level up to the
                // TDI level (y 95 to 82 at Height 100).
                pfs9[0] = new PointF(returnLineX, iPolyFigureHeight2 + iPolyFigureY2 - (iPolyFigureHeight2 / 2));
                pfs9[1] = new PointF(returnLineX, iPolyFigureHeight1 + iPolyFigureY1 - (iPolyFigureHeight1 / 2));
                e.Graphics.DrawLines(rect, pfs9);



                PointF[] pfs10;
                pfs10 = new PointF[2];
                // Bottom part of the return path, from the right end of the TDO arrow to the right
                // edge.
                pfs10[0] = new PointF(iPolyFigureX2, iPolyFigureHeight2 + iPolyFigureY2 - (iPolyFigureHeight2 / 2));
                pfs10[1] = new PointF(returnLineX, iPolyFigureHeight2 + iPolyFigureY2 - (iPolyFigureHeight2 / 2));
                e.Graphics.DrawLines(rect, pfs10);
            }

            // With several boxes, a short stub one end indent long joins the last box's TDI-level
            // edge to the return line. At Height 100 with three boxes the last box ends at 280 and
            // the return line is at 289, so the stub reaches 279.
            if (DeviceCount > 1)
            {
                PointF[] pfs11;
                pfs11 = new PointF[2];
                pfs11[0] = new PointF(returnLineX, iPolyFigureHeight1 + iPolyFigureY1 - (iPolyFigureHeight1 / 2));
                pfs11[1] = new PointF(returnLineX - iEndIndent, iPolyFigureHeight1 + iPolyFigureY1 - (iPolyFigureHeight1 / 2));
                e.Graphics.DrawLines(rect, pfs11);
            }

            // With one box the control may be wider than CalcWidth because of the caption, so the
            // line runs all the way from the box's right edge to the return line instead of using
            // the fixed stub.
            if (DeviceCount == 1)
            {
                PointF[] pfs12;
                pfs12 = new PointF[2];
                pfs12[0] = new PointF(iStartIndent + iRectWidth, iPolyFigureHeight1 + iPolyFigureY1 - (iPolyFigureHeight1 / 2));
                pfs12[1] = new PointF(returnLineX, iPolyFigureHeight1 + iPolyFigureY1 - (iPolyFigureHeight1 / 2));
                e.Graphics.DrawLines(rect, pfs12);
            }

            // Draws each box left to right, advancing x by one box width plus one gap each time
            // (40, 130, 220 at Height 100), and records its outline in gp[i] for hit-testing.
            for (int i = 0; i < QuantityDev; ++i)
            {
                // At small heights 1 % of the box width rounds to 0, and this keeps the corner arc
                // at least 1 pixel.
                if (iRectRadius < 1)
                {
                    iRectRadius = 1;
                }

                // The previous paint's outline is disposed before it is replaced; slots past the
                // current count keep their last outlines but are never hit-tested.
                gp[i]?.Dispose();
                gp[i] = Create(x, iRectStartPos - (iRectHeight / 2), iRectWidth, iRectHeight, iRectRadius);
                e.Graphics.FillPath(System.Drawing.Brushes.AliceBlue, gp[i]);
                e.Graphics.DrawPath(rect, gp[i]);
                

                if (iTextRectSize < 1)
                {
                    iTextRectSize = 1;
                }

                //name
                font.Dispose();
                font = new Font("Courier New", iTextRectSize, FontStyle.Bold);
                drawBrush.Dispose();
                drawBrush = new SolidBrush(System.Drawing.Color.Gray);
                drawBrush2 = new SolidBrush(System.Drawing.Color.Black);
                drawBrush3 = new SolidBrush(System.Drawing.Color.Green);

                // Text positions are the box's left x, or its top y, plus an offset that scales
                // with the box.
                float float_x = x + iTextRectX;
                float float_y = iRectStartPos - (iRectHeight / 2) + iTextRectY;

                TextString = DS[i].Name;
                e.Graphics.DrawString(TextString, font, drawBrush2, float_x, float_y, strFormat);

                if (iTextDeviceNumbSize < 1)
                {
                    iTextDeviceNumbSize = 1;
                }

                // Zero-based index drawn above the box, since its Y offset is negative (-9 % of
                // Height).
                TextString = "(" + i.ToString() + ")";
                fontDevice.Dispose();
                fontDevice = new Font("Arial", iTextDeviceNumbSize);

                float_x = x + iTextDeviceNumbX;
                float_y = iRectStartPos - (iRectHeight / 2) + iTextDeviceNumbY;

                e.Graphics.DrawString(TextString, fontDevice, drawBrush2, float_x, float_y, strFormat);

                if (iTextRectIRSize < 1)
                {
                    iTextRectIRSize = 1;
                }

                //IR#
                TextString = "IR#:";
                font.Dispose();
                font = new Font("Courier New", iTextRectIRSize, FontStyle.Bold);

                // Measure string.
                int irLabelWidth = (int)e.Graphics.MeasureString(TextString, font).Width;

                // The number is drawn after the measured "IR#:" label, pulled back by 12 % of the
                // label width to take up the measured padding. A 40 px label puts the number at 40
                // - 5 = 35 px after the label start.
                float_x = x + iTextRectIRX;
                float_y = iRectStartPos - (iRectHeight / 2) + iTextRectIRY;

                e.Graphics.DrawString(TextString, font, drawBrush3, float_x, float_y, strFormat);

                TextString = FormatNumber(DS[i].IR);
                font.Dispose();
                font = new Font("Courier New", iTextRectIRSize, FontStyle.Bold | FontStyle.Underline);

                e.Graphics.DrawString(TextString, font, drawBrush3,
                    float_x + irLabelWidth - CalcPercentInPixel(irLabelWidth, 12),
                    float_y, strFormat);


                if (iTextRectDRSize < 1)
                {
                    iTextRectDRSize = 1;
                }

                //DR#:
                TextString = "DR#: ";
                font.Dispose();
                font = new Font("Courier New", iTextRectIRSize, FontStyle.Bold);

                int drLabelWidth = (int)e.Graphics.MeasureString(TextString, font).Width;

                float_x = x + iTextRectDRX;
                float_y = iRectStartPos - (iRectHeight / 2) + iTextRectDRY;


                e.Graphics.DrawString(TextString, font, drawBrush3, float_x, float_y, strFormat);

                TextString = FormatNumber(DS[i].DR);
                font.Dispose();
                font = new Font("Courier New", iTextRectIRSize, FontStyle.Bold | FontStyle.Underline);

                e.Graphics.DrawString(TextString, font, drawBrush3,
                    float_x + irLabelWidth - CalcPercentInPixel(drLabelWidth, 12),
                    float_y, strFormat);



                //-------------------------------------------------------------------------------------

                if (iTextRectTMSSize < 1)
                {
                    iTextRectTMSSize = 1;
                }

                TextString = "TMS";
                font.Dispose();
                font = new Font("Arial", iTextRectTMSSize, FontStyle.Bold);

                float_x = x + iTextRectTMSX;
                float_y = iRectStartPos - (iRectHeight / 2) + iTextRectTMSY;

                e.Graphics.DrawString(TextString, font, drawBrush, float_x, float_y, strFormat);

                if (iTextRectTCKSize < 1)
                {
                    iTextRectTCKSize = 1;
                }

                TextString = "TCK";
                font.Dispose();
                font = new Font("Arial", iTextRectTCKSize, FontStyle.Bold);

                float_x = x + iTextRectTCKX;
                float_y = iRectStartPos - (iRectHeight / 2) + iTextRectTCKY;

                e.Graphics.DrawString(TextString, font, drawBrush, float_x, float_y, strFormat);


                if (iTextRectTDISize < 1)
                {
                    iTextRectTDISize = 1;
                }

                TextString = "TDI";
                font.Dispose();
                font = new Font("Arial", iTextRectTDISize, FontStyle.Bold);

                float_x = x + iTextRectTDIX;
                float_y = iRectStartPos - (iRectHeight / 2) + iTextRectTDIY;

                e.Graphics.DrawString(TextString, font, drawBrush, float_x, float_y, strFormat);

                if (iTextRectTDOSize < 1)
                {
                    iTextRectTDOSize = 1;
                }

                TextString = "TDO";
                font.Dispose();
                font = new Font("Arial", iTextRectTDOSize, FontStyle.Bold);

                float_x = x + iTextRectTDOX;
                float_y = iRectStartPos - (iRectHeight / 2) + iTextRectTDOY;

                e.Graphics.DrawString(TextString, font, drawBrush, float_x, float_y, strFormat);


                //-------------------------------------------------------------------------------------
                if (i != (QuantityDev - 1))
                {
                    // The TDI/TDO link to the next box and the junction dots are drawn for every
                    // box except the last.
                    PointF[] pfs;
                    pfs = new PointF[2];
                    pfs[0] = new PointF(x + iRectWidth, iPolyFigureHeight1 + iPolyFigureY1 - (iPolyFigureHeight1 / 2));
                    pfs[1] = new PointF(x + iRectWidth + iRectIndent, iPolyFigureHeight1 + iPolyFigureY1 - (iPolyFigureHeight1 / 2));

                    e.Graphics.DrawLines(rect, pfs);

                    // Dots mark where this box's vertical TMS and TCK drops meet their buses; at
                    // Height 100 the TMS dot is centred near x - 10, y 26. The last box gets none
                    // because the buses end at its drops.
                    e.Graphics.FillEllipse(System.Drawing.Brushes.Blue, x - iLineTMSWidth - iEllipseRadius / 2,
                        iPolyFigureTMSY1 + iPolyFigureTMSHeight1 - iPolyFigureTMSHeight1 / 2 - iEllipseRadius / 2, iEllipseRadius, iEllipseRadius);

                    e.Graphics.FillEllipse(System.Drawing.Brushes.Blue, x - iLineTCKWidth - iEllipseRadius / 2,
                        iPolyFigureTCKY1 + iPolyFigureTCKHeight1 - iPolyFigureTCKHeight1 / 2 - iEllipseRadius / 2, iEllipseRadius, iEllipseRadius);
                    
                }


                //--------
                PointF[] pfsLineTMS;
                pfsLineTMS = new PointF[2];
                // TMS connection in two segments: left from the box at the stub height, then
                // straight up to the TMS bus level (y 26 at Height 100).
                pfsLineTMS[0] = new PointF(x, iRectStartPos - (iRectHeight / 2) + iLineTMSStartPos);
                pfsLineTMS[1] = new PointF(x - iLineTMSWidth, iRectStartPos - (iRectHeight / 2) + iLineTMSStartPos);

                e.Graphics.DrawLines(rect, pfsLineTMS);


                PointF[] pfsLineTMS1;
                pfsLineTMS1 = new PointF[2];
                pfsLineTMS1[0] = new PointF(x - iLineTMSWidth, iRectStartPos - (iRectHeight / 2) + iLineTMSStartPos);
                pfsLineTMS1[1] = new PointF(x - iLineTMSWidth, iPolyFigureTMSY1 + iPolyFigureTMSHeight1 - (iPolyFigureTMSHeight1 / 2));

                e.Graphics.DrawLines(rect, pfsLineTMS1);

                //-----------------------------
                PointF[] pfsLineTCK;
                pfsLineTCK = new PointF[2];
                // TCK connection, built the same way but reaching further left (15 % of Height) so
                // it does not cross the TMS drop, and rising to the TCK bus level (y 40 at Height
                // 100).
                pfsLineTCK[0] = new PointF(x, iRectStartPos - (iRectHeight / 2) + iLineTCKStartPos);
                pfsLineTCK[1] = new PointF(x - iLineTCKWidth, iRectStartPos - (iRectHeight / 2) + iLineTCKStartPos);

                e.Graphics.DrawLines(rect, pfsLineTCK);


                PointF[] pfsLineTCK1;
                pfsLineTCK1 = new PointF[2];
                pfsLineTCK1[0] = new PointF(x - iLineTCKWidth, iRectStartPos - (iRectHeight / 2) + iLineTCKStartPos);
                pfsLineTCK1[1] = new PointF(x - iLineTCKWidth, iPolyFigureTCKY1 + iPolyFigureTCKHeight1 - (iPolyFigureTCKHeight1 / 2));

                e.Graphics.DrawLines(rect, pfsLineTCK1);
                //--------
                drawBrush2.Dispose();
                drawBrush3.Dispose();

                // After the loop, x lies one box width and one gap past the last box's left edge,
                // which the bus ends below subtract back out.
                x = x + iRectWidth + iRectIndent;
            }

            //-------------------------------------------------------------------------------------    
            if (DeviceCount > 0)
            {
                PointF[] pfs8;
                pfs8 = new PointF[2];
                // The TMS bus runs from the TMS arrow tip to the last box's drop: x - 10 - 60 - 30
                // at Height 100. With three boxes that is 310 - 100 = 210, which is 220 - 10.
                pfs8[0] = new PointF(iPolyFigureTMSX1 + iPolyFigureTMSHeight1 + CalcPercentInPixel(iPolyFigureTMSHeight1, rectStartPos), iPolyFigureTMSHeight1 + iPolyFigureTMSY1 - (iPolyFigureTMSHeight1 / 2));
                pfs8[1] = new PointF(x - iLineTMSWidth - iRectWidth - iRectIndent, iPolyFigureTMSHeight1 + iPolyFigureTMSY1 - (iPolyFigureTMSHeight1 / 2));
                e.Graphics.DrawLines(rect, pfs8);



                PointF[] pfs7;
                pfs7 = new PointF[2];
                // The TCK bus ends at the last box's TCK drop, 15 % of Height left of that box.
                pfs7[0] = new PointF(iPolyFigureTCKX1 + iPolyFigureTCKHeight1 + CalcPercentInPixel(iPolyFigureTCKHeight1, rectStartPos), iPolyFigureTCKHeight1 + iPolyFigureTCKY1 - (iPolyFigureTCKHeight1 / 2));
                pfs7[1] = new PointF(x - iLineTCKWidth - iRectWidth - iRectIndent, iPolyFigureTCKHeight1 + iPolyFigureTCKY1 - (iPolyFigureTCKHeight1 / 2));
                e.Graphics.DrawLines(rect, pfs7);
            }
            //-------------------------------------------------------------------
            int i1 = DeviceSelected;
            // The selected box gets a red outline and a red fill at alpha 64 drawn over its
            // earlier paint, so the name and values show through.
            if ((DeviceSelected != -1) && (isSelcted == false))
            {
                // Create solid brush.
                SolidBrush selectionBrush = new SolidBrush(System.Drawing.Color.FromArgb(64, System.Drawing.Color.Red));

                Pen penSel0 = new Pen(Color.Red, penWidth);

                e.Graphics.DrawPath(penSel0, gp[i1]);
                e.Graphics.FillPath(selectionBrush, gp[i1]);
                penSel0.Dispose();
                selectionBrush.Dispose();

                isSelcted = true;
            }

            // Dispose of objects
            drawBrush.Dispose();
            // The fonts and brush here are the last ones assigned in the loop, and the ones from
            // earlier iterations were disposed before being replaced.
            font.Dispose();
            fontDevice.Dispose();
            strFormat.Dispose();
            rect.Dispose();

            // A disabled control gets a 70 % hatch of half-transparent gray over its whole area;
            // the shapes stay visible but dimmed.
            if (this.Enabled == false)
            {
                Color gray = Color.FromArgb(128, Color.Gray);
                // Create a hatch brush with a translucent foreground color.
                HatchBrush hatchBrush = new HatchBrush(System.Drawing.Drawing2D.HatchStyle.Percent70, gray, Color.Transparent);
                System.Drawing.Drawing2D.GraphicsPath gp1 = new System.Drawing.Drawing2D.GraphicsPath();

                gp1.Dispose();
                // The overlay uses the same outline builder as the boxes, with a 1 pixel corner,
                // covering 0,0 to Width,Height.
                gp1 = Create(0, 0, Width, Height, 1);
                e.Graphics.FillPath(hatchBrush, gp1);
                gp1.Dispose();

                hatchBrush.Dispose();
            }

            // The base call runs last and raises the Paint event, so handlers attached to it draw
            // on top of this diagram.
            base.OnPaint(e);
        }

        /// <summary>
        /// One slot's settings. As a struct in an array, a new slot starts with a null Name and
        /// zero IR and DR, and the constructor fills only Name. Zeros show in the boxes until set,
        /// and the dialog will not accept them back.
        /// </summary>
        private struct DeviceSettings
        {
            public string Name;
            public ushort IR;
            public ushort DR;
        }
    }
}
