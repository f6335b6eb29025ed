// STAND-IN for Directory.GetAccessControl, which Mono does not support off Windows. On Windows it
// returns the real ACL; elsewhere one Allow rule for Everyone with the rights that POSIX access()
// grants the current user on the folder.
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.AccessControl;
using System.Security.Principal;

namespace StandIns
{
    public static class DirectoryAccess
    {
        [DllImport("libc", SetLastError = true)]
        static extern int access(string path, int mode);

        const int R_OK = 4, W_OK = 2, X_OK = 1;

        public static DirectorySecurity GetAccessControl(string path)
        {
            if (Environment.OSVersion.Platform == PlatformID.Win32NT)
                return Directory.GetAccessControl(path);
            if (!Directory.Exists(path))
                throw new DirectoryNotFoundException("Could not find a part of the path '" + path + "'.");

            string native = path.Replace('\\', '/');
            FileSystemRights rights = 0;
            if (access(native, R_OK | X_OK) == 0)
                rights |= FileSystemRights.ReadAndExecute | FileSystemRights.ListDirectory;
            if (access(native, W_OK | X_OK) == 0)
                rights |= FileSystemRights.Write | FileSystemRights.Modify;

            DirectorySecurity security = new DirectorySecurity();
            if (rights != 0)
                security.AddAccessRule(new FileSystemAccessRule(new SecurityIdentifier(WellKnownSidType.WorldSid, null), rights, AccessControlType.Allow));
            return security;
        }
    }
}
