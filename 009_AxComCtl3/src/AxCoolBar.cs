/*
 * Hosts a COM cool bar control inside a Windows Forms AxHost, so .NET code can read and set its
 * properties, call its methods and receive its events. AxCoolBar keeps the control's COM interface
 * in ocx, which AttachInterfaces fills once AxHost has created the control. Until then nearly
 * every member throws InvalidActiveXStateException; Enabled instead falls back to the base
 * control. Events flow the other way: CreateSink connects an AxCoolBarEventMulticaster to the
 * control, the control calls the multicaster's methods, and each method builds an argument object
 * and hands it to the matching RaiseOn method on AxCoolBar. For parameters passed by reference,
 * whatever a handler writes into the argument fields is copied back to the control.
 */
namespace AxComCtl3
{
using System;
using System.Runtime.InteropServices;
using System.ComponentModel;
using System.Drawing;
using System.Security.Permissions;
using System.Windows.Forms;
using System.Windows.Forms.Design;


/// <summary>
/// ClsidAttribute names the same COM class as the constructor. DefaultEvent makes OLECompleteDrag
/// the event a designer opens by default.
/// </summary>
[
    DefaultEvent("OLECompleteDrag"), 
    AxHost.ClsidAttribute("{38911d92-e448-11d0-84a3-00dd01104159}"), 
    DesignTimeVisible(true)
]
public class AxCoolBar : AxHost
{
	
    /// <summary>
    /// Stays null until AttachInterfaces casts the created control to this interface. Every guarded
    /// member tests it before forwarding, so it alone decides whether calls reach the control.
    /// </summary>
    private ComCtl3._CoolBar ocx;

    /// <summary>
    /// The sink object handed to the connection point. CreateSink replaces it each time it runs.
    /// </summary>
    private AxComCtl3.AxCoolBarEventMulticaster eventMulticaster;
    /// <summary>
    /// Handle for the event connection, which DetachSink uses to disconnect. It stays null if
    /// CreateSink fails before assigning it.
    /// </summary>
    private System.Windows.Forms.AxHost.ConnectionPointCookie cookie;

    // event declarations
    public event AxComCtl3.__CoolBar_OLECompleteDragEventHandler OLECompleteDrag;
    public event AxComCtl3.__CoolBar_OLEDragDropEventHandler OLEDragDrop;
    public event AxComCtl3.__CoolBar_OLEDragOverEventHandler OLEDragOver;
    public event AxComCtl3.__CoolBar_OLEGiveFeedbackEventHandler OLEGiveFeedback;
    public event AxComCtl3.__CoolBar_OLESetDataEventHandler OLESetData;
    public event AxComCtl3.__CoolBar_OLEStartDragEventHandler OLEStartDrag;
    /// <summary>
    /// Control already defines Resize, MouseMove, MouseDown, MouseUp and Click. The Event suffix
    /// keeps these COM events separate from the inherited ones, which are not raised by this
    /// wrapper.
    /// </summary>
    public event System.EventHandler ResizeEvent;
    public event AxComCtl3.__CoolBar_MouseMoveEventHandler MouseMoveEvent;
    public event AxComCtl3.__CoolBar_MouseDownEventHandler MouseDownEvent;
    public event AxComCtl3.__CoolBar_MouseUpEventHandler MouseUpEvent;
    public event System.EventHandler ClickEvent;
    public event System.EventHandler DblClick;
    /// <summary>
    /// Raised with the control's new height, which is passed through unchanged.
    /// </summary>
    public event AxComCtl3.__CoolBar_HeightChangedEventHandler HeightChanged;
	
