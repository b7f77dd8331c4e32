// Stand-in for the programmer's PP_ComLib_Wrapper library (not to be had here). It holds only what
// 007_RegMp3Service calls and reads the installed versions from the registry key
// HKEY_LOCAL_MACHINE\SOFTWARE\PP_ComLib_Wrapper\Installed: one subkey a version, named
// "major.minor.patch.build" (e.g. 3.11.0.703), whose string value "Path" is the install folder.
using System;
using System.Collections.Generic;
using Microsoft.Win32;

namespace PP_ComLib_Wrapper
{
    public struct PP_Info
    {
        public int guiMajor;
        public int guiMinor;
        public int guiPatch;
        public int guiBuild;
        public string path;
    }

    public class PP_ComLib_WrapperClass
    {
        const string INSTALLED_KEY = @"SOFTWARE\PP_ComLib_Wrapper\Installed";

        /// <summary>
        /// Hands back the installed versions; the array is empty when nothing is installed.
        /// </summary>
        public void w_GetPPInstalled(ref PP_Info[] list)
        {
            List<PP_Info> found = new List<PP_Info>();
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(INSTALLED_KEY))
            {
                if (key != null)
                {
                    foreach (string name in key.GetSubKeyNames())
                    {
                        int[] v = new int[4];
                        string[] parts = name.Split('.');
                        for (int i = 0; i < parts.Length && i < 4; i++)
                            int.TryParse(parts[i], out v[i]);

                        using (RegistryKey sub = key.OpenSubKey(name))
                        {
                            PP_Info info = new PP_Info();
                            info.guiMajor = v[0];
                            info.guiMinor = v[1];
                            info.guiPatch = v[2];
                            info.guiBuild = v[3];
                            info.path = sub.GetValue("Path") as string;
                            found.Add(info);
                        }
                    }
                }
            }
            list = found.ToArray();
        }
    }
}
