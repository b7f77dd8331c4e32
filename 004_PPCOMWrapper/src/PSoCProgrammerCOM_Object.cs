namespace PP_COM_Wrapper
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// The coclass interface: IPSoCProgrammerCOM_Object created as PSoCProgrammerCOM_ObjectClass.
    /// </summary>
    [ComImport]
    [Guid("F0210235-145B-4FEF-858A-E88314D43B5E")]
    [CoClass(typeof(PSoCProgrammerCOM_ObjectClass))]
    public interface PSoCProgrammerCOM_Object : IPSoCProgrammerCOM_Object
    {
    }

    /// <summary>
    /// The server's event source interface; nothing subscribes to an event.
    /// </summary>
    [ComVisible(false)]
    public interface _IPSoCProgrammerCOM_ObjectEvents_Event
    {
    }

    /// <summary>
    /// Family and device records of the server; no caller reads them.
    /// </summary>
    public interface CFamilyInfo
    {
    }

    public interface CDeviceInfo
    {
    }
}
