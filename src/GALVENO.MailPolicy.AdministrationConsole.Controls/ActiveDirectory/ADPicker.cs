/*
 * Wraps the directory object picker COM dialog as a WinForms CommonDialog, so ShowDialog calls
 * RunDialog and maps a true result to OK and false to Cancel. Both constructors fill one scope
 * record and an init-info record that points to it. The public properties edit those records and
 * set m_MustInit. RunDialog creates the picker on first use and calls Initialize only while
 * m_MustInit is set. It then shows the dialog and reads the returned selection block from global
 * memory into ReturnValues, according to ReturnFormat.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Drawing.Design;
using System.Runtime.CompilerServices;

namespace GALVENO.MailPolicy.AdministrationConsole.Controls.ActiveDirectory
{
    /// <summary>
    /// Prompts the user to select directory objects through the object picker dialog.
    /// </summary>
    [System.Drawing.ToolboxBitmap(typeof(ADPicker))]
    public class ADPicker : System.Windows.Forms.CommonDialog
    {
        private System.ComponentModel.Container components = null;

        private const string CFSTR_DSOP_DS_SELECTION_LIST = "CFSTR_DSOP_DS_SELECTION_LIST";

        /// <summary>
        /// Init options passed to the picker's Initialize; its scope pointer refers to m_Scope, the
        /// single scope this component supplies.
        /// </summary>
        private dsopInitInfo m_Options;
        private dsopScopeInitInfo m_Scope;
        /// <summary>
        /// Set by every property setter except ReturnFormat, and by Reset; while true, the next
        /// RunDialog re-initializes the picker with the current m_Options and m_Scope, then clears
        /// it.
        /// </summary>
        private bool m_MustInit;
        /// <summary>
        /// Created lazily by RunDialog and reused across dialogs until Dispose drops the reference.
        /// </summary>
        private IDSObjectPicker m_Picker;
        /// <summary>
        /// Format id registered from the selection list name; RunDialog requests data in this
        /// format, and it stays zero if the constructor ran in design mode.
        /// </summary>
        private int m_Clipboard;
        /// <summary>
        /// Result of the last RunDialog: strings, or, for the Object format, ADs objects where
        /// binding succeeded; null before the first run and after any failure while reading.
        /// </summary>
        private object[] m_dsObject;
        /// <summary>
        /// Chooses which field of each selected entry RunDialog reads; it plays no part in picker
        /// initialization, so its setter leaves m_MustInit alone.
        /// </summary>
        private adPickerReturnFormat m_ReturnFormat;

        
        /// <param name="container"></param>
        public unsafe ADPicker(System.ComponentModel.IContainer container)
        {
            ///
            /// Required for Windows.Forms Class Composition Designer support
            ///
            container.Add(this);
            InitializeComponent();

            m_MustInit = true;
            // Both constructors start with Name, the value the ReturnFormat attribute declares as
            // default, which the designer therefore does not write.
            m_ReturnFormat = adPickerReturnFormat.Name;

            // cbSize is the marshalled size of the structure, which is what the native side
            // expects, not a managed size.
            m_Options.cbSize = Marshal.SizeOf(m_Options);
            m_Options.cDsScopeInfos = 1;
            m_Options.cAttributesToFetch = 0;
            m_Options.apwzAttributeNames = null;

            m_Scope.cbSize = Marshal.SizeOf(m_Scope);
            m_Scope.pwzADZPath = null;
            m_Scope.pwzDcName = null;
            m_Scope.hr = null;
            m_Scope.flType = 3;
            m_Scope.flScope = 1;
            // The stored value is the enum value minus 0x80000000 truncated to 32 bits; the
            // DownlevelFilter getter adds it back.
            m_Scope.FilterFlags.flDownlevel = (int)((int)adPickerDownlevelFilter.DSOP_DOWNLEVEL_FILTER_USERS - 0x80000000);
            m_Scope.FilterFlags.Uplevel.flBothModes = 2;
            m_Scope.FilterFlags.Uplevel.flMixedModeOnly = 2;
            m_Scope.FilterFlags.Uplevel.flNativeModeOnly = 2;
            // RunDialog takes the address of m_Scope again under fixed immediately before
            // Initialize, so the picker receives the pointer from that block.
            fixed (dsopScopeInitInfo* m_Scope2 = &m_Scope)
                m_Options.aDsScopeInfos = m_Scope2;

            if (!DesignMode)
                m_Clipboard = UnmanagedCode.RegisterClipboardFormat(CFSTR_DSOP_DS_SELECTION_LIST);
        }

        /// <summary>
        /// Same setup as the container constructor, without adding the component to a container.
        /// </summary>
        public unsafe ADPicker()
        {
            ///
            /// Required for Windows.Forms Class Composition Designer support
            ///
            InitializeComponent();

            m_MustInit = true;
            m_ReturnFormat = adPickerReturnFormat.Name;

            m_Options.cbSize = Marshal.SizeOf(m_Options);
            // 一个选择框
            m_Options.cDsScopeInfos = 1;
            m_Options.cAttributesToFetch = 0;
            m_Options.apwzAttributeNames = null;

            m_Scope.cbSize = Marshal.SizeOf(m_Scope);
            m_Scope.pwzADZPath = null;
            m_Scope.pwzDcName = null;
            m_Scope.hr = null;
            m_Scope.flType = 3;
            m_Scope.flScope = 1;
            m_Scope.FilterFlags.flDownlevel = (int)((int)adPickerDownlevelFilter.DSOP_DOWNLEVEL_FILTER_USERS - 0x80000000);
            m_Scope.FilterFlags.Uplevel.flBothModes = 2;
            m_Scope.FilterFlags.Uplevel.flMixedModeOnly = 2;
            m_Scope.FilterFlags.Uplevel.flNativeModeOnly = 2;
            fixed (dsopScopeInitInfo* m_Scope2 = &m_Scope)
                m_Options.aDsScopeInfos = m_Scope2;
            if (!DesignMode)
            {
                m_Clipboard = UnmanagedCode.RegisterClipboardFormat(CFSTR_DSOP_DS_SELECTION_LIST);
            }
        }  
 
        #region Component Designer generated code
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
        }
        #endregion

        /// <summary>
        /// 恢复默认值
        /// </summary>
        public override void Reset()
        {
            // Restores the scope fields and clears the target computer, then sets m_MustInit so
            // the next RunDialog re-initializes; Options and ReturnFormat keep their current
            // values.
            m_Scope.flType = 3;
            m_Scope.flScope = 1;
            m_Scope.FilterFlags.flDownlevel = 1;
            m_Scope.FilterFlags.Uplevel.flBothModes = 2;
            m_Scope.FilterFlags.Uplevel.flMixedModeOnly = 2;
            m_Scope.FilterFlags.Uplevel.flNativeModeOnly = 2;
            m_Options.pwzTargetComputer = "";
            m_MustInit = true;
        }

        /// <summary>
        /// 运行对话框
        /// </summary>
        /// <param name="hwndOwner"></param>
        /// <returns></returns>
        protected override bool RunDialog(IntPtr hwndOwner)
        {
            // Cleared first so a run that fails while reading leaves ReturnValues null rather than
            // the previous selection.
            m_dsObject = null;
            IDataObject dataObject = null;

            // 创建AD对话框
            if (m_Picker == null)
            {
                // Creation failures are rethrown as ApplicationException, with the Err_COMError
                // resource text formatted with the component name and COM message, and the COM
                // exception kept as the inner exception.
                try
                {
                    // 创建AD选择对话框
                    Guid m_CLSID_DsObjectPicker = CLSID;
                    Guid m_IID_IDirectoryObjectPicker = IID;
                    m_Picker = (IDSObjectPicker)UnmanagedCode.CoCreateInstance(ref m_CLSID_DsObjectPicker, null, 5, ref m_IID_IDirectoryObjectPicker);
                }
                catch (COMException ex)
                {
                    throw new ApplicationException(string.Format(ResourcesController.GetMessageString("Err_COMError"), "ADPicker", ex.Message), ex);
                }
            }
            // Initialize is skipped on later runs when nothing changed, so settings made through
            // properties take effect only because their setters raise this flag.
            if (m_MustInit)
            {
                // 初始化
                unsafe
                {
                    fixed (dsopScopeInitInfo* m_Scope2 = &m_Scope)
                    {
                        m_Options.aDsScopeInfos = m_Scope2;
                        m_Picker.Initialize(ref m_Options);
                    }
                }
                m_MustInit = false;
            }

            // 将对象IDataObject填充
            dataObject = null;
            try
            {
                // A COM failure while showing the dialog is wrapped the same way as a creation
                // failure; it is not turned into a false result.
                m_Picker.InvodeDialog(hwndOwner, ref dataObject);
            }
            catch (COMException ex)
            {
                throw new ApplicationException(string.Format(ResourcesController.GetMessageString("Err_COMError"), "ADPicker", ex.Message), ex);
            }
            // Any exception from here on sets m_dsObject to null, so RunDialog returns false
            // instead of throwing.
            try
            {
                // OLE structure used to transfer global data to or from an OLE data object using memory handles.
                formatetc fe;
                // The medium starts empty; GetData fills hGlobal with the block holding the
                // selection list.
                stgMedium stg;
                stg.hGlobal = IntPtr.Zero;
                stg.tymed = 1;
                stg.pUnk = IntPtr.Zero;

                // 指定响应的格式
                fe.cfFormat = m_Clipboard;
                fe.ptd = IntPtr.Zero;
                fe.lindex = -1;
                fe.dwAspect = 1;
                fe.tymed = 1;
                // Provides an object that can be used to draw data from an OLE 2 data transfer operation.
                // 获取数据stg
                dataObject.GetData(ref fe, ref stg);

                // 将返回的数据stg.hGlobal进行GlobalLock获取指针
                IntPtr ptrString = UnmanagedCode.GlobalLock(stg.hGlobal);


                // A zero pointer from GlobalLock skips parsing and leaves m_dsObject null, so the
                // method returns false.
                if (ptrString != IntPtr.Zero)
                {
                    // The first Int32 is the number of selected entries; each value is read as a
                    // pointer at a format-specific offset plus cc times the entry size.
                    int iItems = Marshal.ReadInt32(ptrString);
                    m_dsObject = new object[iItems];
                    // A pointer wider than Int32 marks a 64-bit process, which doubles the entry
                    // size and moves the pointer offsets within an entry.
                    bool is64Bit = !(Marshal.SizeOf(typeof(IntPtr)) == Marshal.SizeOf(typeof(Int32)));
                    int stride = (is64Bit ? 48 : 24);

                    // offset is reassigned in every listed case, so the previous entry's value is
                    // never reused.
                    int offset = 0;
                    for (int cc = 0; cc < iItems; cc++)
                    {
                        // 根据指针获得搜索的结果值
                        switch (m_ReturnFormat)
                        {
                            case adPickerReturnFormat.ADsPath:
                                // For ADsPath on 64-bit, entry 2 is read at 16 + 2 * 48 = 112; on
                                // 32-bit at 12 + 2 * 24 = 60.
                                offset = (is64Bit ? 16 : 12);
                                m_dsObject[cc] = Marshal.PtrToStringUni(Marshal.ReadIntPtr(ptrString, offset + cc * stride));
                                break;
                            case adPickerReturnFormat.Class:
                                // Class: entry 1 is read at 16 + 1 * 24 = 40 on 32-bit and at 24 +
                                // 48 = 72 on 64-bit.
                                offset = (is64Bit ? 24 : 16);
                                m_dsObject[cc] = Marshal.PtrToStringUni(Marshal.ReadIntPtr(ptrString, offset + cc * stride));
                                break;
                            case adPickerReturnFormat.Name:
                                // Name uses offset 8 on both widths: entry 1 is at 8 + 24 = 32 on
                                // 32-bit and 8 + 48 = 56 on 64-bit.
                                offset = 8;
                                m_dsObject[cc] = Marshal.PtrToStringUni(Marshal.ReadIntPtr(ptrString, offset + cc * stride));
                                break;
                            case adPickerReturnFormat.Object:
                                // Object first reads the same string as ADsPath, then tries to
                                // bind it through ADsOpenObject with IID_IADs; if binding throws,
                                // the entry keeps the path string.
                                offset = (is64Bit ? 16 : 12);
                                m_dsObject[cc] = Marshal.PtrToStringUni(Marshal.ReadIntPtr(ptrString, offset + cc * stride));
                                try
                                {
                                    object ADsObject = null;
                                    Guid IID_IADs = UnmanagedCode.IID_IADs;
                                    UnmanagedCode.ADsOpenObject((string)m_dsObject[cc], null, null, 1, ref IID_IADs, out ADsObject);
                                    m_dsObject[cc] = ADsObject;
                                }
                                catch { }
                                break;
                            case adPickerReturnFormat.UPN:
                                // UPN: entry 1 is read at 20 + 24 = 44 on 32-bit and at 32 + 48 =
                                // 80 on 64-bit.
                                offset = (is64Bit ? 32 : 20);
                                m_dsObject[cc] = Marshal.PtrToStringUni(Marshal.ReadIntPtr(ptrString, offset + cc * stride));
                                break;
                            // An unlisted ReturnFormat leaves every entry null, yet the array
                            // length still equals the item count, so RunDialog returns true.
                            default:
                                break;
                        }
                    }
                }
                // Runs after every string has been copied into managed memory by PtrToStringUni,
                // so the block is no longer needed.
                UnmanagedCode.GlobalUnlock(stg.hGlobal);
                UnmanagedCode.ReleaseStgMedium(ref stg);
            }
            catch (Exception)
            {
                m_dsObject = null;
            }
            // True only when at least one entry was read; a zero count gives an empty array and
            // false, which ShowDialog reports as Cancel.
            if (m_dsObject == null || m_dsObject.GetLength(0) == 0)
                return false;
            return true;
        }

        /// <param name="disposing"></param>
        protected override void Dispose(bool disposing)
        {
            // Only the reference is dropped; a later RunDialog on this instance would create a new
            // picker.
            if (disposing)
                    m_Picker = null;
            base.Dispose(disposing);
        }

        /// <summary>
        /// Class id passed to CoCreateInstance in RunDialog; a new Guid is built on each access.
        /// </summary>
        protected static Guid CLSID
        {
            get
            {
                return new Guid("{17d6ccd8-3b7b-11d2-b9e0-00c04fd8dbf7}");
            }
        }

        /// <summary>
        /// Interface id requested from CoCreateInstance; RunDialog casts the result to
        /// IDSObjectPicker.
        /// </summary>
        protected static Guid IID
        {
            get
            {
                return new Guid("{0c87e64e-3b7a-11d2-b9e0-00c04fd8dbf7}");
            }
        }

        /// <summary>
        /// Setting this or any of the following picker properties marks m_MustInit, so changes made
        /// between dialogs reach the picker on the next RunDialog.
        /// </summary>
        [Description("The object picker options")]
        [DefaultValue(typeof(adPickerOptions), "0")]
        [Editor(typeof(FlagsUIEditor), typeof(UITypeEditor))]
        public adPickerOptions Options
        {
            get
            {
                return (adPickerOptions)m_Options.flOptions;
            }
            set
            {
                m_MustInit = true;
                m_Options.flOptions = (int)value;
            }
        }

        [Description("Target computer")]
        [DefaultValue("")]
        public string TargetComputer
        {
            get
            {
                return m_Options.pwzTargetComputer;
            }
            set
            {
                m_MustInit = true;
                m_Options.pwzTargetComputer = value;
            }
        }

        [Description("Flags that indicate the filters to use for an uplevel scope")]
        [DefaultValue(typeof(adPickerUplevelFilter), "DSOP_FILTER_USERS")]
        [Editor(typeof(FlagsUIEditor), typeof(UITypeEditor))]
        public adPickerUplevelFilter UplevelFilter
        {
            get
            {
                return (adPickerUplevelFilter)m_Scope.FilterFlags.Uplevel.flBothModes;
            }
            // One value is written to all three uplevel mode fields, and the getter reads back
            // only flBothModes.
            set
            {
                m_MustInit = true;
                m_Scope.FilterFlags.Uplevel.flBothModes = (int)value;
                m_Scope.FilterFlags.Uplevel.flMixedModeOnly = (int)value;
                m_Scope.FilterFlags.Uplevel.flNativeModeOnly = (int)value;
            }
        }

        [Description("Filter flags to use for downlevel scopes")]
        [DefaultValue(typeof(adPickerDownlevelFilter), "DSOP_DOWNLEVEL_FILTER_USERS")]
        [Editor(typeof(FlagsUIEditor), typeof(UITypeEditor))]
        public adPickerDownlevelFilter DownlevelFilter
        {
            get
            {
                return (adPickerDownlevelFilter)((int)(m_Scope.FilterFlags.flDownlevel + 0x80000000));
            }
            // int minus uint is computed as long, and in the default unchecked context the cast
            // keeps the low 32 bits. A value with bits 0x80000001 is therefore stored as 1, and
            // the getter's addition returns 0x80000001.
            set
            {
                m_MustInit = true;
                m_Scope.FilterFlags.flDownlevel = (int)((int)value - 0x80000000);
            }
        }

        [Description("A scope is an entry in the \"Look In\" dropdown list of the Object Picker\tdialog")]
        [DefaultValue(typeof(adPickerScopeType), "DSOP_SCOPE_TYPE_TARGET_COMPUTER,DSOP_SCOPE_TYPE_UPLEVEL_JOINED_DOMAIN")]
        [Editor(typeof(FlagsUIEditor), typeof(UITypeEditor))]
        public adPickerScopeType ScopeType
        {
            get
            {
                return (adPickerScopeType)m_Scope.flType;
            }
            set
            {
                m_MustInit = true;
                m_Scope.flType = (int)value;
            }
        }

        [Description("Flags that indicate the format used to return ADs paths for objects selected from this scope. The flScope member can also indicate the initial scope displayed in the Look in drop-down list.")]
        [DefaultValue(typeof(adPickerScopeFormat), "DSOP_SCOPE_FLAG_STARTING_SCOPE")]
        [Editor(typeof(FlagsUIEditor), typeof(UITypeEditor))]
        public adPickerScopeFormat ScopeFormat
        {
            get
            {
                return (adPickerScopeFormat)m_Scope.flScope;
            }
            set
            {
                m_MustInit = true;
                m_Scope.flScope = (int)value;
            }
        }

        [Description("What information about object the user selected to return")]
        [DefaultValue(typeof(adPickerReturnFormat), "Name")]
        public adPickerReturnFormat ReturnFormat
        {
            get
            {
                return m_ReturnFormat;
            }
            set
            {
                m_ReturnFormat = value;
            }
        }

        /// <summary>
        /// Null until a run reads a selection; it is set to null again when the next run starts.
        /// </summary>
        [Browsable(false)]
        public object[] ReturnValues
        {
            get
            {
                return m_dsObject;
            }
        }

    }
}
