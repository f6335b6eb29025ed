// STAND-IN for the COM interop of the Black Ice printer SDK (BiAutoPrint control and
// BlackIceDEVMODE control). Each member is a thin call into the native stand-in
// (libBiAutoPrint32.so / libBlackIceDEVMODE.so, one library). The COM members hand out int
// handles; a table maps them to the native DEVMODE handles.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;

namespace BIAUTOPRINTLib
{
    public class BiAutoPrint
    {
        public bool BIAPInitialize() { return Native.BIAPInitialize(); }
        public bool BIAPUnInitialize() { return Native.BIAPUnInitialize(); }
        public bool BIAPIsBlackIcePrinter(string printer) { return Native.BIAPIsBlackIcePrinter(printer); }
        public bool BIAPIsSupportedPrinter(string printer) { return Native.BIAPIsSupportedPrinter(printer); }
        public bool BIAPStartPrintingEx(string printer, string file, int mode, string output) { return Native.BIAPStartPrintingEx(printer, file, mode, output); }
        public bool BIAPEndPrinting() { return Native.BIAPEndPrinting(); }
        public int BIAPLastError { get { return Native.BIAPGetLastError(); } }
        public string BIAPGetErrorString(int code) { return Marshal.PtrToStringUni(Native.BIAPGetErrorString(code)); }

        public string BIAPGetDefaultPrinter()
        {
            StringBuilder name = new StringBuilder(1024);
            uint size = 1024;
            Native.BIAPGetDefaultPrinter(name, ref size);
            return name.ToString();
        }

        static class Native
        {
            const string Lib = "BiAutoPrint32";
            [DllImport(Lib)] public static extern bool BIAPInitialize();
            [DllImport(Lib)] public static extern bool BIAPUnInitialize();
            [DllImport(Lib, CharSet = CharSet.Unicode, ExactSpelling = true)] public static extern bool BIAPIsBlackIcePrinter(string printer);
            [DllImport(Lib, CharSet = CharSet.Unicode, ExactSpelling = true)] public static extern bool BIAPIsSupportedPrinter(string printer);
            [DllImport(Lib, CharSet = CharSet.Unicode, ExactSpelling = true)] public static extern bool BIAPStartPrintingEx(string printer, string file, int mode, string output);
            [DllImport(Lib)] public static extern bool BIAPEndPrinting();
            [DllImport(Lib)] public static extern short BIAPGetLastError();
            [DllImport(Lib)] public static extern IntPtr BIAPGetErrorString(int code);
            [DllImport(Lib, CharSet = CharSet.Unicode, ExactSpelling = true)] public static extern bool BIAPGetDefaultPrinter(StringBuilder name, ref uint size);
        }
    }
}

namespace BLACKICEDEVMODELib
{
    public class BlackIceDEVMODE
    {
        static readonly Dictionary<int, IntPtr> handles = new Dictionary<int, IntPtr>();
        static int lastHandle;

        // An int that is not one of this table's handles is handed on as an address: the native
        // stand-in refuses any address that is not its own.
        static IntPtr Native(long handle)
        {
            lock (handles)
            {
                IntPtr h;
                return handles.TryGetValue((int)handle, out h) ? h : new IntPtr(handle);
            }
        }

        public int LoadBlackIceDEVMODE(string printer)
        {
            IntPtr h = Lib.LoadBlackIceDEVMODE(printer);
            if (h == IntPtr.Zero)
                return 0;
            lock (handles)
            {
                handles[++lastHandle] = h;
                return lastHandle;
            }
        }

        public bool ReleaseBlackIceDEVMODE(long handle)
        {
            bool ok = Lib.ReleaseBlackIceDEVMODE(Native(handle));
            lock (handles)
                handles.Remove((int)handle);
            return ok;
        }

