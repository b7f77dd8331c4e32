namespace PP_COM_Wrapper
{
    /// <summary>
    /// Interfaces (protocols) of the programmer. I2C, SPI and RX8 have the numbers of PortLibrary's
    /// enum_Interfaces, which is cast to this type.
    /// </summary>
    public enum enumInterfaces : int
    {
        IF_SWD = 0x1,
        IF_JTAG = 0x2,
        IF_I2C = 0x4,
        IF_MM_16 = 0x8,
        IF_SPI = 0x10,
        IF_RX8 = 0x20,
        IF_DETECT = 0x40,
        IF_AUTOFLOW = 0x80,
    }
}
