/*
 * The four SPI modes, each numbered 0 to 3 after its name.
 */
namespace PP_COM_Wrapper
{
    public enum enumSpiMode : int
    {
        Mode_00 = 0,
        Mode_01 = 1,
        Mode_02 = 2,
        Mode_03 = 3,
    }
}
