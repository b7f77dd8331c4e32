/*
 * Dictionary keys for RX8_SetParams: Port_RS232 requires all four, and Port_PPCOM reads only
 * BITS_PER_SEC.
 */
using System.IO.Ports;

namespace PortLibrary
{
    public class RX8_Settings
    {
        public const string key_BITS_PER_SEC = "BITS_PER_SEC";
        public const string key_DATA_BITS    = "DATA_BITS";
        public const string key_STOP_BITS    = "STOP_BITS";
        public const string key_PARITY       = "PARITY";
    }
}
