// Stand-in for ETASIgn's TVANClientXmlDBUtility, an outside library that can't be had here: a
// file-lock check, and GarbeVik's error dialog and message box.
using System;
using System.IO;
using GarbeVik;

namespace ETASIgn
{
    public static class TVANClientXmlDBUtility
    {
        /// <summary>
        /// True when the file exists and can't be opened for exclusive use.
        /// </summary>
        public static bool IsFileLocked(string path)
        {
            if (!File.Exists(path)) return false;
            try
            {
                using (new FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None)) { }
                return false;
            }
            catch (IOException)
            {
                return true;
            }
        }

        public static void ErrorBox(Exception ex, string title)
        {
            frmErrHandle frm = new frmErrHandle();
            frm.ex = ex;
            frm.title = title;
            frm.ShowDialog();
        }

        public static void MsgBox(string message)
        {
            clsSign.MsgBox(message);
        }
    }
}
