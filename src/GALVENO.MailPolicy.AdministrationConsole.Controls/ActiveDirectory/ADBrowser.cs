using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace GALVENO.MailPolicy.AdministrationConsole.Controls.ActiveDirectory
{
    /// <summary>
    /// Provides a facility to prompt the user to select a directory service object, such as a user, group.
    /// </summary>
    public class ADBrowser
    {
        #region Win32APIs及常量
        public const int MAX_PATH = 256;
        private DSBrowseInfo _info;
        public const int DSBI_ENTIREDIRECTORY = 0x00090000;
        [DllImport("dsuiext.dll", CharSet = CharSet.Unicode)]

        // 显示AD(包括整个目录)的对象
        public static extern int DsBrowseForContainerW(ref DSBrowseInfo info);
        #endregion

        /// <summary>
        /// Shows the dialog.
        /// </summary>
        /// <param name="owner">The owner.</param>
        /// <param name="title">The title.</param>
        /// <param name="caption">The caption.</param>
        /// <returns></returns>
        public DialogResult ShowDialog(IWin32Window owner, String title, String caption)
        {
            try
            {
                // The size comes from the marshalled layout. The path and object class fields are
                // preallocated as MAX_PATH characters, and their size fields give that length.
                _info.structSize = Marshal.SizeOf(_info);
                _info.dlgCaption = caption;
                _info.treeViewTitle = title;
                _info.path = new String(new char[MAX_PATH]);
                _info.pathSize = _info.path.Length;
                _info.flags = DSBI_ENTIREDIRECTORY;
                _info.objectClass = new String(new char[MAX_PATH]);
                _info.objectClassSize = _info.objectClass.Length;
                // 指定title
                _info.dlgCaption = title;
                _info.dlgOwner = owner.Handle;
                // Only a return of 1 counts as OK. Any exception, including one from a null owner,
                // ends as Cancel.
                int iRet = DsBrowseForContainerW(ref _info);
                return iRet == 1 ? DialogResult.OK : DialogResult.Cancel;
            }
            catch (System.Exception)
            {
                return DialogResult.Cancel;
            }
        }

        /// <summary>
        /// Exposes _info as left by the last ShowDialog call.
        /// </summary>
        public DSBrowseInfo DSBrowseInfo
        {
            get { return _info; }
            set { _info = value; }
        }
    }
}
