/*
 * Which bit of each SPI byte goes first: MSB is 0, LSB is 1.
 */
namespace PP_COM_Wrapper
{
    public enum enumSpiBitOrder : int
    {
        MSB = 0,
        LSB = 1,
    }
}
