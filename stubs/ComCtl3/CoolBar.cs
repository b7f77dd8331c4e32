// Stands in for the CoolBar ActiveX control's interop types (the type library's ComCtl3 and VBRUN
// namespaces), which can't be had here: only the declarations AxCoolBar and its event multicaster use.
namespace ComCtl3
{
    /// <summary>The control's default interface, with the members AxCoolBar calls.</summary>
    public interface _CoolBar
    {
        stdole.StdPicture Picture { get; set; }
        uint ForeColor { get; set; }
        uint BackColor { get; set; }
        uint EmbossHighlight { get; set; }
        uint EmbossShadow { get; set; }
        bool EmbossPicture { get; set; }
        Bands Bands { get; }
        int RowCount { get; }
        object ImageList { get; set; }
        bool FixedOrder { get; set; }
        bool BandBorders { get; set; }
        bool VariantHeight { get; set; }
        OrientationConstants Orientation { get; set; }
        OLEDropConstants OLEDropMode { get; set; }
        bool Enabled { get; set; }
        int hwnd { get; }
        stdole.StdPicture MouseIcon { get; set; }
        MousePointerConstants MousePointer { get; set; }
        void OLEDrag();
        void Refresh();
        void AboutBox();
    }

    /// <summary>The control's event interface, implemented by the sink that AxCoolBar connects.</summary>
    public interface __CoolBar
    {
        void OLECompleteDrag(ref int effect);
        void OLEDragDrop(ref VBRUN.DataObject data, ref int effect, ref short button, ref short shift, ref float x, ref float y);
        void OLEDragOver(ref VBRUN.DataObject data, ref int effect, ref short button, ref short shift, ref float x, ref float y, ref short state);
        void OLEGiveFeedback(ref int effect, ref bool defaultCursors);
        void OLESetData(ref VBRUN.DataObject data, ref short dataFormat);
        void OLEStartDrag(ref VBRUN.DataObject data, ref int allowedEffects);
        void Resize();
        void MouseMove(short button, short shift, float x, float y);
        void MouseDown(short button, short shift, float x, float y);
        void MouseUp(short button, short shift, float x, float y);
        void Click();
        void DblClick();
        void HeightChanged(float newHeight);
    }

    /// <summary>The control's band collection, passed through as it is.</summary>
    public interface Bands
    {
    }

    public enum OrientationConstants
    {
    }

    public enum OLEDropConstants
    {
    }

    public enum MousePointerConstants
    {
    }
}

namespace VBRUN
{
    /// <summary>The data of an OLE drag, passed through the drag events as it is.</summary>
    public interface DataObject
    {
    }
}
