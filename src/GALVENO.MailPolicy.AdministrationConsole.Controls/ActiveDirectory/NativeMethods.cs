// Interop for ADPicker and ADBrowser: the Windows Object Picker (objsel), DsBrowseForContainer and the OLE/ADSI calls they make.
using System;
using System.Runtime.InteropServices;

namespace GALVENO.MailPolicy.AdministrationConsole.Controls.ActiveDirectory
{
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct DSBrowseInfo
    {
        /// <summary>
        /// This must be set to the marshaled size of the struct before the call. Sequential layout
        /// ties the field order to the native structure, so fields must not be reordered.
        /// </summary>
        public int structSize;
        public IntPtr dlgOwner;
        public string dlgCaption;
        public string treeViewTitle;
        public string root;
        /// <summary>
        /// path and objectClass are paired with pathSize and objectClassSize, which give their
        /// buffer lengths in characters.
        /// </summary>
        public string path;
        public int pathSize;
        public int flags;
        public IntPtr callback;
        public IntPtr lParam;
        public int returnFormat;
        public string userName;
        public string password;
        public string objectClass;
        public int objectClassSize;
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public unsafe struct dsopInitInfo
    {
        /// <summary>
        /// This must hold the marshaled size of the struct before Initialize is called.
        /// </summary>
        public int cbSize;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pwzTargetComputer;
        /// <summary>
        /// This counts the entries at aDsScopeInfos. That array must stay fixed in memory while
        /// Initialize runs.
        /// </summary>
        public int cDsScopeInfos;
        public dsopScopeInitInfo* aDsScopeInfos;
        /// <summary>
        /// This takes adPickerOptions bits.
        /// </summary>
        public int flOptions;
        /// <summary>
        /// This counts the wide strings that apwzAttributeNames points to.
        /// </summary>
        public int cAttributesToFetch;
        public char** apwzAttributeNames;
    }

    [StructLayout(LayoutKind.Sequential)]
    public unsafe struct dsopScopeInitInfo
    {
        [StructLayout(LayoutKind.Sequential)]
        public struct UplevelFilterFlags
        {
            public int flBothModes;
            public int flMixedModeOnly;
            public int flNativeModeOnly;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct FilterFlagsInfo
        {
            /// <summary>
            /// This takes adPickerUplevelFilter bits, one word per domain mode.
            /// </summary>
            public UplevelFilterFlags Uplevel;
            /// <summary>
            /// This holds the downlevel filter word including the 0x80000000 marker bit that
            /// adPickerDownlevelFilter leaves out.
            /// </summary>
            public int flDownlevel;
        }

        public int cbSize;
        /// <summary>
        /// flType takes adPickerScopeType bits, and flScope takes adPickerScopeFormat bits.
        /// </summary>
        public int flType;
        public int flScope;
        public FilterFlagsInfo FilterFlags;
        /// <summary>
        /// The fields are raw char pointers rather than strings because dsopInitInfo uses a
        /// dsopScopeInitInfo* pointer. That requires an unmanaged struct, so string fields would
        /// not compile here.
        /// </summary>
        public char* pwzDcName;
        public char* pwzADZPath;
        // The HRESULT slot is declared pointer-wide so callers can clear it with null; the struct size stays that of DSOP_SCOPE_INIT_INFO.
        public void* hr;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct formatetc
    {
        // CLIPFORMAT is 16 bits; an int keeps the same offsets and takes the registered format id as is.
        public int cfFormat;
        /// <summary>
        /// Zero means no target device.
        /// </summary>
        public IntPtr ptd;
        public int dwAspect;
        public int lindex;
        public int tymed;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct stgMedium
    {
        public int tymed;
        /// <summary>
        /// hGlobal fills the pointer-wide native medium union. pUnk is the release object that
        /// ReleaseStgMedium uses.
        /// </summary>
        public IntPtr hGlobal;
        public IntPtr pUnk;
    }

    [ComImport, Guid("0c87e64e-3b7a-11d2-b9e0-00c04fd8dbf7"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IDSObjectPicker
    {
        /// <summary>
        /// Vtable slots follow declaration order after IUnknown. Initialize must therefore stay
        /// before InvodeDialog, and neither may be moved.
        /// </summary>
        void Initialize(ref dsopInitInfo pInitInfo);
        void InvodeDialog(IntPtr hwndParent, [MarshalAs(UnmanagedType.Interface)] ref IDataObject lpDataObject);
    }

    [ComImport, Guid("0000010e-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IDataObject
    {
        /// <summary>
        /// Only GetData is declared. That is enough because GetData sits in the first slot after
        /// IUnknown; any method added later must follow the native order.
        /// </summary>
        void GetData(ref formatetc pFormatEtc, ref stgMedium pMedium);
    }

    public static class UnmanagedCode
    {
        /// <summary>
        /// This is passed as riid to ADsOpenObject to get the object's IADs interface.
        /// </summary>
        public static readonly Guid IID_IADs = new Guid("FD8256D0-FD15-11CE-ABC4-02608C9E7553");

        /// <summary>
        /// This returns the registered format id, or zero on failure. The same name gives the same
        /// id within a session, and the id goes into formatetc.cfFormat.
        /// </summary>
        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        public static extern int RegisterClipboardFormat(string lpszFormat);

        /// <summary>
        /// PreserveSig = false turns a failing HRESULT into an exception and turns the trailing out
        /// pointer into the return value, which is why no ppv parameter appears.
        /// </summary>
        [DllImport("ole32.dll", PreserveSig = false)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public static extern object CoCreateInstance(ref Guid rclsid, [MarshalAs(UnmanagedType.IUnknown)] object pUnkOuter, int dwClsContext, ref Guid riid);

        /// <summary>
        /// Each GlobalLock must be matched by a GlobalUnlock before ReleaseStgMedium frees the
        /// handle.
        /// </summary>
        [DllImport("kernel32.dll")]
        public static extern IntPtr GlobalLock(IntPtr hMem);

        [DllImport("kernel32.dll")]
        public static extern bool GlobalUnlock(IntPtr hMem);

        [DllImport("ole32.dll")]
        public static extern void ReleaseStgMedium(ref stgMedium pMedium);

        /// <summary>
        /// This returns the HRESULT itself, with zero meaning success; ppObject is only meaningful
        /// in that case.
        /// </summary>
        [DllImport("activeds.dll", CharSet = CharSet.Unicode)]
        public static extern int ADsOpenObject(string lpszPathName, string lpszUserName, string lpszPassword, int dwReserved, ref Guid riid, [MarshalAs(UnmanagedType.Interface)] out object ppObject);
    }
}
