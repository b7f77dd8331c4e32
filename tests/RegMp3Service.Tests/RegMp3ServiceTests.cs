/*
 * Runs RegMp3Service.exe under Mono against installed versions recorded in a file-based registry
 * and checks which version's service executable was started, and with what arguments. Install
 * writes one registry key per version pointing at a folder, then compiles the C source into that
 * folder's Service executable. Run starts a process with the registry path in its environment,
 * bounds its run time and requires exit code 0. Log then reads what each version's service wrote,
 * treating a missing log as an empty string.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace RegMp3Service.Tests
{
    // Runs RegMp3Service.exe under Mono with /s, against a temp registry (MONO_REGISTRY_PATH) that lists
    // installed versions, each with the service stand-in (stubs/CyMiniProg3Service) logging its arguments.
    public class RegMp3ServiceTests : IDisposable
    {
        /// <summary>
        /// Every test instance gets its own folder for registry, installs and logs, and Dispose
        /// deletes it.
        /// </summary>
        readonly string dir = Path.Combine(Path.GetTempPath(), "regmp3-" + Guid.NewGuid().ToString("N"));

        public void Dispose()
        {
            Directory.Delete(dir, true);
        }

        string ServiceExe(string version)
        {
            return Path.Combine(dir, version, "Service", "CyMiniProg3Service.exe");
        }

        void Install(params string[] versions)
        {
            foreach (string v in versions)
            {
                // Each version becomes a key folder under LocalMachine, with a values.xml whose
                // Path value is that version's install folder.
                string key = Path.Combine(dir, "reg", "LocalMachine", "software", "pp_comlib_wrapper", "installed", v);
                Directory.CreateDirectory(key);
                File.WriteAllText(Path.Combine(key, "values.xml"),
                    "<values><value name=\"Path\" type=\"string\">" + Path.Combine(dir, v) + "</value></values>");
                Directory.CreateDirectory(Path.GetDirectoryName(ServiceExe(v)));
                // The service executable is built by the C compiler "cc", so the tests need it on
                // PATH.
                Run("cc", "-o " + ServiceExe(v) + " " + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CyMiniProg3Service.c"));
            }
        }

        void Run(string file, string args)
        {
            var psi = new ProcessStartInfo(file, args) { UseShellExecute = false };
            // Every child process, including the compiler, sees the same temporary registry.
            psi.EnvironmentVariables["MONO_REGISTRY_PATH"] = Path.Combine(dir, "reg");
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process p = Process.Start(psi))
            {
                // A message box would wait forever: the child is ended then.
                bool exited = p.WaitForExit(30000);
                if (!exited)
                    p.Kill();
                // The exit is asserted before ExitCode is read, because reading ExitCode on a
                // process that has not exited throws.
                Assert.True(exited);
                Assert.Equal(0, p.ExitCode);
            }
        }

        void RegMp3Service(string args)
        {
            Run("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RegMp3Service.exe") + " " + args);
        }

        string Log(string version)
        {
            string log = Path.Combine(dir, version, "Service", "CyMiniProg3Service.log");
            // An empty string for a missing log lets a test sum several logs and expect "" when
            // none of them ran.
            return File.Exists(log) ? File.ReadAllText(log).Trim() : "";
        }

        [Fact]
        public void RegserverStartsTheNewestInstalledService()
        {
            // Major, minor, patch and build compare as numbers, in that order.
            Install("3.2.9.999", "3.11.0.703", "3.11.1.5", "2.99.0.0");

            RegMp3Service("/regserver 3.2 /s");

            Assert.Equal("/service", Log("3.11.1.5"));
            Assert.Equal("", Log("3.11.0.703") + Log("3.2.9.999") + Log("2.99.0.0"));
        }

        [Fact]
        public void UnregserverUnregistersThatVersionAndRegistersTheNewestOther()
        {
            Install("3.10.0.500", "3.11.0.703", "3.9.0.900");

            RegMp3Service("/unregserver 3.11.0.703 /s");

            Assert.Equal("/unregserver", Log("3.11.0.703"));
            Assert.Equal("/service", Log("3.10.0.500"));
            Assert.Equal("", Log("3.9.0.900"));
        }

        [Fact]
        public void RegserverRunsFromAFolderWithASpace()
        {
            Install("3.11.0.703");
            string folder = Directory.CreateDirectory(Path.Combine(dir, "Program Files")).FullName;
            foreach (string file in new[] { "RegMp3Service.exe", "PP_ComLib_Wrapper.dll" })
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file), Path.Combine(folder, file));

            // The executable path is quoted because it contains a space. The DLL is copied next to
            // the executable so it can still load from the new folder.
            Run("mono", "\"" + Path.Combine(folder, "RegMp3Service.exe") + "\" /regserver 3.11 /s");

            Assert.Equal("/service", Log("3.11.0.703"));
        }

        [Fact]
        public void RunningServiceIsStoppedFirst()
        {
            Install("3.11.0.703");
            // This service instance is started directly, without arguments, so the test can see
            // whether RegMp3Service ends it.
            using (Process running = Process.Start(new ProcessStartInfo(ServiceExe("3.11.0.703")) { UseShellExecute = false }))
            {
                try
                {
                    RegMp3Service("/regserver 3.11 /s");

                    Assert.True(running.WaitForExit(5000));
                    Assert.Equal("/service", Log("3.11.0.703"));
                }
                finally
                {
                    // A service still running would outlive the test and keep its folder in use
                    // when Dispose deletes it.
                    if (!running.HasExited)
                        running.Kill();
                }
            }
        }
    }
}