    /// <summary>
    /// Passes the CLSID string to AxHost, which creates the COM object later. The control does not
    /// exist yet when the constructor returns, so ocx is still null.
    /// </summary>
    public AxCoolBar() : base("38911d92-e448-11d0-84a3-00dd01104159")
    {
        // Routes AxHost's about-box request to AboutBox below. That method throws if the control
        // has not been created.
        SetAboutBoxDelegate(new System.Windows.Forms.AxHost.AboutBoxDelegate(this.AboutBox));
    }
	
	
    /// <summary>
    /// Converts in both directions: the control's OLE picture becomes a System.Drawing.Image on
    /// read, and an Image becomes an OLE picture on write.
    /// </summary>
    [DispId(1745027091), ComAliasName("stdole.StdPicture"), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public virtual System.Drawing.Image Picture
    {
        get
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("Picture", AxHost.ActiveXInvokeKind.PropertyGet);
            }
            return AxHost.GetPictureFromIPicture(ocx.Picture);
        }
        set
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("Picture", AxHost.ActiveXInvokeKind.PropertySet);
            }
            // The converted picture must be a stdole.StdPicture, or the cast throws
            // InvalidCastException before the control is touched.
            ocx.Picture = ((stdole.StdPicture)(AxHost.GetIPictureFromPicture(value)));
        }
    }
	
    /// <summary>
    /// Exposes the control's ForeColor under another name, because Control already has a ForeColor
    /// property. The value crosses as an OLE color and is converted by AxHost helpers each way.
    /// </summary>
    [DispId(1745027090), ComAliasName("System.UInt32"), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public virtual System.Drawing.Color CtlForeColor
    {
        get
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("CtlForeColor", AxHost.ActiveXInvokeKind.PropertyGet);
            }
            return AxHost.GetColorFromOleColor(ocx.ForeColor);
        }
        set
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("CtlForeColor", AxHost.ActiveXInvokeKind.PropertySet);
            }
            ocx.ForeColor = AxHost.GetOleColorFromColor(value);
        }
    }
	
    /// <summary>
    /// Same scheme as CtlForeColor, mapped to the control's BackColor.
    /// </summary>
    [DispId(1745027089), ComAliasName("System.UInt32"), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public virtual System.Drawing.Color CtlBackColor
    {
        get
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("CtlBackColor", AxHost.ActiveXInvokeKind.PropertyGet);
            }
            return AxHost.GetColorFromOleColor(ocx.BackColor);
        }
        set
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("CtlBackColor", AxHost.ActiveXInvokeKind.PropertySet);
            }
            ocx.BackColor = AxHost.GetOleColorFromColor(value);
        }
    }
	
    /// <summary>
    /// Colour for the emboss highlight, converted from and to an OLE color like CtlForeColor.
    /// </summary>
    [DispId(1745027088), ComAliasName("System.UInt32"), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public virtual System.Drawing.Color EmbossHighlight
    {
        get
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("EmbossHighlight", AxHost.ActiveXInvokeKind.PropertyGet);
            }
            return AxHost.GetColorFromOleColor(ocx.EmbossHighlight);
        }
        set
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("EmbossHighlight", AxHost.ActiveXInvokeKind.PropertySet);
            }
            ocx.EmbossHighlight = AxHost.GetOleColorFromColor(value);
        }
    }
	
    [DispId(1745027087), ComAliasName("System.UInt32"), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public virtual System.Drawing.Color EmbossShadow
    {
        get
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("EmbossShadow", AxHost.ActiveXInvokeKind.PropertyGet);
            }
            return AxHost.GetColorFromOleColor(ocx.EmbossShadow);
        }
        set
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("EmbossShadow", AxHost.ActiveXInvokeKind.PropertySet);
            }
            ocx.EmbossShadow = AxHost.GetOleColorFromColor(value);
        }
    }
	
    /// <summary>
    /// Plain bool passed straight through, with no conversion.
    /// </summary>
    [DispId(1745027086), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public virtual bool EmbossPicture
    {
        get
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("EmbossPicture", AxHost.ActiveXInvokeKind.PropertyGet);
            }
            return ocx.EmbossPicture;
        }
        set
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("EmbossPicture", AxHost.ActiveXInvokeKind.PropertySet);
            }
            ocx.EmbossPicture = value;
        }
    }
	
    /// <summary>
    /// Read-only, and hidden from the property grid by Browsable(false). The object comes straight
    /// from the control with no wrapping or conversion.
    /// </summary>
    [DispId(1745027085), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
    public virtual ComCtl3.Bands Bands
    {
        get
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("Bands", AxHost.ActiveXInvokeKind.PropertyGet);
            }
            return ocx.Bands;
        }
    }
	
    /// <summary>
    /// Read-only. Each read asks the control again, so the value follows the control's current
    /// layout rather than any cached count.
    /// </summary>
    [DispId(1745027084), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public virtual int RowCount
    {
        get
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("RowCount", AxHost.ActiveXInvokeKind.PropertyGet);
            }
            return ocx.RowCount;
        }
    }
	
    /// <summary>
    /// Typed as object, with no check here. Whatever is assigned goes straight to the control, and
    /// any rejection comes from the COM call.
    /// </summary>
    [DispId(1745027083), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public virtual object ImageList
    {
        get
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("ImageList", AxHost.ActiveXInvokeKind.PropertyGet);
            }
            return ocx.ImageList;
        }
        set
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("ImageList", AxHost.ActiveXInvokeKind.PropertySet);
            }
            ocx.ImageList = value;
        }
    }
	
    /// <summary>
    /// Like the other simple properties, this checks ocx and then forwards the value unchanged.
    /// </summary>
    [DispId(1745027082), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public virtual bool FixedOrder
    {
        get
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("FixedOrder", AxHost.ActiveXInvokeKind.PropertyGet);
            }
            return ocx.FixedOrder;
        }
        set
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("FixedOrder", AxHost.ActiveXInvokeKind.PropertySet);
            }
            ocx.FixedOrder = value;
        }
    }
	
    [DispId(1745027081), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public virtual bool BandBorders
    {
        get
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("BandBorders", AxHost.ActiveXInvokeKind.PropertyGet);
            }
            return ocx.BandBorders;
        }
        set
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("BandBorders", AxHost.ActiveXInvokeKind.PropertySet);
            }
            ocx.BandBorders = value;
        }
    }
	
    [DispId(1745027080), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public virtual bool VariantHeight
    {
        get
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("VariantHeight", AxHost.ActiveXInvokeKind.PropertyGet);
            }
            return ocx.VariantHeight;
        }
        set
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("VariantHeight", AxHost.ActiveXInvokeKind.PropertySet);
            }
            ocx.VariantHeight = value;
        }
    }
	
    /// <summary>
    /// The enum value passes through as is. Valid values are whatever ComCtl3.OrientationConstants
    /// defines.
    /// </summary>
    [DispId(1745027079), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public virtual ComCtl3.OrientationConstants Orientation
    {
        get
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("Orientation", AxHost.ActiveXInvokeKind.PropertyGet);
            }
            return ocx.Orientation;
        }
        set
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("Orientation", AxHost.ActiveXInvokeKind.PropertySet);
            }
            ocx.Orientation = value;
        }
    }
	
    /// <summary>
    /// Decides how the control responds to OLE drops, which in turn affects whether the OLEDrag*
    /// events below are raised.
    /// </summary>
    [DispId(1745027078), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public virtual ComCtl3.OLEDropConstants OLEDropMode
    {
        get
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("OLEDropMode", AxHost.ActiveXInvokeKind.PropertyGet);
            }
            return ocx.OLEDropMode;
        }
        set
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("OLEDropMode", AxHost.ActiveXInvokeKind.PropertySet);
            }
            ocx.OLEDropMode = value;
        }
    }
	
    /// <summary>
    /// Overrides Control.Enabled and, unlike the other properties, never throws when the control is
    /// missing.
    /// </summary>
    [DispId(-514), Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public override bool Enabled
    {
        get
        {
            // The COM value is used only when ocx exists and PropsValid reports the wrapper's
            // property state as usable. Otherwise the base Windows Forms value is returned.
            if (ocx != null)
            {
		if (PropsValid())
		{
            		return ocx.Enabled;
		}
	    }
	    return base.Enabled;
        }
        set
        {
            // The base value is set first so Windows Forms state changes even when ocx is null.
            // The COM control is updated only if it already exists.
            base.Enabled = value;
	    if (ocx != null)
	    {
                ocx.Enabled = value;
	    }
        }
    }
	
    /// <summary>
    /// Read-only window handle reported by the control as an int. It cannot be read before the
    /// control is created.
    /// </summary>
    [DispId(-515), ComAliasName("System.Int32"), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
    public virtual int hwnd
    {
        get
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("hwnd", AxHost.ActiveXInvokeKind.PropertyGet);
            }
            return ocx.hwnd;
        }
    }
	
    /// <summary>
    /// Converted the same way as Picture, including the StdPicture cast on write.
    /// </summary>
    [DispId(1745027077), ComAliasName("stdole.StdPicture"), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public virtual System.Drawing.Image MouseIcon
    {
        get
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("MouseIcon", AxHost.ActiveXInvokeKind.PropertyGet);
            }
            return AxHost.GetPictureFromIPicture(ocx.MouseIcon);
        }
        set
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("MouseIcon", AxHost.ActiveXInvokeKind.PropertySet);
            }
            ocx.MouseIcon = ((stdole.StdPicture)(AxHost.GetIPictureFromPicture(value)));
        }
    }
	
    /// <summary>
    /// The enum passes through unchanged. MouseIcon supplies the image for any custom pointer
    /// value.
    /// </summary>
    [DispId(1745027076), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public virtual ComCtl3.MousePointerConstants MousePointer
    {
        get
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("MousePointer", AxHost.ActiveXInvokeKind.PropertyGet);
            }
            return ocx.MousePointer;
        }
        set
        {
            if (ocx == null)
            {
            	throw new AxHost.InvalidActiveXStateException("MousePointer", AxHost.ActiveXInvokeKind.PropertySet);
            }
            ocx.MousePointer = value;
        }
    }
	
    /// <summary>
    /// Asks the control to begin an OLE drag. Like the properties, it throws if the control does
    /// not exist yet.
    /// </summary>
    public virtual void OLEDrag()
    {
        if (ocx == null)
        {
            throw new AxHost.InvalidActiveXStateException("OLEDrag", AxHost.ActiveXInvokeKind.MethodInvoke);
        }
        ocx.OLEDrag();
    	}
	
    /// <summary>
    /// Has the same signature as Control.Refresh but is declared virtual, not override, so it hides
    /// the base method. A call through an AxCoolBar reference reaches the COM control; a call
    /// through a Control reference runs Control.Refresh.
    /// </summary>
    public virtual void Refresh()
    {
        if (ocx == null)
        {
            throw new AxHost.InvalidActiveXStateException("Refresh", AxHost.ActiveXInvokeKind.MethodInvoke);
        }
        ocx.Refresh();
    	}
	
    /// <summary>
    /// Reached both directly and through the delegate registered in the constructor.
    /// </summary>
    public virtual void AboutBox()
    {
        if (ocx == null)
        {
            throw new AxHost.InvalidActiveXStateException("AboutBox", AxHost.ActiveXInvokeKind.MethodInvoke);
        }
        ocx.AboutBox();
    	}
	
    /// <summary>
    /// AxHost calls this to hook up events. It builds a multicaster bound to this wrapper and
    /// connects it to the control's __CoolBar event interface. Any exception is swallowed, so a
    /// failed connection leaves the control usable but no event handler will ever run.
    /// </summary>
    protected override void CreateSink()
    {
        try
        {
            eventMulticaster = new AxCoolBarEventMulticaster(this);
            cookie = new AxHost.ConnectionPointCookie(ocx, eventMulticaster, typeof(ComCtl3.__CoolBar));
        }
		catch(Exception)
        {
        }
    }

    /// <summary>
    /// Breaks the event connection made by CreateSink. If cookie is null because that connection
    /// failed, the resulting exception is caught so teardown can continue.
    /// </summary>
    protected override void DetachSink()
    {
        try
        {
		cookie.Disconnect();
        }
		catch(Exception)
        {
        }
    }

    /// <summary>
    /// GetOcx returns the created COM object and the cast exposes its _CoolBar interface. If the
    /// cast throws, ocx keeps its previous value, null on the first call, and the guarded members
    /// keep throwing.
    /// </summary>
    protected override void AttachInterfaces()
    {
        try
        {
            this.ocx = (ComCtl3._CoolBar) this.GetOcx();
        }
		catch(Exception)
        {
        }
    }

    /// <summary>
    /// Internal, so only code in this assembly such as the multicaster can raise the event. With no
    /// subscribers nothing runs, and the argument object keeps its incoming values, so the
    /// multicaster writes the same values back.
    /// </summary>
    internal void RaiseOnOLECompleteDrag(object sender, __CoolBar_OLECompleteDragEvent e)
    {
        if (OLECompleteDrag != null)
        {
            OLECompleteDrag(sender, e);
        }
    }

    internal void RaiseOnOLEDragDrop(object sender, __CoolBar_OLEDragDropEvent e)
    {
        if (OLEDragDrop != null)
        {
            OLEDragDrop(sender, e);
        }
    }

    internal void RaiseOnOLEDragOver(object sender, __CoolBar_OLEDragOverEvent e)
    {
        if (OLEDragOver != null)
        {
            OLEDragOver(sender, e);
        }
    }

    internal void RaiseOnOLEGiveFeedback(object sender, __CoolBar_OLEGiveFeedbackEvent e)
    {
        if (OLEGiveFeedback != null)
        {
            OLEGiveFeedback(sender, e);
        }
    }

    internal void RaiseOnOLESetData(object sender, __CoolBar_OLESetDataEvent e)
    {
        if (OLESetData != null)
        {
            OLESetData(sender, e);
        }
    }

    internal void RaiseOnOLEStartDrag(object sender, __CoolBar_OLEStartDragEvent e)
    {
        if (OLEStartDrag != null)
        {
            OLEStartDrag(sender, e);
        }
    }

    /// <summary>
    /// Receives a fresh EventArgs from the multicaster on each call; there is no data to pass back.
    /// </summary>
    internal void RaiseOnResizeEvent(object sender, System.EventArgs e)
    {
        if (ResizeEvent != null)
        {
            ResizeEvent(sender, e);
        }
    }

    /// <summary>
    /// Mouse arguments reach handlers but are never copied back, because the multicaster receives
    /// them by value.
    /// </summary>
    internal void RaiseOnMouseMoveEvent(object sender, __CoolBar_MouseMoveEvent e)
    {
        if (MouseMoveEvent != null)
        {
            MouseMoveEvent(sender, e);
        }
    }

    internal void RaiseOnMouseDownEvent(object sender, __CoolBar_MouseDownEvent e)
    {
        if (MouseDownEvent != null)
        {
            MouseDownEvent(sender, e);
        }
    }

    internal void RaiseOnMouseUpEvent(object sender, __CoolBar_MouseUpEvent e)
    {
        if (MouseUpEvent != null)
        {
            MouseUpEvent(sender, e);
        }
    }

    internal void RaiseOnClickEvent(object sender, System.EventArgs e)
    {
        if (ClickEvent != null)
        {
            ClickEvent(sender, e);
        }
    }

    internal void RaiseOnDblClick(object sender, System.EventArgs e)
    {
        if (DblClick != null)
        {
            DblClick(sender, e);
        }
    }

    /// <summary>
    /// Last of the raise methods; it follows the same null check as the others.
    /// </summary>
    internal void RaiseOnHeightChanged(object sender, __CoolBar_HeightChangedEvent e)
    {
        if (HeightChanged != null)
        {
            HeightChanged(sender, e);
        }
    }
	

}

   /// <summary>
   /// Argument classes use public mutable fields rather than properties, so handlers can change
   /// them and the multicaster can read the results once the handlers return.
   /// </summary>
   public class __CoolBar_OLECompleteDragEvent
   {
        /// <summary>
        /// Passed in from the control and copied back to its ref parameter after handlers run.
        /// </summary>
        public int effect;

        public __CoolBar_OLECompleteDragEvent(int effect) {
            this.effect = effect;
        }
    }

   /// <summary>
   /// Carries every by-reference value of a drop. Assigning a different object to data changes what
   /// the control receives back, not just a local copy.
   /// </summary>
   public class __CoolBar_OLEDragDropEvent
   {
        public VBRUN.DataObject data;
        public int effect;
        public short button;
        public short shift;
        /// <summary>
        /// Coordinates are floats exactly as the control reports them; no unit conversion is done
        /// here.
        /// </summary>
        public float x;
        public float y;

        public __CoolBar_OLEDragDropEvent(VBRUN.DataObject data, int effect, short button, short shift, float x, float y) {
            this.data = data;
            this.effect = effect;
            this.button = button;
            this.shift = shift;
            this.x = x;
            this.y = y;
        }
    }

   public class __CoolBar_OLEDragOverEvent
   {
        public VBRUN.DataObject data;
        public int effect;
        public short button;
        public short shift;
        public float x;
        public float y;
        /// <summary>
        /// Extra drag-over value that the drop event lacks. Like the other fields, it is written
        /// back after handlers run.
        /// </summary>
        public short state;

        public __CoolBar_OLEDragOverEvent(VBRUN.DataObject data, int effect, short button, short shift, float x, float y, short state) {
            this.data = data;
            this.effect = effect;
            this.button = button;
            this.shift = shift;
            this.x = x;
            this.y = y;
            this.state = state;
        }
    }

   public class __CoolBar_OLEGiveFeedbackEvent
   {
        public int effect;
        /// <summary>
        /// A handler can set this and effect; both go back to the control.
        /// </summary>
        public bool defaultCursors;

        public __CoolBar_OLEGiveFeedbackEvent(int effect, bool defaultCursors) {
            this.effect = effect;
            this.defaultCursors = defaultCursors;
        }
    }

   public class __CoolBar_OLESetDataEvent
   {
        public VBRUN.DataObject data;
        /// <summary>
        /// Paired with data. A handler may replace data and change the format, and both are copied
        /// back.
        /// </summary>
        public short dataFormat;

        public __CoolBar_OLESetDataEvent(VBRUN.DataObject data, short dataFormat) {
            this.data = data;
            this.dataFormat = dataFormat;
        }
    }

   public class __CoolBar_OLEStartDragEvent
   {
        public VBRUN.DataObject data;
        /// <summary>
        /// The starting allowed-effects value. A handler can narrow or change it before it returns
        /// to the control.
        /// </summary>
        public int allowedEffects;

        public __CoolBar_OLEStartDragEvent(VBRUN.DataObject data, int allowedEffects) {
            this.data = data;
            this.allowedEffects = allowedEffects;
        }
    }

   /// <summary>
   /// One-way data: the multicaster builds this from by-value arguments, so handler changes go
   /// nowhere.
   /// </summary>
   public class __CoolBar_MouseMoveEvent
   {
        public short button;
        public short shift;
        public float x;
        public float y;

        public __CoolBar_MouseMoveEvent(short button, short shift, float x, float y) {
            this.button = button;
            this.shift = shift;
            this.x = x;
            this.y = y;
        }
    }

   public class __CoolBar_MouseDownEvent
   {
        public short button;
        public short shift;
        public float x;
        public float y;

        public __CoolBar_MouseDownEvent(short button, short shift, float x, float y) {
            this.button = button;
            this.shift = shift;
            this.x = x;
            this.y = y;
        }
    }

   public class __CoolBar_MouseUpEvent
   {
        public short button;
        public short shift;
        public float x;
        public float y;

        public __CoolBar_MouseUpEvent(short button, short shift, float x, float y) {
            this.button = button;
            this.shift = shift;
            this.x = x;
            this.y = y;
        }
    }
    /// Summary description for __CoolBar_HeightChangedEvent.

   public class __CoolBar_HeightChangedEvent
   {
        /// <summary>
        /// The only payload of the height event, passed through unchanged from the multicaster.
        /// </summary>
        public float newHeight;

        public __CoolBar_HeightChangedEvent(float newHeight) {
            this.newHeight = newHeight;
        }
    }


    /// <summary>
    /// Each handler gets the AxCoolBar as sender, because the multicaster always passes parent,
    /// along with the matching argument class.
    /// </summary>
    public delegate void __CoolBar_OLECompleteDragEventHandler(object sender, AxComCtl3.__CoolBar_OLECompleteDragEvent e);
    public delegate void __CoolBar_OLEDragDropEventHandler(object sender, AxComCtl3.__CoolBar_OLEDragDropEvent e);
    public delegate void __CoolBar_OLEDragOverEventHandler(object sender, AxComCtl3.__CoolBar_OLEDragOverEvent e);
    public delegate void __CoolBar_OLEGiveFeedbackEventHandler(object sender, AxComCtl3.__CoolBar_OLEGiveFeedbackEvent e);
    public delegate void __CoolBar_OLESetDataEventHandler(object sender, AxComCtl3.__CoolBar_OLESetDataEvent e);
    public delegate void __CoolBar_OLEStartDragEventHandler(object sender, AxComCtl3.__CoolBar_OLEStartDragEvent e);
    public delegate void __CoolBar_MouseMoveEventHandler(object sender, AxComCtl3.__CoolBar_MouseMoveEvent e);
    public delegate void __CoolBar_MouseDownEventHandler(object sender, AxComCtl3.__CoolBar_MouseDownEvent e);
    public delegate void __CoolBar_MouseUpEventHandler(object sender, AxComCtl3.__CoolBar_MouseUpEvent e);
    public delegate void __CoolBar_HeightChangedEventHandler(object sender, AxComCtl3.__CoolBar_HeightChangedEvent e);


