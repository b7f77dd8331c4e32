/*
 * Single-bit array selector values, meant to be OR-combined.
 */
namespace PP_COM_Wrapper
{
    public enum enumSonosArrays : int
    {
        ARRAY_FLASH = 1,
        ARRAY_EEPROM = 2,
        ARRAY_NVL_USER = 4,
        ARRAY_NVL_FACTORY = 8,
        ARRAY_NVL_WO_LATCHES = 16,
        /// <summary>
        /// 0x1F is 1+2+4+8+16, so every bit above is set.
        /// </summary>
        ARRAY_ALL = 0x1F,
    }
}
