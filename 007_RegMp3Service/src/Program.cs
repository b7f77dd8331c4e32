/*
 * Registers or unregisters a background executable: it parses the command line, kills any running
 * copy of that process, asks the wrapper library for the installed entries, and launches the
 * executable under a chosen entry's folder with a switch. Main runs ParseCmdLine first, then
 * TerminateMp3Service, then either the Version-taking RegisterService or UnRegisterService. Each
 * of those two picks an entry, with IsFirstVersionGreater ranking the candidates, and passes its
 * path to the path-based RegisterService. A bad command line or a surviving process exits with -1
 * before any registration is attempted. Once registration has been attempted, the exit code is 0.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows.Forms;
using PP_ComLib_Wrapper;

namespace RegMp3Service
{
    static class Program
    {
        /// <summary>
        /// Caption shared by every message box the program shows.
        /// </summary>
        static string CAPTION_MP3_SERVICE = "CyMiniProg3Service Registrator";

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            bool fReg, fSilent;
            Version version;

            // ParseCmdLine sets all three out values even when it fails, but on failure they are
            // never read because the process exits here.
            bool fOk = ParseCmdLine(out fReg, out version, out fSilent);
            if (!fOk)
            {
                MessageBox.Show("Incorrect format of command line. Examples of correct usage:\r\n"+
                    "1) c:\\RegMp3Service.exe /regserver 3.11.0.703 /s\r\n" +
                    "2) c:\\RegMp3Service.exe /unregserver 3.11.0.703 /s\r\n" +
                    "3) c:\\RegMp3Service.exe /regserver 3.11.0.703\r\n" +
                    "4) c:\\RegMp3Service.exe /regserver 3.11 /s\r\n" +
                    "5) c:\\RegMp3Service.exe /unregserver 3.11"
                    , CAPTION_MP3_SERVICE, MessageBoxButtons.OK, MessageBoxIcon.Error);
                Environment.Exit(-1);
            }

            // Every running copy must be gone before either branch runs; if one survives, nothing
            // is registered or unregistered.
            fOk = TerminateMp3Service();
            if (!fOk)
            {
                MessageBox.Show("Can't termiante \"CyMiniProg3Service.exe\" process.\r\n" +
                    "Try to unplug all MiniProg3 and FirstTouch3 device and run registrator/installator again."
                    , CAPTION_MP3_SERVICE, MessageBoxButtons.OK, MessageBoxIcon.Error);
                Environment.Exit(-1);
            }

            // The register branch picks the highest installed entry, while the unregister branch
            // looks for an entry whose major and minor match the parsed version.
            if (fReg)
                fOk = RegisterService(version);
            else
                fOk = UnRegisterService(version);

            // Silent mode suppresses only the result message; the errors for a bad command line or
            // a failed kill still appear.
            if (!fSilent)
            {
                if (fOk)
                {
                    string s = (fReg) ? "Registered" : "Unregistered";
                    s = "CyMiniProg3Service " + s + " Successfully!";
                    MessageBox.Show(s, CAPTION_MP3_SERVICE, MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                else
                {
                    string s = (fReg) ? "Registration" : "Unregistration";
                    s = "CyMiniProg3Service " + s + " Failed!";
                    MessageBox.Show(s, CAPTION_MP3_SERVICE, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }

            Environment.Exit(0);
        }

        static bool ParseCmdLine(out bool fRegister, out Version version, out bool fSilent)
        {
            fRegister = false;
            // This default is replaced only when the version text parses.
            version = new Version("1.0.0.0");
            fSilent = false;

            // The runtime's own argument list keeps a quoted program path with spaces as one item, so
            // str[0] is the program and the arguments follow.
            string[] str = Environment.GetCommandLineArgs();
            // Fewer than three items means the command or the version is missing; the fourth item
            // is optional.
            if (str.Length < 3)
                return false;
            //str[0] - program to start
            //str[1] - /regserver or /unregserver
            //str[2] - version (e.g. 3.11.0.753)
            //str[3] - /s or empty

            string cmd = "", sVersion = "", sSilent = "";
            // Lowercasing lets /RegServer and /S match as well.
            cmd = str[1].ToLower();
            sVersion = str[2].ToLower();
            if (str.Length >= 4)
                sSilent = str[3].ToLower();

            //get command
            if (cmd == "/regserver")
                fRegister = true;
            else if (cmd == "/unregserver")
                fRegister = false;
            else
                return false;

            //get version
            string[] strVer = sVersion.Split(new char[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
            if (strVer.Length >= 2 && strVer.Length <= 4)
            {
                // Non-numeric or overflowing text such as "3.x" makes Convert.ToInt32 throw, and a
                // negative part such as "-1.2" makes the Version constructor throw; both cases
                // return false.
                try
                {
                    int iMajor, iMinor, iBuild = 0, iPatch = 0;
                    iMajor = Convert.ToInt32(strVer[0]);
                    iMinor = Convert.ToInt32(strVer[1]);

                    if (strVer.Length > 2)
                        iBuild = Convert.ToInt32(strVer[2]);

                    if (strVer.Length > 3)
                        iPatch = Convert.ToInt32(strVer[3]);

                    version = new Version(iMajor, iMinor, iBuild, iPatch);
                }
                catch
                {
                    return false;
                }
            }
            else
            {
                return false;
            }

            //get silent mode
            if (sSilent == "/s")
                fSilent = true;
            else
                fSilent = false;

            // A fourth argument other than /s is accepted and only leaves silent mode off.
            return true;
        }

        static bool TerminateMp3Service()
        {
            bool fOk = true;

            foreach (System.Diagnostics.Process proc in
                System.Diagnostics.Process.GetProcessesByName("CyMiniProg3Service"))
            {
                proc.Kill();
                // The wait result is not checked here; the fresh lookup below decides success.
                proc.WaitForExit(3000);
            }

            // The lookup is made anew, so any copy still running, or started meanwhile, counts as
            // failure.
            Process[] procs = Process.GetProcessesByName("CyMiniProg3Service");
            if (procs.Length >= 1)
                fOk = false;

            return fOk;
        }

        static bool FindLatestVersion()
        {
            return false;
        }

        /// <summary>
        /// Fields are compared in order: major, minor, patch, then build, stopping at the first
        /// difference. For example, 3.11 patch 2 build 100 beats 3.11 patch 1 build 900. Equal
        /// entries give false, so the selection loops keep the earliest of equal entries.
        /// </summary>
        static bool IsFirstVersionGreater(PP_Info pp1, PP_Info pp2)
        {
            if (pp1.guiMajor != pp2.guiMajor)
                return pp1.guiMajor > pp2.guiMajor;

            if (pp1.guiMinor != pp2.guiMinor)
                return pp1.guiMinor > pp2.guiMinor;

            if (pp1.guiPatch != pp2.guiPatch)
                return pp1.guiPatch > pp2.guiPatch;

            if (pp1.guiBuild != pp2.guiBuild)
                return pp1.guiBuild > pp2.guiBuild;

            return false;
        }

        /// <summary>
        /// Appends the fixed relative path to the entry folder, then starts the executable with
        /// /service to register or /unregserver to unregister. It returns false if the start throws
        /// (for example, the file is missing) or the process has not exited within 3000 ms. The
        /// child's exit code is not read.
        /// </summary>
        static bool RegisterService(string path, bool fReg)
        {
            try
            {
                path = path + "\\Service\\CyMiniProg3Service.exe";
                Process proc;
                if (fReg)
                    proc = Process.Start(path, "/service");
                else
                    proc = Process.Start(path, "/unregserver");
                bool fWait = proc.WaitForExit(3000);
                if (fWait == false)
                    return false;

            }
            catch
            {
                return false;
            }

            return true;
        }

        static bool RegisterService(Version version)
        {
            PP_ComLib_WrapperClass comLib = new PP_ComLib_WrapperClass();
            PP_Info[] ppInfoArray = null;
            // The array is filled through ref; an empty result means there is nothing to register.
            comLib.w_GetPPInstalled(ref ppInfoArray);
            if (ppInfoArray.Length == 0)
                return false;

            // A linear scan keeps the greatest entry seen so far.
            PP_Info found = ppInfoArray[0];
            for (int i = 1; i < ppInfoArray.Length; i++)
            {
                if (IsFirstVersionGreater(ppInfoArray[i], found))
                    found = ppInfoArray[i];
            }

            return RegisterService(found.path, true);
        }

        static bool UnRegisterService(Version version)
        {
            PP_ComLib_WrapperClass comLib = new PP_ComLib_WrapperClass();
            PP_Info[] ppInfoArray = null;
            comLib.w_GetPPInstalled(ref ppInfoArray);
            if (ppInfoArray.Length == 0)
                return false;

            // Only the first entry matching major and minor is chosen, and the build and patch
            // parts of the argument are not compared. iFound stays -1 when nothing matches.
            int iFound = -1;
            for (int i = 0; i < ppInfoArray.Length; i++)
            {
                if (ppInfoArray[i].guiMajor == version.Major &&
                    ppInfoArray[i].guiMinor == version.Minor)
                {
                    iFound = i;
                    break;
                }
            }

            // The result of this unregister call is not used; the value returned comes from the
            // re-registration below.
            if (iFound != -1)
                RegisterService(ppInfoArray[iFound].path, false);

            //Unregister old service and Register latest (if exists)
            List<PP_Info> list = new List<PP_Info>();

            // Every entry except the unregistered one is kept, so the highest remaining entry
            // takes over. For example, with 3.11 and 3.12 installed and argument 3.12, 3.12 is
            // unregistered and 3.11 is registered.
            for (int i = 0; i < ppInfoArray.Length; i++)
            {
                if (i == iFound)
                    continue;
                list.Add(ppInfoArray[i]);
            }

            // If the unregistered entry was the only one installed, nothing remains and the result
            // is true.
            if (list.Count == 0)
                return true;

            PP_Info found = list[0];
            for (int i = 1; i < list.Count; i++)
            {
                if (IsFirstVersionGreater(list[i], found))
                    found = list[i];
            }

            return RegisterService(found.path, true);
        }

    }
}