/// <summary>
/// Sink the COM control calls for each event. ClassInterfaceType.None makes COM see only the
/// __CoolBar interface it implements, and every method forwards to the parent wrapper.
/// </summary>
[ClassInterface(ClassInterfaceType.None)]
    public class AxCoolBarEventMulticaster : ComCtl3.__CoolBar 
    {
        /// <summary>
        /// Set once in the constructor. Every callback raises its event on this wrapper.
        /// </summary>
        private AxCoolBar parent;


        public AxCoolBarEventMulticaster(AxCoolBar parent)
        {
            this.parent = parent;
        }
        /// <summary>
        /// For example, effect arrives as 1 and a handler sets e.effect to 0, so the control's
        /// variable becomes 0. With no handler it returns as 1.
        /// </summary>
        public virtual void OLECompleteDrag(ref int effect)
        {
            AxComCtl3.__CoolBar_OLECompleteDragEvent e = new AxComCtl3.__CoolBar_OLECompleteDragEvent(effect);
            parent.RaiseOnOLECompleteDrag(parent, e);
            effect = e.effect;
        }

        public virtual void OLEDragDrop(ref VBRUN.DataObject data, ref int effect, ref short button, ref short shift, ref float x, ref float y)
        {
            // Copies all six by-reference values into the argument object, raises the event, then
            // writes all six back in the same order, including fields a handler left unchanged.
            AxComCtl3.__CoolBar_OLEDragDropEvent e = new AxComCtl3.__CoolBar_OLEDragDropEvent(data, effect, button, shift, x, y);
            parent.RaiseOnOLEDragDrop(parent, e);
            data = e.data;
            effect = e.effect;
            button = e.button;
            shift = e.shift;
            x = e.x;
            y = e.y;
        }

        public virtual void OLEDragOver(ref VBRUN.DataObject data, ref int effect, ref short button, ref short shift, ref float x, ref float y, ref short state)
        {
            // Same round trip as OLEDragDrop, with state added as a seventh copied value.
            AxComCtl3.__CoolBar_OLEDragOverEvent e = new AxComCtl3.__CoolBar_OLEDragOverEvent(data, effect, button, shift, x, y, state);
            parent.RaiseOnOLEDragOver(parent, e);
            data = e.data;
            effect = e.effect;
            button = e.button;
            shift = e.shift;
            x = e.x;
            y = e.y;
            state = e.state;
        }

        public virtual void OLEGiveFeedback(ref int effect, ref bool defaultCursors)
        {
            // Both values return to the control, so a handler setting defaultCursors to false
            // keeps that choice for the control.
            AxComCtl3.__CoolBar_OLEGiveFeedbackEvent e = new AxComCtl3.__CoolBar_OLEGiveFeedbackEvent(effect, defaultCursors);
            parent.RaiseOnOLEGiveFeedback(parent, e);
            effect = e.effect;
            defaultCursors = e.defaultCursors;
        }

        public virtual void OLESetData(ref VBRUN.DataObject data, ref short dataFormat)
        {
            // data and dataFormat are copied back after the event, so a handler can supply the
            // data the control asked for.
            AxComCtl3.__CoolBar_OLESetDataEvent e = new AxComCtl3.__CoolBar_OLESetDataEvent(data, dataFormat);
            parent.RaiseOnOLESetData(parent, e);
            data = e.data;
            dataFormat = e.dataFormat;
        }

        public virtual void OLEStartDrag(ref VBRUN.DataObject data, ref int allowedEffects)
        {
            // A handler may replace the data object or change allowedEffects before the drag
            // begins, and both flow back.
            AxComCtl3.__CoolBar_OLEStartDragEvent e = new AxComCtl3.__CoolBar_OLEStartDragEvent(data, allowedEffects);
            parent.RaiseOnOLEStartDrag(parent, e);
            data = e.data;
            allowedEffects = e.allowedEffects;
        }

        /// <summary>
        /// Resize carries no arguments; the event always receives an empty EventArgs.
        /// </summary>
        public virtual void Resize()
        {
            parent.RaiseOnResizeEvent(parent, new System.EventArgs());
        }

        public virtual void MouseMove(short button, short shift, float x, float y)
        {
            // Parameters arrive by value, so the new argument object exists only for handlers and
            // nothing returns to the control.
            parent.RaiseOnMouseMoveEvent(parent, new AxComCtl3.__CoolBar_MouseMoveEvent(button, shift, x, y));
        }

        public virtual void MouseDown(short button, short shift, float x, float y)
        {
            parent.RaiseOnMouseDownEvent(parent, new AxComCtl3.__CoolBar_MouseDownEvent(button, shift, x, y));
        }

        public virtual void MouseUp(short button, short shift, float x, float y)
        {
            parent.RaiseOnMouseUpEvent(parent, new AxComCtl3.__CoolBar_MouseUpEvent(button, shift, x, y));
        }

        public virtual void Click()
        {
            parent.RaiseOnClickEvent(parent, new System.EventArgs());
        }

        public virtual void DblClick()
        {
            parent.RaiseOnDblClick(parent, new System.EventArgs());
        }

        /// <summary>
        /// Wraps the single height value in a new argument object for each call.
        /// </summary>
        public virtual void HeightChanged(float newHeight)
        {
            parent.RaiseOnHeightChanged(parent, new AxComCtl3.__CoolBar_HeightChangedEvent(newHeight));
        }

    }
}
