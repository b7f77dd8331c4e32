/*
 * An int-based enum with one member, HSIOM_ON_OCD_OFF, valued 1.
 */
namespace PP_COM_Wrapper
{
    public enum enumSWVMode : int
    {
        HSIOM_ON_OCD_OFF = 1,
    }
}
