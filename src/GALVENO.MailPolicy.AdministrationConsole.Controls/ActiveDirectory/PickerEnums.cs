// Object Picker option, filter, scope and result enums used by ADPicker (DSOP_* names) and by the server setup dialog (ad* names).
using System;

namespace GALVENO.MailPolicy.AdministrationConsole.Controls.ActiveDirectory
{
    /// <summary>
    /// These option bits go into dsopInitInfo.flOptions.
    /// </summary>
    [Flags]
    public enum adPickerOptions
    {
        DSOP_FLAG_MULTISELECT = 0x1,
        DSOP_FLAG_SKIP_TARGET_COMPUTER_DC_CHECK = 0x2
    }

    [Flags]
    public enum adPickerUplevelFilter
    {
        /// <summary>
        /// These values go into dsopScopeInitInfo.FilterFlags.Uplevel. Each member is a single bit,
        /// so FlagsUIEditor lists all twelve as separate check items.
        /// </summary>
        DSOP_FILTER_INCLUDE_ADVANCED_VIEW = 0x1,
        DSOP_FILTER_USERS = 0x2,
        DSOP_FILTER_BUILTIN_GROUPS = 0x4,
        DSOP_FILTER_WELL_KNOWN_PRINCIPALS = 0x8,
        DSOP_FILTER_UNIVERSAL_GROUPS_DL = 0x10,
        DSOP_FILTER_UNIVERSAL_GROUPS_SE = 0x20,
        DSOP_FILTER_GLOBAL_GROUPS_DL = 0x40,
        DSOP_FILTER_GLOBAL_GROUPS_SE = 0x80,
        DSOP_FILTER_DOMAIN_LOCAL_GROUPS_DL = 0x100,
        DSOP_FILTER_DOMAIN_LOCAL_GROUPS_SE = 0x200,
        DSOP_FILTER_CONTACTS = 0x400,
        DSOP_FILTER_COMPUTERS = 0x800
    }

    /// <summary>
    /// Downlevel filters without their 0x80000000 marker bit; ADPicker.DownlevelFilter adds and removes it.
    /// A struct rather than an enum: ADPicker subtracts 0x80000000 from a member, which as an enum constant overflows at compile time.
    /// </summary>
    public struct adPickerDownlevelFilter
    {
        /// <summary>
        /// Each named filter is a single bit from 0x1 to 0x8000, and the | operator below combines
        /// them. FlagsUIEditor finds these sixteen instances as the type's public static fields.
        /// </summary>
        public static readonly adPickerDownlevelFilter DSOP_DOWNLEVEL_FILTER_USERS = new adPickerDownlevelFilter(0x1);
        public static readonly adPickerDownlevelFilter DSOP_DOWNLEVEL_FILTER_LOCAL_GROUPS = new adPickerDownlevelFilter(0x2);
        public static readonly adPickerDownlevelFilter DSOP_DOWNLEVEL_FILTER_GLOBAL_GROUPS = new adPickerDownlevelFilter(0x4);
        public static readonly adPickerDownlevelFilter DSOP_DOWNLEVEL_FILTER_COMPUTERS = new adPickerDownlevelFilter(0x8);
        public static readonly adPickerDownlevelFilter DSOP_DOWNLEVEL_FILTER_WORLD = new adPickerDownlevelFilter(0x10);
        public static readonly adPickerDownlevelFilter DSOP_DOWNLEVEL_FILTER_AUTHENTICATED_USER = new adPickerDownlevelFilter(0x20);
        public static readonly adPickerDownlevelFilter DSOP_DOWNLEVEL_FILTER_ANONYMOUS = new adPickerDownlevelFilter(0x40);
        public static readonly adPickerDownlevelFilter DSOP_DOWNLEVEL_FILTER_BATCH = new adPickerDownlevelFilter(0x80);
        public static readonly adPickerDownlevelFilter DSOP_DOWNLEVEL_FILTER_CREATOR_OWNER = new adPickerDownlevelFilter(0x100);
        public static readonly adPickerDownlevelFilter DSOP_DOWNLEVEL_FILTER_CREATOR_GROUP = new adPickerDownlevelFilter(0x200);
        public static readonly adPickerDownlevelFilter DSOP_DOWNLEVEL_FILTER_DIALUP = new adPickerDownlevelFilter(0x400);
        public static readonly adPickerDownlevelFilter DSOP_DOWNLEVEL_FILTER_INTERACTIVE = new adPickerDownlevelFilter(0x800);
        public static readonly adPickerDownlevelFilter DSOP_DOWNLEVEL_FILTER_NETWORK = new adPickerDownlevelFilter(0x1000);
        public static readonly adPickerDownlevelFilter DSOP_DOWNLEVEL_FILTER_SERVICE = new adPickerDownlevelFilter(0x2000);
        public static readonly adPickerDownlevelFilter DSOP_DOWNLEVEL_FILTER_SYSTEM = new adPickerDownlevelFilter(0x4000);
        public static readonly adPickerDownlevelFilter DSOP_DOWNLEVEL_FILTER_EXCLUDE_BUILTIN_GROUPS = new adPickerDownlevelFilter(0x8000);

        /// <summary>
        /// This is the filter word without the marker bit. The default struct value has it at zero,
        /// which matches no named filter.
        /// </summary>
        private readonly int bits;

        private adPickerDownlevelFilter(int bits)
        {
            this.bits = bits;
        }

