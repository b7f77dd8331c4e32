/*
 * An int-based enum that declares no members at all.
 */
namespace PP_COM_Wrapper
{
    public enum enumHexFileType : int
    {
    }
}
