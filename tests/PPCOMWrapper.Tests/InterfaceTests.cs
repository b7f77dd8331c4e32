using System.Runtime.InteropServices;
using PP_COM_Wrapper;
using Xunit;

namespace PPCOMWrapper.Tests
{
    // The dual interface's vtable: a call reaches the server's method only from that method's own slot.
    public class InterfaceTests
    {
        static int Slot(string method)
        {
            return Marshal.GetComSlotForMethodInfo(typeof(IPSoCProgrammerCOM_Object).GetMethod(method));
        }

        [Fact]
        public void MembersAfterDispId607KeepTheServersSlots()
        {
            Assert.Equal(Slot("PSoC4_ReadRow") + 2, Slot("PSoC4_ReadProtection"));
        }
    }
}
