// STAND-IN for Process.Start(document or web address), which Mono 6.8 from Debian never hands to
// the system's opener. On Windows it calls Process.Start(target); elsewhere it hands the target,
// quoted, to xdg-open.
using System;
using System.Diagnostics;

namespace StandIns
{
    public static class Shell
    {
        public static Process Start(string target)
        {
            if (Environment.OSVersion.Platform == PlatformID.Win32NT)
                return Process.Start(target);
            return Process.Start("xdg-open", "\"" + target + "\"");
        }
    }
}