        /// <summary>
        /// FlagsUIEditor looks up both explicit operators by name through reflection and tells them
        /// apart by parameter type. Their signatures must therefore stay struct-to-int and
        /// int-to-struct.
        /// </summary>
        public static explicit operator int(adPickerDownlevelFilter filter)
        {
            return filter.bits;
        }

        /// <summary>
        /// Any int is accepted as is, including bits that have no named field.
        /// </summary>
        public static explicit operator adPickerDownlevelFilter(int bits)
        {
            return new adPickerDownlevelFilter(bits);
        }

        public static adPickerDownlevelFilter operator |(adPickerDownlevelFilter a, adPickerDownlevelFilter b)
        {
            return new adPickerDownlevelFilter(a.bits | b.bits);
        }

        /// <summary>
        /// This lists each named field whose bits are all set. For example, 0x3 gives
        /// DSOP_DOWNLEVEL_FILTER_USERS and DSOP_DOWNLEVEL_FILTER_LOCAL_GROUPS joined by a comma,
        /// and 0 gives "0". Bits outside the named fields show only as a number when no name
        /// matches, so 0x10000 gives "65536", while 0x10001 shows just the users name.
        /// </summary>
        public override string ToString()
        {
            var names = new System.Collections.Generic.List<string>();
            foreach (var field in typeof(adPickerDownlevelFilter).GetFields(System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Static))
            {
                int flag = ((adPickerDownlevelFilter)field.GetValue(null)).bits;
                if ((bits & flag) == flag)
                    names.Add(field.Name);
            }
            return names.Count == 0 ? bits.ToString() : string.Join(",", names);
        }
    }

    /// <summary>
    /// These values go into dsopScopeInitInfo.flType. adptObjectCustom works out to 0x2|0x8|0x10 =
    /// 0x1A; since it is non-zero, FlagsUIEditor lists it as its own check item.
    /// </summary>
    [Flags]
    public enum adPickerScopeType
    {
        DSOP_SCOPE_TYPE_TARGET_COMPUTER = 0x1,
        DSOP_SCOPE_TYPE_UPLEVEL_JOINED_DOMAIN = 0x2,
        DSOP_SCOPE_TYPE_DOWNLEVEL_JOINED_DOMAIN = 0x4,
        DSOP_SCOPE_TYPE_ENTERPRISE_DOMAIN = 0x8,
        DSOP_SCOPE_TYPE_GLOBAL_CATALOG = 0x10,
        DSOP_SCOPE_TYPE_EXTERNAL_UPLEVEL_DOMAIN = 0x20,
        DSOP_SCOPE_TYPE_EXTERNAL_DOWNLEVEL_DOMAIN = 0x40,
        DSOP_SCOPE_TYPE_WORKGROUP = 0x80,
        DSOP_SCOPE_TYPE_USER_ENTERED_UPLEVEL_SCOPE = 0x100,
        DSOP_SCOPE_TYPE_USER_ENTERED_DOWNLEVEL_SCOPE = 0x200,
        /// <summary>Directory objects of the joined domain, its forest and the global catalog.</summary>
        adptObjectCustom = DSOP_SCOPE_TYPE_UPLEVEL_JOINED_DOMAIN | DSOP_SCOPE_TYPE_ENTERPRISE_DOMAIN | DSOP_SCOPE_TYPE_GLOBAL_CATALOG
    }

    /// <summary>
    /// These values go into dsopScopeInitInfo.flScope. adpfObjectClass works out to 0x1|0x4|0x40 =
    /// 0x45 and also appears as its own item in FlagsUIEditor.
    /// </summary>
    [Flags]
    public enum adPickerScopeFormat
    {
        DSOP_SCOPE_FLAG_STARTING_SCOPE = 0x1,
        DSOP_SCOPE_FLAG_WANT_PROVIDER_WINNT = 0x2,
        DSOP_SCOPE_FLAG_WANT_PROVIDER_LDAP = 0x4,
        DSOP_SCOPE_FLAG_WANT_PROVIDER_GC = 0x8,
        DSOP_SCOPE_FLAG_WANT_SID_PATH = 0x10,
        DSOP_SCOPE_FLAG_WANT_DOWNLEVEL_BUILTIN_PATH = 0x20,
        DSOP_SCOPE_FLAG_DEFAULT_FILTER_USERS = 0x40,
        DSOP_SCOPE_FLAG_DEFAULT_FILTER_GROUPS = 0x80,
        DSOP_SCOPE_FLAG_DEFAULT_FILTER_COMPUTERS = 0x100,
        DSOP_SCOPE_FLAG_DEFAULT_FILTER_CONTACTS = 0x200,
        /// <summary>Starting scope with LDAP paths, listing users by object class.</summary>
        adpfObjectClass = DSOP_SCOPE_FLAG_STARTING_SCOPE | DSOP_SCOPE_FLAG_WANT_PROVIDER_LDAP | DSOP_SCOPE_FLAG_DEFAULT_FILTER_USERS
    }

    /// <summary>
    /// This is a plain sequence from 0 to 4, not a set of flags. adrfLDAP is an alias with the same
    /// value 0 as ADsPath, so the two compare equal.
    /// </summary>
    public enum adPickerReturnFormat
    {
        ADsPath,
        Class,
        Name,
        Object,
        UPN,
        /// <summary>The ADsPath, which is an LDAP:// path when the scope asks for the LDAP provider.</summary>
        adrfLDAP = ADsPath
    }
}
