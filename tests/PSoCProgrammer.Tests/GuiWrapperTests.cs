/*
 * Tests the programmer GUI wrapper without COM. Wrapper() makes a PP_GUICOM_WRAPPER with no
 * constructor run and writes a chosen IGenProg, either null or FakeServer, into its private ppGUI
 * field. The Members table pairs each value-returning call with the server method and arguments it
 * should produce. One test runs the table against a null server and expects -1 and default outs.
 * Another runs it against the fake and expects each call to be forwarded with its arguments and
 * the server's value returned. Further tests cover how Advise picks what it hands the server, how
 * callbacks raise OnStatusUpdateEvent, and the order of StopPP's steps.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using PSoC_Programmer;
using Xunit;

namespace PSoCProgrammer.Tests
{
    public class GuiWrapperTests
    {
        // Stands where the programmer GUI's COM server would be: records each call, returns 100 + its number.
        class FakeServer : IGenProg
        {
            /// <summary>
            /// Holds the server calls in order as name and argument pairs. Advised starts as the
            /// string "none" rather than null, so a later null shows that Advise really was called
            /// and passed null.
            /// </summary>
            public readonly List<(string Name, object[] Args)> Calls = new List<(string, object[])>();
            public object Advised = "none";
            /// <summary>
            /// Records the call and returns 100 plus the number of calls so far, so each call gets
            /// its own value. The first call returns 101 and the second 102, which lets a test tell
            /// whether the wrapper returned this call's value.
            /// </summary>
            int R(string name, params object[] args) { Calls.Add((name, args)); return 100 + Calls.Count; }

            public int AutoSetPortName(string portName) => R("AutoSetPortName", portName);
            public int AutoSetDeviceFamily(string familyName) => R("AutoSetDeviceFamily", familyName);
            public int AutoShowGUI() => R("AutoShowGUI");
            public int SetHexFilePath(string hexFilePath) => R("SetHexFilePath", hexFilePath);
            public int AutoSetDevice(string deviceName) => R("AutoSetDevice", deviceName);
            public int AutoAcquire(short mode) => R("AutoAcquire", mode);
            /// <summary>
            /// The Get methods set outs that differ from the wrapper's no-server defaults, for
            /// example "no chip" against null and SWD against I2C. A matching out value therefore
            /// proves it came from the server.
            /// </summary>
            public int GetLastError(out string strError) { strError = "no chip"; return R("GetLastError"); }
            public int AutoSetVoltage(short nVoltage) => R("AutoSetVoltage", nVoltage);
            public int AutoProgram() => R("AutoProgram");
            public int IsBusy() => R("IsBusy");
            public int AutoVerify() => R("AutoVerify");
            /// <summary>
            /// The int from R is narrowed to short, matching this method's return type.
            /// </summary>
            public short AutoGetCheckSum() => (short)R("AutoGetCheckSum");
            public int AutoRead(string readFilePath) => R("AutoRead", readFilePath);
            public int AutoRun() => R("AutoRun");
            public int AutoHideGUI() => R("AutoHideGUI");
            public int SetProtocol(CyTransferMode protocol) => R("SetProtocol", protocol);
            public int GetProtocol(out CyTransferMode protocol) { protocol = CyTransferMode.SWD; return R("GetProtocol"); }
            public int SetProgramMode(enumProgramMode mode) => R("SetProgramMode", mode);
            public int GetProgramMode(out enumProgramMode mode) { mode = enumProgramMode.XRES; return R("GetProgramMode"); }
            public int SetPower(enumVccSource mode, CyVTargVoltage voltage) => R("SetPower", mode, voltage);
            public int GetPower(out enumVccSource mode, out CyVTargVoltage voltage)
            {
                mode = enumVccSource.INT;
                voltage = CyVTargVoltage.VTARG_5_0;
                return R("GetPower");
            }
            public int SetClockSpeed(CyJtagClock speed) => R("SetClockSpeed", speed);
            public int GetClockSpeed(out CyJtagClock speed) { speed = CyJtagClock.FREQ_48_0; return R("GetClockSpeed"); }
            public int SetVerification(enumSwitch mode) => R("SetVerification", mode);
            public int GetVerification(out enumSwitch mode) { mode = enumSwitch.ON; return R("GetVerification"); }
            public int SetOverride(enumSwitch mode) => R("SetOverride", mode);
            public int GetOverride(out enumSwitch mode) { mode = enumSwitch.ON; return R("GetOverride"); }
            public int SetAutoDetection(enumSwitch mode) => R("SetAutoDetection", mode);
            public int GetAutoDetection(out enumSwitch mode) { mode = enumSwitch.ON; return R("GetAutoDetection"); }
            public int SetMp3Handle(long mp3Handle) => R("SetMp3Handle", mp3Handle);
            public int SetProcessID(int processID) => R("SetProcessID", processID);
            public int SetHexFile(string hexFile) => R("SetHexFile", hexFile);
            public int ClosePort() => R("ClosePort");
            public int SetJtagChainConfig(int selectedDevice, ushort[] Ir, ushort[] Dr) => R("SetJtagChainConfig", selectedDevice, Ir, Dr);
            public int StartProgram(string portName) => R("StartProgram", portName);
            public int Abort() => R("Abort");
            public int StopPP() => R("StopPP");
            /// <summary>
            /// Stores the object before recording the call, so tests can check which instance the
            /// wrapper passed.
            /// </summary>
            public void Advise(object events) { Advised = events; R("Advise", events); }
            public void UnAdvise() => R("UnAdvise");
            public int _StartSelfTerminator(int clientProcessID) => R("_StartSelfTerminator", clientProcessID);
        }

        /// <summary>
        /// The same array instances are passed in the calls and listed as expected arguments, so
        /// the argument check compares them as handed over.
        /// </summary>
        static readonly ushort[] Ir = { 4, 6 }, Dr = { 32, 1 };

        // Every value-returning member but StopPP, with the server call it must make.
        static readonly (Func<PP_GUICOM_WRAPPER, int> Call, string Name, object[] Args)[] Members =
        {
            (w => w.AutoSetPortName("port1"), "AutoSetPortName", new object[] { "port1" }),
            (w => w.AutoSetDeviceFamily("family"), "AutoSetDeviceFamily", new object[] { "family" }),
            (w => w.AutoShowGUI(), "AutoShowGUI", new object[0]),
            (w => w.SetHexFilePath("a.hex"), "SetHexFilePath", new object[] { "a.hex" }),
            (w => w.AutoSetDevice("chip"), "AutoSetDevice", new object[] { "chip" }),
            (w => w.AutoAcquire(2), "AutoAcquire", new object[] { (short)2 }),
            (w => w.GetLastError(out _), "GetLastError", new object[0]),
            (w => w.AutoSetVoltage(33), "AutoSetVoltage", new object[] { (short)33 }),
            (w => w.AutoProgram(), "AutoProgram", new object[0]),
            (w => w.IsBusy(), "IsBusy", new object[0]),
            (w => w.AutoVerify(), "AutoVerify", new object[0]),
            (w => w.AutoGetCheckSum(), "AutoGetCheckSum", new object[0]),
            (w => w.AutoRead("r.hex"), "AutoRead", new object[] { "r.hex" }),
            (w => w.AutoRun(), "AutoRun", new object[0]),
            (w => w.AutoHideGUI(), "AutoHideGUI", new object[0]),
            (w => w.SetProtocol(CyTransferMode.I2C), "SetProtocol", new object[] { CyTransferMode.I2C }),
            (w => w.GetProtocol(out _), "GetProtocol", new object[0]),
            (w => w.SetProgramMode(enumProgramMode.PowerDetect), "SetProgramMode", new object[] { enumProgramMode.PowerDetect }),
            (w => w.GetProgramMode(out _), "GetProgramMode", new object[0]),
            (w => w.SetPower(enumVccSource.INT, CyVTargVoltage.VTARG_3_3), "SetPower", new object[] { enumVccSource.INT, CyVTargVoltage.VTARG_3_3 }),
            (w => w.GetPower(out _, out _), "GetPower", new object[0]),
            (w => w.SetClockSpeed(CyJtagClock.FREQ_03_0), "SetClockSpeed", new object[] { CyJtagClock.FREQ_03_0 }),
            (w => w.GetClockSpeed(out _), "GetClockSpeed", new object[0]),
            (w => w.SetVerification(enumSwitch.ON), "SetVerification", new object[] { enumSwitch.ON }),
            (w => w.GetVerification(out _), "GetVerification", new object[0]),
            (w => w.SetOverride(enumSwitch.ON), "SetOverride", new object[] { enumSwitch.ON }),
            (w => w.GetOverride(out _), "GetOverride", new object[0]),
            (w => w.SetAutoDetection(enumSwitch.ON), "SetAutoDetection", new object[] { enumSwitch.ON }),
            (w => w.GetAutoDetection(out _), "GetAutoDetection", new object[0]),
            (w => w.SetMp3Handle(0x1234567890L), "SetMp3Handle", new object[] { 0x1234567890L }),
            (w => w.SetProcessID(4242), "SetProcessID", new object[] { 4242 }),
            (w => w.SetHexFile("b.hex"), "SetHexFile", new object[] { "b.hex" }),
            (w => w.ClosePort(), "ClosePort", new object[0]),
            (w => w.SetJtagChainConfig(1, Ir, Dr), "SetJtagChainConfig", new object[] { 1, Ir, Dr }),
            (w => w.StartProgram("port2"), "StartProgram", new object[] { "port2" }),
            (w => w.Abort(), "Abort", new object[0]),
            (w => w._StartSelfTerminator(77), "_StartSelfTerminator", new object[] { 77 }),
        };

        // A wrapper made without its constructor (which would ask COM for the server); server may be null.
        static PP_GUICOM_WRAPPER Wrapper(IGenProg server)
        {
            // GetUninitializedObject runs neither the constructor nor the field initializers, so
            // every field starts at its default until it is set.
            var w = (PP_GUICOM_WRAPPER)FormatterServices.GetUninitializedObject(typeof(PP_GUICOM_WRAPPER));
            // Sets the private ppGUI field that the wrapper's calls go through. Passing null
            // reproduces a wrapper that has no server.
            typeof(PP_GUICOM_WRAPPER).GetField("ppGUI", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(w, server);
            return w;
        }

        [Fact]
        public void WithoutAServerEveryCallReturnsMinusOneAndItsDefaults()
        {
            PP_GUICOM_WRAPPER w = Wrapper(null);
            foreach (var m in Members)
                Assert.True(m.Call(w) == -1, m.Name);
            // StopPP is outside the table but also returns -1 with no server. Advise and UnAdvise
            // return nothing and must simply not throw.
            Assert.Equal(-1, w.StopPP());
            w.Advise(new object());
            w.UnAdvise();

            w.GetLastError(out string error);
            w.GetProtocol(out CyTransferMode protocol);
            w.GetProgramMode(out enumProgramMode mode);
            w.GetPower(out enumVccSource source, out CyVTargVoltage voltage);
            w.GetClockSpeed(out CyJtagClock clock);
            w.GetVerification(out enumSwitch verification);
            w.GetOverride(out enumSwitch overriding);
            w.GetAutoDetection(out enumSwitch detection);
            // With no server, each out gets a fixed fallback: a null error text, I2C, PowerCycle,
            // EXT, VTARG_1_8 and FREQ_01_5, and OFF for the three switches.
            Assert.Equal((null, CyTransferMode.I2C, enumProgramMode.PowerCycle, enumVccSource.EXT, CyVTargVoltage.VTARG_1_8, CyJtagClock.FREQ_01_5),
                (error, protocol, mode, source, voltage, clock));
            Assert.Equal((enumSwitch.OFF, enumSwitch.OFF, enumSwitch.OFF), (verification, overriding, detection));
        }

        [Fact]
        public void EachCallReachesTheServerWithItsArgumentsAndReturnsItsValue()
        {
            var server = new FakeServer();
            PP_GUICOM_WRAPPER w = Wrapper(server);
            foreach (var m in Members)
            {
                int ret = m.Call(w);
                // The server's last call must have this member's name. The returned value must
                // equal 100 plus the call count, which is the value the server gave for that very
                // call.
                Assert.Equal((m.Name, 100 + server.Calls.Count), (server.Calls.Last().Name, ret));
                Assert.Equal(m.Args, server.Calls.Last().Args);
            }
            // Each member makes exactly one server call.
            Assert.Equal(Members.Length, server.Calls.Count);

            w.GetLastError(out string error);
            w.GetProtocol(out CyTransferMode protocol);
            w.GetProgramMode(out enumProgramMode mode);
            w.GetPower(out enumVccSource source, out CyVTargVoltage voltage);
            w.GetClockSpeed(out CyJtagClock clock);
            w.GetVerification(out enumSwitch verification);
            w.GetOverride(out enumSwitch overriding);
            w.GetAutoDetection(out enumSwitch detection);
            // These calls follow the loop, so they also reach the server. The outs they return are
            // the fake's values, not the fallbacks.
            Assert.Equal(("no chip", CyTransferMode.SWD, enumProgramMode.XRES, enumVccSource.INT, CyVTargVoltage.VTARG_5_0, CyJtagClock.FREQ_48_0),
                (error, protocol, mode, source, voltage, clock));
            Assert.Equal((enumSwitch.ON, enumSwitch.ON, enumSwitch.ON), (verification, overriding, detection));
        }

        [Fact]
        public void AdviseHandsTheServerTheCallbackWhichRaisesOnStatusUpdateEvent()
        {
            var server = new FakeServer();
            PP_GUICOM_WRAPPER w = Wrapper(server);
            // The callback the wrapper makes for itself once it has a server (CallBack is internal).
            var callback = (IProgrammerEvents)Activator.CreateInstance(
                typeof(PP_GUICOM_WRAPPER).Assembly.GetType("PSoC_Programmer.CallBack"), w);

            w.Advise(new object());
            // An object that is not an IProgrammerEvents reaches the server as null, so Advised
            // changes from "none" to null.
            Assert.Null(server.Advised);
            w.Advise(callback);
            // The callback itself is handed through unchanged, as the same instance.
            Assert.Same(callback, server.Advised);

            var events = (IProgrammerEvents)server.Advised;
            // No handler is subscribed yet, so this update is dropped without an exception.
            events.OnStatusUpdate(1, "dropped: nobody listens");
            var seen = new List<(int, string)>();
            w.OnStatusUpdateEvent += (code, param) => seen.Add((code, param));
            events.OnStatusUpdate(3, "Programming");
            // Once a handler is subscribed, the server's callback delivers the code and text to
            // it, and only this one update is seen.
            Assert.Equal(new[] { (3, "Programming") }, seen);
        }

        [Fact]
        public void StopPPStopsTheServerAndUnAdvisesBeforeReleasingIt()
        {
            var server = new FakeServer();
            PP_GUICOM_WRAPPER w = Wrapper(server);
            // The release that follows takes a real COM object only; the fake is refused there.
            Assert.Throws<ArgumentException>(() => w.StopPP());
            Assert.Equal(new[] { "StopPP", "UnAdvise" }, server.Calls.Select(c => c.Name));
        }
    }
}