        public bool SaveBlackIceDEVMODE(string printer, long handle) { return Lib.SaveBlackIceDEVMODE(printer, Native(handle)); }
        public string GetOutputDirectory(long handle) { return Marshal.PtrToStringUni(Lib.GetOutputDirectory(Native(handle))); }
        public string GetImageFileName(long handle) { return Marshal.PtrToStringUni(Lib.GetImageFileName(Native(handle))); }
        public string GetFileExtension(long handle) { return Marshal.PtrToStringUni(Lib.GetFileExtension(Native(handle))); }
        public int GetFileGenerationMethod(long handle) { return Lib.GetFileGenerationMethod(Native(handle)); }
        public bool IsMultipageImageEnabled(long handle) { return Lib.IsMultipageImageEnabled(Native(handle)); }
        public bool IsKeepExistingFilesEnabled(long handle) { return Lib.IsKeepExistingFilesEnabled(Native(handle)); }

        public int GetNumberOfProfiles(string printer)
        {
            int count = 0;
            Lib.GetNumberOfProfiles(printer, ref count);
            return count;
        }

        public string GetProfileName(string printer, long index)
        {
            StringBuilder name = new StringBuilder(1024);
            uint size = 1024;
            return Lib.GetProfileName(printer, (uint)index, name, ref size) ? name.ToString() : "";
        }

        public bool CreateProfile(string printer, string profile, string description, long handle) { return Lib.CreateProfile(printer, profile, description, Native(handle)); }
        public bool ApplyProfile(string printer, string profile, long handle) { return Lib.ApplyProfile(printer, profile, Native(handle)); }
        public bool DeleteProfile(string printer, string profile) { return Lib.DeleteProfile(printer, profile); }

        static class Lib
        {
            const string Dll = "BlackIceDEVMODE";
            [DllImport(Dll, CharSet = CharSet.Unicode, ExactSpelling = true)] public static extern IntPtr LoadBlackIceDEVMODE(string printer);
            [DllImport(Dll)] public static extern bool ReleaseBlackIceDEVMODE(IntPtr h);
            [DllImport(Dll, CharSet = CharSet.Unicode, ExactSpelling = true)] public static extern bool SaveBlackIceDEVMODE(string printer, IntPtr h);
            [DllImport(Dll)] public static extern IntPtr GetOutputDirectory(IntPtr h);
            [DllImport(Dll)] public static extern IntPtr GetImageFileName(IntPtr h);
            [DllImport(Dll)] public static extern IntPtr GetFileExtension(IntPtr h);
            [DllImport(Dll)] public static extern int GetFileGenerationMethod(IntPtr h);
            [DllImport(Dll)] public static extern bool IsMultipageImageEnabled(IntPtr h);
            [DllImport(Dll)] public static extern bool IsKeepExistingFilesEnabled(IntPtr h);
            [DllImport(Dll, CharSet = CharSet.Unicode, ExactSpelling = true)] public static extern int GetNumberOfProfiles(string printer, ref int count);
            [DllImport(Dll, CharSet = CharSet.Unicode, ExactSpelling = true)] public static extern bool GetProfileName(string printer, uint index, StringBuilder name, ref uint size);
            [DllImport(Dll, CharSet = CharSet.Unicode, ExactSpelling = true)] public static extern bool CreateProfile(string printer, string profile, string description, IntPtr h);
            [DllImport(Dll, CharSet = CharSet.Unicode, ExactSpelling = true)] public static extern bool ApplyProfile(string printer, string profile, IntPtr h);
            [DllImport(Dll, CharSet = CharSet.Unicode, ExactSpelling = true)] public static extern bool DeleteProfile(string printer, string profile);
        }
    }

    /// <summary>
    /// BlackIceDEVMODE is a class here and BlackIceDEVMODEClass an empty subclass of it, whereas a
    /// COM type-library import makes BlackIceDEVMODE an interface and BlackIceDEVMODEClass the
    /// class that implements it; code that creates either one gets the same object here.
    /// </summary>
    public class BlackIceDEVMODEClass : BlackIceDEVMODE
    {
    }
}
