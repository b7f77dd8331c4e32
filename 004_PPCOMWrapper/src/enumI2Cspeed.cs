namespace PP_COM_Wrapper
{
    /// <summary>
    /// I2C bit rates; the numbers of PortLibrary's enum_I2CSpeed.
    /// </summary>
    public enum enumI2Cspeed : int
    {
        CLK_100K = 1,
        CLK_400K = 2,
        CLK_50K = 4,
        CLK_1000K = 5,
    }
}
